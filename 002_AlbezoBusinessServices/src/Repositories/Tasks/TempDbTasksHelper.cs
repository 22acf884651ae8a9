/*
 * Writes a client's task and assignment edits into temporary tables scoped to one resource and
 * project, then recalculates effort distributions and rolls values up. PreserveClientChanges runs
 * in a fixed order. First it asks the database which planned assignments need a new distribution,
 * before any write happens. Then it deletes, copies, updates, inserts and activates tasks, and
 * then deletes, updates and inserts assignments. ReplacePlannedWithActuals swaps planned efforts
 * for actuals, rolls up and re-reads the affected assignments. Both methods use the resource and
 * project IDs fixed at construction.
 */
using Albezo.CommonServices.Extensions;
using Albezo.WebApi.Models.Task;
using Dapper;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using Albezo.BusinessServices.Repositories.Tasks;

namespace Albezo.BusinessServices.Repositories.Tasks
{
    /// <summary>
    /// Each repository call and the temp-table query is keyed by the same resource and project
    /// pair, so one instance serves one user's working copy of one project.
    /// </summary>
    public class TempDbTasksHelper : ITempDbTasksHelper
    {
        private readonly Guid _projectId;
        private readonly Guid _resourceId;
        private readonly ITempDbTasksRepository _tempDbTasksRepository;
        private readonly ITempDbTaskAssignmentsRepository _tempDbTaskAssignmentsRepository;

        /// <summary>
        /// A null repository argument falls back to a default instance, so callers can inject only
        /// one of the two.
        /// </summary>
        public TempDbTasksHelper(Guid resourceId, Guid projectId,
            ITempDbTasksRepository tempDbTasksRepository,
            ITempDbTaskAssignmentsRepository tempDbTaskAssignmentsRepository)
        {
            _resourceId = resourceId;
            _projectId = projectId;

            _tempDbTasksRepository = tempDbTasksRepository ?? new TempDbTasksRepository();
            _tempDbTaskAssignmentsRepository = tempDbTaskAssignmentsRepository ?? new TempDbTaskAssignmentsRepository();
        }

        /// <summary>
        /// This constructor always builds the default repositories.
        /// </summary>
        public TempDbTasksHelper(Guid resourceId, Guid projectId)
        {
            _resourceId = resourceId;
            _projectId = projectId;

            _tempDbTasksRepository = new TempDbTasksRepository();
            _tempDbTaskAssignmentsRepository = new TempDbTaskAssignmentsRepository();
        }

