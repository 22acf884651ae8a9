/*
 * Sets up the shared demand-view pipeline for resource rows: entity columns come from Resource
 * providers, and UDF columns are matched with the Resource prefix.
 */
using System;
using System.Collections.Generic;
using Albezo.BusinessServices;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataSubProviders;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataProviders
{
    /// <summary>
    /// Provider for Resource DemandView data.
    /// </summary>
    public class ResoureDataProvider : BaseDataProvider
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ResoureDataProvider" /> class.
        /// </summary>
        /// <param name="demandViewSubProviderFactory">The sub-provider factory.</param>
        public ResoureDataProvider(IDemandViewSubProviderFactory demandViewSubProviderFactory) : base(DemandType.ResourceDemand)
        {
            demandViewSubProviderFactory.ArgumentIsNotNull(nameof(demandViewSubProviderFactory));

            this.SubProviderFactory = demandViewSubProviderFactory;
            // Only column providers that name the Resource entity become entity sub-providers.
            this.EntityTypes = new[] { AlbezoEntity.Resource };
            // With this key, only UDF columns whose alias starts with ResourceText or ResourceCode
            // and that have no UDFItems are kept. Because the demand type is ResourceDemand, any
            // row with non-null ItemType and ResourceId attributes is passed on.
            this.UDFEntities = new Dictionary<UDFEntity, Tuple<string, string>>
            {
                { UDFEntity.Resource, new Tuple<string, string>("Resource", "ResourceId") },
            };
        }
    }
}
