/*
 * Sets up the shared demand-view pipeline for opportunity rows: entity columns come from
 * Opportunity and RequestResourceInterview providers, and UDF columns are matched with the
 * Opportunity prefix.
 */
using System;
using System.Collections.Generic;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataSubProviders;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataProviders
{
    /// <summary>
    /// Provider for Opportunity DemandView data.
    /// </summary>
    public class OpportunityDataProvider : BaseDataProvider
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="OpportunityDataProvider" /> class.
        /// </summary>
        /// <param name="demandViewSubProviderFactory">The sub-provider factory.</param>
        public OpportunityDataProvider(IDemandViewSubProviderFactory demandViewSubProviderFactory) : base(DemandType.Opportunity)
        {
            demandViewSubProviderFactory.ArgumentIsNotNull(nameof(demandViewSubProviderFactory));

            this.SubProviderFactory = demandViewSubProviderFactory;
            // Column providers that name either entity go to entity sub-providers; providers on
            // the same column that name other entities are ignored here.
            this.EntityTypes = new[] { AlbezoEntity.Opportunity, AlbezoEntity.RequestResourceInterview };
            // With this mapping, UDF sub-providers receive rows whose ItemType is Opportunity and
            // whose ParentId attribute is a non-empty Guid.
            this.UDFEntities = new Dictionary<UDFEntity, Tuple<string, string>>
            {
                { UDFEntity.OpportunityResource, new Tuple<string, string>("Opportunity", "ParentId") }
            };
        }
    }
}
