using System.Collections.Concurrent;
using System.IO.Compression;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;

using Newtonsoft.Json;

using StackExchange.Redis;

namespace Albezo.CommonServices.CPCache
{
    /// <summary>A cache region.
    /// CacheRegionInfo marks whether a region is offloadable.
    /// </summary>
    public enum CacheRegion
    {
        #region Offloadable Regions

        /// <summary>An enum constant representing the captions option.
        /// </summary>
        [CacheRegionInfo(true)]
        Captions,

        /// <summary>An enum constant representing the context sensitive help option.
        /// </summary>
        [CacheRegionInfo(true)]
        ContextSensitiveHelp,

        /// <summary>An enum constant representing the name value list option.</summary>
        [CacheRegionInfo(true)]
        NameValueList,

        /// <summary>An enum constant representing the metadata option.</summary>
        [CacheRegionInfo(true)]
        Metadata,

        /// <summary>An enum constant representing the page content option.</summary>
        [CacheRegionInfo(true)]
        PageContent,

        /// <summary>An enum constant representing the plan in days option.</summary>
        [CacheRegionInfo(true)]
        PlanInDays,

        /// <summary>An enum constant representing the resource feature option.</summary>
        [CacheRegionInfo(true)]
        ResourceFeature,

        /// <summary>An enum constant representing the system level option.</summary>
        [CacheRegionInfo(true)]
        SystemLevel,

        /// <summary>An enum constant representing the title definition option.</summary>
        [CacheRegionInfo(true)]
        TitleDefinition,

        /// <summary>An enum constant representing the udf option.</summary>
        [CacheRegionInfo(true)]
        UDF,

        #endregion Offloadable Regions

        #region Non-Offloadable Regions

        /// <summary>An enum constant representing the unspecified option.</summary>
        [CacheRegionInfo(false)]
        Unspecified,

        /// <summary>An enum constant representing the cognos option.</summary>
        [CacheRegionInfo(false)]
        Cognos,

        /// <summary>An enum constant representing the temp database option.</summary>
        [CacheRegionInfo(false)]
        CPTempDB,

        #endregion Non-Offloadable Regions

        /// <summary>An enum constant representing the resource information option.</summary>
        [CacheRegionInfo(true)]
        ResourceInfo
    }

    /// <summary>A cache serializer.</summary>
    public enum CacheSerializer
    {
        /// <summary>A NetDataContractSerializer option.</summary>
        NetDataContractSerializer,

        /// <summary>A newton soft option.</summary>
        NewtonSoft,
    }
}