        /// <summary>
        /// Client changes will be saved in the DB
        /// </summary>
        /// <param name="tasksModel"></param>
        /// <param name="effortDistributionDisplayed"></param>
        public void PreserveClientChanges(TasksModel tasksModel, bool effortDistributionDisplayed)
        {
            // Find updated assignments whose planned dates and efforts need a new distribution
            // and populate the resulting list of their IDs
            var assignmentIdsToRecalculateDistribution = FindPlannedUpdatedAssignments(tasksModel);

            // Deletion
            // Tasks
            _tempDbTasksRepository.Delete(_resourceId, _projectId,
                tasksModel.Tasks.Where(x => x.DeleteTask).Select(x => x.TaskId));

            // Task Assignments
            var newAssignments = new List<TaskAssignmentModel>();
            // This list holds undeleted assignments that have a non-empty SourceTaskAssignmentId,
            // taken from any task whatever the task's own flags. For example, a task with one
            // deleted assignment and one with a source ID contributes only the second. The same
            // list is later handed to Rollup.
            newAssignments.AddRange(tasksModel.Tasks.Where(x => x.Assignments.Any(a => !a.DeleteTask)).SelectMany(x => x.Assignments)
                .Where(x => !x.DeleteTask && x.SourceTaskAssignmentId != Guid.Empty));

            // Copying effort dictributions
            if (newAssignments.Any())
            {
                // The copy is skipped when no assignment has a source, so the repository never
                // receives an empty list here.
                _tempDbTaskAssignmentsRepository.CopyEffortDistributions(_resourceId, _projectId, newAssignments);
            }

            // Updates
            // Tasks
            _tempDbTasksRepository.Update(_resourceId, _projectId,
                tasksModel.Tasks.Where(x => x.EditTask && !x.AllowAssignSumTask).ToList());

            // Inserts
            // Tasks
            _tempDbTasksRepository.Insert(_resourceId, _projectId,
                tasksModel.Tasks.Where(x => !x.DeleteTask && !x.EditTask && !x.AllowAssignSumTask).ToList());

            // Activation of tasks
            _tempDbTasksRepository.Activate(_resourceId, _projectId,
                tasksModel.Tasks.Where(x => x.Activate).Select(x => x.TaskId).ToList());

            // Deletion
            // Task Assignments
            _tempDbTaskAssignmentsRepository.Delete(_resourceId, _projectId,
                tasksModel.Tasks.Where(x => x.AllowAssignSumTask && x.Assignments.Any(a => a.DeleteTask)).SelectMany(x => x.Assignments)
                    .Where(x => x.DeleteTask).Select(x => x.TaskAssignmentId));

            // Updates
            // Task Assignments
            var updatedAssignments = new List<TaskAssignmentModel>();

            // Assignment-level edits are taken only from tasks flagged AllowAssignSumTask. Tasks
            // without that flag go through the task Update and Insert calls above instead.
            updatedAssignments.AddRange(tasksModel.Tasks.Where(x => x.AllowAssignSumTask && x.Assignments.Any(a => a.EditTask)).SelectMany(x => x.Assignments)
                .Where(x => x.EditTask));

            // Unlike the copy step, this runs even when the list is empty.
            _tempDbTaskAssignmentsRepository.Update(_resourceId, _projectId, updatedAssignments);

            // Inserts
            // Task Assignments
            var newAssignmentWithActuals = new List<TaskAssignmentModel>();

            // Assignments that are neither deleted nor edited count as new, but only under
            // AllowAssignSumTask tasks.
            newAssignmentWithActuals.AddRange(tasksModel.Tasks.Where(x => x.AllowAssignSumTask && x.Assignments.Any(a => !a.DeleteTask && !a.EditTask)).SelectMany(x => x.Assignments)
                .Where(x => !x.DeleteTask && !x.EditTask));

            _tempDbTaskAssignmentsRepository.Insert(_resourceId, _projectId, newAssignmentWithActuals);

            // Calculation of effort distributions for updated planned data
            if (tasksModel.Tasks.Any())
            {
                // The IDs were gathered before any write. When the model has no tasks, both
                // recalculation and rollup are skipped.
                _tempDbTaskAssignmentsRepository.CalculateEffortDistributions(_resourceId, _projectId,
                    assignmentIdsToRecalculateDistribution);

                // Rollup receives only the assignments that were copied from a source, which may
                // be an empty list.
                _tempDbTasksRepository.Rollup(_resourceId, _projectId, newAssignments);
            }
        }

