/*
 * Builds a ServiceSchedulerDefaultsModel for one resource by running a query that returns the
 * given id together with dbo.F_DROPTIME applied to the current UTC time. An empty id returns a
 * model holding only that id, without touching the database. The query runs outside any ambient
 * transaction.
 */
using System;
using System.Linq;
using System.Transactions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ServiceScheduler;
using Dapper;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public class ServiceSchedulerDefaultsRepository : IServiceSchedulerDefaultsRepository
    {
        private const string GetQuery = @"
SET NOCOUNT ON;
SELECT @ResourceId ResourceId,
       dbo.F_DROPTIME(GETUTCDATE()) UTCOffsetDate;
SET NOCOUNT OFF;";

        private readonly IConnectionProvider _connectionProvider;

        public ServiceSchedulerDefaultsRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        public ServiceSchedulerDefaultsModel Get(Guid resourceId)
        {
            var emptyServiceSchedulerDefaultsModel = new ServiceSchedulerDefaultsModel
            {
                ResourceId = resourceId
            };

            // Guid.Empty skips the query. The returned model has no values set other than the
            // empty ResourceId.
            if (resourceId == Guid.Empty)
            {
                return emptyServiceSchedulerDefaultsModel;
            }

            // Suppressing the scope keeps this read out of any transaction the caller has open.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // The query yields exactly one row, so SingleOrDefault returns that row's
                    // model.
                    return
                        connection.Query<ServiceSchedulerDefaultsModel>(GetQuery, new {ResourceId = resourceId}).SingleOrDefault();
                }
            }
        }
    }
}
