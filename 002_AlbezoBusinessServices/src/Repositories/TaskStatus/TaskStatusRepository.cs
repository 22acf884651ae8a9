/*
 * Reads task-assignment status data for one resource with Dapper, and builds per-field edit rules
 * for a status entry form. Get lists the assignments that are due for a status update in the
 * current period. GetAsync loads one assignment's status row with a localized status name and adds
 * the next status date from TimesheetCommand.GetStatusDate. GetFieldSchemas loads the assignment
 * through TaskAssignmentEntity and combines its field metadata with who is asking to mark each
 * field mandatory, read-only or visible. The SQL is held in constants; the injected connection
 * provider is the only instance state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;
using Albezo.BusinessServices.Task;
using Albezo.BusinessServices.Timesheet;
using Albezo.BusinessServices.WebEntities.TaskStatus;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.MetaDataV2;
using Albezo.WebApi.Models.Task;
using Dapper;

namespace Albezo.BusinessServices.Repositories.TaskStatus
{
    public class TaskStatusRepository : ITaskStatusRepository
    {
        /// <summary>
        /// Only GetAsync uses this provider; Get opens connections through the static
        /// ConnectionFactory instead.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// Selects assignments of the resource on active, undeleted projects of type 'SR' that have
        /// a positive frequency and a first status date in the past, skipping tasks with status
        /// 'C'. The subquery finds the start of the current period: week boundaries since
        /// FirstStatus, rounded down to a multiple of StatusFrequency, added to FirstStatus.
        /// Example: frequency 2, 5 boundaries crossed → 5 − 5%2 = 4 → FirstStatus + 4 weeks. The
        /// assignment's StatusDate (PlannedStart if null) must fall more than 13 days (2×7−1)
        /// before that start. Rows with null StatusDate sort first.
        /// </summary>
        private const string RetrievalQuery = @"
        SELECT ta.ActualDays,
        ta.ActualFinish,
        ta.ActualHours,
        ta.ActualStart,
        ta.PercentComplete,
        ta.PlannedDays,
        ta.PlannedFinish,
        ta.PlannedHours,
        ta.PlannedStart,
        p.FirstStatus,
        ta.ForecastFinish,
        ta.ForecastStart,
        ta.RemainingDays,
        ta.RemainingHours,
        ta.StatusDate,
        ta.Statused,
        p.StatusFrequency,
        ta.TaskId,
        t.Name 'TaskName',
        ta.CustomerId,
        c.FullName 'CustomerName',
        ta.EngagementId,
        e.FullName 'EngagementName',
        ta.ProjectId,
        p.FullName 'ProjectName'

        FROM TaskAssignment ta  WITH (NOLOCK)
        INNER JOIN Project p  WITH (NOLOCK) ON ta.ProjectId = p.ProjectId
        AND p.ProjectType = 'SR'
        AND ta.StatusNotRequired = 0x0
        AND p.ProjectStatus='A'
        AND	p.StatusFrequency > 0
        AND	p.FirstStatus < GetDate()
        AND p.Deleted = 0x0
        INNER JOIN Tasks t  WITH (NOLOCK) ON ta.TaskId = t.TaskId
        AND t.Deleted = 0x0
        INNER JOIN Customer c WITH (NOLOCK) ON ta.CustomerId = c.CustomerId
        INNER JOIN Engagement e WITH (NOLOCK) ON ta.EngagementId = e.EngagementId

        WHERE 	ta.ResourceId = @ResourceId
        AND ta.Deleted = 0x0
        AND	IsNull(ta.TaskStatus, '') <> 'C'
        /*
        Select Tasks where the TaskAssignment.StatusDate is not within the status frequency of the current status date for the project in this status period
        If the task assignment has never been statused, use the Task.PlannedStart instead to determine if the task needs to be statused
        */
        AND IsNULL(ta.StatusDate, TA.PlannedStart) < DATEADD(day, ((p.StatusFrequency*7)-1)*-1 , (SELECT DATEADD(week,
                DATEDIFF(week, pp.FirstStatus, GetDate()) - DATEDIFF(week, pp.FirstStatus,GetDate()) % pp.StatusFrequency,
                        pp.FirstStatus)
                        FROM Project pp with (nolock )
                        WHERE p.ProjectId = pp.ProjectId
                        AND pp.ProjectStatus='A'
                        ANd pp.StatusFrequency > 0)
                )
        AND ((ta.StatusDate is not null AND DateAdd(DAY, (p.statusFrequency * 7), ta.StatusDate) < GETDATE()) OR
        (ta.StatusDate is null AND ta.Statused = 0x0 and DateAdd(DAY, (p.statusFrequency * 7), p.FirstStatus) < GETDATE()
        ))
        ORDER BY ta.StatusDate, CustomerName, EngagementName, ProjectName, t.Name ";
        private const string StatusRetrievalQuery = @"
