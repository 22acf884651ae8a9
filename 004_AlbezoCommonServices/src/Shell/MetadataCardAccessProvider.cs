/*
 * Hides profile cards that entity metadata marks as hidden. The container is mapped to an entity
 * profile name, that entity's field metadata is loaded through the injected repository, and both
 * card groups are rebuilt without the cards whose MetadataField is flagged hidden. A metadata set
 * that is missing or incomplete is reported as a ConfigurationException.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using Albezo.CommonServices.MetaDataV2;
using Albezo.WebApi.Models.Shell;

namespace Albezo.CommonServices.Shell
{
    public class MetadataCardAccessProvider : IMetadataCardAccessProvider
    {
        private readonly IMetaDataRepository _metaDataRepository;

        public MetadataCardAccessProvider(IMetaDataRepository metaDataRepository)
        {
            _metaDataRepository = metaDataRepository ?? throw new ArgumentNullException(nameof(metaDataRepository));
        }

        public ProfileConfigurationModel Filter(ProfileConfigurationModel config, Container container)
        {
            // As in the feature filter, a profile that does not have exactly two card groups
            // yields null.
            if (config.Cards == null || config.Cards.Length != 2)
            {
                return null;
            }

            var entityProfile = EntityProfile(container);
            if (string.IsNullOrEmpty(entityProfile))
            {
                return config;
            }

            // Builds a map from field to hidden flag. ToDictionary throws if two metadata entries
            // share a Field.
            var metadata = MetaDataEntityList.GetMetaDataByEntity(entityProfile, null, null, _metaDataRepository)?.ToDictionary(x => x.Field, x => x.IsHidden());
            if (metadata == null)
            {
                throw new ConfigurationException($"Card level metadata is missing for {container}");
            }

            try
            {
                // ToArray runs the lookups inside the try block, so a card whose MetadataField has
                // no metadata entry raises KeyNotFoundException here. If group 1 fails, group 0
                // has already been replaced.
                config.Cards[0] = config.Cards[0].Where(x => !metadata[x.MetadataField]).ToArray();
                config.Cards[1] = config.Cards[1].Where(x => !metadata[x.MetadataField]).ToArray();
            }
            catch (KeyNotFoundException)
            {
                throw new ConfigurationException($"Card level metadata is incomplete for {container}");
            }

            return config;
        }

        private static string EntityProfile(Container container)
        {
            // Most containers use their enum name as the profile. Opportunity maps to
            // "EngagementProfile", and any unlisted container throws.
            switch (container)
            {
                case Container.Project:
                case Container.Claim:
                case Container.Task:
                case Container.Invoice:
                case Container.Person:
                case Container.Controls:
                case Container.Resource:
                    return container.ToString();

                case Container.Opportunity:
                    return "EngagementProfile";

                default:
                    throw new ArgumentOutOfRangeException(nameof(container), nameof(container));
            }
        }
    }
}
