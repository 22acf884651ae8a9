using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Transactions;
using Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerCriteria.QueryProvider;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerCriteria
{
    /// <inheritdoc />
    public class ServiceSchedulerCriteriaExecuter : IServiceSchedulerCriteriaExecuter
    {
        private readonly IConnectionProvider _connectionProvider;
        private readonly IEnumerable<IServiceSchedulerQuery> _serviceSchedulerQueries;
        /// <summary>
        /// Statements for the current call; cleared before each ExecuteCriteria builds its batch.
        /// </summary>
        private readonly List<string> _queries = new List<string>();
        private Guid _resourceId;
        private string _language;
        private bool _itd;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="connectionProvider">Provider.</param>
        /// <param name="serviceSchedulerQueries">Queries.</param>
        public ServiceSchedulerCriteriaExecuter(IConnectionProvider connectionProvider, IEnumerable<IServiceSchedulerQuery> serviceSchedulerQueries)
        {
            _connectionProvider = connectionProvider ??
                                       throw new ArgumentNullException(nameof(connectionProvider));

            _serviceSchedulerQueries = serviceSchedulerQueries ?? 
                                       throw new ArgumentNullException(nameof(serviceSchedulerQueries));
        }

        /// <inheritdoc />
        public void ExecuteCriteria(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull();

            // Kept in fields because PopulateEnvironment reads them after query generation; the
            // values from the most recent call win.
            _resourceId = executionContext.ResourceId;
            _language = executionContext.Language;
            _itd = executionContext.IsItd;

            GenerateQueries();
            PopulateEnvironment();
        }

        private void GenerateInitialQueries()
        {
            /* 
             ~ServiceSchedulerSettings:
             Details: Global settings table.
                      Fetches logged in userId

             ~ServiceSchedulerResources:
             Details: We show data related to the logged in user and the resources who are from the user's managed workgroup hierarchy

             ~ServiceSchedulerTaskAssignments:
             Details: Task assignments of the resources who are from the user's managed workgroup hierarchy

             ~ServiceSchedulerTaskAssignmentsDistribution:
             Details: Uses the same logic as of dailytimedistribution, this time using the new tables, to make temp calculations easier

             ~ServiceSchedulerCalendar:
             Details: Resource availability

             ~ServiceSchedulerCalendarDistribution:
             Details: Resource working days
            */
            _queries.Add(@"
                    TRUNCATE TABLE [~ServiceSchedulerResources];
                    TRUNCATE TABLE [~ServiceSchedulerTaskAssignments];
                    TRUNCATE TABLE [~ServiceSchedulerTaskAssignmentsDistribution];
                    TRUNCATE TABLE [~ServiceSchedulerCalendar];
                    TRUNCATE TABLE [~ServiceSchedulerCalendarDistribution];

                    DECLARE @UserId UNIQUEIDENTIFIER,
                            @UTCOffsetDate DATETIME,
                            @DemandStartDate DATETIME, 
                            @DemandEndDate DATETIME;

                    SELECT  @UserId = ResourceId,
                            @UTCOffsetDate = [UTCOffsetDate]
                    FROM [~ServiceSchedulerSettings] WITH (NOLOCK);

                    SELECT  @DemandStartDate = DATEADD(YEAR, -DemandPastYears, @UTCOffsetDate), 
                            @DemandEndDate = DATEADD(SECOND, 24*3600-1, DATEADD(YEAR, DemandFutureYears, @UTCOffsetDate))
                    FROM ServerSettings WITH (NOLOCK);
            ");
        }

        private void GenerateQueries()
        {
            // The initial block must come first: it truncates the temp tables and declares @UserId
            // and the demand dates that every later statement in the same batch uses.
            _queries.Clear();
            GenerateInitialQueries();
            GetServiceSchedulerQueries();
        }

        /// <summary>
        /// Picks providers by type name rather than by a declared order, so renaming ResourcesQuery
        /// changes the order silently.
        /// </summary>
        private void GetServiceSchedulerQueries()
        {
            // Resources query should be always executed first entry into the temp tb
            _queries.Add(_serviceSchedulerQueries.FirstOrDefault(x=> x.GetType().Name.StartsWith("resources", StringComparison.OrdinalIgnoreCase))?.GetInsertQuery());
            // Any provider whose type name begins with "resources" is left out here; if more than
            // one matches, only the first is run. If none matches, a null entry is added, which
            // string.Join treats as empty.
            _queries.AddRange(_serviceSchedulerQueries.Where(x => !x.GetType().Name.StartsWith("resources", StringComparison.OrdinalIgnoreCase)).Select(y => y.GetInsertQuery()));
        }

        private void PopulateEnvironment()
        {
            // The connection is opened with any ambient transaction suppressed, so the batch runs
            // outside the caller's transaction and its truncates and inserts are not rolled back
            // with it.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (IDbConnection connection = this._connectionProvider.GetConnection())
                {
                    // All statements are joined with no separator and sent as one batch, so each
                    // fragment must end its own statements; SQL variables declared in one fragment
                    // are visible in the next only because they share this batch.
                    connection.Execute(string.Join(string.Empty,_queries).ParseQueryForTempDb(_resourceId, AlbezoEntity.ServiceSchedulerSettings, true),
                        new

                        {
                            Language = this._language,
                            ITD = this._itd
                        });
                }
            }
        }
    }
}