        /// <summary>
        /// Find updated planned assignments
        /// that were sent without effort distributions
        /// </summary>
        private List<Guid> FindPlannedUpdatedAssignments(TasksModel tasksModel)
        {
            // This list is returned unchanged when no candidate assignment is found.
            var assignmentIds = new List<Guid>();

            var updatedPlannedAssignments = new List<TaskAssignmentModel>();
            // This takes undeleted assignments of edited tasks that are not AllowAssignSumTask and
            // carry no distributions.
            updatedPlannedAssignments.AddRange(tasksModel.Tasks.Where(x => x.EditTask && !x.AllowAssignSumTask).SelectMany(x => x.Assignments)
                .Where(x => !x.DeleteTask && !x.EffortDistributions.Any()));

            // For new tasks that are not AllowAssignSumTask, every assignment without
            // distributions is a candidate, with no assignment-level flag check.
            updatedPlannedAssignments.AddRange(tasksModel.Tasks.Where(x => !x.DeleteTask && !x.EditTask && !x.AllowAssignSumTask).SelectMany(x => x.Assignments)
                .Where(x => !x.EffortDistributions.Any()));

            // For AllowAssignSumTask tasks, this takes edited assignments that lack distributions.
            updatedPlannedAssignments.AddRange(tasksModel.Tasks.Where(x => x.AllowAssignSumTask && x.Assignments.Any(a => a.EditTask && !a.EffortDistributions.Any())).SelectMany(x => x.Assignments)
                .Where(x => x.EditTask && !x.EffortDistributions.Any()));

            // This takes new assignments of AllowAssignSumTask tasks, meaning neither deleted nor
            // edited, that lack distributions. The task groups split on EditTask and the
            // assignment groups split on the assignment's EditTask, so no single task yields an
            // assignment twice.
            updatedPlannedAssignments.AddRange(tasksModel.Tasks.Where(x => x.AllowAssignSumTask && x.Assignments.Any(a => !a.DeleteTask && !a.EditTask && !a.EffortDistributions.Any())).SelectMany(x => x.Assignments)
                .Where(x => !x.DeleteTask && !x.EditTask && !x.EffortDistributions.Any()));

            // With no candidates, no connection is opened and no stored procedure runs.
            if (!updatedPlannedAssignments.Any())
            {
                return assignmentIds;
            }

            // Builds one "e" element per candidate under a single root, which is passed to the
            // procedure as one string.
            XElement updatedPlannedAssignmentsXml = new XElement("root");
            foreach (var assignment in updatedPlannedAssignments)
            {
                // The LoadingMethod attribute is read as a JSON array and the first element's "id"
                // is used, so [{"id":3}] gives 3. A missing attribute or an empty array gives -1.
                var loadingMethod = assignment.Attributes.ContainsKey("LoadingMethod") ? JArray.Parse(assignment.Attributes["LoadingMethod"].ToString()) : new JArray();
				var loadingMethodId = loadingMethod.Any() ? (int)loadingMethod[0]["id"] : -1;

                // The dates keep only the day part, with unspecified kind. Effort is scaled by
                // 100000 and truncated to a long, so 7.5 becomes 750000 and digits past five
                // decimals are dropped. sid is Guid.Empty for assignments without a source.
                updatedPlannedAssignmentsXml.Add(new XElement("e",
                        new XAttribute("eid", assignment.TaskAssignmentId),
                        new XAttribute("ps", XmlConvert.ToString(assignment.PlannedStart.Date, XmlDateTimeSerializationMode.Unspecified)),
                        new XAttribute("pf", XmlConvert.ToString(assignment.PlannedFinish.Date, XmlDateTimeSerializationMode.Unspecified)),
                        new XAttribute("pe", (long)(assignment.PlannedEffort * 100000)),
                        new XAttribute("lm", loadingMethodId),
                        new XAttribute("sid", assignment.SourceTaskAssignmentId)));
            }

            // The connection is disposed when the query result has been materialized by ToList.
            using (var connection = Albezo.CommonServices.Framework.ConnectionFactory.GetConnection())
            {
                // The procedure name is rewritten for this resource's and project's temp tables.
                // The XML is sent unindented, and each returned row's TaskAssignmentId is cast to
                // a Guid.
                return connection.Query(TempDbUtility.ParseQueryForTempDb("[~PPW_FindPlannedInfoUpdatedAssignments]", _resourceId, _projectId, true),
                    new
                    {
                        p_config_xml = updatedPlannedAssignmentsXml.ToString(SaveOptions.DisableFormatting)
                    },
                    commandType: System.Data.CommandType.StoredProcedure).Select(x => (Guid)x.TaskAssignmentId).ToList();
            }

        }

        /// <summary>
        /// Retrieses assignments 
        /// that have replaced thier planned efforts with actuals
        /// </summary>
        /// <param name="plannedActualModel">Contains the defintion about how to search for planned actuals in the actuals system</param>
        /// <returns></returns>
        public IEnumerable<TaskAssignmentModel> ReplacePlannedWithActuals(bool itd, string language, PlannedActualModel plannedActualModel)
        {
            // This empty list is what callers get when there is nothing to replace.
            var changedTasks = new List<TaskAssignmentModel>();
            // A null model, null EntityIds or zero entity IDs skips all database work.
            if (plannedActualModel?.EntityIds?.Count > 0)
            {
                _tempDbTaskAssignmentsRepository.ReplacePlannedWithActuals(_resourceId, _projectId, itd, language, plannedActualModel);
                // Rollup is given null rather than a list of assignments.
                _tempDbTasksRepository.Rollup(_resourceId, _projectId, null);

                // The assignments are read back after the replacement and rollup, so they carry
                // the updated values.
                changedTasks = _tempDbTaskAssignmentsRepository.GetTaskAssignments(_resourceId, _projectId, plannedActualModel).ToList();
            }

            return changedTasks;
        }
    }
}
