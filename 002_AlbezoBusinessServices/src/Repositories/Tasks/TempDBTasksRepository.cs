/*
 * Reads and writes the per-resource, per-project task-planning tables ([~Tasks],
 * [~TaskAssignment], [~DailyDistribution] and [~PPWSettings]). Each query that names those tables
 * first goes through TempDbUtility.ParseQueryForTempDb with the resource and project ids, then
 * runs through Dapper on a connection from ConnectionFactory. Get loads settings, changed or
 * activated tasks, their assignments and daily distributions in one multi-result batch and
 * assembles them into a TasksModel. Insert and Update build SQL text per task, bind names, WBS,
 * predecessors, field-change JSON, planned values and typed attribute columns as numbered
 * parameters, and flush a batch once 1000 parameters accrue. Insert hands tasks that already exist
 * to Update, and both pass assignment changes to TempDbTaskAssignmentsRepository after the task
 * rows are written. The remaining methods run single queries or stored procedures for activation,
 * deletion, rollup, save steps, locks, errors and summary data.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Xml.Linq;

using Csla;
using Dapper;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using Albezo.BusinessServices.ConfigurableFields.DataController;
using Albezo.BusinessServices.Project;
using Albezo.BusinessServices.Task;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.Task;

namespace Albezo.BusinessServices.Repositories.Tasks
{
    /// <summary>
    /// Holds no instance state: each database step opens and disposes its own connection, so
    /// methods share data only through the tables and the lazily built BaseModelPropertyNames set.
    /// </summary>
    public class TempDbTasksRepository : ITempDbTasksRepository
    {
        /// <summary>
        /// Sets Activate on the listed tasks and turns a blank UserAction on their assignments into
        /// 'U'. Both {0} slots receive the same comma-separated list of quoted ids, such as
        /// 'id1','id2'.
        /// </summary>
        private const string ActivateTaskQuery = @"
            UPDATE [~Tasks] SET Activate=0x1 WHERE TaskId IN ({0});
            UPDATE [~TaskAssignment] SET UserAction='U' WHERE UserAction='' AND TaskId IN ({0});
        ";

        /// <summary>
        /// Resets every activated task. Activate runs this first, so only the ids passed in the
        /// current call remain activated afterwards.
        /// </summary>
        private const string ClearActivateTaskQuery = @"UPDATE [~Tasks] SET Activate=0x0 WHERE Activate=0x1;";

        /// <summary>
        /// Deletes error-log rows whose ProcessId matches the background process of the project's
        /// activations in status 4, then moves those activations to status 6. The delete has to
        /// come first, because after the update its join would no longer find those activations.
        /// {0} is the project id, and this text does not go through ParseQueryForTempDb.
        /// </summary>
        private const string ClearAllErrorsQuery = @"
            DELETE Errorlog 
            FROM TaskActivation t WITH (NOLOCK)
            INNER JOIN Errorlog e WITH (NOLOCK) ON e.ProcessId = t.BackgroundProcessId
            WHERE t.Status = 4 AND t.ProjectId = '{0}';
            UPDATE TaskActivation SET Status = 6 WHERE Status = 4 AND ProjectId = '{0}';";

        /// <summary>
        /// Removes every error-log row for the background process id placed into {0}.
        /// </summary>
        private const string ClearErrorsQuery = @"DELETE Errorlog WHERE ProcessId='{0}'";

        /// <summary>
        /// Lists the Task column definitions that attribute keys may map to, sorted by name,
        /// leaving out the UDF tables and a fixed set of columns. Every excluded column except
        /// Resources is already written by InsertTaskQuery and InsertTaskPlannedQuery, so attribute
        /// keys with those names are skipped. A null KeyColumnName comes back as an empty string.
        /// </summary>
        private const string ColumnDefinitionQuery = @"
            SELECT t.ColumnName, ISNULL(t.KeyColumnName,'') AS KeyColumnName, t.ControlType, t.ColumnType
            FROM TblColumnDefinition t WITH (NOLOCK)
            WHERE t.Entity = 'Task' AND t.TableName NOT IN ('UDFCode', 'UDFText', 'UDFNumber', 'UDFDate')
            AND t.ColumnName NOT IN ('DisplayOrder', 'Draft', 'Duration', 'Name', 'PlannedEffort', 'PlannedFinish', 'PlannedStart', 'Predecessors', 'Resources', 'WBS')
            ORDER BY t.ColumnName";

        /// <summary>
        /// Task and assignment rows are only flagged 'D' and stay in their tables, while the daily
        /// distribution rows of those assignments are deleted outright.
        /// </summary>
        private const string DeleteTaskQuery = @"
            UPDATE [~Tasks] SET UserAction='D' WHERE TaskId IN ({0});
            UPDATE [~TaskAssignment] SET UserAction='D' WHERE TaskId IN ({0});
            DELETE [~DailyDistribution]
            FROM [~Tasks] t WITH (NOLOCK)
            INNER JOIN [~TaskAssignment] ta WITH (NOLOCK) ON t.TaskId=ta.TaskId 
            INNER JOIN [~DailyDistribution] d WITH (NOLOCK) ON ta.TaskAssignmentId=d.TaskAssignmentId
            WHERE t.TaskId IN ({0});";

        /// <summary>
        /// Returns the existing assignments of the listed tasks, leaving out any already flagged
        /// 'D'. A null ConfigurableFields comes back as '[]'.
        /// </summary>
        private const string ExistingAssignmentQuery = @"
            SELECT TaskId, TaskAssignmentId, ResourceId, UserAction, isNull(ConfigurableFields,'[]') ConfigurableFields 
            FROM [~TaskAssignment] WITH (NOLOCK) WHERE TaskId IN ({0}) AND UserAction<>'D';";

        /// <summary>
        /// Returns existing task rows not flagged 'D'. Insert uses the hits to route tasks to
        /// Update; Update reads their UserAction, Name and ConfigurableFields.
        /// </summary>
        private const string ExistingTaskQuery = "SELECT TaskId, Name, WBS, WBSOrder, UserAction, isNull(ConfigurableFields,'[]') ConfigurableFields FROM [~Tasks] WITH (NOLOCK) WHERE TaskId IN ({0}) AND UserAction<>'D';";

        /// <summary>
        /// Appended after the fixed column list of InsertTaskQuery; its three columns line up with
        /// the three placeholders of InsertTaskPlannedValuesQuery.
        /// </summary>
        private const string InsertTaskPlannedQuery = @", PlannedStart, PlannedFinish, PlannedEffort";

        private const string InsertTaskPlannedValuesQuery = @", {0}, {1}, {2}";

        /// <summary>
        /// Leaves the column list open. Insert appends the planned columns, then the attribute
        /// columns, and finally the date/decimal columns, and that last piece supplies the closing
        /// parenthesis.
        /// </summary>
        private const string InsertTaskQuery = @"INSERT INTO [~Tasks] (DisplayOrder, ContainsMetadataViolation, Filtered, UserAction, TaskId, Id, Name, WBS, 
                                                Draft, Duration, WorkingDays, Predecessors, ConfigurableFields, ViewTask, EditTask, DeleteTask";

        /// <summary>
        /// Maps positionally onto InsertTaskQuery: {0} (the task Id) fills both DisplayOrder and
        /// Id, {1} is the quoted TaskId, {4} to {6} are Draft, Duration and WorkingDays, and {2},
        /// {3}, {7} and {8} are parameter names for Name, WBS, Predecessors and ConfigurableFields.
        /// New rows always get ContainsMetadataViolation 0x0, Filtered 0x1, UserAction 'I' and the
        /// three rights flags 0x1. The parenthesis is left open, like the column list.
        /// </summary>
        private const string InsertTaskValuesQuery = @"VALUES ({0}, 0x0, 0x1, 'I', '{1}', {0}, {2}, {3},
                                                    {4}, {5}, {6}, {7}, {8}, 0x1, 0x1, 0x1 ";

        // for dynamic properties
        private const string SelectConfigurableFieldsQuery = @"SELECT TaskId, UserAction, isNull(ConfigurableFields,'[]') ConfigurableFields FROM [~Tasks] WITH (NOLOCK) Where UserAction <> 'D'; ";

        /// <summary>
        /// Returns the planning unit as a number ('D' gives 1, 'F' gives 2, anything else 0), which
        /// Get casts directly to PNDUnit. The session id returned alongside it becomes
        /// BackgroundProcessId.
        /// </summary>
        private const string SelectSettingsQuery = @"SELECT CASE WHEN PNDUnit = 'D' THEN 1 WHEN PNDUnit = 'F' THEN 2 ELSE 0 END PNDUnit, SessionId FROM [~PPWSettings] WITH (NOLOCK); ";

        private const string SelectTaskAssignmentColumns = @"
        ta.UserAction, ta.TaskAssignmentId, ta.TaskId, ta.Id, ta.TaskName, ta.ActualEffort, ta.ActualStart, ta.ActualFinish, ta.ActualVariance, ta.BaselineEffort, ta.BaselineStart, ta.BaselineFinish, ta.PlannedEffort,
        ta.PlannedStart, ta.PlannedFinish, ta.AllowTALocOverride, ta.AllowTAWorkCodeOverride, ta.AppliedDate, ta.BillingRateDescription, ta.Locked, ta.CostRateDescription, ta.IncludeInRD, isNull(ta.Comments,'') Comments, ta.Draft, CASE WHEN t.Activate = 0x1 THEN  0x0 ELSE ta.Draft END AS Deleted, isNull(ta.UserComment,'') UserComment,
        ta.FunctionId, ta.[Function], ta.PerComp, isNull(ta.RemainEffort,ta.PlannedEffort) RemainEffort, ta.SoftBooked, ta.StatusDate, ta.Statused, ta.StatusNotRequired, ta.StatusUpdateRequired, ta.Complete, ta.Duration, ta.DefWorkCatId,
        ta.DefWorkCat, ta.DefWorkCodeId, ta.DefWorkCode, ta.DefWorkGrpId, ta.DefWorkGrp, ta.DefWorkLocId, ta.DefWorkLoc, ta.NumDaysLate, isNull(ta.ForecastStart,ta.PlannedStart) ForecastStart, isNull(ta.ForecastFinish,ta.PlannedFinish) ForecastFinish, ta.ForecastVariance,
        ta.BillingRoleId, ta.BillingRole, ta.LoadingMethodId, ta.LoadingMethod, ta.ResourceId , ta.[Resource], ta.TARequestedResourceId, ta.TARequestedResource,
        ta.TAResourceRequestId, ta.TAResourceRequest, ta.WorkgroupId, ta.Workgroup, ta.GlobalWorkgroupId, ta.GlobalWorkgroup, ta.WBSOrder, ta.ConversionToDay, ta.WorkingDays, CASE WHEN isNull(ta.ConfigurableFields,'[]') = '[]' THEN isNull(t.ConfigurableFields,'[]') ELSE ta.ConfigurableFields END ConfigurableFields,
        ta.RestTimePlannedDates, ta.RestTimePlannedEffort, @TaskRestriction TaskRestriction
        ";

        /// <summary>
        /// Fourth result set of Get. Each demand date becomes a count of whole days after the
        /// OffsetDate in [~PPWSettings]; for example, a demand date three days later gives 3. It
        /// covers every assignment, but Get only attaches rows whose assignment appears in the
        /// third result set.
        /// </summary>
        private const string SelectTaskAssignmentDistributionQuery = @"
        DECLARE @OffsetDate DateTime;

        SELECT @OffsetDate = OffsetDate
        FROM [~PPWSettings] WITH (NOLOCK);

        SELECT dd.TaskAssignmentId, dd.Effort, DATEDIFF(DD, @OffsetDate, dd.DemandDate) OffsetDate
        FROM [~TaskAssignment] ta WITH (NOLOCK)
        INNER JOIN [~DailyDistribution] dd WITH (NOLOCK) ON ta.TaskAssignmentId = dd.TaskAssignmentId ;";

        private const string SelectTaskAssignmentQuery = @"
  DECLARE @ProjectId UNIQUEIDENTIFIER=
(
    SELECT ProjectId
    FROM [~PPWSettings] WITH(NOLOCK)
), @TaskRestriction BIT= 0x0;

SET @TaskRestriction =
(
    SELECT bo.RestrictTaskAssignments&e.AllowTaskResourceRequest
    FROM Project p WITH(NOLOCK)
         INNER JOIN Engagement e WITH(NOLOCK) ON e.EngagementId = p.EngagementId AND e.Deleted =0x0
         INNER JOIN BillingOfficeInvoiceDefaults bo WITH(NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId
    WHERE p.ProjectId = @Projectid AND p.Deleted =0x0
);

SELECT {0}
FROM [~TaskAssignment] ta WITH(NOLOCK)
     INNER JOIN [~Tasks] t WITH(NOLOCK) ON ta.TaskId = t.TaskId
                                           AND (t.UserAction <> ''
                                                OR t.Activate = 0x1);";

        /// <summary>
        /// Column list for {0} in SelectTaskQuery. ConfigurableFields is defaulted to '[]' here,
        /// and CreateTaskModel relies on that because it deserializes the value without a null
        /// check.
        /// </summary>
        private const string SelectTaskColumns = @"
        UserAction, TaskId, Id, Activate, AffectUtil, AllowTALocOverride, AllowTAWorkCodeOverride, AppliedDate, isNull(Comments,'') Comments, Name, WBS, WBSOrder, ViewTask,
        Duration, WorkingDays, Slack, IsSummaryTask, MSP_WBS, Billable, Capital, Completed, Critical, Draft, BillFixedFee, IncludeInRD, Locked, Milestone, [Open],
        ProductReadyToInvoice, RestrictOpenTasks, StatusNotRequired, UpdateCal, AssignmentPlannedEffort, BaselineFinish, BaselineStart, BaselineEffort, RollupActualFinish,
        RollupActualStart, RollupActualEffort, PlannedFinish, PlannedStart, PlannedEffort, RollupForecastFinish, RollupForecastStart, RollupRemainingEffort, FixedFeeId,
        FixedFee, BillingRoleId, BillingRole, PhaseId, Phase, EngagementProduct, EngagementProductId, FunctionId, [Function], DefWorkCatId, DefWorkCat, DefWorkCodeId,
        DefWorkCode, DefWorkGrpId, DefWorkGrp, DefWorkLocId, DefWorkLoc, RequestId, Request, Resources, Predecessors, LockedBy, Product, ProductId, isNull(ConfigurableFields,'[]') ConfigurableFields,
        RestTimePlannedDates, RestTimePlannedEffort, RestTAPlannedDates, RestTAPlannedEffort
        ";

        /// <summary>
        /// Second result set of Get: changed or activated tasks, plus any task whose Id appears in
        /// the Predecessors text of such a task. Each predecessor item loses its 'S' and 'F'
        /// characters and is cut before the first '-' or '+', then cast to INT. For example,
        /// '12FS+3' becomes '12+3' and then 12. Tasks with blank Predecessors add nothing.
        /// </summary>
        private const string SelectTaskQuery = @"SELECT {0}
FROM [~Tasks] t WITH (NOLOCK)
WHERE(t.UserAction <> ''
      OR t.Activate = 0x1)
     OR t.Id IN
(
   SELECT CAST(CASE
                    WHEN CHARINDEX('-', tt3.Items) > 0
                    THEN LEFT(tt3.Items, CHARINDEX('-', tt3.Items)-1)
                    WHEN CHARINDEX('+', tt3.Items) > 0
                    THEN LEFT(tt3.Items, CHARINDEX('+', tt3.Items)-1)
                    ELSE tt3.Items
                END AS INT)
   FROM [~Tasks] t2 WITH (NOLOCK)
         CROSS APPLY
    (
        SELECT *
        FROM FT_StringToTable(REPLACE(REPLACE(t2.Predecessors, 'S', ''), 'F', ''))
    ) tt3
    WHERE(t2.UserAction <> ''
          OR t2.Activate = 0x1)
         AND LTRIM(RTRIM(t2.Predecessors)) <> ''
);";

        /// <summary>
        /// Copies the task's current Name, WBS and WBSOrder onto all its assignments. Update
        /// appends this after each task's UPDATE in the same batch, so the copied values are the
        /// ones just written.
        /// </summary>
        private const string UpdateAssignmentQuery = @"
            UPDATE [~TaskAssignment]
            SET TaskName=t.Name, WBS=t.WBS, WBSOrder=t.WBSOrder
            FROM [~Tasks] t WITH (NOLOCK)
            INNER JOIN [~TaskAssignment] ta WITH (NOLOCK) ON t.TaskId=ta.TaskId
            WHERE t.TaskId='{0}';";

        /// <summary>
        /// The placeholders receive parameter names, so the planned dates and effort are bound as
        /// parameters rather than written as literals.
        /// </summary>
        private const string UpdateTaskPlannedQuery = @", PlannedStart={0}, PlannedFinish={1}, PlannedEffort={2}";

        /// <summary>
        /// Starts each task's UPDATE. {0} is the literal UserAction ('I' or 'U'), Draft is a
        /// 0x1/0x0 literal, Duration is written as a number, and the other slots take parameter
        /// names. UpdateTaskWhereClause must come after the planned and attribute assignments.
        /// </summary>
        private const string UpdateTaskQuery = "UPDATE [~Tasks] SET UserAction='{0}', Name={1}, WBS={2}, Draft={3}, Duration={4}, Predecessors={5}, ConfigurableFields={6}";

        private const string UpdateTaskWhereClause = "WHERE TaskId='{0}';";

        private const string SelectTaskSummary = @"
DECLARE @Locked NVARCHAR(255)= [dbo].[F_GetPageContent]('70470', @Language, @IsItd), 
@Active NVARCHAR(255)= [dbo].[F_GetPageContent]('200705', @Language, @IsItd), 
@Draft NVARCHAR(255)= [dbo].[F_GetPageContent]('200708', @Language, @IsItd);

SELECT p.Projectid, 
       p.Name ProjectName, 
       tt.Name,
       CASE
           WHEN tt.Locked = 0x1
           THEN 'L'
           WHEN tt.Draft = 0x0
           THEN 'A'
           ELSE 'R'
       END TaskStatusCode,
       CASE
           WHEN tt.Locked = 0x1
           THEN @Locked
           WHEN tt.Draft = 0x0
           THEN @Active
           ELSE @Draft
       END TaskStatusDescription, 
       tt.PlannedStart, 
       tt.PlannedFinish, 
       tt.PlannedEffort, 
       tt.Duration
FROM [~Tasks] tt WITH(NOLOCK)
     INNER JOIN Project p WITH(NOLOCK) ON p.ProjectId = @ProjectId
WHERE tt.TaskId = @TaskId;";

        /// <summary>
        /// Holds the public property names of PPWBaseModel plus 'ConfigurableFields', built once on
        /// first use. The Create*Model helpers put every row column not in this set into
        /// Attributes.
        /// </summary>
        private static readonly Lazy<HashSet<string>> BaseModelPropertyNames = new Lazy<HashSet<string>>(GetPropertyNames<PPWBaseModel>);

        /// <summary>
        /// Activates the specified Resource.
        /// </summary>
        /// <param name="resourceId">The resource identifier.</param>
        /// <param name="projectId">The project identifier.</param>
        /// <param name="taskIds">The task ids.</param>
        public void Activate(
            System.Guid resourceId,
            System.Guid projectId,
            IEnumerable<System.Guid> taskIds)
        {
            // Wraps each id in single quotes for the IN list; a null taskIds gives an empty list.
            var taskIdStrings = taskIds?.Select(x => string.Format("'{0}'", x)).ToList() ?? new List<string>();

            using (var connection = ConnectionFactory.GetConnection())
            {
                // The clear statement always runs, so a call with no ids simply deactivates every
                // task. The activate statement is appended only when ids exist, because SQL Server
                // rejects an empty IN () list.
                var queryString = $"{TempDbUtility.ParseQueryForTempDb(ClearActivateTaskQuery, resourceId, projectId, true)};{(taskIdStrings.Any() ? string.Format(TempDbUtility.ParseQueryForTempDb(ActivateTaskQuery, resourceId, projectId, true), string.Join(",", taskIdStrings)) : string.Empty)}";
                connection.Execute(queryString);
            }
        }

        public void CleanupSession(
            System.Guid resourceId,
            System.Guid projectId)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                // Runs the [~PPW_CleanupSession] stored procedure; the procedure name goes through
                // ParseQueryForTempDb just like the inline queries.
                connection.Execute(TempDbUtility.ParseQueryForTempDb("[~PPW_CleanupSession]", resourceId, projectId, true), commandType: CommandType.StoredProcedure);
            }
        }

        /// <summary>
        /// Clears the errors.
        /// </summary>
        /// <param name="projectId">The project id.</param>
        public void ClearAllErrors(System.Guid projectId)
        {
            // Formats the project id directly into the text; no resource id is involved.
            var queryString = string.Format(ClearAllErrorsQuery, projectId);

            using (var connection = ConnectionFactory.GetConnection())
            {
                connection.Execute(queryString);
            }
        }

        /// <summary>
        /// Clears the errors.
        /// </summary>
        /// <param name="backgroundProcessId">The background process id.</param>
        public void ClearErrors(System.Guid backgroundProcessId)
        {
            var queryString = string.Format(ClearErrorsQuery, backgroundProcessId);

            using (var connection = ConnectionFactory.GetConnection())
            {
                connection.Execute(queryString);
            }
        }

        /// <summary>
        /// Deletes the specified resource identifier.
        /// </summary>
        /// <param name="resourceId">The resource identifier.</param>
        /// <param name="projectId">The project identifier.</param>
        /// <param name="taskIds">The task ids.</param>
        public void Delete(
            System.Guid resourceId,
            System.Guid projectId,
            IEnumerable<System.Guid> taskIds)
        {
            // Returns without opening a connection when taskIds is null or empty.
            var taskIdStrings = taskIds?.Select(x => string.Format("'{0}'", x)).ToList() ?? new List<string>();

            if (!taskIdStrings.Any())
            {
                // Nothing to do.
                return;
            }

            using (var connection = ConnectionFactory.GetConnection())
            {
                // Applies all three statements of DeleteTaskQuery to the whole id list in a single
                // batch.
                var queryString = string.Format(TempDbUtility.ParseQueryForTempDb(DeleteTaskQuery, resourceId, projectId, true), string.Join(",", taskIdStrings));
                connection.Execute(queryString);
            }
        }

        public TasksModel Get(System.Guid resourceId, System.Guid projectId)
        {
            // The result is filled in two passes: rows are read inside the using block, and models
            // are built after the connection is disposed. This works because every result set is
            // fully buffered.
            TasksModel result = new TasksModel();
            IEnumerable<dynamic> taskAssignmentData;
            ILookup<System.Guid, dynamic> taskAssignmentsByTaskId;
            ILookup<System.Guid, dynamic> distributionsByTaskAssignmentId;
            using (var connection = ConnectionFactory.GetConnection())
            {
                var selectTaskQuery = string.Format(SelectTaskQuery, SelectTaskColumns);
                var selectTaskAssignmentQuery = string.Format(SelectTaskAssignmentQuery, SelectTaskAssignmentColumns);
                var queryString = TempDbUtility.ParseQueryForTempDb(
                    SelectSettingsQuery +
                        Environment.NewLine +
                        selectTaskQuery +
                        Environment.NewLine +
                        selectTaskAssignmentQuery +
                        Environment.NewLine +
                        SelectTaskAssignmentDistributionQuery,
                        resourceId,
                        projectId,
                        true);
                // Result sets must be read in the order the batch emits them: settings, tasks,
                // assignments, then distributions. Read(true) buffers each one completely.
                using (var multi = connection.QueryMultiple(queryString))
                {
                    // First throws when [~PPWSettings] has no row; only the first row is used.
                    var data = multi.Read(true).First();
                    result.PlanningUnit = (PNDUnit)data.PNDUnit;
                    result.BackgroundProcessId = data.SessionId;

                    // This second result set holds the task rows from SelectTaskQuery.
                    taskAssignmentData = multi.Read(true).ToList();

                    // Grouping by id means a task without assignments gets an empty sequence from
                    // the lookup rather than an error.
                    taskAssignmentsByTaskId = multi.Read(true).ToLookup(x => (System.Guid)x.TaskId, x => x);

                    distributionsByTaskAssignmentId = multi.Read(true).ToLookup(x => (System.Guid)x.TaskAssignmentId, x => x);
                }
            }

            // Dapper's dynamic rows are cast to IDictionary<string, object> so the Create*Model
            // helpers can read columns by name and copy the remaining ones into Attributes.
            foreach (var task in taskAssignmentData.Cast<IDictionary<string, object>>().Select(CreateTaskModel))
            {
                result.Tasks.Add(task);
            }

            // loop over tasks
            foreach (var task in result.Tasks)
            {
                // Add assignments from the result set
                foreach (var assignment in taskAssignmentsByTaskId[task.TaskId].Cast<IDictionary<string, object>>().Select(CreateTaskAssignmentModel))
                {
                    // Add distributions from the result set
                    foreach (var distribution in distributionsByTaskAssignmentId[assignment.TaskAssignmentId].Cast<IDictionary<string, object>>().Select(CreateEffortDistribution))
                    {
                        // Distributions are attached before the assignment is added to its task;
                        // an assignment with no rows in the fourth result set gets none.
                        assignment.EffortDistributions.Add(distribution);
                    }
                    task.Assignments.Add(assignment);
                }
            }
            return result;
        }
        /// <summary>
        /// For each task not flagged 'D', builds a &lt;udf&gt; element. Its first child is the
        /// property 'isNew', valued '1' when UserAction is 'I' in any case and '0' otherwise. The
        /// XML that UDFDataAccess.ConvertFieldChangesToXml produces from the stored changes follows
        /// it. ToDictionary throws on a duplicate TaskId.
        /// </summary>
        public Dictionary<System.Guid, XElement> GetConfigurableFieldsDelta(System.Guid resourceId, System.Guid projectId)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                return connection.Query(TempDbUtility.ParseQueryForTempDb(SelectConfigurableFieldsQuery, resourceId, projectId, true))
                    .Cast<IDictionary<string, object>>()
                    .ToDictionary(task => (System.Guid)task["TaskId"], task =>
                    {
                        var userAction = ((string)task["UserAction"]) ?? string.Empty;
                        // Collapses doubled single quotes in the stored JSON before deserializing,
                        // reversing SqlEscapeSerializedObject; an empty string yields an empty
                        // change list.
                        return new XElement("udf", new XElement("property", new XAttribute("id", "isNew"), new XAttribute("value", userAction.Equals("I", StringComparison.OrdinalIgnoreCase) ? "1" : "0")), UDFDataAccess.ConvertFieldChangesToXml(string.IsNullOrEmpty((string)task["ConfigurableFields"]) ? new List<Albezo.WebApi.Models.ConfigurableFields.FieldChangeModel>() : JsonConvert.DeserializeObject<ICollection<Albezo.WebApi.Models.ConfigurableFields.FieldChangeModel>>(((string)task["ConfigurableFields"]).Replace("''", "'"))));
                    });
            }
        }

        /// <summary>
        /// Returns 2 or 1 while the project's RollupInProgress flag is set and a matching
        /// application lock is held, and 0 otherwise. The fixed pattern is checked before the
        /// project's own pattern, so a match on both gives 2.
        /// </summary>
        public byte GetProjectRollupStatus(System.Guid projectId)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                // For the project pattern, the GUID is converted to its 36-character text and its
                // four hyphens are stripped, leaving 32 hex digits. The query then looks for those
                // digits between ':[' and ']:' in the sys.dm_tran_locks descriptions, with
                // backslash escaping the brackets in LIKE. The batch always returns exactly one
                // row, which Single expects.
                var queryString = @"
DECLARE @VarLockResult TINYINT = 0;
IF EXISTS(SELECT TOP 1 1 FROM sys.dm_tran_locks WHERE resource_type = 'APPLICATION' AND resource_description LIKE '%:\[00000000000000000000000000000000\]:%' ESCAPE '\' )
AND EXISTS(SELECT TOP 1 1 FROM Project WITH (NOLOCK) WHERE RollupInProgress = 0x1 AND ProjectId = @ProjectId)
BEGIN
    SET @VarLockResult = 2;
END
ELSE IF EXISTS(SELECT TOP 1 1 FROM sys.dm_tran_locks WHERE resource_type = 'APPLICATION' AND resource_description LIKE '%:\[' + REPLACE(CONVERT(NVARCHAR(36), @ProjectId), '-', '') + '\]:%' ESCAPE '\' )
AND EXISTS(SELECT TOP 1 1 FROM Project WITH (NOLOCK) WHERE RollupInProgress = 0x1 AND ProjectId = @ProjectId)
BEGIN
	 SET @VarLockResult = 1;
END
SELECT @VarLockResult;";

                return connection.Query<byte>(queryString, new { ProjectId = projectId }).Single();
            }
        }

        public System.Guid GetSessionId(System.Guid resourceId, System.Guid projectId)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                // Single throws unless [~PPWSettings] holds exactly one row.
                return connection.Query<System.Guid>(TempDbUtility.ParseQueryForTempDb("SELECT SessionId FROM [~PPWSettings] WITH (NOLOCK)", resourceId, projectId, true)).Single();
            }
        }

        public async Task<TaskSummaryCardDTO> GetSummaryCardAsync(IExecutionContext executionContext, System.Guid projectId,
            System.Guid taskId)
        {
            // The context supplies the resource id used to resolve the tables and the language
            // settings for the status texts, so it cannot be null.
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            var parameters = new
            {
                ProjectId = projectId,
                TaskId = taskId,
                Language = executionContext.Language,
                IsItd = executionContext.IsItd
            };

            using (var connection = ConnectionFactory.GetConnection())
            {
                // Returns null when no task row matches. Because the await sits inside the using
                // block, the connection stays open until the query completes.
                return await connection.QueryFirstOrDefaultAsync<TaskSummaryCardDTO>(TempDbUtility.ParseQueryForTempDb(SelectTaskSummary, executionContext.ResourceId, projectId, true), parameters).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Insert the specified tasks.
        /// </summary>
        /// <param name="resourceId">The resource identifier.</param>
        /// <param name="projectId">The project identifier.</param>
        /// <param name="tasks">The tasks.</param>
        public void Insert(System.Guid resourceId, System.Guid projectId, IEnumerable<TaskModel> tasks)
        {
            // Null or empty input ends the call before any query runs.
            var taskList = tasks?.ToList() ?? new List<TaskModel>();

            if (!taskList.Any())
            {
                // Nothing to do.
                return;
            }

            var taskIdStrings = taskList.Select(t => string.Format("'{0}'", t.TaskId)).ToList();

            var insertQueryAdditionalParameters = new List<string>();

            var dynamicParameters = new DynamicParameters();

            var parameterCount = 0;

            // Collection of assignments of the inserted tasks
            List<TaskAssignmentModel> freshAssignments = new List<TaskAssignmentModel>();

            // Collection of existing tasks, excluding deleted ones
            var existingTasks = new Dictionary<System.Guid, TaskDTO>();

            IDictionary<string, ColumnDefinitionDTO> columnDefinitions;

            using (var connection = ConnectionFactory.GetConnection())
            {
                // Keys column definitions without regard to case, so an attribute key that differs
                // only in case from the stored ColumnName still maps to it. A duplicate ColumnName
                // would throw.
                columnDefinitions = connection
                    .Query<ColumnDefinitionDTO>(ColumnDefinitionQuery)
                    .ToDictionary(
                        c => c.ColumnName,
                        c => new ColumnDefinitionDTO
                        {
                            ColumnName = c.ColumnName,
                            ColumnType = c.ColumnType,
                            ControlType = c.ControlType,
                            KeyColumnName = c.KeyColumnName
                        }, StringComparer.OrdinalIgnoreCase);
            }

            if (taskIdStrings.Any())
            {
                using (var connection = ConnectionFactory.GetConnection())
                {
                    // Tasks already in the table are found here and routed to Update instead of
                    // being inserted again. ConfigurableFields is not copied, because Insert never
                    // merges field changes.
                    existingTasks = connection
                                        .Query<TaskDTO>(string.Format(TempDbUtility.ParseQueryForTempDb(ExistingTaskQuery, resourceId, projectId, true), string.Join(",", taskIdStrings)))
                                        .ToDictionary(
                                        t => t.TaskId,
                                        t => new TaskDTO
                                        {
                                            TaskId = t.TaskId,
                                            Name = t.Name,
                                            WBS = t.WBS,
                                            WBSOrder = t.WBSOrder,
                                            UserAction = t.UserAction
                                        });
                }
            }

            // the reason why we do an intersect on existing task IDs is because
            // we need to validate if the incoming tasks are new tasks or an update to existing tasks
            var tasksToUpdate = taskList.Where(t => existingTasks.ContainsKey(t.TaskId));
            // Both sequences are lazy, but existingTasks is not modified afterwards, so each gives
            // the same split wherever it is enumerated.
            var tasksToInsert = taskList.Where(t => !existingTasks.ContainsKey(t.TaskId));

            // Existing tasks go through Update first, and Update also handles their assignments.
            if (tasksToUpdate.Any())
            {
                // update existing tasks
                Update(resourceId, projectId, tasksToUpdate);
            }

            // loop over task to insert
            foreach (var task in tasksToInsert)
            {
                // Skips assignments flagged DeleteTask and gives an empty TaskAssignmentId a new
                // GUID. The assignments are only queued here and are inserted after every task row
                // is written.
                task.Assignments
                    .Where(ta => !ta.DeleteTask)
                    .ToList()
                    .ForEach(ta => freshAssignments.Add(new TaskAssignmentModel
                    {
                        TaskId = task.TaskId,
                        TaskAssignmentId = ta.TaskAssignmentId == System.Guid.Empty ? System.Guid.NewGuid() : ta.TaskAssignmentId,
                        PlannedStart = ta.PlannedStart,
                        PlannedFinish = ta.PlannedFinish,
                        PlannedEffort = ta.PlannedEffort,
                        Duration = ta.Duration,
                        Resource = ta.Resource,
                        Attributes = ta.Attributes,
                        EffortDistributions = ta.EffortDistributions,
                        FieldChanges = ta.FieldChanges,
                        ResourceRequest = ta.ResourceRequest
                    }));

                var insertTaskColumns = new List<string>();
                var insertTaskDateColumns = new List<string>();
                var insertTaskValues = new List<string>();
                var insertTaskDateValues = new List<string>();

                // create insert string

                var textParameterIndex = parameterCount;
                // Reserves four parameter numbers for Name, WBS, Predecessors and the field-change
                // JSON. For the first task in a batch these are P0 to P3, the planned values take
                // P4 to P6, and attribute parameters start at P7.
                parameterCount += 4;
                var insertQueryString = string.Format(
                    TempDbUtility.ParseQueryForTempDb(InsertTaskValuesQuery, resourceId, projectId, true),
                    task.Id,
                    task.TaskId,
                    "@P" + textParameterIndex,
                    "@P" + (textParameterIndex + 1),
                    task.Draft ? "0x1" : "0x0",
                    task.Duration,
                    task.WorkingDays,
                    "@P" + (textParameterIndex + 2),
                    "@P" + (textParameterIndex + 3));

                dynamicParameters.Add(string.Format("P{0}", textParameterIndex), task.Name);
                // Sends WBS and Predecessors as non-Unicode (IsAnsi) strings, with null turned
                // into an empty string; Name is passed as given.
                dynamicParameters.Add(string.Format("P{0}", textParameterIndex + 1), new DbString { Value = task.WBS ?? string.Empty, IsAnsi = true });
                dynamicParameters.Add(string.Format("P{0}", textParameterIndex + 2), new DbString { Value = task.Predecessors ?? string.Empty, IsAnsi = true });
                // Stores the incoming FieldChanges as JSON without merging them with anything
                // already stored.
                dynamicParameters.Add(string.Format("P{0}", textParameterIndex + 3), JsonConvert.SerializeObject(task.FieldChanges));

                // i walks the same three numbers that the format call below takes with
                // parameterCount++, so each planned value binds to the placeholder built for it.
                var i = parameterCount;
                var insertTaskPlannedValues = string.Format(
                    InsertTaskPlannedValuesQuery,
                    "@P" + parameterCount++,
                    "@P" + parameterCount++,
                    "@P" + parameterCount++);

                dynamicParameters.Add(string.Format("p{0}", i++), task.PlannedStart);
                dynamicParameters.Add(string.Format("p{0}", i++), task.PlannedFinish);
                dynamicParameters.Add(string.Format("p{0}", i), task.PlannedEffort);

                // Only non-null attribute values whose key has a column definition produce
                // columns. Unknown keys, and column types not listed in the switch, are ignored.
                if (task.Attributes != null && task.Attributes.Any())
                {
                    foreach (var property in ((IDictionary<string, object>)task.Attributes).Where(a => a.Value != null))
                    {
                        if (columnDefinitions.ContainsKey(property.Key))
                        {
                            var columnDefinition = columnDefinitions[property.Key];

                            switch (columnDefinition.ColumnType)
                            {
                                case "bit":
                                    insertTaskColumns.Add(string.Format("[{0}]", property.Key));
                                    // Bit values are written as 0x1/0x0 literals, and int values
                                    // as decimal text, so neither uses a parameter.
                                    insertTaskValues.Add((bool)property.Value ? "0x1" : "0x0");
                                    break;

                                case "int":
                                    insertTaskColumns.Add(string.Format("[{0}]", property.Key));
                                    // The value may arrive boxed as either long or int; any other
                                    // boxed type throws on the cast.
                                    insertTaskValues.Add((property.Value is long) ? ((long)property.Value).ToString() : ((int)property.Value).ToString());
                                    break;

                                case "nvarchar":
                                    // handle grid
                                    if (columnDefinition.ControlType == 5)
                                    {
                                        var lookupKey = columnDefinition.KeyColumnName;
                                        // When ControlType is 5, the value is text holding a JSON
                                        // array whose items are read through their 'id' and 'name'
                                        // members. An empty array adds no columns at all.
                                        var lookupArray = JArray.Parse(property.Value.ToString());

                                        // only if we have a lookup array with values do we do the following statements
                                        if (lookupArray.Any())
                                        {
                                            // if lookup array contains only one item then we do normal nvarchar insert
                                            if (lookupArray.Count == 1)
                                            {
                                                var lookupItem = lookupArray[0];

                                                insertTaskColumns.Add(string.Format("[{0}]", lookupKey));
                                                // The key column gets the item's id converted to a
                                                // GUID and quoted as a literal; the display column
                                                // gets the name as a parameter.
                                                insertTaskValues.Add(string.Format("'{0}'", lookupItem["id"].ToObject(typeof(System.Guid))));

                                                insertTaskColumns.Add(string.Format("[{0}]", property.Key));
                                                insertTaskValues.Add(string.Format("@P{0}", parameterCount));

                                                dynamicParameters.Add(string.Format("P{0}", parameterCount++), ((object)lookupItem["name"]).ToString());
                                            }
                                            else
                                            {
                                                var lookupItemKeys = new List<string>();
                                                var lookupItemValues = new List<string>();
                                                foreach (var lookupItem in lookupArray)
                                                {
                                                    lookupItemKeys.Add(((object)lookupItem["id"].ToObject(typeof(System.Guid))).ToString());
                                                    lookupItemValues.Add(((object)lookupItem["name"]).ToString());
                                                }

                                                insertTaskColumns.Add(string.Format("[{0}]", lookupKey));
                                                // With several items, the key column gets the ids
                                                // joined by commas, and the display column gets the
                                                // names joined by '|2||'. For example, names A and B
                                                // become 'A|2||B'.
                                                insertTaskValues.Add(string.Format("'{0}'", string.Join(",", lookupItemKeys)));

                                                insertTaskColumns.Add(string.Format("[{0}]", property.Key));
                                                insertTaskValues.Add(string.Format("@P{0}", parameterCount));  //Commas happen to be a common device to represent multi-choice drop-downs in Albezo, and therefore there is no way to safely split these values on commas.

                                                dynamicParameters.Add(string.Format("P{0}", parameterCount++), string.Join("|2||", lookupItemValues));
                                            }
                                        }
                                    }
                                    else
                                    {
                                        if (property.Value != null)
                                        {
                                            insertTaskColumns.Add(string.Format("[{0}]", property.Key));
                                            insertTaskValues.Add(string.Format("@P{0}", parameterCount));

                                            // Plain nvarchar values are bound as parameters, and
                                            // the cast requires the value to be a string.
                                            dynamicParameters.Add(string.Format("P{0}", parameterCount++), (string)property.Value);
                                        }
                                    }

                                    break;

                                // treat datetime and decimal values as a query parameter
                                case "datetime":
                                case "decimal":
                                    // Datetime and decimal values go into separate lists because
                                    // they come last in the composed statement, in the piece that
                                    // also closes the parenthesis.
                                    insertTaskDateColumns.Add(string.Format("[{0}]", property.Key));
                                    insertTaskDateValues.Add(string.Format("@P{0}", parameterCount));

                                    dynamicParameters.Add(string.Format("P{0}", parameterCount++), property.Value);
                                    break;
                            }
                        }
                    }
                }

                // Assembles the pieces in order: the column-list opening, planned columns,
                // attribute columns, date columns plus ')', then the VALUES opening, planned
                // values, attribute values, and date values plus ')'. Each column list is built in
                // step with its value list, which keeps columns and values paired. With one bit
                // attribute the tail looks like: DeleteTask , PlannedStart, PlannedFinish,
                // PlannedEffort , [Billable] ) VALUES (... 0x1 , @P4, @P5, @P6 , 0x1 ).
                insertQueryAdditionalParameters.Add(string.Format(
                    "{0} {1} {2} {3} {4} {5} {6} {7}",
                    TempDbUtility.ParseQueryForTempDb(InsertTaskQuery, resourceId, projectId, true),
                    InsertTaskPlannedQuery,
                    insertTaskColumns.Any() ? string.Format(", {0}", string.Join(",", insertTaskColumns)) : string.Empty,
                    insertTaskDateColumns.Any() ? string.Format(", {0})", string.Join(",", insertTaskDateColumns)) : ")",
                    insertQueryString,
                    insertTaskPlannedValues,
                    insertTaskValues.Any() ? string.Format(", {0}", string.Join(",", insertTaskValues)) : string.Empty,
                    insertTaskDateValues.Any() ? string.Format(", {0})", string.Join(",", insertTaskDateValues)) : ")"));

                // if we have more than 1000 parameters then break into chunks
                if (parameterCount >= 1000 && insertQueryAdditionalParameters.Any())
                {
                    // The flush happens after the task that brings the count to 1000 or more, so a
                    // batch can exceed 1000 by whatever that task added. Numbering then restarts
                    // at P0 with a fresh parameter set.
                    using (var connection = ConnectionFactory.GetConnection())
                    {
                        connection.Execute(string.Join(";", insertQueryAdditionalParameters), dynamicParameters);
                    }

                    // reset parameter count and dynamic parameters
                    parameterCount = 0;
                    dynamicParameters = new DynamicParameters();

                    // reset the insert string
                    insertQueryAdditionalParameters = new List<string>();
                }
            }

            // if we still have insert queries then execute them
            if (insertQueryAdditionalParameters.Any())
            {
                using (var connection = ConnectionFactory.GetConnection())
                {
                    // Executes, as one batch, the statements left over since the last flush.
                    connection.Execute(string.Join(";", insertQueryAdditionalParameters), dynamicParameters);
                }
            }

            if (freshAssignments.Any())
            {
                var taskAssignmentsRepo = new TempDbTaskAssignmentsRepository();
                // Inserts assignments only after every task row has been written.
                taskAssignmentsRepo.Insert(resourceId, projectId, freshAssignments);
            }
        }

        public void ReleaseLock(System.Guid resourceId, System.Guid projectId)
        {
            // Releases the 'PPW' record lock for the project; resourceId is not used.
            RecordLockEntity.UnLockRecord("PPW", projectId, "PPW", false);
        }

        /// <summary>
        /// Rollup the general task header (ie rollup the task start/end dates, effort, etc.
        /// </summary>
        /// <param name="resourceId">resource id</param>
        /// <param name="projectId">project id</param>
        public void Rollup(System.Guid resourceId, System.Guid projectId, IEnumerable<TaskAssignmentModel> taskAssignments)
        {
            // Sends only assignments with a non-zero SourcePercentage; a null input sends an empty
            // list.
            var ids = taskAssignments != null ? taskAssignments.Where(x => x.SourcePercentage != decimal.Zero).ToList() : new List<TaskAssignmentModel>();

            var thisNode = new XElement("root");
            foreach (var item in ids)
            {
                thisNode.Add(new XElement("e", new XAttribute("id", item.TaskAssignmentId)));
            }

            using (var connection = ConnectionFactory.GetConnection())
            {
                // Passes the ids as one unformatted XML string such as <root><e id="..."
                // /></root>; with no ids the string is <root />.
                var dynamicParameters = new
                {
                    IDs = thisNode.ToString(SaveOptions.DisableFormatting),
                };

                connection.Execute(TempDbUtility.ParseQueryForTempDb("[~PPW_RollupProject]", resourceId, projectId, true), dynamicParameters, commandType: CommandType.StoredProcedure);
            }
        }

        public void SaveEffortDistributions(System.Guid resourceId, System.Guid projectId)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                // Each Save* method runs one stored procedure for this resource and project and
                // passes no parameters.
                connection.Execute(TempDbUtility.ParseQueryForTempDb("[~PPW_SaveEffortDistributions]", resourceId, projectId, true), commandType: CommandType.StoredProcedure);
            }
        }

        public void SaveOpenTaskRestrictions(System.Guid resourceId, System.Guid projectId)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                connection.Execute(TempDbUtility.ParseQueryForTempDb("[~PPW_SaveOpenTaskRestrictions]", resourceId, projectId, true), commandType: CommandType.StoredProcedure);
            }
        }

        public void SaveResourceRequests(System.Guid resourceId, System.Guid projectId)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                connection.Execute(TempDbUtility.ParseQueryForTempDb("[~PPW_SaveResourceRequests]", resourceId, projectId, true), commandType: CommandType.StoredProcedure);
            }
        }

        /// <summary>
        /// Serializes a given object into a string, and escapes it for sql.
        /// </summary>
        /// <param name="obj">The object that will be serialized.</param>
        /// <returns></returns>
        internal static string SqlEscapeSerializedObject(object obj)
        {
            // Doubles every single quote so the JSON can sit inside a SQL string literal; for
            // example, it's becomes it''s.
            return JsonConvert.SerializeObject(obj).Replace("'", "''");
        }

        /// <summary>
        /// returns the list containing existing and changed field changes.
        /// The key is compared to determine whether the changed field is an update to an existing field and will update over the field.
        /// If the field value is new to the task then this field change is added to the collection.
        /// </summary>
        /// <param name="dictionaryExisting">The dictionary of existing tasks containing name, id, and jsonified configurable fields.</param>
        /// <param name="updatedTask">The incoming task containing updated configurable field values.</param>
        /// <returns></returns>
        internal static List<Albezo.WebApi.Models.ConfigurableFields.FieldChangeModel> UpdatedFieldChanges(Dictionary<System.Guid, TaskDTO> dictionaryExisting, TaskModel updatedTask)
        {
            // A null dictionary or null task yields an empty list rather than throwing.
            if (dictionaryExisting == null || updatedTask == null) { return new List<Albezo.WebApi.Models.ConfigurableFields.FieldChangeModel>(); }

            var updatedFieldChangesList = new List<Albezo.WebApi.Models.ConfigurableFields.FieldChangeModel>();
            if (dictionaryExisting.ContainsKey(updatedTask.TaskId))
            {
                // Collapses doubled quotes in the stored JSON before deserializing; a task missing
                // from the dictionary contributes no stored changes.
                updatedFieldChangesList.AddRange(JsonConvert.DeserializeObject<ICollection<Albezo.WebApi.Models.ConfigurableFields.FieldChangeModel>>(dictionaryExisting[updatedTask.TaskId].ConfigurableFields.Replace("''", "'")).ToList());
            }
            // Incoming changes win: a stored change is kept only when no incoming change has the
            // same FieldId. For example, incoming {A:new} with stored {A:old, B} returns {A:new,
            // B}.
            return updatedTask.FieldChanges.Concat(updatedFieldChangesList.FindAll(existing => updatedTask.FieldChanges.ToList().Find(updated => updated.FieldId.Equals(existing.FieldId)) == null)).ToList();
        }

        /// <summary>
        /// Update the specified tasks.
        /// </summary>
        /// <param name="resourceId">The resource identifier.</param>
        /// <param name="projectId">The project identifier.</param>
        /// <param name="tasks">The tasks.</param>
        public void Update(System.Guid resourceId, System.Guid projectId, IEnumerable<TaskModel> tasks)
        {
            // Returns before any query runs when tasks is null or empty.
            var taskList = tasks?.ToList() ?? new List<TaskModel>();

            if (!taskList.Any())
            {
                // Nothing to do.
                return;
            }

            var taskIdStrings = taskList.Select(t => string.Format("'{0}'", t.TaskId)).ToList();

            var updateQueryAdditionalParameters = new List<string>();

            var dynamicParameters = new DynamicParameters();

            var parameterCount = 0;

            // Collection of deleted assignments
            List<System.Guid> deletedAssignmentIds = new List<System.Guid>();

            // Collection of new assignments
            List<TaskAssignmentModel> freshAssignments = new List<TaskAssignmentModel>();

            // Collection of existing, non-deleted assignments that are updated
            List<TaskAssignmentModel> preservedAssignments = new List<TaskAssignmentModel>();

            List<TaskAssignmentDTO> existingAssignments = new List<TaskAssignmentDTO>();

            // Collection of existing tasks, excluding deleted ones
            var existingTasks = new Dictionary<System.Guid, TaskDTO>();

            IDictionary<string, ColumnDefinitionDTO> columnDefinitions;

            using (var connection = ConnectionFactory.GetConnection())
            {
                columnDefinitions = connection
                    .Query<ColumnDefinitionDTO>(ColumnDefinitionQuery)
                    .ToDictionary(
                        c => c.ColumnName,
                        c => new ColumnDefinitionDTO
                        {
                            ColumnName = c.ColumnName,
                            ColumnType = c.ColumnType,
                            ControlType = c.ControlType,
                            KeyColumnName = c.KeyColumnName
                        }, StringComparer.OrdinalIgnoreCase);
            }
            
            if (taskIdStrings.Any())
            {
                using (var connection = ConnectionFactory.GetConnection())
                {
                    // Existing assignments decide whether each incoming assignment is deleted,
                    // inserted or updated. Rows already flagged 'D' are left out by the query, so
                    // they count as absent.
                    connection
                        .Query<TaskAssignmentDTO>( // this query excludes deleted assignments
                            string.Format(TempDbUtility.ParseQueryForTempDb(ExistingAssignmentQuery, resourceId, projectId, true), string.Join(",", taskIdStrings)))
                        .ToList()
                        .ForEach(ta => existingAssignments.Add(new TaskAssignmentDTO()
                        {
                            ResourceId = ta.ResourceId,
                            TaskAssignmentId = ta.TaskAssignmentId,
                            TaskId = ta.TaskId,
                            UserAction = ta.UserAction,
                            ConfigurableFields = ta.ConfigurableFields
                        }));
                }

                using (var connection = ConnectionFactory.GetConnection())
                {
                    // Unlike Insert, copies ConfigurableFields, because UpdatedFieldChanges merges
                    // the stored values with the incoming ones.
                    existingTasks = connection
                        .Query<TaskDTO>(string.Format(TempDbUtility.ParseQueryForTempDb(ExistingTaskQuery, resourceId, projectId, true), string.Join(",", taskIdStrings)))
                        .ToDictionary(
                            t => t.TaskId,
                            t => new TaskDTO
                            {
                                TaskId = t.TaskId,
                                Name = t.Name,
                                WBS = t.WBS,
                                WBSOrder = t.WBSOrder,
                                UserAction = t.UserAction,
                                ConfigurableFields = t.ConfigurableFields
                            });
                }
            }

            foreach (var task in taskList)
            {
                // An assignment is deleted when flagged DeleteTask and present in
                // existingAssignments, fresh when unflagged and absent, and preserved when
                // unflagged and present. A flagged assignment that is absent is ignored.
                task.Assignments
                    .Where(ta =>
                        ta.DeleteTask && // Only those deleted by the incoming request.
                        existingAssignments.Any(x => x.TaskAssignmentId == ta.TaskAssignmentId)) // Only those already in the db.
                    .ToList()
                    .ForEach(ta => deletedAssignmentIds.Add(ta.TaskAssignmentId));

                // Gives fresh assignments a new GUID when their id is empty, as Insert does.
                task.Assignments
                    .Where(ta =>
                        !ta.DeleteTask && // Only those not deleted by the incoming request.
                        existingAssignments.All(x => x.TaskAssignmentId != ta.TaskAssignmentId)) // Only those not already in the db.
                    .ToList()
                    .ForEach(ta => freshAssignments.Add(new TaskAssignmentModel
                    {
                        TaskId = task.TaskId,
                        TaskAssignmentId = ta.TaskAssignmentId == System.Guid.Empty ? System.Guid.NewGuid() : ta.TaskAssignmentId,
                        PlannedStart = ta.PlannedStart,
                        PlannedFinish = ta.PlannedFinish,
                        PlannedEffort = ta.PlannedEffort,
                        Duration = ta.Duration,
                        Resource = ta.Resource,
                        Attributes = ta.Attributes,
                        EffortDistributions = ta.EffortDistributions,
                        FieldChanges = ta.FieldChanges,
                        ResourceRequest = ta.ResourceRequest
                    }));

                // build dict for use with UpdatedFieldChanges() to get complete list of field changes
                var dictionaryExistingAssignments = existingAssignments.ToDictionary(
                    existing => existing.TaskAssignmentId,
                    existing => new TaskAssignmentDTO
                    {
                        ResourceId = existing.ResourceId,
                        TaskAssignmentId = existing.TaskAssignmentId,
                        TaskId = existing.TaskId,
                        UserAction = existing.UserAction,
                        ConfigurableFields = existing.ConfigurableFields
                    });

                // Preserved assignments keep their id and get their field changes merged by
                // TempDbTaskAssignmentsRepository.UpdatedFieldChanges against the stored
                // assignment rows.
                task.Assignments
                    .Where(ta =>
                        !ta.DeleteTask && // Only those not deleted by the incoming request.
                        existingAssignments.Any(x => x.TaskAssignmentId == ta.TaskAssignmentId)) // Only those already in the db.
                    .ToList()
                    .ForEach(ta => preservedAssignments.Add(new TaskAssignmentModel
                    {
                        TaskId = task.TaskId,
                        TaskAssignmentId = ta.TaskAssignmentId,
                        PlannedStart = ta.PlannedStart,
                        PlannedFinish = ta.PlannedFinish,
                        PlannedEffort = ta.PlannedEffort,
                        Duration = ta.Duration,
                        Resource = ta.Resource,
                        Attributes = ta.Attributes,
                        EffortDistributions = ta.EffortDistributions,
                        FieldChanges = TempDbTaskAssignmentsRepository.UpdatedFieldChanges(dictionaryExistingAssignments, ta),
                        ResourceRequest = ta.ResourceRequest
                    }));

                // we need to see if this is a newly added task by the user
                // that initially did not exist in the ~tasks table
                var updateTaskValues = existingTasks.ContainsKey(task.TaskId) && existingTasks[task.TaskId].UserAction.Equals("I") ? "I" : "U";
                //We use db name as it can be different from Sandbox name with rename tool, but always keep updating sandbox name for priority
                var updateTaskColumnUpdate = existingTasks.ContainsKey(task.TaskId) && !task.ViewTask ? existingTasks[task.TaskId].Name ?? string.Empty : task.Name;

                // Any task whose stored UserAction is not 'I' gets 'U', including a task absent
                // from existingTasks. The name bound below comes from the stored row when the task
                // exists and ViewTask is false, and otherwise from the request.
                var updateTaskColumns = new List<string>();
                var updateTaskDateColumns = new List<string>();
                // Uses the same numbering as Insert: four text parameters, then three planned
                // parameters, then attribute parameters.
                var textParameterIndex = parameterCount;
                parameterCount += 4;
                var updateQueryString = string.Format(
                    TempDbUtility.ParseQueryForTempDb(UpdateTaskQuery, resourceId, projectId, true),
                    updateTaskValues,
                    "@P" + textParameterIndex,
                    "@P" + (textParameterIndex + 1),
                    task.Draft ? "0x1" : "0x0",
                    task.Duration,
                    "@P" + (textParameterIndex + 2),
                    "@P" + (textParameterIndex + 3));

                dynamicParameters.Add(string.Format("P{0}", textParameterIndex), updateTaskColumnUpdate);
                dynamicParameters.Add(string.Format("P{0}", textParameterIndex + 1), new DbString { Value = task.WBS ?? string.Empty, IsAnsi = true });
                dynamicParameters.Add(string.Format("P{0}", textParameterIndex + 2), new DbString { Value = task.Predecessors ?? string.Empty, IsAnsi = true });
                // ConfigurableFields receives the merge of incoming and stored field changes, not
                // just the incoming ones.
                dynamicParameters.Add(string.Format("P{0}", textParameterIndex + 3), JsonConvert.SerializeObject(UpdatedFieldChanges(existingTasks, task)));

                var i = parameterCount;
                var updateTaskPlanned = string.Format(
                    UpdateTaskPlannedQuery,
                    "@P" + parameterCount++,
                    "@P" + parameterCount++,
                    "@P" + parameterCount++);

                dynamicParameters.Add(string.Format("p{0}", i++), task.PlannedStart);
                dynamicParameters.Add(string.Format("p{0}", i++), task.PlannedFinish);
                dynamicParameters.Add(string.Format("p{0}", i), task.PlannedEffort);


                if (task.Attributes != null && task.Attributes.Any())
                {
                    // Unlike Insert, null values are not filtered out: nvarchar, grid, bit and
                    // int columns are set to NULL.
                    foreach (var property in ((IDictionary<string, object>)task.Attributes))
                    {
                        if (columnDefinitions.ContainsKey(property.Key))
                        {
                            var columnDefinition = columnDefinitions[property.Key];

                            switch (columnDefinition.ColumnType)
                            {
                                case "bit":
                                    // A null bit value becomes NULL, and any other value becomes a
                                    // 0x1/0x0 literal.
                                    updateTaskColumns.Add(
                                        string.Format(
                                            "[{0}]={1}",
                                            property.Key,
                                            property.Value == null ? "NULL" : (bool)property.Value ? "0x1" : "0x0"));

                                    break;

                                case "int":
                                    // Uses a long value as is and casts any other non-null value
                                    // to int.
                                    updateTaskColumns.Add(
                                        string.Format(
                                            "[{0}]={1}",
                                            property.Key,
                                            property.Value == null ? "NULL" : ((property.Value as long?) ?? (int)property.Value).ToString()));
                                    break;

                                case "nvarchar":
                                    // handle grid
                                    if (columnDefinition.ControlType == 5)
                                    {
                                        var lookupKey = columnDefinition.KeyColumnName;

                                        // Treats a null grid value as an empty array, which sets
                                        // both the key column and the display column to NULL.
                                        var lookupArray = property.Value != null ? JArray.Parse(property.Value.ToString()) : new JArray();

                                        if (lookupArray.Any())
                                        {
                                            // if lookup array contains only one item then we do normal nvarchar insert
                                            if (lookupArray.Count == 1)
                                            {
                                                var lookupItem = lookupArray[0];

                                                // Writes the key column as a quoted literal and the
                                                // display column as a parameter in one
                                                // comma-separated SET fragment.
                                                updateTaskColumns.Add(
                                                    string.Format(
                                                        "[{0}]='{1}', [{2}]=@P{3}",
                                                        lookupKey,
                                                        lookupItem["id"].ToObject(typeof(System.Guid)),
                                                        property.Key,
                                                        parameterCount));

                                                dynamicParameters.Add(string.Format("P{0}", parameterCount++), ((object)lookupItem["name"]).ToString());
                                            }
                                            else
                                            {
                                                var lookupItemKeys = new List<string>();
                                                var lookupItemValues = new List<string>();
                                                foreach (var lookupItem in lookupArray)
                                                {
                                                    lookupItemKeys.Add(((object)lookupItem["id"].ToObject(typeof(System.Guid))).ToString());
                                                    lookupItemValues.Add(((object)lookupItem["name"]).ToString());
                                                }

                                                updateTaskColumns.Add(
                                                    string.Format(
                                                        "[{0}]='{1}', [{2}]=@P{3}",
                                                        lookupKey,
                                                        string.Join(",", lookupItemKeys),
                                                        property.Key,
                                                        parameterCount));

                                                dynamicParameters.Add(string.Format("P{0}", parameterCount++), string.Join("|2||", lookupItemValues));  //Commas happen to be a common device to represent multi-choice drop-downs in Albezo, and therefore there is no way to safely split these values on commas.
                                            }
                                        }
                                        else
                                        {
                                            updateTaskColumns.Add(
                                                string.Format(
                                                    "[{0}]=NULL, [{1}]=NULL",
                                                    lookupKey,
                                                    property.Key));
                                        }
                                    }
                                    else
                                    {
                                        if (property.Value == null)
                                        {
                                            updateTaskColumns.Add(
                                                    string.Format(
                                                        "[{0}]=NULL",
                                                        property.Key));
                                            // This break leaves the switch, so a null value
                                            // reserves no parameter number.
                                            break;
                                        }
                                        updateTaskColumns.Add(
                                            string.Format(
                                                "[{0}]=@P{1}",
                                                property.Key,
                                                parameterCount));

                                        dynamicParameters.Add(string.Format("P{0}", parameterCount++), (string)property.Value);
                                    }

                                    break;

                                // treat datetime and decimal values as a query parameter
                                case "datetime":
                                case "decimal":
                                    // Binds datetime and decimal columns as parameters even when
                                    // the value is null, then appends them after the other
                                    // attribute assignments.
                                    updateTaskDateColumns.Add(
                                        string.Format(
                                            "[{0}]=@P{1}",
                                            property.Key,
                                            parameterCount));

                                    dynamicParameters.Add(string.Format("P{0}", parameterCount++), property.Value);
                                    break;
                            }
                        }
                    }
                }

                // Produces 'UPDATE [~Tasks] SET ... WHERE TaskId=...; UPDATE [~TaskAssignment]
                // ...', so each task's assignments are synchronised right after the task row
                // changes, within the same batch.
                updateQueryAdditionalParameters.Add(
                    string.Format(
                        "{0} {1} {2} {3} {4}; {5}",
                        updateQueryString,
                        updateTaskPlanned,
                        updateTaskColumns.Any() ? string.Format(", {0}", string.Join(",", updateTaskColumns)) : string.Empty,
                        updateTaskDateColumns.Any() ? string.Format(", {0}", string.Join(",", updateTaskDateColumns)) : string.Empty,
                        string.Format(UpdateTaskWhereClause, task.TaskId),
                        string.Format(TempDbUtility.ParseQueryForTempDb(UpdateAssignmentQuery, resourceId, projectId, true), task.TaskId)));

                // if we have more than 1000 parameters then break into chunks
                if (parameterCount >= 1000)
                {
                    // Chunks the same way as Insert: the batch runs once the count reaches 1000,
                    // and numbering restarts at P0.
                    if (updateQueryAdditionalParameters.Any())
                    {
                        using (var connection = ConnectionFactory.GetConnection())
                        {
                            connection.Execute(string.Join(";", updateQueryAdditionalParameters), dynamicParameters);
                        }
                    }

                    // reset parameter count and dynamic parameters
                    parameterCount = 0;
                    dynamicParameters = new DynamicParameters();

                    // reset the updateQueryString
                    updateQueryAdditionalParameters = new List<string>();
                }
            }

            // if we still have update queries then execute them
            if (updateQueryAdditionalParameters.Any())
            {
                using (var connection = ConnectionFactory.GetConnection())
                {
                    connection.Execute(string.Join(";", updateQueryAdditionalParameters), dynamicParameters);
                }
            }

            // Assignment changes run after all task statements: deletes first, then inserts, then
            // updates, each through its own repository instance.
            if (deletedAssignmentIds.Any())
            {
                var taskAssignmentsRepo = new TempDbTaskAssignmentsRepository();
                taskAssignmentsRepo.Delete(resourceId, projectId, deletedAssignmentIds);
            }

            if (freshAssignments.Any())
            {
                var taskAssignmentsRepo = new TempDbTaskAssignmentsRepository();
                taskAssignmentsRepo.Insert(resourceId, projectId, freshAssignments);
            }

            if (preservedAssignments.Any())
            {
                var taskAssignmentsRepo = new TempDbTaskAssignmentsRepository();
                taskAssignmentsRepo.Update(resourceId, projectId, preservedAssignments);
            }
        }

        public void UpdateTempDBPostSave(System.Guid resourceId, System.Guid projectId, bool executeInProcess)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                var dynamicParameters = new
                {
                    ExecuteInProcess = executeInProcess,
                };

                // ExecuteInProcess is the only parameter passed to [~PPW_UpdateTempDBPostSave].
                connection.Execute(TempDbUtility.ParseQueryForTempDb("[~PPW_UpdateTempDBPostSave]", resourceId, projectId, true), dynamicParameters, commandType: CommandType.StoredProcedure);
            }
        }

        public void RollupProject(System.Guid projectId)
        {
            // Delegates to CheckCommand.RollupProject with only the project id; no resource-scoped
            // table is involved.
            CheckCommand.RollupProject(projectId);
        }

        public int ValidateDeletion(
            System.Guid resourceId,
            System.Guid projectId,
            string xml,
            bool editPastPeriod )
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                var dynamicParameters = new
                {
                    EditPastPeriod = editPastPeriod,
                    InvalidIds = xml,
                };

                // Passes the xml string as InvalidIds alongside EditPastPeriod; ExecuteScalar
                // returns the first column of the first row converted to int.
                return connection.ExecuteScalar<int>(TempDbUtility.ParseQueryForTempDb("[~PPW_ValidateDeletion]", resourceId, projectId, true), dynamicParameters, commandType: CommandType.StoredProcedure);
            }
        }

        private static EffortDistributionModel CreateEffortDistribution(IDictionary<string, object> item)
        {
            // Effort must arrive as decimal and OffsetDate as int, which is what DATEDIFF produces
            // in SelectTaskAssignmentDistributionQuery.
            return new EffortDistributionModel
            {
                Effort = (decimal)item["Effort"],
                OffsetDate = (int)item["OffsetDate"]
            };
        }

        private static TaskAssignmentModel CreateTaskAssignmentModel(IDictionary<string, object> item)
        {
            // Maps UserAction 'D' to DeleteTask and 'U' to EditTask using a case-sensitive ordinal
            // comparison. A null UserAction counts as blank, so both stay false.
            var userAction = ((string)item["UserAction"]) ?? string.Empty;
            // Attributes takes every column not named in BaseModelPropertyNames, so extra columns
            // in SelectTaskAssignmentColumns appear there without code changes. Name comes from
            // TaskName, and TaskRestriction comes from the batch variable.
            return new TaskAssignmentModel
            {
                Attributes = item.Where(x => !BaseModelPropertyNames.Value.Contains(x.Key)).ToDictionary(x => x.Key, x => x.Value),
                DeleteTask = userAction.Equals("D", StringComparison.Ordinal),
                Draft = (bool)item["Draft"],
                Duration = (short)item["Duration"],
                EditTask = userAction.Equals("U", StringComparison.Ordinal),
                FieldChanges = string.IsNullOrEmpty((string)item["ConfigurableFields"]) ? new List<Albezo.WebApi.Models.ConfigurableFields.FieldChangeModel>() : JsonConvert.DeserializeObject<ICollection<Albezo.WebApi.Models.ConfigurableFields.FieldChangeModel>>(((string)item["ConfigurableFields"]).Replace("''", "'")),
                Id = (int)item["Id"],
                PlannedEffort = (decimal)item["PlannedEffort"],
                PlannedStart = (DateTime)item["PlannedStart"],
                PlannedFinish = (DateTime)item["PlannedFinish"],
                Name = (string)item["TaskName"],
                Resource = new IdentityModel<System.Guid>()
                {
                    Id = (System.Guid)item["ResourceId"],
                    Name = (string)item["Resource"]
                },
                TaskAssignmentId = (System.Guid)item["TaskAssignmentId"],
                WorkingDays = (int)item["WorkingDays"],
                TaskRestriction = (bool)item["TaskRestriction"]
            };
        }

        private static TaskModel CreateTaskModel(IDictionary<string, object> item)
        {
            // Uses the same UserAction mapping as assignments; tasks additionally carry Activate
            // and ViewTask from their row.
            var userAction = ((string)item["UserAction"]) ?? string.Empty;
            return new TaskModel
            {
                Attributes = item.Where(x => !BaseModelPropertyNames.Value.Contains(x.Key)).ToDictionary(x => x.Key, x => x.Value),
                Activate = (bool)item["Activate"],
                DeleteTask = userAction.Equals("D", StringComparison.Ordinal),
                Draft = (bool)item["Draft"],
                Duration = (short)item["Duration"],
                ViewTask = (bool)item["ViewTask"],
                EditTask = userAction.Equals("U", StringComparison.Ordinal),
                FieldChanges = JsonConvert.DeserializeObject<ICollection<Albezo.WebApi.Models.ConfigurableFields.FieldChangeModel>>(((string)item["ConfigurableFields"]).Replace("''", "'")),
                Id = (int)item["Id"],
                Name = (string)item["Name"],
                PlannedEffort = (decimal)item["PlannedEffort"],
                PlannedStart = (DateTime)item["PlannedStart"],
                PlannedFinish = (DateTime)item["PlannedFinish"],
                Predecessors = (string)item["Predecessors"],
                TaskId = (System.Guid)item["TaskId"],
                WBS = (string)item["WBS"],
                WorkingDays = (int)item["WorkingDays"],
            };
        }

        private static HashSet<string> GetPropertyNames<T>() where T : new()
        {
            // Type.GetProperties returns only public properties. 'ConfigurableFields' is added
            // through the collection initializer so the raw JSON column never lands in Attributes.
            return new HashSet<string>(typeof(T).GetProperties().Select(x => x.Name)) { "ConfigurableFields" };
        }
    }
}
