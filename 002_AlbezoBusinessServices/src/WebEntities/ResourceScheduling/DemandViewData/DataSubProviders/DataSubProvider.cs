/*
 * Keeps the context, columns, entity, provider, demand type and connection source for one demand
 * view, and serves that view's resource demand rows through GetAsync, which runs
 * GetSubProviderData on a pool thread. The shown helper turns packed name/id strings into identity
 * models.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Extensions;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataSubProviders
{
    public partial class DataSubProvider : IDemandViewDataSubProvider
    {
        private readonly IConnectionProvider _connectionProvider;
        private readonly DemandType _demandType;
        private readonly AlbezoEntity _entity;
        private readonly IExecutionContext _executionContext;
        /// <summary>
        /// The empty list is always replaced in the constructor, which throws on null columns.
        /// </summary>
        private readonly IEnumerable<DemandViewColumnModel> _columns = new List<DemandViewColumnModel>();
        private readonly DemandProvider _provider;

        public DataSubProvider(
            IExecutionContext executionContext,
            IEnumerable<DemandViewColumnModel> columns,
            AlbezoEntity entity,
            DemandProvider provider,
            DemandType demandType,
            IConnectionProvider connectionProvider)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            _columns = columns ?? throw new ArgumentNullException(nameof(columns));
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
            _entity = entity;
            _provider = provider;
            _demandType = demandType;
            _executionContext = executionContext;
        }

        public Task<IEnumerable<ResourceDemandModel>> GetAsync()
        {
            // The synchronous load runs on the thread pool, and any exception it throws comes back
            // through the returned task.
            return System.Threading.Tasks.Task.Run(() => GetSubProviderData());
        }

        /// <summary>
        /// Expects entries separated by "||", each written as name, then "|", then a Guid; two such
        /// entries give two models in input order.
        /// </summary>
        private IEnumerable<IdentityModel<Guid>> GetIdentityModelList(string columnValues)
        {
            IList<IdentityModel<Guid>> outcomeList = new List<IdentityModel<Guid>>();

            // Null or empty input gives an empty list instead of one blank entry that would fail
            // to parse.
            if (string.IsNullOrEmpty(columnValues))
            {
                return outcomeList;
            }

            var itemList = columnValues.Split(new[] { "||" }, StringSplitOptions.None);

            for (int i = 0, length = itemList.Length; i < length; i++)
            {
                // An entry without "|" throws IndexOutOfRangeException, a bad Guid throws
                // FormatException, and fields after the second are ignored.
                var item = itemList[i].Split('|');

                outcomeList.Add(new IdentityModel<Guid>
                {
                    Id = Guid.Parse(item[1]),
                    Name = item[0]
                });
            }

            return outcomeList;
        }
    }
}
