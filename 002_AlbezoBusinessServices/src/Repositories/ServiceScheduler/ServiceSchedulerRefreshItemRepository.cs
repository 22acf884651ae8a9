/*
 * Reloads scheduler items and their time distributions for a set of distribution row ids in one
 * SQL batch. RefreshItems builds the batch in three steps: it declares a table variable, inserts
 * each id into it, and appends a script that returns two result sets. The first result set holds
 * distributions with UTC and local times, and the second holds the task assignments that own them.
 * The distributions are grouped by owning assignment, and each item is built from its group plus
 * name, flag, project and customer attributes. The two reads must follow the order of the SELECTs
 * in the script.
 */
extern alias CommonServices;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Transactions;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.ServiceScheduler;
using CommonServices::Albezo.CommonServices;
using CommonServices::Albezo.CommonServices.Extensions;
using CommonServices::Albezo.CommonServices.Framework;
using Dapper;
using Albezo.CommonServices;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    /// <summary>
    /// Reads scheduler items through a connection from the injected provider; it keeps no state
    /// between calls.
    /// </summary>
    public class ServiceSchedulerRefreshItemRepository : IServiceSchedulerRefreshItemRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        public ServiceSchedulerRefreshItemRepository(IConnectionProvider connectionProvider)
        {
            // A null provider fails here, at construction, rather than on the first query.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        public IEnumerable<ServiceSchedulerItemModel> RefreshItems(Guid resourceId, string timeZone, List<Guid> itemsId)
        {
            ObjectExtensions.ArgumentIsNotNull(resourceId, nameof(resourceId));
            ObjectExtensions.ArgumentIsNotNull(timeZone, nameof(timeZone));

            // An empty id list returns an empty result without opening a connection; a null list
            // throws from Any().
            if (!itemsId.Any())
            {
                return new List<ServiceSchedulerItemModel>();
            }

            // The declaration, the inserts and GetData are joined into one batch because the
            // @Items table variable exists only within the batch that declares it. Each id becomes
            // its own INSERT, so three ids yield three INSERT statements under the DECLARE.
            var parts = new[]
                {
                    string.Format(CreateTable, string.Join(Environment.NewLine,
                        string.Join(Environment.NewLine,
                            itemsId.Select(x => string.Format(InsertItems, $"('{x}')"))))),
                    GetData
                };

            // The connection is opened inside a scope requested with
            // TransactionScopeOption.Suppress, so the batch is not meant to join a transaction
            // held by the caller.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress,
                       TransactionScopeAsyncFlowOption.Suppress))
            using (var con = _connectionProvider.GetConnection())
            {
                var parameters = new
                {
                    TimeZone = timeZone
                };

                var query = string.Join(Environment.NewLine, parts);
                // The resource id and entity kind are handed to ParseQueryForTempDb together with
                // the joined script. TimeZone is the only SQL parameter; the ids are already
                // embedded as literals.
                var reader = con.QueryMultiple(query.ParseQueryForTempDb(resourceId, AlbezoEntity.Resource), parameters);
                try
                {
                    // The first result set holds distribution rows. Each row becomes a
                    // distribution model, and the rows are keyed by their task assignment id
                    // (EntityId).
                    var distributionLookup = reader.Read()
                        .Select(x =>
                        {
                            var distribution = new ServiceSchedulerDistributionModel
                            {
                                Id = x.Id,
                                StartTime = x.StartTime,
                                EndTime = x.EndTime,
                                UTCStartTime = x.UTCStartTime,
                                UTCEndTime = x.UTCEndTime
                            };
                            distribution.Attributes.Add("Effort", x.Effort);
                            distribution.Attributes.Add("Enforced", x.Enforced);
                            distribution.Attributes.Add("UserAction", x.UserAction);

                            // ScheduledBy is set only when the script found a creating resource;
                            // otherwise the attribute is absent rather than null.
                            if (x.ScheduledById != null)
                            {
                                distribution.Attributes.Add("ScheduledBy", new IdentityModel<Guid>()
                                {
                                    Id = x.ScheduledById,
                                    Name = x.ScheduledBy
                                });
                            }

                            return new
                            {
                                EntityId = (Guid) x.EntityId,
                                Distributions = distribution
                            };
                        })
                        .ToLookup(x => x.EntityId, x => x.Distributions);

                    // The second result set holds one row per task assignment that owns at least
                    // one requested distribution.
                    return reader.Read()
                        .Select(x =>
                        {
                            var cmd = new ServiceSchedulerItemModel(distributionLookup[(Guid) x.EntityId]);
                            // ReSharper disable PossibleInvalidOperationException (checked by the SQL script)
                            cmd.EntityId = x.EntityId;
                            cmd.ResourceId = x.ResourceId;
                            cmd.ParentId = x.ParentId;
                            // Enum.Parse throws if the SQL literal does not name a AlbezoEntity
                            // member; the script always sends 'TaskAssignment'.
                            cmd.EntityType = (AlbezoEntity) Enum.Parse(typeof(AlbezoEntity), x.EntityType);
                            // ReSharper restore PossibleInvalidOperationException
                            cmd.Attributes.Add("Name", x.Name);
                            cmd.Attributes.Add("Committed", x.Committed);
                            cmd.Attributes.Add("Flexible", x.Flexible);
                            cmd.Attributes.Add("NonWorkingDay", x.NonWorkingDay);
                            cmd.Attributes.Add("Editable", x.Editable);

                            // Project and Customer come from inner joins in the SQL, so these
                            // checks only guard against null ids in the joined rows.
                            if (x.ProjectId != null)
                            {
                                cmd.Attributes.Add("Project", new IdentityModel<Guid>()
                                {
                                    Id = x.ProjectId,
                                    Name = x.Project
                                });
                            }

                            if (x.CustomerId != null)
                            {
                                cmd.Attributes.Add("Customer", new IdentityModel<Guid>()
                                {
                                    Id = x.CustomerId,
                                    Name = x.Customer
                                });
                            }

                            return cmd;
                        }).ToList();
                }
                finally
                {
                    // The grid reader is disposed even when mapping throws. Both reads finish
                    // before this point, because ToLookup and ToList run eagerly.
                    reader?.Dispose();
                }
            }
        }

        /// <summary>
        /// The {0} placeholder receives the newline-joined INSERT statements built from
        /// InsertItems.
        /// </summary>
        private const string CreateTable = @"
