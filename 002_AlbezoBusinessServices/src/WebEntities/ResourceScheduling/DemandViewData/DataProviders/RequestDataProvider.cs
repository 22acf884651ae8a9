/*
 * Sets up the shared demand-view pipeline for request rows: entity columns come from Request and
 * RequestResourceProposedResource providers, and UDF columns are matched with the Request prefix.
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
    /// Provider for Request DemandView data.
    /// </summary>
    public class RequestDataProvider : BaseDataProvider
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RequestDataProvider"/> class.
        /// </summary>
        /// <param name="demandViewSubProviderFactory">The sub-provider factory.</param>
        public RequestDataProvider(IDemandViewSubProviderFactory demandViewSubProviderFactory) : base(DemandType.ResourceRequestResources)
        {
            demandViewSubProviderFactory.ArgumentIsNotNull(nameof(demandViewSubProviderFactory));

            this.SubProviderFactory = demandViewSubProviderFactory;
            // Column providers that name either entity go to entity sub-providers; providers on
            // the same column that name other entities are ignored here.
            this.EntityTypes = new[] { AlbezoEntity.Request, AlbezoEntity.RequestResourceProposedResource };
            // With this mapping, UDF sub-providers receive rows whose ItemType equals
            // ResourceRequestResources, ignoring case, and whose ParentId attribute is a non-empty
            // Guid.
            this.UDFEntities = new Dictionary<UDFEntity, Tuple<string, string>>
            {
                { UDFEntity.ResourceRequest, new Tuple<string, string>("Request", "ParentId") }
            };
        }
    }
}
