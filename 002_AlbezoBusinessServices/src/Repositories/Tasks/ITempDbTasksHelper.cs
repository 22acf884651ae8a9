/*
 * Helper for TempDb task edits that takes no resource or project id, unlike the TempDb
 * repositories.
 */
using System.Collections.Generic;

using Albezo.WebApi.Models.Task;

namespace Albezo.BusinessServices.Repositories.Tasks
{
    public interface ITempDbTasksHelper
    {
        void PreserveClientChanges(TasksModel tasksModel, bool effortDistributionDisplayed);

        IEnumerable<TaskAssignmentModel> ReplacePlannedWithActuals(bool itd, string language, PlannedActualModel plannedActualModel);
    }
}