DECLARE @Items TABLE(Id UNIQUEIDENTIFIER);
{0}";

        /// <summary>
        /// The {0} placeholder receives a single quoted row such as ('&lt;guid&gt;'), so each
        /// INSERT adds one id.
        /// </summary>
        private const string InsertItems = @"
INSERT INTO @Items(Id)
VALUES {0};
";

        private const string GetData = @"
DECLARE @NormalizedTimeZone NVARCHAR(3)= '000', @StartDate DATETIME, @EndDate DATETIME;
DECLARE @ResourceDSTBreakdown TABLE
(ResourceId UNIQUEIDENTIFIER,
 StartTime  DATETIME,
 EndTime    DATETIME,
 UTCOffset  NUMERIC(4, 2)
);
SELECT @StartDate = MIN(DemandDate),
       @EndDate = MAX(DemandDate)
FROM @Items i
     INNER JOIN [~ServiceSchedulerTaskAssignmentsDistribution] dd WITH (NOLOCK) ON i.Id = dd.Id;
WITH CTE(ResourceId)
     AS (SELECT DISTINCT ta.ResourceId
         FROM @Items i
              INNER JOIN [~ServiceSchedulerTaskAssignmentsDistribution] dd WITH (NOLOCK) ON i.Id = dd.Id
              INNER JOIN [~ServiceSchedulerTaskAssignments] ta WITH (NOLOCK) ON dd.TaskAssignmentId = ta.TaskAssignmentId)
     INSERT INTO @ResourceDSTBreakdown
            SELECT ct.ResourceId,
                   f.UTCStartTime,
                   f.UTCEndTime,
                   f.Offset
            FROM [~ServiceSchedulerResources] r WITH (NOLOCK)
                 INNER JOIN CTE ct ON r.ResourceId = ct.ResourceId
                 CROSS APPLY dbo.FT_UtcToLocalOffsets
            (CASE
                 WHEN @TimeZone = @NormalizedTimeZone
                 THEN r.TimeZone
                 ELSE @TimeZone
             END, DATEADD(dd, -1, @StartDate), DATEADD(dd, 1, @EndDate)
            ) f
            WHERE r.TimeZone != '';
SELECT dd.Id,
       dd.TaskAssignmentId EntityId,
       dd.StartTime UTCStartTime,
       dd.EndTime UTCEndTime,
       DATEADD(mi, r.UTCOffset * 60, dd.StartTime) StartTime,
       DATEADD(mi, r.UTCOffset * 60 + DATEDIFF ( mi , dd.StartTime , dd.EndTime ) , dd.StartTime) EndTime,
       dd.Effort,
       dd.Enforced,
       '' AS UserAction,
       res.ResourceId ScheduledById,
       res.FullName ScheduledBy
FROM @ResourceDSTBreakdown r
     INNER JOIN [~ServiceSchedulerTaskAssignments] t WITH (NOLOCK) ON r.ResourceId = t.ResourceId
     INNER JOIN [~ServiceSchedulerTaskAssignmentsDistribution] dd WITH (NOLOCK) ON t.TaskAssignmentId = dd.TaskAssignmentId
                                                                                  AND dd.StartTime >= r.StartTime
                                                                                  AND dd.StartTime < r.EndTime
     INNER JOIN @Items i ON i.Id = dd.Id
     CROSS APPLY
(
    SELECT MAX(ID) MAXID
    FROM DemandItems di WITH (NOLOCK)
    WHERE di.EntityId = t.TaskAssignmentId
) tt
     LEFT JOIN DailyTimeDistribution dtd WITH (NOLOCK) ON tt.MAXID = dtd.ID
                                                           AND dd.StartTime = dtd.UTCStartTime
     LEFT JOIN Resources res WITH (NOLOCK) ON res.ResourceId = dtd.CreatedBy ORDER BY StartTime;
SELECT TaskAssignmentId EntityId,
       ResourceId,
       t.TaskId ParentId,
       TaskName Name,
       'TaskAssignment' EntityType,
       Committed,
       CAST(0 AS BIT) AS Flexible,
       CAST(0 AS BIT) AS NonWorkingDay,
       Editable,
       p.ProjectId,
       p.Name Project,
       c.CustomerId,
       c.Name Customer
FROM [~ServiceSchedulerTaskAssignments] t WITH (NOLOCK)
     INNER JOIN Tasks ts WITH (NOLOCK) ON ts.TaskId = t.TaskId
     INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = ts.ProjectId
     INNER JOIN Customer c WITH (NOLOCK) ON c.CustomerId = p.CustomerId
WHERE EXISTS
(
    SELECT TOP 1 1
    FROM [~ServiceSchedulerTaskAssignmentsDistribution] dd WITH (NOLOCK)
         INNER JOIN @Items i ON i.Id = dd.Id
    WHERE dd.TaskAssignmentId = t.TaskAssignmentId
);

DELETE [~ServiceSchedulerTaskAssignmentsDistributionChange];
";
    }
}
