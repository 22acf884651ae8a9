/*
 * Creates a resource's temporary worksheet tables and seeds them with settings and access data.
 * PrepareEnvironment asks TempDbUtility to create nine tables while any ambient transaction is
 * suppressed. It then loads the resource's demand defaults and runs one query that fills
 * ~RSWSettings and ~AccessibleWorkgroups. IsEnvironmentReady hands the readiness check to
 * TempDbUtility, so callers can test it before preparing.
 */
using System;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandDefaults;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.TempDb;
using Albezo.WebApi.Models.ResourceScheduling;
using Dapper;
using static Albezo.CommonServices.Extensions.TempDbUtility;
using static Albezo.CommonServices.Extensions.TempDbUtility.TempDbObject;
using System.Transactions;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    /// <summary>
    /// DemandEnvironmentPreparer
    /// </summary>
    public class DemandEnvironmentPreparer : IDemandEnvironmentPreparer, IPrepareEnvironment
    {
        /// <summary>
        /// The parameters ResourceId, PlanInDaysSetting, OffsetDate and FirstDayOfWeek are bound
        /// from the demand defaults object. Only workgroups marked Accessible = 1 for this resource
        /// are copied.
        /// </summary>
        private readonly string PostEnvironmentCreationQuery = @"
INSERT INTO [dbo].[~RSWSettings](ResourceId, PNDUnit, OffsetDate, FirstDayOfWeek)
VALUES(@ResourceId, @PlanInDaysSetting, @OffsetDate, @FirstDayOfWeek);

INSERT INTO [dbo].[~AccessibleWorkgroups]
       SELECT ac.WorkgroupId
       FROM [dbo].[AccessCheck_Workgroup] ac WITH (NOLOCK)
       WHERE ac.ResourceId = @ResourceId AND ac.Accessible = 1;";

        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// Supplies the per-resource defaults that seed the settings table after the tables are
        /// created.
        /// </summary>
        private readonly IDemandDefaultsEntity _demandDefaultsEntity;


        /// <summary>
        /// Initializes a new instance of the <see cref="DemandEnvironmentPreparer" /> class.
        /// </summary>
        /// <param name="demandDefaultsEntity">The entity.</param>
        /// <param name="connectionProvider">Connection provider</param>
        public DemandEnvironmentPreparer(IDemandDefaultsEntity demandDefaultsEntity, IConnectionProvider connectionProvider)
        {
            demandDefaultsEntity.ArgumentIsNotNull(nameof(demandDefaultsEntity));
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));

            _demandDefaultsEntity = demandDefaultsEntity;
            _connectionProvider = connectionProvider;
        }

        /// <summary>
        /// Determines whether the resource entity temp db environment is ready.
        /// </summary>
        /// <param name="resourceId">The resource identifier.</param>
        /// <param name="entityId">The entity identifier.</param>
        /// <returns>true if the resource entity temp db environment is ready; otherwise, false</returns>
        public bool IsEnvironmentReady(Guid resourceId, Guid entityId)
        {
            return TempDbUtility.IsEnvironmentReady(resourceId, entityId);
        }

        /// <summary>
        /// Prepares the resource entity temp db environment.
        /// </summary>
        /// <param name="resourceId">The ResourceId.</param>
        /// <param name="entityId">The entity identifier.</param>
        public void PrepareEnvironment(Guid resourceId, Guid entityId)
        {
            // The list includes ~RSWSettings and ~AccessibleWorkgroups, which the post-creation
            // query inserts into. If either entry is removed, that insert has no table to write
            // to.
            var tempDbObjects = new TempDbObject[]
            {
                Make("~ResourceDemandItems", TempDbObjectType.TBL),
                Make("~DemandResources", TempDbObjectType.TBL),
                Make("~ResourceDemandDailyDistribution", TempDbObjectType.TBL),
                Make("~RSWSettings", TempDbObjectType.TBL),
                Make("~RSWDependency", TempDbObjectType.TBL),
                Make("~RSWDependencyTasks", TempDbObjectType.TBL),
                Make("~RSWDependencyAssignments", TempDbObjectType.TBL),
                Make("~AccessibleWorkgroups", TempDbObjectType.TBL),
                Make("~RSWDependencyProjectTeams", TempDbObjectType.TBL),
            };
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                // Table creation runs inside the suppressing scope, so it is not tied to a
                // caller's transaction.
                TempDbUtility.PrepareEnvironment(tempDbObjects, resourceId, entityId, false);
            }
            // This call comes after the creation scope has been disposed. The tables must already
            // exist before the seeding inserts run.
            ExecutePostEnvironmentCreationQuery(resourceId);
        }

        private void ExecutePostEnvironmentCreationQuery(Guid resourceId)
        {
            // The defaults are fetched before any connection is opened. The same object supplies
            // every parameter of the seeding query.
            var demandDefaults = _demandDefaultsEntity.Get(resourceId);
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // The query text is passed through TempDbUtility.ParseQueryForTempDb with the
                    // resource and the RSW entity before it runs. The seeding insert therefore
                    // runs against the tables that PrepareEnvironment just created.
                    connection.Execute(
                        TempDbUtility.ParseQueryForTempDb(PostEnvironmentCreationQuery, resourceId,
                            AlbezoEntity.RSW, true),
                        demandDefaults);
                }
            }
        }
    }
}
