/*
 * Creates a set of per-resource scheduler work tables through TempDbUtility, then seeds the
 * settings table with one row of defaults. PrepareEnvironment creates the tables first and then
 * calls ExecutePostEnvironmentCreationQuery. That method gets the defaults from the injected
 * entity and inserts them. The order matters, because the insert targets
 * ~ServiceSchedulerSettings, one of the created tables. Both database steps run under suppressed
 * transaction scopes, so they commit apart from any caller transaction.
 */
using System;
using System.Transactions;
using Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerDefaults;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.TempDb;
using Dapper;
using static Albezo.CommonServices.Extensions.TempDbUtility;
using static Albezo.CommonServices.Extensions.TempDbUtility.TempDbObject;
using static Albezo.CommonServices.Extensions.TempDbUtility.TempDbObject.TempDbObjectType;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public class ServiceSchedulerEnvironmentPreparer : IServiceSchedulerEnvironmentPreparer, IPrepareEnvironment
    {
        private readonly IConnectionProvider _connectionProvider;
        private readonly IServiceSchedulerDefaultsEntity _serviceSchedulerDefaultsEntity;
        private readonly string PostEnvironmentCreationQuery = @"
 INSERT INTO [dbo].[~ServiceSchedulerSettings](ResourceId,UTCOffsetDate)
 VALUES(@ResourceId, @UTCOffsetDate);";

        public ServiceSchedulerEnvironmentPreparer(IServiceSchedulerDefaultsEntity serviceSchedulerDefaultsEntity,IConnectionProvider connectionProvider)
        {
            _serviceSchedulerDefaultsEntity = serviceSchedulerDefaultsEntity?? throw new ArgumentNullException(nameof(serviceSchedulerDefaultsEntity));
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }
        /// <summary>
        /// This is a pure pass-through, so nothing held by this preparer affects the answer.
        /// </summary>
        public bool IsEnvironmentReady(Guid resourceId, Guid entityId)
        {
            return TempDbUtility.IsEnvironmentReady(resourceId, entityId);
        }

        public void PrepareEnvironment(Guid resourceId, Guid entityId)
        {
            // Each entry pairs a table name with the TBL object type. ~ServiceSchedulerSettings
            // has to stay in this list, because the post-creation insert writes into it.
            var list = new[]
            {
                Make("~ServiceSchedulerSettings", TBL),
                Make("~ServiceSchedulerCalendar", TBL),
                Make("~ServiceSchedulerCalendarDistribution", TBL),
                Make("~ServiceSchedulerTaskAssignments", TBL),
                Make("~ServiceSchedulerTaskAssignmentsDistribution", TBL),
                Make("~ServiceSchedulerTaskAssignmentsDistributionChange", TBL),
                Make("~ServiceSchedulerResources", TBL)
            };

            // The table creation is kept out of any transaction the caller has open.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                TempDbUtility.PrepareEnvironment(list, resourceId, entityId, false);
            }
            // This runs only after the creation scope is disposed, so the settings table already
            // exists when the row is inserted.
            ExecutePostEnvironmentCreationQuery(resourceId);
        }
        private void ExecutePostEnvironmentCreationQuery(Guid resourceId)
        {

            var serviceSchedulerDefaultsModel = _serviceSchedulerDefaultsEntity.Get(resourceId);
            // When no defaults model comes back, the insert is skipped and the settings table is
            // left without a row.
            if (serviceSchedulerDefaultsModel == null)
            {
                return;
            }

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // The query text is rewritten for this resource with AlbezoEntity.Task and
                    // true. The defaults model object itself supplies both insert parameters.
                    connection.Execute(TempDbUtility.ParseQueryForTempDb(PostEnvironmentCreationQuery,resourceId,AlbezoEntity.Task,true),serviceSchedulerDefaultsModel);
                }
            }
        }
    }
}