SELECT 
    ta.ActualDays,
    ta.ActualFinish,
    ta.ActualFTE,
    ta.ActualHours,
    ta.ActualStart,
    p.FirstStatus,
    ta.ForecastFinish,
    ta.ForecastStart,
    ISNULL(ta.PercentComplete, 0) AS PercentComplete,
    ta.PlannedDays,
    ta.PlannedFinish,
    ta.PlannedFTE,
    ta.PlannedHours,
    ta.PlannedStart,
    ta.ManagerComment, 
    ta.RemainingDays,
    ta.RemainingFTE,
    ta.RemainingHours,
    ta.ResourceComment,
    ta.StatusDate,
    ta.Statused,
    p.StatusFrequency,
    ta.TaskId,
    t.Name AS TaskName,
    ta.CustomerId,
    c.FullName AS CustomerName,
    ta.EngagementId,
    e.FullName AS EngagementName,
    ta.ProjectId,
    p.FullName AS ProjectName,
    ISNULL(ta.TaskStatus, '') AS StatusId,
    ISNULL(tt.Description, '') AS StatusName,
    ~ta.StatusNotRequired AS StatusRequired
FROM
    TaskAssignment ta WITH (NOLOCK)
    INNER JOIN Project p WITH (NOLOCK) ON ta.ProjectId = p.ProjectId
    INNER JOIN Tasks t WITH (NOLOCK) ON ta.TaskId = t.TaskId
    INNER JOIN Customer c WITH (NOLOCK) ON ta.CustomerId = c.CustomerId
    INNER JOIN Engagement e WITH (NOLOCK) ON ta.EngagementId = e.EngagementId
    OUTER APPLY (
        SELECT ts.Code, ISNULL(p.ContentShort, ts.Description) AS 'Description'
        FROM TaskStatus ts WITH (NOLOCK)
        INNER JOIN PageContentWithCode pc WITH (NOLOCK) ON ts.Code = pc.Code AND pc.TableName = 'TaskStatus'
        INNER JOIN Pagecontent p WITH (NOLOCK) ON pc.PageContentId = p.PageContentId AND p.Language = @Language
        WHERE ta.TaskStatus = ts.Code AND ts.Deleted = 0x0
    ) tt 
