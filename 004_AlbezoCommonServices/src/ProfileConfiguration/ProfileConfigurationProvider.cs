/*
 * Builds the profile configuration for one container and narrows it to what the caller may see.
 * Get validates its inputs, has RawGet build the unfiltered model from a per-container
 * configuration class, then passes it through the metadata card filter and after that the feature
 * access filter. A filtered model whose Summary is null is rejected as unauthorized.
 */
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Shell;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.Shell;
using System;

namespace Albezo.CommonServices.ProfileConfiguration
{
    public class ProfileConfigurationProvider : IProfileConfigurationProvider
    {
        private IFeatureAccessProvider _featureAccessProvider;
        private IMetadataCardAccessProvider _metadataCardAccessProvider;
        public ProfileConfigurationProvider(IFeatureAccessProvider featureAccessProvider, IMetadataCardAccessProvider metadataCardAccessProvider)
        {
            // Both dependencies are checked once here, so Get can call them without null checks.
            _featureAccessProvider = featureAccessProvider ?? throw new ArgumentNullException("featureAccessProvider");
            _metadataCardAccessProvider = metadataCardAccessProvider ?? throw new ArgumentNullException("metadataCardAccessProvider");
        }

        /// <summary>
        /// Gets the configuration for a given metadata card, filtered by metadata card and feature access.
        /// </summary>
        public ProfileConfigurationModel Get(IExecutionContext executionContext, Container container)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException("executionContext");
            }

            // Rejects integers cast to Container that match no named member, such as
            // (Container)999, before RawGet runs.
            if (!Enum.IsDefined(container.GetType(), container))
            {
                throw new ArgumentOutOfRangeException("container", "container");
            }

            var settings = RawGet(container, executionContext);
            var settingsMetadataFiltered = _metadataCardAccessProvider.Filter(settings, container);
            // The feature filter receives the model the metadata card filter already narrowed, so
            // a setting must pass both filters to reach the caller.
            var settingsFiltered = _featureAccessProvider.Filter(executionContext, settingsMetadataFiltered);
            // A null Summary after both filters means the caller can see nothing of this card, so
            // the whole request fails rather than returning a partial model.
            if (settingsFiltered.Summary == null)
            {
                throw new NotAuthorizedException();
            }

            return settingsFiltered;
        }
        /// <summary>
        /// Builds a new configuration object on every call. Contract, Opportunity, Project and
        /// Request pass the execution context to it, and the other four cases do not.
        /// </summary>
        private static ProfileConfigurationModel RawGet(Container container, IExecutionContext executionContext)
        {
            switch (container)
            {
                case Container.Budget:
                    return new BudgetProfileConfiguration().Get();
                case Container.Contract:
                    return new ContractProfileConfiguration(executionContext).Get();
                case Container.Customer:
                    return new CustomerProfileConfiguration().Get();
                case Container.Opportunity:
                    return new OpportunityProfileConfiguration(executionContext).Get();
                case Container.Project:
                    return new ProjectProfileConfiguration(executionContext).Get();
                case Container.Request:
                    return new RequestProfileConfiguration(executionContext).Get();
                case Container.Resource:
                    return new ResourceProfileConfiguration().Get();
                case Container.ResourceRequest:
                    return new ResourceRequestProfileConfiguration().Get();
                // Only a defined Container value with no case above can reach this, because Get
                // has already rejected undefined values.
                default:
                    throw new ArgumentOutOfRangeException("container", container, null);
            }
        }
    }
}
