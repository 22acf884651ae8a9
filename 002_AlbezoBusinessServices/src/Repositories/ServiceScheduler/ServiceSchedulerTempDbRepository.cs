/*
 * Writes client-side scheduler changes into a change table by building and running one SQL batch.
 * PreserveClientChanges turns each item's distributions into rows and formats each row as literal
 * values in its own INSERT into a table variable. It then appends a step that clears the change
 * table and refills it from that variable. The batch is passed through ParseQueryForTempDb with
 * the resource id, and it runs on a connection opened outside any ambient transaction.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.Transactions;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ServiceScheduler;
using Dapper;
using MoreLinq;
using AlbezoEntity = Albezo.CommonServices.AlbezoEntity;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    public class ServiceSchedulerTempDbRepository : IServiceSchedulerTempDbRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        public ServiceSchedulerTempDbRepository(IConnectionProvider connectionProvider)
        {
            // The constructor fails fast on a null provider, since every database call goes
            // through it.
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            this._connectionProvider = connectionProvider;
        }

        private const string CreateTable = @"DECLARE @Items TABLE
(Id               UNIQUEIDENTIFIER,
 ResourceId       UNIQUEIDENTIFIER,
 TaskId           UNIQUEIDENTIFIER,
 TaskAssignmentId UNIQUEIDENTIFIER,
 StartTime        DATETIME,
 EndTime          DATETIME,
 TimeZone         NVARCHAR(4),
 Enforced         BIT,
 UserAction       VARCHAR(1)
);

{0}";

        /// <summary>
        /// Each distribution gets its own INSERT, because the join inside PreserveClientChanges
        /// always wraps a one-element array.
        /// </summary>
        private const string InsertItems = @"INSERT INTO @Items
(
 Id,
 ResourceId,
 TaskId,
 TaskAssignmentId,
 StartTime,
 EndTime,
 TimeZone,
 Enforced,
 UserAction   
)
VALUES {0}
";

        /// <summary>
        /// The unfiltered DELETE drops every earlier row before the insert. Effort is the minutes
        /// between start and end divided by 60 as a decimal, so a 90-minute span gives 1.5.
        /// </summary>
        private const string UpdateTempDB =
@"
DELETE [~ServiceSchedulerTaskAssignmentsDistributionChange];
INSERT INTO [~ServiceSchedulerTaskAssignmentsDistributionChange]
(Id,
 TaskId,
 ResourceId,
 TaskAssignmentId,
 DemandDate,
 StartTime,
 EndTime,
 Effort,
 TimeZone,
 Enforced,
 UserAction
)
       SELECT i.Id,
              i.TaskId,
              i.ResourceId,
              i.TaskAssignmentId,
              dbo.F_DROPTIME(i.StartTime),
              i.StartTime,
              i.EndTime,
              CAST(DATEDIFF(mi, i.StartTime, i.EndTime) AS DECIMAL) / 60,
              i.TimeZone,
              i.Enforced,
              i.UserAction
       FROM @Items i;
        ";

        public void PreserveClientChanges(Guid resourceId, IEnumerable<ServiceSchedulerItemModel> entities)
        {
            // Empty input returns before any SQL runs, so the change table keeps its existing
            // rows.
            if (!entities.Any())
                return;

            // Timestamps use the invariant "s" format (yyyy-MM-ddTHH:mm:ss), so the output does
            // not depend on the current culture.
            var ci = CultureInfo.InvariantCulture;

            // Attributes must hold a bool under "Enforced" and a value under "UserAction". A
            // missing key or a non-bool value throws. ParentId fills TaskId and EntityId fills
            // TaskAssignmentId. Guids and the 0/1 flag go in unescaped, and text values go through
            // EscapeSqlLiteral.
            var query = string.Join(Environment.NewLine, new[]
            {
                string.Format(CreateTable,
                string.Join(Environment.NewLine,
                string.Join(Environment.NewLine, entities.ToList()
                    .SelectMany(m => m.Distributions.Select(d => new
                    {
                        m.ParentId,
                        m.EntityId,
                        m.ResourceId,
                        m.EntityType,
                        d.Id,
                        d.UTCStartTime,
                        d.UTCEndTime,
                        d.TimeZone,
                        Enforced = (bool)((IDictionary<string, object>)d.Attributes)["Enforced"] ? 1 : 0,
                        UserAction = ((IDictionary<string, object>)d.Attributes)["UserAction"]
                    }))
                    .Select(i => string.Format(InsertItems,
                        string.Join(",", new[]
                        {
                            string.Format(@"(
                                            '{0}',
                                            '{1}',
                                            '{2}',
                                            '{3}',
                                            '{4}',
                                            '{5}',
                                            '{6}',
                                             {7},
                                            '{8}'  
                                              )",
                                i.Id, i.ResourceId, i.ParentId, i.EntityId, i.UTCStartTime.ToString("s", ci),
                                i.UTCEndTime.ToString("s", ci), EscapeSqlLiteral(i.TimeZone), i.Enforced, EscapeSqlLiteral(i.UserAction))
                        })))))),
                UpdateTempDB
            });

            // Suppress lets the write commit on its own, independent of any caller transaction.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = this._connectionProvider.GetConnection())
            {
                connection.Execute(query.ParseQueryForTempDb(resourceId, AlbezoEntity.Task, true));
            }
        }

        /// <summary>
        /// Doubling single quotes keeps text inside its literal, so O'Brien becomes O''Brien.
        /// </summary>
        private static string EscapeSqlLiteral(object value)
        {
            return Convert.ToString(value, CultureInfo.InvariantCulture).Replace("'", "''");
        }
    }
}
