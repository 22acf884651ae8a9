/*
 * Storage behind project planning: SaveBaseline takes an entity type in place of separate project
 * and task methods, alongside task-manager checks and the decimal-place setting.
 */
namespace Albezo.BusinessServices.Repositories.ProjectPlanning
{
    using System;

    using Albezo.CommonServices;

    public interface IProjectPlanningRepository
    {
        void SaveBaseline(AlbezoEntity entityType, Guid entityId, Guid createdBy, bool allowBaselineOnHigherTasks);

        bool IsTaskManager(Guid taskId, Guid resourceId);

        int GetNumberDecimalPlaces();

        void SaveNumberDecimalPlaces(int numberDecimalPlaces);
    }
}
