/*
 * Writes client changes to resource demand back to SQL Server by building one large T-SQL batch
 * per call and running it with Dapper. PreserveClientChanges turns each ResourceDemandModel into
 * VALUES rows for table variables. It then appends a fixed script that moves those rows into the
 * demand, dependency-task, dependency-assignment and daily-distribution tables, followed by
 * per-item flag updates from GetUpdatedModelsSql. RefreshTempDbData instead runs pre-refresh,
 * per-demand and post-refresh scripts from the injected query-providers factory. Both methods pass
 * the joined text through ParseQueryForTempDb and execute it inside a transaction scope from the
 * connection provider.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using Dapper;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    /// <summary>
    /// Keeps no per-call state beyond the two injected providers and the Fields list, so each
    /// public method builds and runs its own self-contained script.
    /// </summary>
    public class ResourceDemandRepository : IResourceDemandRepository
    {
        private const string CreateTableQuery = @"DECLARE @NullId UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000', @OffsetDate DATE;
DECLARE @Items TABLE
(ID               INT,
 EntityId         UNIQUEIDENTIFIER,
 ResourceId       UNIQUEIDENTIFIER,
 OriginalEntityId UNIQUEIDENTIFIER,
 ItemType         VARCHAR(5),
 PlannedStart     DATE,
 PlannedFinish    DATE,
 PlannedEffort    NUMERIC(12, 5),
 EstimatedEffort  NUMERIC(12, 5),
 LoadingMethodId  TINYINT,
 Duration         SMALLINT,
 IsNew            BIT,
 Visible          BIT
);
DECLARE @DailyDistribution TABLE
(EntityId   UNIQUEIDENTIFIER,
 OffsetDate INT,
 Effort     NUMERIC(12, 5)
);
SELECT @OffsetDate = OffsetDate
FROM [~RSWSettings] WITH (NOLOCK);

{0}";
        /// <summary>
        /// The column order here must match the value tuple built for visible items in
        /// PreserveClientChanges: planned hours come before the loading method, and estimated hours
        /// come after it.
        /// </summary>
        private const string InsertVisibleItemsQuery = @"INSERT INTO @Items
(ID,
 EntityId,
 ResourceId,
 OriginalEntityId,
 ItemType,
 PlannedStart,
 PlannedFinish,
 PlannedEffort,
 LoadingMethodId,
 EstimatedEffort,
 Duration,
 IsNew,
 Visible
)
VALUES {0}
";
        /// <summary>
        /// Hidden rows supply fewer columns, so ID, OriginalEntityId, LoadingMethodId and
        /// EstimatedEffort stay NULL for them. The generated tuple sets both IsNew and Visible to
        /// 0x0.
        /// </summary>
        private const string InsertHiddenItemsQuery = @"INSERT INTO @Items
(
 EntityId,
 ResourceId,
 ItemType,
 PlannedStart,
 PlannedFinish,
 PlannedEffort,
 Duration,
 IsNew,
 Visible
)
VALUES {0}
";
        private const string InsertEffortDistributionsQuery = @"INSERT INTO @DailyDistribution
(
EntityId, 
OffsetDate,
Effort
)
VALUES {0}
";
        /// <summary>
        /// Hidden 'TSK' rows update ~RSWDependencyTasks and hidden 'PRJ' rows update
        /// ~RSWDependencyAssignments, setting Changed. Visible rows update ~ResourceDemandItems,
        /// and an empty UserAction becomes 'U'. New visible rows that have a resource and no
        /// existing row are inserted with 'I'; their entity fields are copied from the
        /// OriginalEntityId row. ConversionToDay is taken from payroll if nonzero, else from the
        /// workgroup if nonzero, else from ServerSettings, where 0 becomes 8. Finally the
        /// distributions of all staged items are deleted, and only visible ones are reinserted.
        /// </summary>
        private const string FinalUpdateQuery = @"UPDATE [~RSWDependencyTasks]
  SET
      PlannedStart = i.PlannedStart,
      PlannedFinish = i.PlannedFinish,
      Duration = i.Duration,
      Changed = 0x1
FROM [~RSWDependencyTasks] dt WITH (NOLOCK)
     INNER JOIN @Items i ON i.EntityId = dt.TaskId
                            AND i.ItemType = 'TSK'
                            AND i.Visible = 0x0;


----assignments -- 
UPDATE [~RSWDependencyAssignments]
  SET
      PlannedStart = i.PlannedStart,
      PlannedFinish = i.PlannedFinish,
      PlannedEffort = i.PlannedEffort,
      Duration = i.Duration,
      Changed = 0x1
FROM [~RSWDependencyAssignments] da WITH (NOLOCK)
     INNER JOIN @Items i ON i.EntityId = da.AssignmentId
                            AND i.ItemType = 'PRJ'
                            AND i.Visible = 0x0;
UPDATE [~ResourceDemandItems]
  SET
      [UserAction] = CASE
                         WHEN rd.UserAction = ''
                         THEN 'U'
                         ELSE rd.UserAction
                     END,
      Item_PlannedStart = i.PlannedStart,
      Item_PlannedFinish = i.PlannedFinish,
      Item_PlannedHours = i.PlannedEffort,
      Item_EstimatedHours = i.EstimatedEffort,
      Item_LoadingMethod = CASE rd.EntityType
                               WHEN 'PRJ'
                               THEN CAST(i.LoadingMethodId AS  CHAR(1)) + ' - ' + wl.Description
                               ELSE ''
                           END,
      Item_LoadingMethodId = CASE rd.EntityType
                                 WHEN 'PRJ'
                                 THEN i.LoadingMethodId
                                 ELSE NULL
                             END,
      Duration = i.Duration,
      OriginalItem_Name_Id = i.OriginalEntityId
FROM [~ResourceDemandItems] rd WITH (NOLOCK)
     INNER JOIN @Items i ON i.EntityId = rd.Item_Name_Id
                            AND i.Visible = 0x1
     LEFT JOIN WorksheetloadingMethod wl WITH (NOLOCK) ON rd.EntityType = 'PRJ'
                                                          AND i.LoadingMethodId = wl.Code;

INSERT INTO [~ResourceDemandItems]
(GroupID,
 UserAction,
 Resource_Name,
 Resource_Name_Id,
 Resource_Workgroup,
 Resource_Workgroup_Id,
 Resource_PrimaryFunction,
 Resource_PrimaryFunction_Id,
 Resource_Location,
 Resource_Location_Id,
 [Entity_Name],
 Entity_Name_Id,
 Entity_EntityType,
 EntityType,
 TaskId,
 Item_Name,
 Item_Name_Id,
 OriginalItem_Name_Id,
 Item_PlannedStart,
 Item_PlannedFinish,
 Item_PlannedHours,
 Item_EstimatedHours,
 Item_LoadingMethod,
 Item_LoadingMethodId,
 Item_ResourceRequestNumber,
 Item_ResourceRequestNumber_Id,
 Item_ResourceRequestStatus,
 Item_RequestedResource,
 Item_RequestedResource_Id,
 Entity_IsRequestedResource,
 Item_Comments,
 Entity_Billable,
 Task_Billable,
 Item_Committed,
 Item_Function,
 Item_Function_Id,
 ConversionToDay,
 EditAccess,
 DeleteAccess,
 AllowSoftBooking,
 CurrentFPDate,
 Duration
)
       SELECT 0 GroupID,
              'I',
              r.Name,
              r.ResourceId,
              w.Name,
              w.WorkgroupId,
              ISNULL(f.Name, ''),
              ISNULL(f.FunctionId, @NullId),
              ISNULL(rl.Description, ''),
              ISNULL(rl.ResourceLocationId, @NullId),
              ri.[Entity_Name],
              ri.Entity_Name_Id,
              ri.Entity_EntityType,
              ri.EntityType,
              ri.TaskId,
              ri.Item_Name,
              i.EntityId,
              i.OriginalEntityId,
              i.PlannedStart,
              i.PlannedFinish,
              i.PlannedEffort,
              i.EstimatedEffort,
              CASE ri.EntityType
                  WHEN 'PRJ'
                  THEN CAST(i.LoadingMethodId AS  CHAR(1)) + ' - ' + wl.Description
                  ELSE ''
              END,
              CASE ri.EntityType
                  WHEN 'PRJ'
                  THEN i.LoadingMethodId
                  ELSE NULL
              END,
              '' Item_ResourceRequestNumber,
              @NullId Item_ResourceRequestNumber_Id,
              '' Item_ResourceRequestStatus,
              '' Item_RequestedResource,
              @NUllId Item_RequestedResource_Id,
              0x0 Entity_IsRequestedResource,
              '' Item_Comments,
              ri.Entity_Billable,
              ri.Task_Billable,
              ri.Item_Committed,
              ri.Item_Function,
              ri.Item_Function_Id,
              CASE
                  WHEN ISNULL(rp.ConversionToDay, 0) = 0
                  THEN CASE
                           WHEN ISNULL(w.ConversionToDay, 0) = 0
                           THEN ss.ConversionToDay
                           ELSE w.ConversionToDay
                       END
                  ELSE rp.ConversionToDay
              END ConversionToDay,
              ri.EditAccess,
              ri.DeleteAccess,
              ri.AllowSoftBooking,
              ri.CurrentFPDate,
              i.Duration
       FROM @Items i
            INNER JOIN [~ResourceDemandItems] ri ON ri.Item_Name_Id = i.OriginalEntityId
            INNER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = i.ResourceId
            INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.ResourceId = r.ResourceId
                                                           AND wm.Historical = 0x0
            INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId = wm.WorkgroupId
            LEFT JOIN ResourceAddress ra WITH (NOLOCK) ON ra.ResourceId = r.ResourceId
            LEFT JOIN ResourceLocation  rl WITH (NOLOCK) ON  ra.ResourceLocationId= rl.ResourceLocationId AND  rl.Deleted =0x0
            LEFT JOIN ResourcePayroll rp WITH (NOLOCK) ON rp.ResourceId = r.ResourceId
            LEFT JOIN FunctionDescription f WITH (NOLOCK) ON f.FunctionId = r.PrimaryFunctionId
            LEFT JOIN WorksheetloadingMethod wl WITH (NOLOCK) ON  ri.EntityType = 'PRJ'
                                                                 AND i.LoadingMethodId = wl.Code
            CROSS APPLY
       (
           SELECT CASE
                      WHEN ConversionToDay = 0
                      THEN 8
                      ELSE ConversionToDay
                  END ConversionToDay
           FROM ServerSettings s WITH (NOLOCK)
       ) ss
       WHERE i.IsNew = 0x1
             AND i.Visible = 0x1
             AND i.ResourceId <> @NullId
             AND NOT EXISTS
       (
           SELECT TOP 1 1
           FROM [~ResourceDemandItems] ri2 WITH (NOLOCK)
           WHERE ri2.Item_Name_Id = i.EntityId
       );

DELETE [~ResourceDemandDailyDistribution]
FROM [~ResourceDemandDailyDistribution] rd
     INNER JOIN @Items i ON i.EntityId = rd.EntityId;
INSERT INTO [~ResourceDemandDailyDistribution]
(EntityId,
 DemandDate,
 Effort
)
       SELECT EntityId,
              DATEADD(dd, OffsetDate, @OffsetDate),
              Effort
       FROM @DailyDistribution;";

        /// <summary>
        /// Supplies the transaction scope and connection for both public methods.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Used only by RefreshTempDbData to build its refresh scripts.
        /// </summary>
        private readonly IQueryProvidersFactory _queryProvidersFactory;

        /// <summary>
        /// Lists the flag columns that GetUpdatedModelsSql copies from a visible model's attributes
        /// into ~ResourceDemandItems. Attributes with other keys are ignored by that step.
        /// </summary>
        private List<string> Fields = new List<string> {
                                        "Item_Completed",
                                        "Item_Locked",
                                        "Item_SoftBooked",
                                        "Item_IncludeInRD"
                                    };

        /// <summary>
        /// Only the connection provider is null-checked here; the factory is first used in
        /// RefreshTempDbData.
        /// </summary>
        public ResourceDemandRepository(IConnectionProvider connectionProvider, IQueryProvidersFactory queryProvidersFactory)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            _connectionProvider = connectionProvider;
            _queryProvidersFactory = queryProvidersFactory;
        }

        /// <summary>
        /// Saves a batch of edited items in one round trip. Items whose Attributes["Visible"] is
        /// true go to ~ResourceDemandItems along with their daily efforts, and the others go to the
        /// dependency tables. A visible item's OriginalEntityId that does not parse becomes
        /// Guid.Empty, and a non-numeric Item_LoadingMethod becomes 0 ("3" gives 3). A hidden item
        /// missing ResourceId or Item_PlannedHours gets Guid.Empty or "0", while visible items read
        /// every key directly. resourceId is used only by ParseQueryForTempDb.
        /// </summary>
        public void PreserveClientChanges(Guid resourceId, IEnumerable<ResourceDemandModel> entities)
        {
            // A null sequence counts as empty, and materializing it once avoids re-enumerating the
            // source in the several queries below.
            var changeEntities = entities?.ToList() ?? new List<ResourceDemandModel>();

            // When there is nothing to save, no transaction or connection is opened.
            if (!changeEntities.Any())
            {
                return;
            }

            // Invariant culture keeps literals SQL-readable on any server locale: 7.5 hours is
            // written 7.5, not 7,5, which inside a VALUES tuple would become two columns. Dates
            // are taken as .Date and formatted with the "s" pattern, so the time part is always
            // midnight.
            var culture = CultureInfo.InvariantCulture;

            // Built before the connection opens, but placed after FinalUpdateQuery in the script,
            // because its statements for new items need the rows that FinalUpdateQuery inserts.
            var fieldsTable = GetUpdatedModelsSql(changeEntities);
            // The scope is created before the connection is obtained, and both are disposed when
            // the script finishes or throws.
            using (_connectionProvider.CreateTransactionScope())
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // The three parts run in this order: the prologue holding all staging INSERTs,
                    // then FinalUpdateQuery, then the flag updates. Visible rows, hidden rows and
                    // effort rows are each split by index / 1000, with one INSERT per group, since
                    // SQL Server accepts at most 1000 row constructors in one VALUES list; e.g.
                    // 2500 visible items give INSERTs of 1000, 1000 and 500 rows. Effort rows are
                    // flattened from every visible item's EffortDistributions before batching.
                    var queryComponents = new[]
                    {
                        string.Format(
                            CreateTableQuery,
                            string.Join(
                                Environment.NewLine,
                                string.Join(
                                    Environment.NewLine,
                                    changeEntities.Where(e => (bool)e.Attributes["Visible"])
                                        .Select((item, index) => new {item, part = index / 1000})
                                        .ToLookup(e => e.part, e => e.item)
                                        .Select(
                                            p => string.Format(
                                                InsertVisibleItemsQuery,
                                                string.Join(
                                                    ",",
                                                    p.Select(
                                                        y => string.Format(
                                                            @"(
                                                            {0},
                                                            '{1}',
                                                            '{2}',
                                                            '{3}', +
                                                            '{4}','{5}',
                                                            '{6}',
                                                            {7}, 
                                                            {8},
                                                            {9}, 
                                                            {10},
                                                            {11},
                                                            0x1 )",
                                                            y.Id,
                                                            y.EntityId,
                                                            ToSqlLiteral(y.Attributes["ResourceId"]),
                                                            Guid.TryParse(
                                                                y.Attributes["OriginalEntityId"]
                                                                    .ToString(),
                                                                out var originalEntityId)
                                                                ? originalEntityId
                                                                : Guid.Empty,
                                                            ToSqlLiteral(y.Attributes["ItemType"]),
                                                            ((DateTime)
                                                                y.Attributes["Item_PlannedStart"])
                                                            .Date.ToString("s", culture),
                                                            ((DateTime)
                                                                y.Attributes["Item_PlannedFinish"])
                                                            .Date.ToString("s", culture),
                                                            Convert.ToDouble(y.Attributes["Item_PlannedHours"])
                                                                .ToString(culture),
                                                            byte.TryParse(
                                                                y
                                                                    .Attributes["Item_LoadingMethod"].ToString(),
                                                                out byte loadingMethodValue)
                                                                ? loadingMethodValue
                                                                : 0,
                                                            Convert.ToDouble(
                                                                    y.Attributes["Item_EstimatedHours"])
                                                                .ToString(culture),
                                                            Convert.ToDouble(y.Attributes["Duration"])
                                                                .ToString(culture),
                                                            (bool)y.Attributes["IsNew"] ? 1 : 0
                                                        )
                                                    )
                                                )
                                            )
                                        )
                                ),
                                    string.Join(
                                        Environment.NewLine,
                                        changeEntities.Where(e => !(bool)e.Attributes["Visible"])
                                            .Select((item, index) => new {item, part = index / 1000})
                                            .ToLookup(e => e.part, e => e.item)
                                            .Select(
                                                p => string.Format(
                                                    InsertHiddenItemsQuery,
                                                    string.Join(
                                                        ",",
                                                        p.Select(
                                                            y => string.Format(
                                                                "('{0}','{1}','{2}','{3}','{4}', {5},{6},0x0,0x0 )",
                                                                y.EntityId,
                                                                y.Attributes.ContainsKey("ResourceId")
                                                                    ? ToSqlLiteral(y.Attributes["ResourceId"])
                                                                    : Guid.Empty.ToString(),
                                                                ToSqlLiteral(y.Attributes["ItemType"]),
                                                                ((DateTime)
                                                                    y.Attributes["Item_PlannedStart"]).Date.ToString("s", culture),
                                                                ((DateTime)
                                                                    y.Attributes["Item_PlannedFinish"])
                                                                .Date.ToString("s", culture),
                                                                y.Attributes.ContainsKey("Item_PlannedHours")
                                                                    ? Convert
                                                                        .ToDouble(y.Attributes[
                                                                            "Item_PlannedHours"]).ToString(
                                                                            culture)
                                                                    : "0",
                                                                Convert.ToDouble(y.Attributes["Duration"])
                                                                    .ToString(culture)
                                                            )
                                                        )
                                                    )
                                                )
                                            )
                                    ),
                                    string.Join(
                                        Environment.NewLine,
                                        changeEntities.Where(x => (bool)x.Attributes["Visible"])
                                            .SelectMany(
                                                d => d.EffortDistributions,
                                                (demandItem, effortDistribution) => new
                                                {
                                                    demandItem.EntityId,
                                                    effortDistribution.OffsetDate,
                                                    effortDistribution.Effort
                                                })
                                            .Select((item, index) => new {item, part = index / 1000})
                                            .ToLookup(e => e.part, e => e.item)
                                            .Select(
                                                p => string.Format(
                                                    InsertEffortDistributionsQuery,
                                                    string.Join(
                                                        ",",
                                                        p.Select(
                                                            y => string.Format(
                                                                "('{0}', {1}, {2} )",
                                                                y.EntityId,
                                                                y.OffsetDate,
                                                                y.Effort.ToString(culture)
                                                            )
                                                        )
                                                    )
                                                )
                                            )
                                    )
                                )
                        ),
                        FinalUpdateQuery,
                        string.Join(
                            Environment.NewLine,
                            fieldsTable.Select((item, index) => new {item, part = index / 1000})
                                .ToLookup(e => e.part, e => e.item)
                                .Select(p => string.Join(Environment.NewLine, p))
                        )
                    };

                    // Every component runs as one command so that the table variables filled by
                    // the staging INSERTs are still in scope for FinalUpdateQuery. The joined text
                    // goes through ParseQueryForTempDb with resourceId first.
                    connection.Execute(
                        string.Join(Environment.NewLine, queryComponents)
                            .ParseQueryForTempDb(resourceId, AlbezoEntity.Worksheet, true)
                    );
                }
            }
        }

        /// <summary>
        /// Prepares a value to sit inside a single-quoted SQL literal by doubling each apostrophe,
        /// e.g. it's becomes it''s; the caller writes the surrounding quotes.
        /// </summary>
        private static string ToSqlLiteral(object value)
        {
            return Convert.ToString(value, CultureInfo.InvariantCulture)?.Replace("'", "''");
        }

        /// <summary>
        /// Returns one UPDATE per visible model that carries at least one Fields key. For example,
        /// a non-new model with Item_Locked true and Item_SoftBooked null gives SET Item_Locked =
        /// 0x01 only. The same model with IsNew true also gets Item_SoftBooked =
        /// rdo.Item_SoftBooked, copied from the original row.
        /// </summary>
        private IEnumerable<string> GetUpdatedModelsSql(IEnumerable<ResourceDemandModel> models)
        {
            // Both filters use Fields: the first keeps a model only if some attribute key is a
            // flag, and the second narrows that model's attributes to just the flags.
            var changingModels = models
                .Where(
                    x => (bool)x.Attributes["Visible"] &&
                         x.Attributes.Any(a => Fields.Contains(a.Key.ToString()))
                )
                .Select(
                    x => new
                        {x.EntityId, IsNew = (bool)x.Attributes["IsNew"], Attributes = x.Attributes.Where(
                            a => Fields.Contains(a.Key))}
                );
            var updateQueries = new List<string>();
            // Each model yields at most one statement, keyed by its EntityId.
            foreach (var model in changingModels)
            {
                var updateQuery = string.Empty;
                foreach (var attribute in model.Attributes)
                {
                    // A null flag carries no client value: an existing row skips it, and a new row
                    // takes it from its original item through rdo.
                    if (attribute.Value != null || model.IsNew)
                    {
                        // Appends comma-separated column = value pieces, with booleans written as
                        // 0x01 or 0x00; the first piece starts with a space, which SQL ignores.
                        updateQuery = string.Format(@"{0} {1} = {2}",
                            updateQuery == string.Empty ? "" : $"{updateQuery}, ", attribute.Key,
                            attribute.Value != null ? ((bool)attribute.Value ? "0x01" : "0x00") : $"rdo.{attribute.Key}");
                    }
                }

                // If every flag is null on an existing row, updateQuery stays empty and no
                // statement is emitted.
                if (updateQuery != string.Empty)
                {
                    // For new rows, the CROSS APPLY finds the row whose Item_Name_Id equals this
                    // row's OriginalItem_Name_Id; if none exists, the apply yields nothing and no
                    // row changes. Existing rows use literal values only, so they need no apply.
                    updateQueries.Add($@"UPDATE [~ResourceDemandItems] SET {updateQuery} FROM [~ResourceDemandItems] rd WITH (NOLOCK) {(model.IsNew ? @"
                        CROSS APPLY
                        (
                            SELECT rdo.Item_Completed,
                                   rdo.Item_IncludeInRD,    
                                   rdo.Item_Locked,
                                   rdo.Item_SoftBooked
                            FROM [~ResourceDemandItems] rdo WITH (NOLOCK) 
                            WHERE rd.OriginalItem_Name_Id = rdo.Item_Name_Id
                        ) rdo" : "")} WHERE rd.Item_Name_Id = '{model.EntityId}';");
                }
            }

            // The list is fully built at this point, so callers can enumerate it more than once.
            return updateQueries;
        }

        /// <summary>
        /// Refreshes data for the given items using scripts from the query-providers factory:
        /// PreRefreshQuery, each demand query's GetRefreshQuery in order, then PostRefreshQuery,
        /// all run as one command.
        /// </summary>
        public void RefreshTempDbData(IExecutionContext executionContext, IEnumerable<ResourceDemandModel> entities)
        {
            // Checked first because its ResourceId is needed when the script runs.
            executionContext.ArgumentIsNotNull(nameof(executionContext));

            // Null or empty input returns before the factory is called.
            var changeEntities = entities?.ToList() ?? new List<ResourceDemandModel>();

            if (!changeEntities.Any())
            {
                return;
            }

            // The factory gets the original entities argument, which cannot be null here because
            // changeEntities was non-empty.
            var queries = _queryProvidersFactory.Create(entities, executionContext);

            // With no demand queries, the pre- and post-refresh scripts are skipped too, and the
            // database is not touched.
            if (!queries.DemandQueries.Any())
            {
                return;
            }

            // The pre-refresh script comes first and the post-refresh script last, wrapping the
            // per-demand scripts in their listed order.
            var queryComponents = new List<string> { queries.PreRefreshQuery };
            foreach (var query in queries.DemandQueries)
            {
                queryComponents.Add(query.GetRefreshQuery());
            }

            queryComponents.Add(queries.PostRefreshQuery);

            // Runs like PreserveClientChanges, except that the resource id passed to
            // ParseQueryForTempDb comes from the execution context.
            using (_connectionProvider.CreateTransactionScope())
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    connection.Execute(
                        string.Join(Environment.NewLine, queryComponents)
                            .ParseQueryForTempDb(executionContext.ResourceId, AlbezoEntity.Worksheet, true));
                }
            }
        }
    }
}
