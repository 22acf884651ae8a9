/*
 * Creates demand-view data sub-providers. One overload builds a DataSubProvider for entity columns
 * and gives it the injected connection provider; the other builds a
 * ConfigurableFieldDataSubProvider for configurable-field columns, which takes no connection
 * provider.
 */
using System;
using System.Collections.Generic;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataSubProviders
{
    public class DemandViewSubProviderFactory : IDemandViewSubProviderFactory
    {
        private readonly IConnectionProvider _connectionProvider;

        public DemandViewSubProviderFactory(IConnectionProvider connectionProvider)
        {
            // A null connection provider fails at construction, not later in Get.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        public IDemandViewDataSubProvider Get(IExecutionContext executionContext, IEnumerable<DemandViewColumnModel> columns, AlbezoEntity entity, DemandProvider provider, DemandType demandType)
        {
            //Validate parameters.
            executionContext.ArgumentIsNotNull("executionContext");
            columns.ArgumentIsNotNull("columns");
            // Of the two overloads, only this one passes the connection provider on.
            return new DataSubProvider(executionContext, columns, entity, provider, demandType, _connectionProvider);
        }

        public IDemandViewDataSubProvider Get(IExecutionContext executionContext, IEnumerable<DemandViewColumnModel> udfColumns, KeyValuePair<UDFEntity, Tuple<string, string>> udfEntity, IEnumerable<ResourceDemandModel> entities)
        {
            //Validate parameters.
            executionContext.ArgumentIsNotNull("executionContext");
            udfColumns.ArgumentIsNotNull("udfColumns");

            // udfEntity and entities are validated by the ConfigurableFieldDataSubProvider
            // constructor.
            return new ConfigurableFieldDataSubProvider(executionContext, udfColumns, udfEntity, entities);
        }
    }
}