WHERE
    ta.TaskId = @TaskId
    AND ta.ResourceId = @ResourceId
    AND ta.Deleted = 0x0;";

        /// <summary>
        /// Throws ArgumentNullException at construction so that GetAsync never meets a null
        /// provider.
        /// </summary>
        public TaskStatusRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider
                                 ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        /// <summary>
        /// ToList reads every row while the connection is still open, so the returned list does not
        /// depend on the connection after it is disposed.
        /// </summary>
        public IEnumerable<TaskStatusDTO> Get(Guid resourceId)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                var parameters = new { ResourceId = resourceId };
                return connection.Query<TaskStatusDTO>(RetrievalQuery, parameters).ToList();
            }
        }

        /// <summary>
        /// The null check and the parameter object run before Task.Run, so a null context throws to
        /// the caller directly instead of surfacing as a faulted task. The task's result is null
        /// when no row matches.
        /// </summary>
        public System.Threading.Tasks.Task<TaskStatusDTO> GetAsync(IExecutionContext executionContext, Guid taskId, Guid resourceId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            var parameters = new { TaskId = taskId, ResourceId = resourceId, Language = executionContext.Language };
            return System.Threading.Tasks.Task.Run(async () =>
            {
                // Suppress keeps this read out of any ambient transaction the caller has open. The
                // async-flow option lets the scope carry across the await inside it.
                using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
                {
                    using (var connection = _connectionProvider.GetConnection())
                    {
                        var statusModel = await connection
                            .QueryFirstOrDefaultAsync<TaskStatusDTO>(StatusRetrievalQuery, parameters).ConfigureAwait(false);
                        // NextStatus is computed from the row's own FirstStatus and
                        // StatusFrequency, keeping only the date part of OutputDate.
                        if (statusModel != null)
                        {
                            statusModel.NextStatus = TimesheetCommand
                                .GetStatusDate(statusModel.FirstStatus, statusModel.StatusFrequency).OutputDate.Date;
                        }

                        return statusModel;
                    }
                }
            });
        }

        /// <summary>
        /// Returns an empty list when the assignment is not found. Otherwise it returns nine
        /// schemas in a fixed order: Completed, ForecastStart, ForecastFinish, PercentComplete,
        /// RemainingDays, RemainingFTE, RemainingHours, ManagerComment and ResourceComment.
        /// </summary>
        public IEnumerable<FieldSchemaModel> GetFieldSchemas(IExecutionContext executionContext, Guid taskId, Guid resourceId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            var results = new List<FieldSchemaModel>();
            var taskAssignment = TaskAssignmentEntity.GetTaskAssignment(taskId, resourceId);
            if (taskAssignment == null)
            {
                return results;
            }

            // These flags start permissive, except the manager comment, which stays read-only
            // unless the branch below clears it.
            var actualStart = false;
            var completed = false;
            var managerReadOnly = true;
            var percentCompleteReadOnly = false;
            var userReadOnly = false;
            if (!taskAssignment.ActualStart.IsEmpty)
            {
                actualStart = true;
            }

            // A completed assignment is locked only when its task is locked or its project is
            // completed. A completed assignment on an unlocked task in an open project stays
            // editable.
            if (taskAssignment.Completed)
            {
                if (taskAssignment.TaskLocked || taskAssignment.ProjectCompleted)
                {
                    completed = true;
                    managerReadOnly = true;
                    percentCompleteReadOnly = true;
                }
            }

            // The manager comment opens only to the assignment's manager viewing someone else's
            // row. A manager viewing their own assignment still gets it read-only.
            if (!executionContext.ResourceId.Equals(resourceId))
            {
                if (taskAssignment.Manager.Id.Equals(executionContext.ResourceId))
                {
                    managerReadOnly = false;
                }
            }

            // The resource comment locks when progress is locked, when the caller is not the
            // requested resource, or when the loaded assignment belongs to a different resource.
            if (percentCompleteReadOnly || !executionContext.ResourceId.Equals(resourceId) || !taskAssignment.Resource.Id.Equals(resourceId))
            {
                userReadOnly = true;
            }

            var taskStatusModel = new TaskStatusModel();

            // Metadata keys such as "Complete" and "PerComp" differ from the schema names they
            // feed. A missing entry gives not mandatory, not read-only and visible.
            var completedMeta = GetMetadata(taskAssignment.MetaData, "Complete");
            // ReadOnly is not set here, so it keeps the model's default; only the metadata decides
            // mandatory and visible.
            var completedFieldSchema = new FieldSchemaModel { Name = "Completed", Mandatory = IsMandatory(completedMeta), Visible = IsVisible(completedMeta) };
            results.Add(completedFieldSchema);

            var forecastStartMeta = GetMetadata(taskAssignment.MetaData, "ForecastStart");
            // Once an actual start is recorded, the forecast start can no longer be edited.
            var forecastStartFieldSchema = new FieldSchemaModel { Name = "ForecastStart", Mandatory = IsMandatory(forecastStartMeta), ReadOnly = IsReadOnly(forecastStartMeta) || actualStart, Visible = IsVisible(forecastStartMeta) };
            results.Add(forecastStartFieldSchema);

            var forecastFinishMeta = GetMetadata(taskAssignment.MetaData, "ForecastFinish");
            var forecastFinishFieldSchema = new FieldSchemaModel { Name = "ForecastFinish", Mandatory = IsMandatory(forecastFinishMeta), ReadOnly = IsReadOnly(forecastFinishMeta) || completed, Visible = IsVisible(forecastFinishMeta) };
            results.Add(forecastFinishFieldSchema);

            var percentCompleteMeta = GetMetadata(taskAssignment.MetaData, "PerComp");
            // The lock from a completed, locked assignment is applied to percent complete and to
            // the three remaining-work fields that follow.
            var percentCompleteFieldSchema = new FieldSchemaModel { Name = "PercentComplete", Mandatory = IsMandatory(percentCompleteMeta), ReadOnly = IsReadOnly(percentCompleteMeta) || percentCompleteReadOnly, Visible = IsVisible(percentCompleteMeta) };
            results.Add(percentCompleteFieldSchema);

            var remainingDaysMeta = GetMetadata(taskAssignment.MetaData, "RemainDays");
            var remainingDaysFieldSchema = new FieldSchemaModel { Name = "RemainingDays", Mandatory = IsMandatory(remainingDaysMeta), ReadOnly = IsReadOnly(remainingDaysMeta) || percentCompleteReadOnly, Visible = IsVisible(remainingDaysMeta) };
            results.Add(remainingDaysFieldSchema);

            var remainingFteMeta = GetMetadata(taskAssignment.MetaData, "RemainFTE");
            var remainingFteFieldSchema = new FieldSchemaModel { Name = "RemainingFTE", Mandatory = IsMandatory(remainingFteMeta), ReadOnly = IsReadOnly(remainingFteMeta) || percentCompleteReadOnly, Visible = IsVisible(remainingFteMeta) };
            results.Add(remainingFteFieldSchema);

            var remainingHoursMeta = GetMetadata(taskAssignment.MetaData, "RemainHrs");
            var remainingHoursFieldSchema = new FieldSchemaModel { Name = "RemainingHours", Mandatory = IsMandatory(remainingHoursMeta), ReadOnly = IsReadOnly(remainingHoursMeta) || percentCompleteReadOnly, Visible = IsVisible(remainingHoursMeta) };
            results.Add(remainingHoursFieldSchema);

            // No metadata applies here, so Mandatory and Visible keep the model's defaults; only
            // managerReadOnly decides editability.
            var managerCommentFieldSchema = new FieldSchemaModel { Name = "ManagerComment", ReadOnly = managerReadOnly };
            results.Add(managerCommentFieldSchema);

            var userCommentMeta = GetMetadata(taskAssignment.MetaData, "UserComment");
            // The resource comment reads the "UserComment" metadata entry.
            var userCommentFieldSchema = new FieldSchemaModel { Name = "ResourceComment", Mandatory = IsMandatory(userCommentMeta), ReadOnly = IsReadOnly(userCommentMeta) || userReadOnly, Visible = IsVisible(userCommentMeta) };
            results.Add(userCommentFieldSchema);

            return results;
        }

        /// <summary>
        /// Returns the first entry whose Field matches, ignoring case, or null when none matches.
        /// </summary>
        private MetaDataEntity GetMetadata(MetaDataEntityList metadatas, string field)
        {
            return metadatas.FirstOrDefault(x => x.Field.Equals(field, StringComparison.OrdinalIgnoreCase));
        }

        private bool IsMandatory(MetaDataEntity metadata)
        {
            // A field is mandatory when SystemMandatory or Mandatory is "1". A null entry yields
            // null through ?., and == true turns that into false.
            return metadata?.SystemMandatory.Equals("1", StringComparison.OrdinalIgnoreCase) == true || metadata?.Mandatory.Equals("1", StringComparison.OrdinalIgnoreCase) == true;
        }

        private bool IsReadOnly(MetaDataEntity metadata)
        {
            // A null entry is treated as editable.
            return metadata?.NotEditable.Equals("1", StringComparison.OrdinalIgnoreCase) == true;
        }

        private bool IsVisible(MetaDataEntity metadata)
        {
            // A null entry makes IsHidden() null, and null != true is true, so fields without
            // metadata stay visible.
            return metadata?.IsHidden() != true;
        }
    }
}
