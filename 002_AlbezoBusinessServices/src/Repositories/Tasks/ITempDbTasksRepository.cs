/*
 * Manages the TempDb session in which one resource edits the tasks of one project: get, insert,
 * update, delete and activate tasks, roll them up, save related data, release the lock and clean
 * up. Most members take that resource and project id pair; ClearAllErrors, GetProjectRollupStatus
 * and RollupProject take only a project id, and ClearErrors takes a background process id.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Xml.Linq;

using Albezo.WebApi.Models.Task;

namespace Albezo.BusinessServices.Repositories.Tasks
{
    public interface ITempDbTasksRepository
    {
        void Activate(Guid resourceId, Guid projectId, IEnumerable<Guid> taskIds);

        void CleanupSession(Guid resourceId, Guid projectId);

        void ClearAllErrors(Guid projectId);

        void ClearErrors(Guid backgroundProcessId);

        void Delete(Guid resourceId, Guid projectId, IEnumerable<Guid> taskIds);

        TasksModel Get(Guid resourceId, Guid projectId);

        Dictionary<Guid, XElement> GetConfigurableFieldsDelta(Guid resourceId, Guid projectId);

        /// <summary>
        /// Returns the rollup status as a single byte.
        /// </summary>
        byte GetProjectRollupStatus(Guid projectId);

        Guid GetSessionId(Guid resourceId, Guid projectId);

        /// <summary>
        /// The one asynchronous member, and the one that takes an execution context.
        /// </summary>
        Task<TaskSummaryCardDTO> GetSummaryCardAsync(CommonServices.Framework.IExecutionContext executionContext, Guid projectId, Guid taskId);

        void Insert(Guid resourceId, Guid projectId, IEnumerable<TaskModel> tasks);

        void ReleaseLock(Guid resourceId, Guid projectId);

        void Rollup(Guid resourceId, Guid projectId, IEnumerable<TaskAssignmentModel> taskAssignments);

        void SaveEffortDistributions(Guid resourceId, Guid projectId);

        void SaveOpenTaskRestrictions(Guid resourceId, Guid projectId);

        void SaveResourceRequests(Guid resourceId, Guid projectId);

        void Update(Guid resourceId, Guid projectId, IEnumerable<TaskModel> tasks);

        /// <summary>
        /// The caller chooses through executeInProcess how the post-save update runs.
        /// </summary>
        void UpdateTempDBPostSave(Guid resourceId, Guid projectId, bool executeInProcess);

        void RollupProject(Guid projectId);

        /// <summary>
        /// Takes the items as an xml string plus an editPastPeriod flag and returns an int result.
        /// </summary>
        int ValidateDeletion(Guid resourceId, Guid projectId, string xml, bool editPastPeriod);
    }
}
