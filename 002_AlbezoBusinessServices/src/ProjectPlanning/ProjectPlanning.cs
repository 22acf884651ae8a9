/*
 * Wraps the project planning repository with argument checks. It fixes the entity kind for
 * baseline saves, enforces the allowed range for the decimal-places setting, and then delegates
 * each call.
 */
using System;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.BusinessServices.Repositories.ProjectPlanning;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.ProjectPlanning
{
	///<summary>
	/// Business services class for the code generated ProjectPlanningType type.
	///</summary>
	///<remarks>AlbezoCodeGen, Version=14.0</remarks>
	public class ProjectPlanning : IProjectPlanning
	{

        private readonly IProjectPlanningRepository _projectPlanningRepository;

        /// <summary>
        /// The repository is checked with ArgumentIsNotNull before it is stored; every other method
        /// uses the field directly.
        /// </summary>
        public ProjectPlanning(IProjectPlanningRepository projectPlanningRepository)
        {
            projectPlanningRepository.ArgumentIsNotNull(nameof(projectPlanningRepository));
            _projectPlanningRepository = projectPlanningRepository;
        }

        public void SaveProjectBaseline(Guid entityId, Guid createdBy)
        {
            entityId.ArgumentIsNotNull(nameof(entityId));
            createdBy.ArgumentIsNotNull(nameof(createdBy));

            // Project baselines always pass false for the higher-task option, which only task
            // baselines take from the caller.
            _projectPlanningRepository.SaveBaseline(AlbezoEntity.Project, entityId, createdBy, false);
        }

        public void SaveTaskBaseline(Guid entityId, Guid createdBy, bool allowBaselineOnHigherTask)
        {
            entityId.ArgumentIsNotNull(nameof(entityId));
            createdBy.ArgumentIsNotNull(nameof(createdBy));

            _projectPlanningRepository.SaveBaseline(AlbezoEntity.Task, entityId, createdBy, allowBaselineOnHigherTask);
        }

        /// <summary>
        /// Passed straight to the repository with no argument checks.
        /// </summary>
        public bool IsTaskManager(Guid taskId, Guid resourceId)
        {
            return _projectPlanningRepository.IsTaskManager(taskId, resourceId);
        }

        public int GetNumberDecimalPlaces()
        {
            return _projectPlanningRepository.GetNumberDecimalPlaces();
        }

        public void SaveNumberDecimalPlaces(int numberDecimalPlaces)
        {
            numberDecimalPlaces.ArgumentIsNotNull(nameof(numberDecimalPlaces));
            // Accepts 0 through 3 inclusive. For example, 4 or -1 throws
            // ArgumentOutOfRangeException before the repository is called, so nothing is saved.
            if (numberDecimalPlaces < 0 || numberDecimalPlaces > 3)
            {
                throw new ArgumentOutOfRangeException(nameof(numberDecimalPlaces));
            }
            _projectPlanningRepository.SaveNumberDecimalPlaces(numberDecimalPlaces);
        }
    }
}
