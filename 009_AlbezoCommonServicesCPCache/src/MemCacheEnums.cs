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
        ResourceInfo,

        /// <summary>An enum constant representing the albezosettings option.</summary>
        [CacheRegionInfo(true)]
        ALBEZOSETTINGS,

        /// <summary>An enum constant representing the albezoshared option.</summary>
        [CacheRegionInfo(true)]
        ALBEZOSHARED,

        /// <summary>An enum constant representing the application option.</summary>
        [CacheRegionInfo(true)]
        Application,

        /// <summary>An enum constant representing the app locale option.</summary>
        [CacheRegionInfo(true)]
        AppLocale,

        /// <summary>An enum constant representing the aspnet option.</summary>
        [CacheRegionInfo(true)]
        Aspnet,

        /// <summary>An enum constant representing the controlled static lists option.</summary>
        [CacheRegionInfo(true)]
        ControlledStaticLists,

        /// <summary>An enum constant representing the cp data option.</summary>
        [CacheRegionInfo(true)]
        CPData,

        /// <summary>An enum constant representing the default option.</summary>
        [CacheRegionInfo(true)]
        Default,

        /// <summary>An enum constant representing the entity fields option.</summary>
        [CacheRegionInfo(true)]
        EntityFields,

        /// <summary>An enum constant representing the eternal with eviction high option.</summary>
        [CacheRegionInfo(true)]
        EternalWithEvictionHigh,

        /// <summary>An enum constant representing the extra long option.</summary>
        [CacheRegionInfo(true)]
        ExtraLong,

        /// <summary>An enum constant representing the features option.</summary>
        [CacheRegionInfo(true)]
        Features,

        /// <summary>An enum constant representing the functions option.</summary>
        [CacheRegionInfo(true)]
        Functions,

        /// <summary>An enum constant representing the global option.</summary>
        [CacheRegionInfo(true)]
        Global,

        /// <summary>An enum constant representing the help text fields option.</summary>
        [CacheRegionInfo(true)]
        HelpTextFields,

        /// <summary>An enum constant representing the iso option.</summary>
        [CacheRegionInfo(true)]
        ISO,

        /// <summary>An enum constant representing the lazy tenant artifacts option.</summary>
        [CacheRegionInfo(true)]
        LazyTenantArtifacts,

        /// <summary>An enum constant representing the licensing option.</summary>
        [CacheRegionInfo(true)]
        Licensing,

        /// <summary>An enum constant representing the long term option.</summary>
        [CacheRegionInfo(true)]
        LongTerm,

        /// <summary>An enum constant representing the minutes long option.</summary>
        [CacheRegionInfo(true)]
        MinutesLong,

        /// <summary>An enum constant representing the name value list cache option.</summary>
        [CacheRegionInfo(true)]
        NameValueListCache,

        /// <summary>An enum constant representing the name value lists option.</summary>
        [CacheRegionInfo(true)]
        NameValueLists,

        /// <summary>An enum constant representing the none option.</summary>
        [CacheRegionInfo(true)]
        None,

        /// <summary>An enum constant representing the notified content temporary option.</summary>
        [CacheRegionInfo(true)]
        NotifiedContentTemporary,

        /// <summary>An enum constant representing the persistent option.</summary>
        [CacheRegionInfo(true)]
        Persistent,

        /// <summary>An enum constant representing the push notification config option.</summary>
        [CacheRegionInfo(true)]
        PushNotificationConfig,

        /// <summary>An enum constant representing the qualifications option.</summary>
        [CacheRegionInfo(true)]
        Qualifications,

        /// <summary>An enum constant representing the read only data option.</summary>
        [CacheRegionInfo(true)]
        ReadOnlyData,

        /// <summary>An enum constant representing the remote quick reference option.</summary>
        [CacheRegionInfo(true)]
        RemoteQuickReference,

        /// <summary>An enum constant representing the res eng active list option.</summary>
        [CacheRegionInfo(true)]
        ResEngActiveList,

        /// <summary>An enum constant representing the res info option.</summary>
        [CacheRegionInfo(true)]
        ResInfo,

        /// <summary>An enum constant representing the resource option.</summary>
        [CacheRegionInfo(true)]
        Resource,

        /// <summary>An enum constant representing the resource information option.</summary>
        [CacheRegionInfo(true)]
        ResourceInformation,

        /// <summary>An enum constant representing the resources option.</summary>
        [CacheRegionInfo(true)]
        Resources,

        /// <summary>An enum constant representing the resources projects and activities option.</summary>
        [CacheRegionInfo(true)]
        ResourcesProjectsAndActivities,

        /// <summary>An enum constant representing the security option.</summary>
        [CacheRegionInfo(true)]
        Security,

        /// <summary>An enum constant representing the server settings option.</summary>
        [CacheRegionInfo(true)]
        ServerSettings,

        /// <summary>An enum constant representing the shared option.</summary>
        [CacheRegionInfo(true)]
        Shared,

        /// <summary>An enum constant representing the shared short term option.</summary>
        [CacheRegionInfo(true)]
        SharedShortTerm,

        /// <summary>An enum constant representing the short term option.</summary>
        [CacheRegionInfo(true)]
        ShortTerm,

        /// <summary>An enum constant representing the short term global config cache option.</summary>
        [CacheRegionInfo(true)]
        ShortTermGlobalConfigCache,

        /// <summary>An enum constant representing the single sign on option.</summary>
        [CacheRegionInfo(true)]
        SingleSignOn,

        /// <summary>An enum constant representing the skill option settings option.</summary>
        [CacheRegionInfo(true)]
        SkillOptionSettings,

        /// <summary>An enum constant representing the sql server cache option.</summary>
        [CacheRegionInfo(true)]
        SqlServerCache,

        /// <summary>An enum constant representing the standard option.</summary>
        [CacheRegionInfo(true)]
        Standard,

        /// <summary>An enum constant representing the static option.</summary>
        [CacheRegionInfo(true)]
        Static,

        /// <summary>An enum constant representing the strings option.</summary>
        [CacheRegionInfo(true)]
        Strings,

        /// <summary>An enum constant representing the sys data option.</summary>
        [CacheRegionInfo(true)]
        SysData,

        /// <summary>An enum constant representing the timed option.</summary>
        [CacheRegionInfo(true)]
        Timed,

        /// <summary>An enum constant representing the udf cache option.</summary>
        [CacheRegionInfo(true)]
        UDFCache,

        /// <summary>An enum constant representing the udf metadata cache option.</summary>
        [CacheRegionInfo(true)]
        UDFMetadataCache,

        /// <summary>An enum constant representing the useractiontolist option.</summary>
        [CacheRegionInfo(true)]
        Useractiontolist,

        /// <summary>An enum constant representing the user security option.</summary>
        [CacheRegionInfo(true)]
        UserSecurity,

        /// <summary>An enum constant representing the web controls option.</summary>
        [CacheRegionInfo(true)]
        WebControls,

        /// <summary>An enum constant representing the web service option.</summary>
        [CacheRegionInfo(true)]
        WebService,

        /// <summary>An enum constant representing the workgroup option.</summary>
        [CacheRegionInfo(true)]
        Workgroup
    }

    /// <summary>A cache serializer.</summary>
    public enum CacheSerializer
    {
        /// <summary>A NetDataContractSerializer option.</summary>
        NetDataContractSerializer,

        /// <summary>A newton soft option.</summary>
        NewtonSoft,

        /// <summary>An ADF binary option.</summary>
        ADFBinary,

        /// <summary>A binary option.</summary>
        Binary,

        /// <summary>A default option.</summary>
        Default,

        /// <summary>A json option.</summary>
        Json,

        /// <summary>A none option.</summary>
        None,

        /// <summary>A protobuf option.</summary>
        Protobuf,

        /// <summary>A xml option.</summary>
        Xml,
    }
}
