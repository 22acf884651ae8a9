/*
 * Keeps task assignments in the [~TaskAssignment] family of tables in step with incoming models:
 * their fixed columns, configurable-field JSON, column-mapped attribute values, resource requests
 * and effort distributions. It also hands effort-distribution and planned/actual work to stored
 * procedures as XML built from the ids it is given. Insert sorts models into ids already present,
 * which it passes to Update, and new ones, for which it first loads column definitions, resource
 * workgroups and task data. Insert and Update each add statements to a shared list and a
 * DynamicParameters set indexed by a running counter, sending a batch once the counter reaches
 * 1000 and once more at the end. Both then pass assignments that carry effort distributions to
 * PreserveEffortDistributions, which batches by distribution count instead.
 */
namespace Albezo.BusinessServices.Repositories.Tasks
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Dynamic;
    using System.Linq;
    using System.Xml.Linq;

    using Albezo.BusinessServices.ConfigurableFields;
    using Albezo.CommonServices;
    using Albezo.CommonServices.Extensions;
    using Albezo.CommonServices.Framework;
    using Albezo.WebApi.Models.ConfigurableFields;
    using Albezo.WebApi.Models.Task;

    using Dapper;

    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// Task Assignments Repository
    /// </summary>
    public class TempDbTaskAssignmentsRepository : ITempDbTaskAssignmentsRepository
    {
        /// <summary>
        /// Column Definition Query
        /// </summary>
        private const string ColumnDefinitionQuery = @"
            SELECT t.ColumnName, ISNULL(t.KeyColumnName,'') AS KeyColumnName, t.ControlType, t.ColumnType
            FROM TblColumnDefinition t WITH (NOLOCK)
            WHERE t.Entity = 'TaskAssignment' AND t.TableName NOT IN ('UDFCode', 'UDFText', 'UDFNumber', 'UDFDate')
            AND t.ColumnName NOT IN ('DisplayOrder', 'Resource', 'TaskName', 'TaskId', 'PlannedStart', 'PlannedFinish', 'PlannedEffort', 'Duration', 'WBS', 'WBSOrder', 'Draft')
            ORDER BY t.ColumnName";

        /// <summary>
        /// Delete Assignment Query
        /// </summary>
        private const string DeleteAssignmentQuery = @"
            UPDATE [~TaskAssignment] SET UserAction='D' WHERE TaskAssignmentId IN ({0});
            DELETE [~DailyDistribution]
            FROM [~TaskAssignment] ta WITH (NOLOCK)
            INNER JOIN [~DailyDistribution] d WITH (NOLOCK) ON ta.TaskAssignmentId=d.TaskAssignmentId
            WHERE ta.TaskAssignmentId IN ({0})";

        /// <summary>
        /// Existing Assignment Query
        /// </summary>
        private const string ExistingAssignmentQuery =
            "SELECT TaskId, TaskAssignmentId, ResourceId, UserAction, ISNULL(ConfigurableFields, '[]') AS ConfigurableFields FROM [~TaskAssignment] WITH (NOLOCK) WHERE TaskAssignmentId IN ({0})";

        /// <summary>
        /// Inherit From Task Query
        /// </summary>
        private const string InheritTaskQuery = @"
            UPDATE [~TaskAssignment]
            SET [FunctionId] = ISNULL(ta.[FunctionId], t.[FunctionId]),
                [Function] = ISNULL(ta.[Function], t.[Function]),
                [BillingRoleId] = ISNULL(ta.[BillingRoleId], t.[BillingRoleId]),
                [BillingRole] = ISNULL(ta.[BillingRole], t.[BillingRole]),
                [StatusNotRequired] = ISNULL(ta.[StatusNotRequired], t.[StatusNotRequired]),
                [IncludeInRD] = ISNULL(ta.[IncludeInRD], t.[IncludeInRD])
            FROM [~TaskAssignment] ta WITH (NOLOCK)
            INNER JOIN [~Tasks] t WITH (NOLOCK) on ta.TaskId = t.TaskId
            WHERE ta.TaskAssignmentId = '{0}'
            ";

        /// <summary>
        /// Insert Assignment Planned Query
        /// </summary>
        private const string InsertAssignmentPlannedQuery = ", PlannedStart, PlannedFinish, PlannedEffort, ConversionToDay";

        /// <summary>
        /// Insert Assignment Planned Values Query
        /// </summary>
        private const string InsertAssignmentPlannedValuesQuery = ", {0}, {1}, {2}, {3}";

        /// <summary>
        /// Insert Assignment Query
        /// </summary>
        private const string InsertAssignmentQuery = @"INSERT INTO [~TaskAssignment] (DisplayOrder, ContainsMetadataViolation, Filtered, UserAction, TaskAssignmentId, TaskId, Id, TaskName,
                                                ResourceId, Resource, Duration, WorkingDays, WorkgroupId, Workgroup, GlobalWorkgroupId, GlobalWorkgroup, WBS, WBSOrder, Draft, ConfigurableFields";

        /// <summary>
        /// Insert Assignment Values Query
        /// </summary>
        private const string InsertAssignmentValuesQuery = @"VALUES ({0}, 0x0, 0x1, 'I', '{1}', '{2}', {0}, N'{3}',
                                                    '{4}', N'{5}', {6}, {7}, '{8}', N'{9}', '{10}', N'{11}', N'{12}', {13}, {14}, N'{15}'";

        /// <summary>
        /// Resource Query
        /// </summary>
        private const string ResourceQuery = @"
        DECLARE @NULLID UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000', @TaskRestriction BIT=
(
    SELECT bo.RestrictTaskAssignments&e.AllowTaskResourceRequest
    FROM Project p WITH(NOLOCK)
         INNER JOIN Engagement e WITH(NOLOCK) ON e.EngagementId = p.EngagementId AND e.Deleted =0x0
         INNER JOIN BillingOfficeInvoiceDefaults bo WITH(NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId
    WHERE p.ProjectId = @Projectid AND p.Deleted = 0x0
);

SELECT r.ResourceId, 
       w.WorkgroupId, 
       w.Name AS Workgroup, 
       g.GlobalWorkgroupId, 
       g.Name AS GlobalWorkgroup,
       CASE
           WHEN rp.ConversionToDay > 0
           THEN rp.ConversionToDay
           ELSE w.ConversionToDay
       END AS ConversionToDay
FROM Resources r WITH(NOLOCK)
     INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON r.ResourceId = wm.ResourceId
                                                   AND wm.Historical = 0x0
     INNER JOIN Workgroup w WITH(NOLOCK) ON wm.WorkgroupId = w.WorkgroupId
     INNER JOIN GlobalWorkgroup g WITH(NOLOCK) ON wm.GlobalWorkgroupId = g.GlobalWorkgroupId
     INNER JOIN ResourcePayroll rp WITH(NOLOCK) ON rp.ResourceId = r.ResourceId
WHERE r.ResourceId IN ({0})
UNION ALL
SELECT @NULLID ResourceId, 
       @NULLID WorkgroupId, 
       '' Workgroup, 
       @NULLID GlobalWorkgroupId, 
       '' GlobalWorkgroup, 
       ss.ConversionToDay
FROM ServerSettings ss WITH(NOLOCK)
WHERE @TaskRestriction = 0x1
      AND @NULLID IN ({0})";

        /// <summary>
        /// Select Configurabale Fields
        /// </summary>
        private const string SelectConfigurableFieldsQuery =
            "SELECT TaskAssignmentId, UserAction, isNull(ConfigurableFields,'[]') ConfigurableFields FROM [~TaskAssignment] WITH (NOLOCK) Where UserAction <> 'D'; ";

        /// <summary>
        /// Task Query
        /// </summary>
        private const string TaskQuery = @"DECLARE @ConversionToDay NUMERIC(5,3) = (SELECT  CASE WHEN  ss.ConversionToDay=0 THEN 8 Else ss.ConversionToDay END FROM  ServerSettings ss WITH (NOLOCK)),
		@WorkgroupConversionToDay  NUMERIC(5,3)=  (SELECT wg.ConversionToDay FROM [~PPWSettings] ps WITH (NOLOCK)
        INNER JOIN Project p WITH (NOLOCK) ON  ps.ProjectId = p.ProjectId AND p.Deleted =0x0
        INNER JOIN Engagement e WITH (NOLOCK)  ON e.EngagementId = p.EngagementId AND e.Deleted=0x0
        INNER JOIN  Workgroup wg WITH (NOLOCK)  ON  wg.WorkgroupId  = e.AssociatedWorkgroup AND wg.Deleted =0x0)
		SELECT t.TaskId, t.Name, t.WBS, t.WBSOrder, t.Draft, CASE WHEN ISNULL(@WorkgroupConversionToDay,0) =0  THEN @ConversionToDay ELSE @WorkgroupConversionToDay END ConversionToDay
		FROM [~Tasks] t WITH (NOLOCK) WHERE t.TaskId IN";

        /// <summary>
        /// Update Assignment Planned Query
        /// </summary>
        private const string UpdateAssignmentPlannedQuery = ", PlannedStart={0}, PlannedFinish={1}, PlannedEffort={2}";

        /// <summary>
        /// Update Assignment Query
        /// </summary>
        private const string UpdateAssignmentQuery = @"UPDATE [~TaskAssignment] SET UserAction='{0}', Duration={1}, WorkingDays={2}, ConfigurableFields=N'{3}'";

        /// <summary>
        /// Update Assignment Where Clause
        /// </summary>
        private const string UpdateAssignmentWhereClause = "WHERE TaskAssignmentId='{0}'";

        /// <summary>
        /// Task Assignment Query
        /// </summary>
        private const string TaskAssignmentQuery =
            "SELECT TaskId, TaskAssignmentId, PlannedStart, PlannedFinish, PlannedEffort, PerComp AS PercentCompleted, RemainEffort AS RemainingEffort, Duration FROM [~TaskAssignment] WITH (NOLOCK) WHERE TaskAssignmentId IN";

        /// <summary>
        /// Task Assignment Based On Tasks Query
        /// </summary>
        private const string TaskAssignmentBasedOnTasksQuery = @"
WITH Tasks_cte(TaskId,wbs)
	 AS (SELECT TaskId,
				wbs
		 FROM   [~Tasks] t WITH (NOLOCK)
		 WHERE  t.Draft = 0x0
                AND t.UserAction <> 'D'
				AND t.TaskId IN ({0})
		 UNION ALL
		 SELECT t.TaskId,
				t.wbs
		 FROM   Tasks_cte tt
				INNER JOIN [~Tasks] t WITH (NOLOCK)
				  ON t.wbs LIKE tt.wbs
									+ '.%'
		 WHERE  t.Draft = 0x0)
SELECT ta.TaskId,
	   ta.TaskAssignmentId,
	   ta.PlannedStart,
	   ta.PlannedFinish,
	   ta.PlannedEffort,
	   ta.Percomp AS PercentCompleted,
	   ta.RemainEffort AS RemainIngEffort,
	   ta.Duration
FROM  [~TaskAssignment] ta WITH (NOLOCK)
	   INNER JOIN (SELECT DISTINCT TaskId
				   FROM   Tasks_cte) t
		 ON t.TaskId = ta.TaskId
WHERE  ta.Draft = 0x0
       AND ta.UserAction <> 'D'
	   AND ({1} <> 0
			 OR ta.LoadIngMethodId NOT IN (0,3))";

        /// <summary>
        /// Template filled with five parameter names: {0} assignment id, {1} current status, {2}
        /// number of requests, {3} comments, {4} requested resource id. It clears the
        /// skill-category, skill and competency rows for the entity. It then updates the
        /// [~ResourceRequest] row with UserAction 'U' if one exists, or inserts it with 'I'.
        /// RequestId comes from the assignment's TAResourceRequestId, or a constant GUID when that
        /// is null. Last, it writes TARequestedResourceId on the assignment. The INSERT statements
        /// that Insert and Update append after this text refill the three cleared tables.
        /// </summary>
        private const string UpdateResourceRequest = @"       
            DELETE [~ResourceRequestSkillCategory] WHERE EntityId= {0}
            DELETE [~ResourceRequestSkill] WHERE EntityId= {0}
            DELETE [~ResourceRequestCompetency] WHERE EntityId= {0}
            IF EXISTS(SELECT TOP 1 1  FROM  [~ResourceRequest] WITH (NOLOCK) WHERE  EntityId= {0}) 
                UPDATE  [~ResourceRequest] 
                SET  RequestId =ISNULL(ta.TAResourceRequestId,'00000000-0000-0000-0000-000000000000'), UserAction = 'U',CurrentStatus = {1}, NumberRequests ={2} ,Comments = {3}
                FROM  [~ResourceRequest] rr  WITH (NOLOCK)
                INNER JOIN [~TaskAssignment] ta WITH (NOLOCK)  ON ta.TaskAssignmentId= rr.EntityId
                WHERE  rr.EntityId= {0}
             ELSE 
                INSERT INTO  [~ResourceRequest] (RequestId, EntityId,UserAction,CurrentStatus,NumberRequests,Comments)
                SELECT ISNULL(ta.TAResourceRequestId, '00000000-0000-0000-0000-000000000000'), ta.TaskAssignmentId,'I',{1},{2},{3}
                FROM [~TaskAssignment] ta WITH (NOLOCK)  WHERE TaskAssignmentId= {0}
             Update [~TaskAssignment] SET  TARequestedResourceId = {4}  WHERE TaskAssignmentId ={0}";

        /// <summary>
        /// Calculate Effort Distributions.
        /// </summary>
        /// <param name="resourceId">User Resource Id</param>
        /// <param name="projectId">User Project Id</param>
        /// <param name="taskAssignmentIds">Task Assignment Ids</param>
        public void CalculateEffortDistributions(Guid resourceId, Guid projectId, IEnumerable<Guid> taskAssignmentIds)
        {
            // New container to ensure unique Ids
            var taIds = (taskAssignmentIds == null)
                ? new List<Guid>()
                : taskAssignmentIds.ToList();

            // Create "root" element which will contain IDs of effort distributions to calculate with child elements
            var xmlRoot = new XElement("root");

            // Each id, repeats included, becomes one e element, so ids a and b give <root><e
            // eid="a"/><e eid="b"/></root>; a null or empty list leaves an empty root that is
            // still sent to the procedure.
            foreach (var taId in taIds)
            {
                xmlRoot.Add(
                    new XElement(
                        "e",
                        new XAttribute("eid", taId)
                    )
                );
            }

            // The connection is opened only for this one procedure call and is disposed when the
            // block ends.
            using (var cnn = ConnectionFactory.GetConnection())
            {
                // An ExpandoObject implements IDictionary<string, object>, so Dapper turns each
                // member added to it into a named command parameter.
                dynamic parameters = new ExpandoObject();

                // DisableFormatting writes the XML as a single line with no indentation whitespace
                // between elements.
                parameters.XML = xmlRoot.ToString(SaveOptions.DisableFormatting);

                // The cast to object is needed because C# cannot bind an extension method such as
                // Execute while one of its arguments is dynamic; the call sends a single @XML
                // parameter.
                cnn.Execute(
                    "[~PPW_CalculateEffortDistributions]".ParseQueryForTempDb(resourceId, projectId),
                    (object)parameters,
                    commandType: CommandType.StoredProcedure
                );
            }
        }

        /// <summary>
        /// Copy Effort Distributions.
        /// </summary>
        /// <param name="resourceId">User Resource Id</param>
        /// <param name="projectId">User Project Id</param>
        /// <param name="taskAssignments">Task Assignments</param>
        public void CopyEffortDistributions(Guid resourceId, Guid projectId, IEnumerable<TaskAssignmentModel> taskAssignments)
        {
            // A null sequence becomes an empty list, so the Any check below handles null and empty
            // input the same way.
            var taskAssignmentsList = (taskAssignments == null)
                ? new List<TaskAssignmentModel>()
                : taskAssignments.ToList();

            // Unlike CalculateEffortDistributions, an empty input skips the procedure call
            // entirely instead of sending an empty root.
            if (!taskAssignmentsList.Any())
            {
                return;
            }
            else
            {
                // Create "root" element which will contain IDs of effort distribution IDs to copy with child elements
                var xmlRoot = new XElement("root");

                // Each target assignment gets one e element pairing it with its source assignment,
                // so a source that feeds several targets appears once per target.
                foreach (var ta in taskAssignmentsList)
                {
                    // The casts to long truncate toward zero, so a SourcePercentage of 0.25 is
                    // sent as 250 and 0.12345 as 123; anything finer than a thousandth of the
                    // value is dropped.
                    xmlRoot.Add(
                        new XElement(
                            "e",
                            new XAttribute("sid", ta.SourceTaskAssignmentId), // Used to join into effort distributions to copy
                            new XAttribute("id", ta.TaskAssignmentId), // Used to join into effort distributions to put
                            new XAttribute("sp", (long)(ta.SourcePercentage * 1000)) // Number used to proportion effort (percent of source assignment to copy to the target)
                        )
                    );
                }

                // The whole list goes to the procedure in one call, with no batching by size as in
                // PreserveEffortDistributions.
                using (var cnn = ConnectionFactory.GetConnection())
                {
                    // Carries only the @XML parameter, built the same way as in
                    // CalculateEffortDistributions.
                    dynamic parameters = new ExpandoObject();

                    // The XML holds one e element per target assignment, with the sid, id and sp
                    // attributes built above.
                    parameters.XML = xmlRoot.ToString(SaveOptions.DisableFormatting);

                    // The object cast lets the dynamic ExpandoObject pass through Dapper's Execute
                    // extension method.
                    cnn.Execute(
                        "[~PPW_CopyEffortDistributions]".ParseQueryForTempDb(resourceId, projectId),
                        (object)parameters,
                        commandType: CommandType.StoredProcedure
                    );
                }
            }
        }

        /// <summary>
        /// Replace Planned With Actuals.
        /// </summary>
        /// <param name="resourceId">User Resource Id</param>
        /// <param name="projectId">User Project Id</param>
        /// <param name="itd">Task Assignment Itd Field</param>
        /// <param name="language">User Language</param>
        /// <param name="plannedActualModel">Planned Actual Model</param>
        public void ReplacePlannedWithActuals(Guid resourceId, Guid projectId, bool itd, string language, PlannedActualModel plannedActualModel)
        {
            // plannedActualModel and its EntityIds must be non-null, or this line throws; an empty
            // id list means no procedure call.
            if (plannedActualModel.EntityIds.Count == 0)
            {
                // Returns without opening a connection.
                return;
            }
            else
            {
                // Create "root" element which will contain IDs of Planned/Actuals to replace with child elements
                var xmlRoot = new XElement(
                    "root",
                    new XAttribute("replacetype", Convert.ToInt32(plannedActualModel.ReplaceType)),
                    new XAttribute("selecteddate", plannedActualModel.SelectedDate),
                    new XAttribute("replaceoption", Convert.ToInt32(plannedActualModel.PPWSettings.ReplacePlannedType)),
                    new XAttribute("ignoreassignmentswithoutactuals", (plannedActualModel.PPWSettings.IgnoreAssignmentsWithoutActuals ? "1" : "0")),
                    new XAttribute("entitytype", Convert.ToInt32(plannedActualModel.EntityType))
                );

                // Ids are added as given with no de-duplication, unlike GetTaskAssignments, which
                // calls Distinct first.
                foreach (var id in plannedActualModel.EntityIds)
                {
                    // Each entity id becomes an e element under the root, which carries the
                    // replace type, date, options and entity type as attributes.
                    xmlRoot.Add(
                        new XElement(
                            "e",
                            new XAttribute("id", id)
                        )
                    );
                }

                // One connection serves the single procedure call below.
                using (var cnn = ConnectionFactory.GetConnection())
                {
                    // The three members added below become the @ITD, @Language and @XML parameters
                    // of the procedure.
                    dynamic parameters = new ExpandoObject();

                    // The caller passes the itd flag straight through as a separate parameter; it
                    // is not written into the XML.
                    parameters.ITD = itd;
                    // The caller's language string is passed through unchanged as @Language.
                    parameters.Language = language;
                    // The XML built above goes in as one parameter.
                    parameters.XML = xmlRoot.ToString(SaveOptions.DisableFormatting);

                    // Runs the procedure once for the whole id list.
                    cnn.Execute(
                        "[~PPW_ReplacePlannedWithActuals]".ParseQueryForTempDb(resourceId, projectId),
                        (object)parameters,
                        commandType: CommandType.StoredProcedure
                    );
                }
            }
        }

        /// <summary>
        /// Get Task Assignments.
        /// </summary>
        /// <param name="resourceId">User Resource Id</param>
        /// <param name="projectId">User Project Id</param>
        /// <param name="plannedActualModel">Planned Actual Model</param>
        /// <returns>[IEnumerable]&lt;[TaskAssignmentModel]&gt; The <see cref="TaskAssignmentModel"/></returns>
        public IEnumerable<TaskAssignmentModel> GetTaskAssignments(
            Guid resourceId,
            Guid projectId,
            PlannedActualModel plannedActualModel)
        {
            // Stays empty and is returned as-is when no entity ids are given.
            var output = new List<TaskAssignmentModel>();

            // Holds each distinct id wrapped in single quotes, ready to be joined into a SQL IN
            // list.
            var enityIds = new List<string>();

            // With no ids, the method returns the empty list without opening a connection.
            if (plannedActualModel.EntityIds.Count > 0)
            {
                // The connection is opened before the id list is built, but only the Query below
                // uses it.
                using (var cnn = ConnectionFactory.GetConnection())
                {
                    // Repeated ids are dropped before quoting, so ids a, b, a give the list
                    // 'a','b'.
                    plannedActualModel.EntityIds.Distinct().ToList().ForEach(id => { enityIds.Add($"'{id}'"); });

                    // For task assignments, the quoted ids are appended in parentheses after
                    // TaskAssignmentQuery, which ends in IN. Otherwise the ids are read as task
                    // ids. The recursive CTE then gathers every non-draft task whose WBS extends a
                    // chosen task's WBS with a dot, so task 1.2 pulls in 1.2.1 and 1.2.1.4.
                    // Assignments that are drafts or marked 'D' are left out. When the ReplaceType
                    // value is 0, assignments whose loading method is 0 or 3 are left out as well.
                    output = cnn.Query<TaskAssignmentModel>(
                        plannedActualModel.EntityType == AlbezoEntity.TaskAssignment
                            ? $"{TaskAssignmentQuery.ParseQueryForTempDb(resourceId, projectId)} ({string.Join(",", enityIds)})"
                            : string.Format(TaskAssignmentBasedOnTasksQuery.ParseQueryForTempDb(resourceId, projectId), string.Join(",", enityIds), (int)plannedActualModel.ReplaceType)
                    ).ToList();
                }
            }

            // The Dapper rows are mapped by column name onto TaskAssignmentModel; PercentCompleted
            // and RemainingEffort come from the aliases in the queries.
            return output;
        }

        /// <summary>
        /// Delete Task Assignments.
        /// </summary>
        /// <param name="resourceId">User Resource Id</param>
        /// <param name="projectId">User Project Id</param>
        /// <param name="taskAssignmentIds">Task Assignment Ids</param>
        public void Delete(Guid resourceId, Guid projectId, IEnumerable<Guid> taskAssignmentIds)
        {
            // Each id is quoted for the IN list, so a null input and an empty input both reach the
            // early return below.
            var taIds = taskAssignmentIds == null
                ? new List<string>()
                : taskAssignmentIds.Select(x => string.Format("'{0}'", x)).ToList();

            // Do nothing if no task assignment ids are provided
            if (!taIds.Any())
            {
                // Returns without opening a connection.
                return;
            }

            // The statement is sent once for all ids.
            using (var cnn = ConnectionFactory.GetConnection())
            {
                // The joined id list fills both {0} slots. The first statement marks the
                // assignments with UserAction 'D' rather than removing them. The second deletes
                // their [~DailyDistribution] rows outright.
                var qry = string.Format(
                    DeleteAssignmentQuery.ParseQueryForTempDb(resourceId, projectId),
                    string.Join(",", taIds)
                );

                // Both statements go in one command with no parameters.
                cnn.Execute(qry);
            }
        }

        /// <summary>
        /// Get Configurable Fields Delta.
        /// </summary>
        /// <param name="resourceId">User Resource Id</param>
        /// <param name="projectId">User Project Id</param>
        /// <returns>[Dictionary]&lt;[Guid], [XElement]&gt;</returns>
        public Dictionary<Guid, XElement> GetConfigurableFieldsDelta(Guid resourceId, Guid projectId)
        {
            // The connection is disposed after ToDictionary has read every row, because the
            // dictionary is built before the return leaves the block.
            using (var conn = ConnectionFactory.GetConnection())
            {
                // Covers every assignment not marked 'D'. Each row is read through IDictionary and
                // then treated as dynamic, so the lambdas can use member access. A
                // TaskAssignmentId seen twice would make ToDictionary throw.
                return conn.Query(SelectConfigurableFieldsQuery.ParseQueryForTempDb(resourceId, projectId))
                    .Cast<IDictionary<string, object>>()
                    .ToDictionary<dynamic, Guid, XElement>(
                        taskAssignment => (Guid)taskAssignment.TaskAssignmentId
                        , taskAssignment =>
                        {
                            // A null UserAction becomes an empty string, which gives isNew the
                            // value 0.
                            var action = (string)taskAssignment.UserAction ?? string.Empty;
                            // The query already replaces a NULL column with '[]', so this is a
                            // JSON array string.
                            var configurableFieldChanges = (string)taskAssignment.ConfigurableFields;
                            // Builds <udf> with an isNew property, 1 only for UserAction 'I' in
                            // any case, followed by the XML for the stored field changes. Doubled
                            // single quotes in the stored JSON are turned back into single quotes
                            // before deserializing. An empty string gives no field-change
                            // elements.
                            XElement udfDelta = new XElement(
                                "udf",
                                new XElement(
                                    "property",
                                    new XAttribute("id", "isNew"),
                                    new XAttribute("value", (action.Equals("I", StringComparison.OrdinalIgnoreCase) ? "1" : "0")
                                    )),
                                Albezo.BusinessServices.ConfigurableFields.DataController.UDFDataAccess.ConvertFieldChangesToXml(string.IsNullOrEmpty(configurableFieldChanges) ? new List<FieldChangeModel>() : JsonConvert.DeserializeObject<ICollection<FieldChangeModel>>(configurableFieldChanges.Replace("''", "'"))));
                            // Each assignment id maps to its own udf element.
                            return udfDelta;
                        }
                    );
            }
        }

        /// <summary>
        /// Insert Task Assignments.
        /// </summary>
        /// <param name="resourceId">User Resource Id</param>
        /// <param name="projectId">User Project Id</param>
        /// <param name="taskAssignments">Task Assignments</param>
        public void Insert(Guid resourceId, Guid projectId, IEnumerable<TaskAssignmentModel> taskAssignments)
        {
            // Null input becomes an empty list so the check below can return early.
            var taskAssignmentsList = (taskAssignments == null)
              ? new List<TaskAssignmentModel>()
              : taskAssignments.ToList();

            // With nothing to insert, no column definitions, resources or tasks are read.
            if (!taskAssignmentsList.Any())
            {
                // Returns before any connection is opened.
                return;
            }

            // Fetch resource's conversion to day
            var resourceIds = taskAssignmentsList.Select(x => string.Format("'{0}'", x.TaskAssignmentId)).ToList();
            // Holds quoted resource ids for ResourceQuery; the resourceIds list above holds quoted
            // TaskAssignmentIds for ExistingAssignmentQuery.
            var resourceInfo = new List<string>();
            // Holds quoted task ids for TaskQuery.
            var taskIds = new List<string>();
            // Holds the SQL statements for the current batch; they are joined with semicolons when
            // the batch is sent.
            var queryInfo = new List<string>();
            // One parameter set is shared by every statement in the current batch, so parameter
            // names must stay unique within the batch.
            var parameters = new DynamicParameters();
            // The next free parameter index; each assignment takes indexes from here, and the
            // counter goes back to 0 after each batch is sent.
            var parameterCount = 0;
            // Resource workgroup data, keyed by resource id.
            var resources = new Dictionary<Guid, ResourceDTO>();
            // Task name, WBS, draft flag and conversion factor, keyed by task id.
            var tasks = new Dictionary<Guid, TaskDTO>();
            // Rows already in [~TaskAssignment], keyed by assignment id; they decide which models
            // are updated and which are inserted.
            var existingAssignments = new Dictionary<Guid, TaskAssignmentDTO>();

            // Get column definitions
            Dictionary<string, ColumnDefinitionDTO> columns;
            // Column definitions are read on their own connection, which is closed before the
            // other lookups.
            using (var cnn = ConnectionFactory.GetConnection())
            {
                // The query lists TaskAssignment columns other than UDF tables and the fixed
                // columns written directly. The case-insensitive comparer lets attribute keys
                // match column names in any case.
                columns = cnn.Query<ColumnDefinitionDTO>(ColumnDefinitionQuery).ToDictionary(c => c.ColumnName, c => new ColumnDefinitionDTO { ColumnName = c.ColumnName, ColumnType = c.ColumnType, ControlType = c.ControlType, KeyColumnName = c.KeyColumnName }, StringComparer.OrdinalIgnoreCase);
            }

            // Every model must have a non-null Resource; each distinct resource id is quoted once.
            taskAssignmentsList.Select(t => t.Resource.Id).Distinct().ToList().ForEach(id => { resourceInfo.Add($"'{id}'"); });

            // This is always true here, because the list is non-empty and each model adds an id.
            if (resourceInfo.Any())
            {
                // Gives the @Projectid value that ResourceQuery uses to compute its
                // task-restriction flag.
                var dto = new { Projectid = projectId };
                // Resource lookup runs on its own short-lived connection.
                using (var cnn = ConnectionFactory.GetConnection())
                {
                    // The quoted ids fill both {0} slots. The first part returns current workgroup
                    // membership and conversion for each resource, and uses the payroll value when
                    // it is above 0. The UNION part adds one row keyed by Guid.Empty, with blank
                    // workgroup names and the server conversion. That row appears only when
                    // Guid.Empty is in the list and the project's restriction flag is 1.
                    resources = cnn.Query<ResourceDTO>(string.Format(ResourceQuery, string.Join(",", resourceInfo)), dto)
                        .ToDictionary(r => r.ResourceId, r => new ResourceDTO { ConversionToDay = r.ConversionToDay, GlobalWorkgroup = r.GlobalWorkgroup, GlobalWorkgroupId = r.GlobalWorkgroupId, ResourceId = r.ResourceId, Workgroup = r.Workgroup, WorkgroupId = r.WorkgroupId });
                }
            }

            // Fetch tasks
            taskAssignmentsList.Select(t => t.TaskId).Distinct().ToList().ForEach(id => { taskIds.Add($"'{id}'"); });

            // Always true for the same reason as the resource check above.
            if (taskIds.Any())
            {
                // Task lookup runs on its own connection.
                using (var cnn = ConnectionFactory.GetConnection())
                {
                    // The ids are appended in parentheses after TaskQuery, which ends with IN.
                    // ConversionToDay is the same for every row: the workgroup of the engagement
                    // tied to the [~PPWSettings] project if it is non-zero. Otherwise it is the
                    // server setting, and a server value of 0 is replaced by 8.
                    tasks = cnn.Query<TaskDTO>(string.Format("{0} ({1})", TaskQuery.ParseQueryForTempDb(resourceId, projectId), string.Join(",", taskIds)))
                        .ToDictionary(t => t.TaskId, t => new TaskDTO()
                        {
                            TaskId = t.TaskId,
                            Name = t.Name,
                            WBS = t.WBS,
                            WBSOrder = t.WBSOrder,
                            Draft = t.Draft,
                            ConversionToDay = t.ConversionToDay
                        });
                }
            }

            // Always true when the list is non-empty, because each model adds its assignment id.
            if (resourceIds.Any())
            {
                // Existing rows are read on their own connection.
                using (var cnn = ConnectionFactory.GetConnection())
                {
                    // Only the ids and UserAction are copied; Update reads the rows again, this
                    // time with ConfigurableFields.
                    existingAssignments = cnn.Query<TaskAssignmentDTO>(string.Format(ExistingAssignmentQuery.ParseQueryForTempDb(resourceId, projectId), string.Join(",", resourceIds)))
                        .ToDictionary(t => t.TaskAssignmentId, t => new TaskAssignmentDTO() { ResourceId = t.ResourceId, TaskAssignmentId = t.TaskAssignmentId, TaskId = t.TaskId, UserAction = t.UserAction });
                }
            }

            // Models whose ids already exist are sent to Update, which also takes care of their
            // effort distributions.
            var updateTaskAssignments = taskAssignmentsList.Where(t => existingAssignments.ContainsKey(t.TaskAssignmentId)).ToList();
            // Only models not yet in the table get INSERT statements below.
            var insertTaskAssignments = taskAssignmentsList.Where(t => !existingAssignments.ContainsKey(t.TaskAssignmentId)).ToList();
            // Update opens its own connections and sends its own batches before any insert runs.
            if (updateTaskAssignments.Any())
            {
                // Update reads column definitions and existing rows again by itself.
                Update(resourceId, projectId, updateTaskAssignments);
            }

            // Each model adds one INSERT, with optional resource-request statements, and one
            // inherit statement to the batch.
            foreach (var taskAssignment in insertTaskAssignments)
            {
                // Fixed columns and UDF columns, both written in brackets, in the same order as
                // their values.
                var column = new List<string>(); // List of fixed/UDF column names
                // Datetime and decimal columns come last, and this list also supplies the closing
                // parenthesis of the column list.
                var columnDest = new List<string>(); // List of UDF datetime/decimal column names
                // Literal values or parameter names, in the same order as the column list.
                var value = new List<string>(); // List of values for fixed columns
                // Parameter names for the datetime and decimal columns; this list also closes the
                // VALUES list.
                var valueKey = new List<string>(); // List of values for UDF datetime/decimal columns
                // A model whose resource or task was not found in the lookups gets no row, and no
                // parameter indexes are used for it.
                if (resources.ContainsKey(taskAssignment.Resource.Id) && tasks.ContainsKey(taskAssignment.TaskId))
                {
                    // May be the Guid.Empty row from the UNION part of ResourceQuery.
                    var resource = resources[taskAssignment.Resource.Id];
                    // Supplies the name, WBS, WBSOrder, draft flag and fallback conversion written
                    // into the row.
                    var task = tasks[taskAssignment.TaskId];

                    // Generate insert values for TaskAssignment table
                    var insertValues = string.Format(
                        InsertAssignmentValuesQuery.ParseQueryForTempDb(resourceId, projectId),
                        taskAssignment.Id,
                        taskAssignment.TaskAssignmentId,
                        taskAssignment.TaskId,
                        task.Name.Replace("'", "''"),
                        taskAssignment.Resource.Id,
                        taskAssignment.Resource.Name.Replace("'", "''"),
                        taskAssignment.Duration,
                        taskAssignment.WorkingDays,
                        resource.WorkgroupId,
                        resource.Workgroup.Replace("'", "''"),
                        resource.GlobalWorkgroupId,
                        resource.GlobalWorkgroup.Replace("'", "''"),
                        task.WBS,
                        task.WBSOrder,
                        task.Draft ? "0x1" : "0x0",
                        TempDbTasksRepository.SqlEscapeSerializedObject(taskAssignment.FieldChanges) // Field Changes JSON
                    );

                    // Construct dapper parameters and increment current parameter count accordingly
                    var plannedValues = String.Format(InsertAssignmentPlannedValuesQuery, $"@P{parameterCount++}", $"@P{parameterCount++}", $"@P{parameterCount++}", $"@P{parameterCount++}");
                    // The four planned slots took indexes n to n+3 and moved the counter to n+4,
                    // so count-4 to count-1 point back at them. Starting from 10, they are @P10 to
                    // @P13 and the counter ends at 14.
                    parameters.Add($"p{parameterCount - 4}", taskAssignment.PlannedStart);
                    // Index n+1 holds PlannedFinish.
                    parameters.Add($"p{parameterCount - 3}", taskAssignment.PlannedFinish);
                    // Index n+2 holds PlannedEffort.
                    parameters.Add($"p{parameterCount - 2}", taskAssignment.PlannedEffort);
                    // For the Guid.Empty resource row, ConversionToDay is taken from the task
                    // lookup; for any other resource it comes from the resource's payroll or
                    // workgroup.
                    parameters.Add($"p{parameterCount - 1}", resource.ResourceId.Equals(Guid.Empty) ? task.ConversionToDay : resource.ConversionToDay);

                    // Handle UDF columns
                    var attributes = taskAssignment.Attributes;
                    // Without attributes, only the fixed and planned columns are written.
                    if (attributes != null && attributes.Any())
                    {
                        // Attributes whose value is null are skipped, so their columns keep the
                        // table default when the row is inserted.
                        foreach (var attrib in attributes.Where(a => a.Value != null))
                        {
                            // The attribute key is taken to be a column name and is checked
                            // against the definitions.
                            var columnName = attrib.Key;
                            // Keys with no column definition are ignored.
                            if (columns.ContainsKey(columnName))
                            {
                                // Column types with no case below, such as any type not listed,
                                // add nothing.
                                var column1 = columns[columnName];
                                // Handle field based on column type
                                switch (column1.ColumnType)
                                {
                                    // The value must be a boxed bool and is written as the literal
                                    // 0x1 or 0x0.
                                    case "bit":
                                        // The column name is written in brackets.
                                        column.Add(string.Format("[{0}]", attrib.Key));
                                        // A non-bool value throws InvalidCastException here.
                                        value.Add((bool)attrib.Value ? "0x1" : "0x0");
                                        // Bit values are written inline, so no parameter index is
                                        // used.
                                        break;
                                    // Integers are written as literals, so no parameter index is
                                    // used either.
                                    case "int":
                                        // The bracketed name matches the literal added next.
                                        column.Add(string.Format("[{0}]", attrib.Key));
                                        // The boxed value has to be exactly long or int; a boxed
                                        // short or a string would throw in the unboxing cast.
                                        value.Add(attrib.Value is long ? ((long)attrib.Value).ToString() : ((int)attrib.Value).ToString());
                                        // The next attribute is handled on its own.
                                        break;
                                    // Text columns are either controlled, with a key column plus a
                                    // display column, or plain text.
                                    case "nvarchar":
                                        // Controlled or Master/Sub Controlled
                                        if (column1.ControlType == 4 || column1.ControlType == 5)
                                        {
                                            // Names the column that stores ids, next to the
                                            // display column that stores names.
                                            var keyColumnName = column1.KeyColumnName;
                                            // The value must hold a JSON array of objects with id
                                            // and name, such as [{"id":3,"name":"X"}].
                                            var entities = JArray.Parse(attrib.Value.ToString());
                                            // An empty array adds neither column.
                                            if (entities.Any())
                                            {
                                                // A single entity keeps its id in the type that fits
                                                // the control type.
                                                if (entities.Count == 1)
                                                {
                                                    // The only element of the array.
                                                    var entity = entities[0];
                                                    // The key column gets the id.
                                                    column.Add(string.Format("[{0}]", keyColumnName));
                                                    // Control type 4 stores an integer id unquoted, and
                                                    // control type 5 stores a quoted GUID.
                                                    if (column1.ControlType == 4)
                                                    {
                                                        // The id has to convert to int, or ToObject throws.
                                                        value.Add(string.Format("{0}", entity["id"].ToObject(typeof(int))));
                                                    }
                                                    else
                                                    {
                                                        // The id has to parse as a GUID, or ToObject throws.
                                                        value.Add(string.Format("'{0}'", entity["id"].ToObject(typeof(Guid))));
                                                    }

                                                    // The display column gets the entity name.
                                                    column.Add(string.Format("[{0}]", columnName));
                                                    // The name is passed as a parameter rather than
                                                    // written into the SQL text.
                                                    value.Add($"@P{parameterCount}");
                                                    // The placeholder and the Add use the same index
                                                    // before the counter moves on.
                                                    parameters.Add(string.Format("P{0}", parameterCount++), ((object)entity["name"]).ToString());
                                                }
                                                else
                                                {
                                                    // Several entities are stored as one delimited value
                                                    // in each of the two columns.
                                                    var ids = new List<string>();
                                                    // Names are collected in the same order as the ids.
                                                    var names = new List<string>();
                                                    // Every id must parse as a GUID here, whatever the
                                                    // control type.
                                                    foreach (var entity in entities)
                                                    {
                                                        // Each id is converted to a GUID and kept as a
                                                        // string.
                                                        ids.Add(((object)entity["id"].ToObject(typeof(Guid))).ToString());
                                                        // Each name is kept as a string.
                                                        names.Add(((object)entity["name"]).ToString());
                                                    }

                                                    // The key column gets the ids joined with commas,
                                                    // inside one quoted literal.
                                                    column.Add(string.Format("[{0}]", keyColumnName));
                                                    // Two entities g1 and g2 give 'g1,g2'.
                                                    value.Add(string.Format("'{0}'", string.Join(",", ids)));

                                                    // The display column gets the names as one
                                                    // parameter.
                                                    column.Add(string.Format("[{0}]", columnName));
                                                    // The placeholder takes the current index.
                                                    value.Add($"@P{parameterCount}");
                                                    // Names A and B are sent as "A|2||B".
                                                    parameters.Add(string.Format("P{0}", parameterCount++),
                                                        string.Join("|2||", names));
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // The enclosing filter already skips null values, so
                                            // this test is true whenever it runs.
                                            if (attrib.Value != null)
                                            {
                                                // The plain text column is named in brackets.
                                                column.Add(string.Format("[{0}]", (attrib.Key)));
                                                // The text value always goes in as a parameter.
                                                value.Add($"@P{parameterCount}");
                                                // The value must be a string, or the cast throws.
                                                parameters.Add(string.Format("P{0}", parameterCount++), (string)attrib.Value);
                                            }
                                        }

                                        // Ends the nvarchar case.
                                        break;
                                    // Datetime and decimal values go to the second column and
                                    // value lists, which the statement places after the other UDF
                                    // columns.
                                    case "datetime":
                                    // Decimal values are handled the same way as datetime values.
                                    case "decimal":
                                        // The bracketed name goes to the trailing column list.
                                        columnDest.Add(string.Format("[{0}]", attrib.Key));
                                        // If these trailing lists are empty, a lone ')' closes the
                                        // column list and the VALUES list instead.
                                        valueKey.Add($"@P{parameterCount}");
                                        // The value is passed to Dapper as it is, without
                                        // conversion.
                                        parameters.Add(string.Format("P{0}", parameterCount++), attrib.Value);
                                        // Ends the datetime and decimal case.
                                        break;
                                }
                            }
                        }
                    }

                    // ResourceRequest
                    var clsUpdateResourceRequest = string.Empty;
                    // Resource-request statements are added only when a request is present and its
                    // TaskAssignmentId is not Guid.Empty.
                    if (taskAssignment.ResourceRequest != null && taskAssignment.ResourceRequest.TaskAssignmentId != Guid.Empty)
                    {
                        // Saves the first of the five indexes the template takes, so the values
                        // can be added after the SQL text is built.
                        int parCountBackup = parameterCount;
                        // Five template slots take indexes n to n+4. The Select lambdas then run
                        // while string.Join enumerates them, one index per entry. Starting from
                        // 20, the template takes @P20 to @P24 and the first category takes @P25.
                        clsUpdateResourceRequest = string.Format(
                                                "{0} {1} {2} {3}",
                                                string.Format(
                                                    UpdateResourceRequest,
                                                    $"@P{parameterCount++}",
                                                    $"@P{parameterCount++}",
                                                    $"@P{parameterCount++}",
                                                    $"@P{parameterCount++}",
                                                    $"@P{parameterCount++}"),
                                                string.Join(
                                                    Environment.NewLine,
                                                    taskAssignment.ResourceRequest.Categories.Select(
                                                        y =>
                                                        {
                                                            // Each entry's value is added under the index that
                                                            // its INSERT is about to name.
                                                            parameters.Add($"P{parameterCount}", y);
                                                            // Each entry gets its own single-row INSERT, keyed
                                                            // by the assignment id.
                                                            return $"INSERT INTO [~ResourceRequestSkillCategory](EntityId, CategoryCode ) VALUES {string.Join(",", new string[] { $"('{taskAssignment.TaskAssignmentId}',@P{parameterCount++})" })}";
                                                        })),
                                                string.Join(
                                                    Environment.NewLine,
                                                    taskAssignment.ResourceRequest.Skills.Select(
                                                        y =>
                                                        {
                                                            // Skill entries continue from wherever the category
                                                            // entries left the counter.
                                                            parameters.Add($"P{parameterCount}", y);
                                                            // One INSERT per skill, each with its own parameter.
                                                            return $"INSERT INTO [~ResourceRequestSkill] (EntityId, SkillCode)  VALUES {string.Join(",", new string[] { $"('{taskAssignment.TaskAssignmentId}',@P{parameterCount++})" })}";
                                                        })),
                                                string.Join(
                                                    Environment.NewLine,
                                                    taskAssignment.ResourceRequest.Skills.Select(
                                                        y =>
                                                        {
                                                            // Takes the next index after the skill inserts.
                                                            parameters.Add($"P{parameterCount}", y);
                                                            // One INSERT per entry into the competency table,
                                                            // again keyed by the assignment id.
                                                            return $"INSERT INTO [~ResourceRequestCompetency] (EntityId, CompetencyCode)  VALUES {string.Join(",", new string[] { $"('{taskAssignment.TaskAssignmentId}',@P{parameterCount++})" })}";
                                                        })));

                        // Add parameters
                        clsUpdateResourceRequest = clsUpdateResourceRequest.ParseQueryForTempDb(resourceId, projectId);
                        // Fills the five reserved indexes in template order, starting from the
                        // saved value.
                        parameters.Add($"p{parCountBackup++}", taskAssignment.TaskAssignmentId);
                        // Index n+1 holds the status.
                        parameters.Add($"p{parCountBackup++}", taskAssignment.ResourceRequest.CurrentStatus);
                        // Index n+2 holds the request count.
                        parameters.Add($"p{parCountBackup++}", taskAssignment.ResourceRequest.NumberRequests);
                        // Index n+3 holds the comments.
                        parameters.Add($"p{parCountBackup++}", taskAssignment.ResourceRequest.Comments);
                        // Index n+4 holds the requested resource id, so RequestedResource must be
                        // non-null.
                        parameters.Add($"p{parCountBackup}", taskAssignment.ResourceRequest.RequestedResource.Id);
                    }

                    // Generate queries for both PPW and UDF columns
                    queryInfo.Add(
                        string.Format(
                            "{0} {1} {2} {3} {4} {5} {6} {7} {8}",
                            InsertAssignmentQuery.ParseQueryForTempDb(resourceId, projectId),
                            InsertAssignmentPlannedQuery,
                            column.Any() ? string.Format(", {0}", string.Join(",", column)) : string.Empty,
                            columnDest.Any()
                                ? string.Format(", {0})", string.Join(",", columnDest))
                                : ")",
                            insertValues,
                            plannedValues,
                            value.Any()
                                ? string.Format(", {0}", string.Join(",", value))
                                : string.Empty,
                            valueKey.Any()
                                ? string.Format(", {0})", string.Join(",", valueKey))
                                : ")",
                            clsUpdateResourceRequest
                        )
                    );

                    // Generate query to inherit billing role, billing role id, function and function id from task
                    queryInfo.Add(string.Format(InheritTaskQuery.ParseQueryForTempDb(resourceId, projectId), taskAssignment.TaskAssignmentId));

                    // If resultant parameters exceed 1000, it is large enough to execute since it will not exceed 2000
                    if (parameterCount >= 1000 && queryInfo.Any())
                    {
                        // The batch is sent once at least 1000 parameter indexes have been used,
                        // so each command's parameter list stays bounded. The statements are
                        // joined with semicolons into one command.
                        using (var cnn = ConnectionFactory.GetConnection())
                        {
                            // All statements built so far, and their shared parameters, go in one
                            // Execute call.
                            cnn.Execute(string.Join(";", queryInfo), parameters);
                        }

                        // Indexes restart at 0 because the next batch gets a new parameter set.
                        parameterCount = 0;

                        // Reset parameters
                        parameters = new DynamicParameters();

                        // Reset query information
                        queryInfo = new List<string>();
                    }
                }
            }

            // If any additional queries still need to execute after the previous loop has completed
            if (queryInfo.Any())
            {
                // Sends the statements left over after the last full batch.
                using (var cnn = ConnectionFactory.GetConnection())
                {
                    // Same joining as the in-loop batch.
                    cnn.Execute(string.Join(";", queryInfo), parameters);
                }
            }

            // Replicate process of copying and replacing planned effort distributions for inserted assignments during awards
            PreserveEffortDistributions(resourceId, projectId, insertTaskAssignments.Where(x => x.EffortDistributions.Any()));
        }

        /// <summary>
        /// Updated Field Changes.
        /// </summary>
        /// <param name="dictionaryExisting">Dictionary Existing</param>
        /// <param name="updatedAssignment">Updated Assignment</param>
        /// <returns>[List[FieldChangeModel]]</returns>
        internal static List<FieldChangeModel> UpdatedFieldChanges(Dictionary<Guid, TaskAssignmentDTO> dictionaryExisting, TaskAssignmentModel updatedAssignment)
        {
            // A null dictionary or model gives an empty list rather than an exception.
            if (dictionaryExisting == null || updatedAssignment == null)
            {
                // New empty list.
                return new List<FieldChangeModel>();
            }

            // Stays empty when the assignment has no existing row.
            var existingFieldChanges = new List<FieldChangeModel>();

            // Include existing udf data in TASKASSIGNMENT STORED PROCEDURE
            if (dictionaryExisting.ContainsKey(updatedAssignment.TaskAssignmentId))
            {
                // The stored JSON has its doubled single quotes turned back into single quotes. It
                // must be non-null here, which Update's query ensures with ISNULL to '[]'.
                var existingConfigurableFields = dictionaryExisting[updatedAssignment.TaskAssignmentId].ConfigurableFields.Replace("''", "'");
                // The stored field changes are added to the list.
                existingFieldChanges.AddRange(
                    JsonConvert.DeserializeObject<ICollection<FieldChangeModel>>(existingConfigurableFields)
                        .ToList());
            }

            // The incoming changes come first, followed by stored changes whose FieldId has no
            // incoming match. Stored {A:1, B:2} with incoming {B:5} gives [B:5, A:1]. FieldChanges
            // must be non-null.
            return updatedAssignment.FieldChanges.Concat(existingFieldChanges.FindAll(existing => updatedAssignment.FieldChanges.ToList().Find(updated => updated.FieldId.Equals(existing.FieldId)) == null)).ToList();
        }

        /// <summary>
        /// Update Task Assignments.
        /// </summary>
        /// <param name="resourceId">User Resource Id</param>
        /// <param name="projectId">User Project Id</param>
        /// <param name="taskAssignments">Task Assignments</param>
        public void Update(Guid resourceId, Guid projectId, IEnumerable<TaskAssignmentModel> taskAssignments)
        {
            // Null input becomes an empty list.
            var taskAssignmentsList = (taskAssignments == null)
                 ? new List<TaskAssignmentModel>()
                 : taskAssignments.ToList();

            // With nothing to update, no column definitions are loaded.
            if (!taskAssignmentsList.Any())
            {
                // Returns before any connection is opened.
                return;
            }

            // Get list of queries to update task assignments
            var resourceIds = taskAssignmentsList.Select(x => string.Format("'{0}'", x.TaskAssignmentId)).ToList();
            // Statements for the current batch, sent and cleared in the same way as in Insert.
            var queryInfo = new List<string>();
            // Parameters shared by every statement in the batch.
            var parameters = new DynamicParameters();
            // Next free parameter index; it returns to 0 after each batch is sent.
            var parameterCount = 0;
            // Existing rows, used to keep the 'I' UserAction and to merge stored field changes.
            var existingAssignments = new Dictionary<Guid, TaskAssignmentDTO>();

            // Get column definitions
            Dictionary<string, ColumnDefinitionDTO> columns;
            // Column definitions are read on their own connection.
            using (var cnn = ConnectionFactory.GetConnection())
            {
                // Case-insensitive lookup, as in Insert.
                columns = cnn.Query<ColumnDefinitionDTO>(ColumnDefinitionQuery).ToDictionary(c => c.ColumnName, c => new ColumnDefinitionDTO { ColumnName = c.ColumnName, ColumnType = c.ColumnType, ControlType = c.ControlType, KeyColumnName = c.KeyColumnName }, StringComparer.OrdinalIgnoreCase);
            }

            // Always true here, because every model adds its quoted assignment id.
            if (resourceIds.Any())
            {
                // Existing rows are read on their own connection.
                using (var cnn = ConnectionFactory.GetConnection())
                {
                    // Unlike Insert, ConfigurableFields is copied, because UpdatedFieldChanges
                    // merges the stored JSON.
                    existingAssignments = cnn.Query<TaskAssignmentDTO>(string.Format(ExistingAssignmentQuery.ParseQueryForTempDb(resourceId, projectId), string.Join(",", resourceIds)))
                        .ToDictionary(t => t.TaskAssignmentId, t => new TaskAssignmentDTO() { ResourceId = t.ResourceId, TaskAssignmentId = t.TaskAssignmentId, TaskId = t.TaskId, UserAction = t.UserAction, ConfigurableFields = t.ConfigurableFields });
                }
            }

            // Each model adds one UPDATE, with optional resource-request statements, to the batch.
            foreach (var taskAssignment in taskAssignmentsList)
            {
                // Assignments written as [col]=value or [col]=@Pn, for bit, int and text columns.
                var column = new List<string>(); // List of fixed/UDF column names
                // Assignments for datetime and decimal columns, placed after the others in the SET
                // list.
                var columnDest = new List<string>(); // List of UDF datetime/decimal column assignments

                // Generate update query to TaskAssignment table with fixed values/UDF column ids only
                var updateQuery = string.Format(
                    UpdateAssignmentQuery.ParseQueryForTempDb(resourceId, projectId),
                    existingAssignments.ContainsKey(taskAssignment.TaskAssignmentId) && existingAssignments[taskAssignment.TaskAssignmentId].UserAction.Equals("I") ? "I" : "U",
                    taskAssignment.Duration,
                    taskAssignment.WorkingDays,
                    TempDbTasksRepository.SqlEscapeSerializedObject(UpdatedFieldChanges(existingAssignments, taskAssignment)) // Field Changes JSON
                );
                // A row still marked 'I' keeps that UserAction, and any other existing row becomes
                // 'U'. The stored field changes are merged before escaping. Planned start, finish
                // and effort then take three indexes: from 0 they are @P0 to @P2, and the counter
                // ends at 3.
                var plannedQuery = string.Format(
                    UpdateAssignmentPlannedQuery,
                    $"@P{parameterCount++}", // Planned start
                    $"@P{parameterCount++}", // Planned finish
                    $"@P{parameterCount++}" // Planned effort
                );

                // Construct dapper parameters and increment current parameter count accordingly
                parameters.Add(string.Format("p{0}", parameterCount - 3), taskAssignment.PlannedStart);
                // Index n+1 holds PlannedFinish.
                parameters.Add(string.Format("p{0}", parameterCount - 2), taskAssignment.PlannedFinish);
                // Index n+2 holds PlannedEffort.
                parameters.Add(string.Format("p{0}", parameterCount - 1), taskAssignment.PlannedEffort);

                // Handle UDF columns
                var attributes = taskAssignment.Attributes;
                // Without attributes, only the fixed and planned columns are set.
                if (attributes != null && attributes.Any())
                {
                    // Unlike insert, null values are not filtered out here, so a null attribute
                    // clears its column.
                    foreach (var attrib in attributes)
                    {
                        // The attribute key is taken to be a column name.
                        var columnName = attrib.Key;
                        // Keys with no column definition are ignored.
                        if (columns.ContainsKey(columnName))
                        {
                            // Column types with no case below add nothing to the SET list.
                            var column1 = columns[columnName];
                            // Handle field based on column type
                            switch (column1.ColumnType)
                            {
                                // Null becomes NULL; otherwise the boxed bool is written as 0x1 or
                                // 0x0.
                                case "bit":
                                    // Written inline, so no parameter index is used.
                                    column.Add(string.Format("[{0}]={1}", attrib.Key, attrib.Value == null ? "NULL" : ((bool)attrib.Value ? "0x1" : "0x0")));
                                    break;
                                // Integers are written inline as literals.
                                case "int":
                                    // Null becomes NULL; otherwise the value must be a boxed long
                                    // or int, and string.Format writes its number.
                                    column.Add(string.Format("[{0}]={1}", attrib.Key, attrib.Value == null ? (object)"NULL" : (attrib.Value is long ? (long?)attrib.Value : (int)attrib.Value)));
                                    // Ends the int case.
                                    break;
                                // Text columns are either controlled, with a key column plus a
                                // display column, or plain text.
                                case "nvarchar":
                                    // Controlled or Master/Sub Controlled
                                    if (column1.ControlType == 4 || column1.ControlType == 5)
                                    {
                                        // The id column that goes with this display column.
                                        var keyColumnName = column1.KeyColumnName;
                                        // A null value is treated as an empty array, so both
                                        // columns are cleared below.
                                        var entities = attrib.Value == null ? new JArray() : JArray.Parse(attrib.Value.ToString());
                                        // Any entities replace both columns; none at all clears
                                        // them.
                                        if (entities.Any())
                                        {
                                            // A single entity keeps its id in the type that fits
                                            // the control type.
                                            if (entities.Count == 1)
                                            {
                                                // The only element of the array.
                                                var entity = entities[0];
                                                // Control type 4 writes the id as an unquoted
                                                // integer, and control type 5 writes it as a quoted
                                                // GUID.
                                                if (column1.ControlType == 4)
                                                {
                                                    // The name placeholder uses the current index, which
                                                    // the Add after this branch fills in.
                                                    column.Add(string.Format("[{0}]={1}, [{2}]=@P{3}", keyColumnName, entity["id"].ToObject(typeof(int)), columnName, parameterCount));
                                                }
                                                else
                                                {
                                                    // The id must parse as a GUID.
                                                    column.Add(string.Format("[{0}]='{1}', [{2}]=@P{3}", keyColumnName, entity["id"].ToObject(typeof(Guid)), columnName, parameterCount));
                                                }

                                                // One parameter serves both branches and moves the
                                                // counter on by one.
                                                parameters.Add(string.Format("P{0}", parameterCount++), ((object)entity["name"]).ToString());
                                            }
                                            else
                                            {
                                                // Several entities are packed into one delimited
                                                // value per column.
                                                var ids = new List<string>();
                                                // Names are collected in the same order as the ids.
                                                var names = new List<string>();
                                                // Every id must parse as a GUID here.
                                                foreach (var entity in entities)
                                                {
                                                    // Each id is converted to a GUID and kept as a
                                                    // string.
                                                    ids.Add(((object)entity["id"].ToObject(typeof(Guid))).ToString());
                                                    // Each name is kept as a string.
                                                    names.Add(((object)entity["name"]).ToString());
                                                }

                                                // Ids are joined with commas into one quoted literal
                                                // in the key column.
                                                column.Add(string.Format("[{0}]='{1}', [{2}]=@P{3}", keyColumnName, string.Join(",", ids), columnName, parameterCount));
                                                // Names are joined with "|2||" into one parameter.
                                                parameters.Add(string.Format("P{0}", parameterCount++), string.Join("|2||", names));
                                            }
                                        }
                                        else
                                        {
                                            // An empty or null array sets both the key column and
                                            // the display column to NULL.
                                            column.Add(string.Format("[{0}]=NULL, [{1}]=NULL", keyColumnName, columnName));
                                        }
                                    }
                                    else
                                    {
                                        // Plain text: null clears the column, and anything else is
                                        // sent as a parameter.
                                        if (attrib.Value == null)
                                        {
                                            // Null sets the column to NULL.
                                            column.Add(string.Format("[{0}]=NULL", attrib.Key));
                                        }
                                        else
                                        {
                                            // The column gets the placeholder for the current
                                            // index.
                                            column.Add(
                                            string.Format(
                                                "[{0}]=@P{1}",
                                                attrib.Key,
                                                parameterCount));
                                            // The value must be a string.
                                            parameters.Add(string.Format("P{0}", parameterCount++), (string)attrib.Value);
                                        }
                                    }

                                    // Ends the nvarchar case.
                                    break;
                                // The value is sent as a parameter as it is, null included.
                                case "datetime":
                                // Decimal values are handled the same way as datetime values.
                                case "decimal":
                                    // The assignment goes to the trailing list.
                                    columnDest.Add(
                                        string.Format(
                                            "[{0}]=@P{1}",
                                            attrib.Key,
                                            parameterCount));
                                    // The value is added under the same index.
                                    parameters.Add(string.Format("P{0}", parameterCount++), attrib.Value);
                                    // Ends the datetime and decimal case.
                                    break;
                            }
                        }
                    }
                }

                // The row is matched on its TaskAssignmentId.
                var whereClause = string.Format(
                    UpdateAssignmentWhereClause,
                    taskAssignment.TaskAssignmentId
                );

                // Optional resource request information
                var clsUpdateResourceRequest = string.Empty;
                // Resource-request statements are added only when a request is present and its
                // TaskAssignmentId is not Guid.Empty.
                if (taskAssignment.ResourceRequest != null && taskAssignment.ResourceRequest.TaskAssignmentId != Guid.Empty)
                {
                    // Saves the first of the five template indexes so their values can be added
                    // once the SQL text is built.
                    int parameterCountBackup = parameterCount;
                    // Five template slots take n to n+4, and each list entry then takes one more
                    // index while string.Join enumerates the Select lambdas. The statements follow
                    // the UPDATE in the same command.
                    clsUpdateResourceRequest = string.Format(
                                            "{0} {1} {2} {3}",
                                            string.Format(
                                                UpdateResourceRequest,
                                                $"@P{parameterCount++}",
                                                $"@P{parameterCount++}",
                                                $"@P{parameterCount++}",
                                                $"@P{parameterCount++}",
                                                $"@P{parameterCount++}"),
                                            string.Join(
                                                Environment.NewLine,
                                                taskAssignment.ResourceRequest.Categories.Select(
                                                    y =>
                                                    {
                                                        // Adds the category value under the index its INSERT
                                                        // names.
                                                        parameters.Add($"P{parameterCount}", y);
                                                        // One single-row INSERT per category.
                                                        return $"INSERT INTO [~ResourceRequestSkillCategory](EntityId, CategoryCode ) VALUES {string.Join(",", new string[] { $"('{taskAssignment.TaskAssignmentId}',@P{parameterCount++})" })}";
                                                    })),
                                            string.Join(
                                                Environment.NewLine,
                                                taskAssignment.ResourceRequest.Skills.Select(
                                                    y =>
                                                    {
                                                        // Continues the count after the categories.
                                                        parameters.Add($"P{parameterCount}", y);
                                                        // One INSERT per skill.
                                                        return $"INSERT INTO [~ResourceRequestSkill] (EntityId, SkillCode)  VALUES {string.Join(",", new string[] { $"('{taskAssignment.TaskAssignmentId}',@P{parameterCount++})" })}";
                                                    })),
                                            string.Join(
                                                Environment.NewLine,
                                                taskAssignment.ResourceRequest.Skills.Select(
                                                    y =>
                                                    {
                                                        // Takes the next index after the skill inserts.
                                                        parameters.Add($"P{parameterCount}", y);
                                                        // One INSERT per entry into the competency table.
                                                        return $"INSERT INTO [~ResourceRequestCompetency] (EntityId, CompetencyCode)  VALUES {string.Join(",", new string[] { $"('{taskAssignment.TaskAssignmentId}',@P{parameterCount++})" })}";
                                                    })));

                    // Add parameters
                    clsUpdateResourceRequest = clsUpdateResourceRequest.ParseQueryForTempDb(resourceId, projectId);
                    // Fills the reserved indexes in template order, starting from the saved value.
                    parameters.Add($"p{parameterCountBackup++}", taskAssignment.TaskAssignmentId);
                    // Index n+1 holds the status.
                    parameters.Add($"p{parameterCountBackup++}", taskAssignment.ResourceRequest.CurrentStatus);
                    // Index n+2 holds the request count.
                    parameters.Add($"p{parameterCountBackup++}", taskAssignment.ResourceRequest.NumberRequests);
                    // Index n+3 holds the comments.
                    parameters.Add($"p{parameterCountBackup++}", taskAssignment.ResourceRequest.Comments);
                    // Index n+4 holds the requested resource id, so RequestedResource must be
                    // non-null.
                    parameters.Add($"p{parameterCountBackup}", taskAssignment.ResourceRequest.RequestedResource.Id);
                }

                // The parts are joined as SET fields, planned assignments, UDF assignments and
                // trailing assignments, then WHERE, then the resource-request statements. A result
                // looks like UPDATE … SET UserAction='U', Duration=5, …, PlannedStart=@P0, … WHERE
                // TaskAssignmentId='…'.
                queryInfo.Add(
                    string.Format(
                        "{0} {1} {2} {3} {4} {5}",
                        updateQuery,
                        plannedQuery,
                        column.Any() ? string.Format(", {0}", string.Join(",", column)) : string.Empty,
                        columnDest.Any()
                                ? string.Format(", {0}", string.Join(",", columnDest))
                                : string.Empty,
                            whereClause,
                            clsUpdateResourceRequest));

                // If resultant parameters exceed 1000, it is large enough to execute since it will not exceed 2000
                if (parameterCount >= 1000 && queryInfo.Any())
                {
                    // The batch is sent once at least 1000 indexes have been used, as in Insert.
                    using (var cnn = ConnectionFactory.GetConnection())
                    {
                        // Statements are joined with semicolons into one command that shares one
                        // parameter set.
                        cnn.Execute(string.Join(";", queryInfo), parameters);
                    }

                    // Indexes restart because the next batch gets a new parameter set.
                    parameterCount = 0;

                    // Reset parameters
                    parameters = new DynamicParameters();

                    // Reset query information
                    queryInfo = new List<string>();
                }
            }

            // If any additional queries still need to execute after the previous loop has completed
            if (queryInfo.Any())
            {
                // Sends what is left after the last full batch.
                using (var cnn = ConnectionFactory.GetConnection())
                {
                    // Same joining as the in-loop batch.
                    cnn.Execute(string.Join(";", queryInfo), parameters);
                }
            }

            // Replicate process of copying and replacing planned effort distributions for inserted assignments during awards
            PreserveEffortDistributions(resourceId, projectId, taskAssignmentsList.Where(x => x.EffortDistributions.Any()));
        }

        /// <summary>
        /// Preserve Effort Distributions.
        /// </summary>
        /// <param name="resourceId">User Resource Id</param>
        /// <param name="projectId">User Project Id</param>
        /// <param name="taskAssignments">Task Assignments</param>
        private static void PreserveEffortDistributions(Guid resourceId, Guid projectId, IEnumerable<TaskAssignmentModel> taskAssignments)
        {
            // Both callers already filter on EffortDistributions.Any(), and the filter here
            // repeats it. Every assignment must have a non-null EffortDistributions collection.
            var assignments = taskAssignments == null ? new List<TaskAssignmentModel>() : taskAssignments.Where(x => x.EffortDistributions.Any()).ToList();
            // With no distributions to keep, no procedure is called.
            if (!assignments.Any())
            {
                // Returns without opening a connection.
                return;
            }

            // Maximum number of total effort distributions to copy per XML string delimiter
            var parameterLimit = 5000;

            // Initalize parameter variables
            var id = 1;
            // Counts distributions, not assignments, in the current batch; it is checked against
            // the 5000 limit.
            var parameterCount = 0;

            // Initialize XML delimiter variables
            var root = new XElement("root");
            // A second XML document holds one d element per distribution; its id attribute links
            // it to an e element in root.
            var rootEffortDistributions = new XElement("root");

            // An assignment is never split across batches, so one with 6000 distributions goes
            // whole into a single call.
            foreach (var assign in assignments)
            {
                // Generates ID mapping for root: assignment, resource, and unique ID to join together on
                root.Add(
                    new XElement(
                        "e",
                        new XAttribute("eid", assign.TaskAssignmentId),
                        new XAttribute("rid", assign.Resource.Id),
                        new XAttribute("id", id)
                    )
                );

                // Generates effort distribution for root
                assign.EffortDistributions.ToList().ForEach(x =>
                {
                    // Effort is multiplied by 100000 and truncated, so 7.5 becomes 750000 and
                    // 0.000004 becomes 0.
                    rootEffortDistributions.Add(
                        new XElement(
                            "d",
                            new XAttribute("id", id),
                            new XAttribute("e", (long)(x.Effort * 100000)), // Effort value
                            new XAttribute("os", x.OffsetDate)
                        )
                    );
                });

                // Every d element of an assignment shares that assignment's id, and the next
                // assignment gets the next number.
                id++;

                // The batch size grows by this assignment's distribution count.
                parameterCount += assign.EffortDistributions.Count;

                // If number of effort distributions exceeds the pre-set limit, batch process now and reset variables
                if (parameterCount >= parameterLimit)
                {
                    // The send is checked only after a whole assignment has been added.
                    using (var cnn = ConnectionFactory.GetConnection())
                    {
                        // Carries the two XML documents as parameters.
                        dynamic parameters = new ExpandoObject();

                        // Sent as @XML: the assignment, resource and id map.
                        parameters.XML = root.ToString(SaveOptions.DisableFormatting);
                        // Sent as @XMLVALUES: the distributions, linked to the map by id.
                        parameters.XMLVALUES = rootEffortDistributions.ToString(SaveOptions.DisableFormatting);

                        // One procedure call per batch.
                        cnn.Execute(
                            "[~PPW_PreserveEffortDistributions]".ParseQueryForTempDb(resourceId, projectId),
                            (object)parameters,
                            commandType: CommandType.StoredProcedure
                        );
                    }

                    // Ids restart at 1 because they only link elements within one call.
                    id = 1;
                    // The count restarts for the next batch.
                    parameterCount = 0;
                    // A new root for the next batch's assignment map.
                    root = new XElement("root");
                    // A new root for the next batch's distributions.
                    rootEffortDistributions = new XElement("root");
                }
            }

            // Execute the remainder of effort distributions that was less than the set limit
            if (parameterCount > 0)
            {
                // Every assignment here has at least one distribution, so a count above 0 means
                // some assignments have not been sent yet.
                using (var cnn = ConnectionFactory.GetConnection())
                {
                    // Same two parameters as the in-loop call.
                    dynamic parameters = new ExpandoObject();

                    // The assignment map for the remaining assignments.
                    parameters.XML = root.ToString(SaveOptions.DisableFormatting);
                    // The distributions for the remaining assignments.
                    parameters.XMLVALUES = rootEffortDistributions.ToString(SaveOptions.DisableFormatting);

                    // Last procedure call.
                    cnn.Execute(
                        "[~PPW_PreserveEffortDistributions]".ParseQueryForTempDb(resourceId, projectId),
                        (object)parameters,
                        commandType: CommandType.StoredProcedure
                    );
                }
            }
        }

        /// <summary>
        /// Validate Deleted Assignments
        /// </summary>
        /// <param name="resourceId">User Resource Id</param>
        /// <param name="projectId">User Project Id</param>
        /// <returns>[bool]</returns>
        public bool ValidateDeletedAssignments(Guid resourceId, Guid projectId)
        {
            // One query on its own connection.
            using (var cnn = ConnectionFactory.GetConnection())
            {
                // Returns false if any assignment marked 'D' has Time rows for the same task and
                // resource, Expense rows for its task and resource, or a SubProject linked to a
                // project that is not deleted; otherwise true. Each check RETURNs after its
                // SELECT, so exactly one row comes back, which Single needs.
                return cnn.Query<bool>(
                    @"
IF EXISTS(SELECT TOP 1 1 FROM [~TaskAssignment] ta  WITH (NOLOCK)
          INNER JOIN Time t WITH (NOLOCK) ON t.TaskId = ta.TaskId AND t.ResourceId = ta.ResourceId
          WHERE ta.UserAction='D')
BEGIN
    SELECT CAST(0 AS BIT);
    RETURN;
END
IF EXISTS(SELECT TOP 1 1 FROM [~TaskAssignment] ta  WITH (NOLOCK)
          INNER JOIN Expense e WITH (NOLOCK) ON e.AssociatedTaskId = ta.TaskId AND e.ResourceId = ta.ResourceId
          WHERE ta.UserAction='D')
BEGIN
    SELECT CAST(0 AS BIT);
    RETURN;
END
IF EXISTS(SELECT TOP 1 1 FROM [~TaskAssignment] ta  WITH (NOLOCK)
          INNER JOIN SubProject sp WITH (NOLOCK) ON sp.TaskAssignmentId = ta.TaskAssignmentId 
		  INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = sp.SubProjectId AND p.Deleted = 0x00
          WHERE ta.UserAction='D')
BEGIN
    SELECT CAST(0 AS BIT);
    RETURN;
END
SELECT CAST(1 AS BIT);"
                        .ParseQueryForTempDb(resourceId, projectId)).Single();
            }
        }
    }
}
