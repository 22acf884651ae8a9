using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;
using NameValuePair = Albezo.CommonServices.Shared.NameValueLists.CaptionsNameValueList.NameValuePair;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// What the shared cache holds once the database has been read, under the keys its readers use: an entity's
    /// configured field metadata (none configured here), entity captions and caption lists, the server settings.
    /// The entities load these before their own rules are added (the metadata test of 004 puts its metadata the same way).
    /// </summary>
    internal static class CachedLookups
    {
        public static void NoConfiguredMetadata(params string[] entities)
        {
            foreach (var entity in entities)
            {
                MemCache<List<MetaDataEntityDTO>>.CachePut($"EPSOW~{entity}~", new List<MetaDataEntityDTO>(), CacheRegion.Metadata, null, false, true, CacheSerializer.Json);
            }
        }

        /// <summary>Captions of a title definition type: each item is its own caption.</summary>
        public static void Captions(string titleDefinitionType, params string[] items)
        {
            foreach (var item in items)
            {
                MemCache<string>.CachePut($"Caption.Single.E.PSO.{titleDefinitionType}.{item}", item, CacheRegion.ALBEZOSHARED, null, false, true, CacheSerializer.Default);
            }
        }

        /// <summary>The captions of a title definition type as a list, in the order of their items.</summary>
        public static void CaptionList(string titleDefinitionType, params string[] captions)
        {
            var list = captions.Select((caption, i) => new NameValuePair(titleDefinitionType + (i + 1), caption)).ToList();
            MemCache<List<NameValuePair>>.CachePut("EPSO" + titleDefinitionType, list, CacheRegion.Default, null, false, true);
        }

        /// <summary>The server settings the site has read (the resource pages' paths).</summary>
        public static void ServerSettings()
        {
            new ServerSettingsInfoDTO { AlternateNameSeparator = ", ", LoginServicesPath = "login", SwaggerUIPath = "swagger/ui", SwaggerPath = "swagger" }
                .CachePut(CacheKeys.ServerSettingsInfo, CacheRegion.EternalWithEvictionHigh, null, false, true, CacheSerializer.Xml);
        }

        /// <summary>The entity titles, singular and plural.</summary>
        public static void Titles(params string[] items)
        {
            Captions("SingularTitle", items);
            Captions("PluralTitle", items);
        }
    }
}
