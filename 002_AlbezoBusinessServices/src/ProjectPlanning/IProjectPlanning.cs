/*
 * Declares planning operations: saving project or task baselines, checking whether a resource is a
 * task's manager, and reading or saving the configured number of decimal places.
 */
namespace Albezo.BusinessServices.ProjectPlanning
{
    using System;

    public interface IProjectPlanning
    {
        void SaveProjectBaseline(Guid entityId, Guid createdBy);

        void SaveTaskBaseline(Guid entityId, Guid createdBy, bool allowBaselineOnHigherTask);

        bool IsTaskManager(Guid taskId, Guid resourceId);

        int GetNumberDecimalPlaces();

        void SaveNumberDecimalPlaces(int numberDecimalPlaces);
    }
}
