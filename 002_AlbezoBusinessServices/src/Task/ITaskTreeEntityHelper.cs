/*
 * Contract for saving a task tree described by TaskTreeEntityHelperArgs: IsSavable and Save report
 * problems as BrokenRule items, and UpdateBackgroundJobStatus records a TaskActivationStatus
 * against a background process and an optional job id.
 */
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.TaskActivation;
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Task
{
    public interface ITaskTreeEntityHelper
    {
        IEnumerable<BrokenRule> IsSavable(TaskTreeEntityHelperArgs args);

        IEnumerable<BrokenRule> Save(TaskTreeEntityHelperArgs args);

        void UpdateBackgroundJobStatus(
            Guid backgroundProcessId,
            int? jobId,
            bool executeInProcess,
            TaskActivationStatus status,
            TaskTreeEntityHelperArgs args);
    }
}
