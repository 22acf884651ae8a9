/*
 * Checks whether the temp-db environment for a resource and entity pair is ready, and prepares it,
 * by handing both ids to TempDbUtility. PrepareEnvironment supplies the full list of objects the
 * project environment is built from: eleven tilde-prefixed tables and twenty-four tilde-prefixed
 * stored procedures. The populater in this document runs a batch that executes five of these
 * procedures: ~PPW_LoadPPWSettings, ~PPW_LoadTasks, ~PPW_LoadAssignments,
 * ~PPW_LoadResourceRequests and ~PPW_LoadDailyDistribution. Renaming or removing one of those
 * entries here therefore has to be matched in the populater's query. The class keeps no state of
 * its own, so one instance can serve any number of resource and entity pairs.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.TempDb;

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// Prepares environment for project.
    /// </summary>
    public class ProjectEnvironmentPreparer : IProjectEnvironmentPreparer, IPrepareEnvironment
    {
        /// <summary>
        /// Checks if environment is ready.
        /// </summary>
        /// <param name="resourceId">The resource id.</param>
        /// <param name="entityId">The entity id.</param>
        /// <returns>True if environment is ready, false otherwise.</returns>
        public bool IsEnvironmentReady(Guid resourceId, Guid entityId)
        {
            // The readiness test is left entirely to TempDbUtility for this exact resource and
            // entity pair. Nothing is cached in this class, so each call asks again. A caller can
            // use the result to decide whether PrepareEnvironment has to run before the populater
            // loads data for the same pair.
            return TempDbUtility.IsEnvironmentReady(resourceId, entityId);
        }

        /// <summary>
        /// Prepares environment.
        /// </summary>
        /// <param name="resourceId">The resource id.</param>
        /// <param name="entityId">The entity id.</param>
        public void PrepareEnvironment(Guid resourceId, Guid entityId)
        {
            // Each entry pairs a tilde-prefixed object name with its kind, TBL for tables or SP
            // for stored procedures, and the whole list is passed in one call together with the
            // two ids. Tables are listed first and procedures second. A new temp table or
            // procedure that later queries rely on needs its own entry here, or it is not part of
            // what this method asks TempDbUtility to prepare. The last argument is false; the
            // populater passes true to ParseQueryForTempDb, a different method.
            TempDbUtility.PrepareEnvironment(new List<TempDbUtility.TempDbObject>
            {
                #region TABLES

                TempDbUtility.TempDbObject.Make("~PPWSettings", TempDbUtility.TempDbObject.TempDbObjectType.TBL),
                TempDbUtility.TempDbObject.Make("~Tasks", TempDbUtility.TempDbObject.TempDbObjectType.TBL),
                TempDbUtility.TempDbObject.Make("~TaskAssignment", TempDbUtility.TempDbObject.TempDbObjectType.TBL),
                TempDbUtility.TempDbObject.Make("~DailyDistribution", TempDbUtility.TempDbObject.TempDbObjectType.TBL),
                TempDbUtility.TempDbObject.Make("~ResourceRequest", TempDbUtility.TempDbObject.TempDbObjectType.TBL),
                TempDbUtility.TempDbObject.Make("~ResourceRequestCompetency", TempDbUtility.TempDbObject.TempDbObjectType.TBL),
                TempDbUtility.TempDbObject.Make("~ResourceRequestSkill", TempDbUtility.TempDbObject.TempDbObjectType.TBL),
                TempDbUtility.TempDbObject.Make("~ResourceRequestSkillCategory", TempDbUtility.TempDbObject.TempDbObjectType.TBL),
                TempDbUtility.TempDbObject.Make("~OpenTaskRoles", TempDbUtility.TempDbObject.TempDbObjectType.TBL),
                TempDbUtility.TempDbObject.Make("~OpenTaskGlobalWorkgroups", TempDbUtility.TempDbObject.TempDbObjectType.TBL),
                TempDbUtility.TempDbObject.Make("~OpenTaskWorkgroups", TempDbUtility.TempDbObject.TempDbObjectType.TBL),

                #endregion

                #region DML

                TempDbUtility.TempDbObject.Make("~PPW_LoadPPWSettings", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_LoadTasks", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_LoadAssignments", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_LoadDailyDistribution", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_GetDailyDistribution", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_GetAffectedEntities", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_RollupProject", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_PreserveEffortDistributions", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_CalculateEffortDistributions", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_FindPlannedInfoUpdatedAssignments", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_SaveEffortDistributions", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_UpdateTempDBPostSave", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_ValidateChanges", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_RecalculatePastWithActuals", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_CleanupSession", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_CopyEffortDistributions", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_ReplacePlannedWithActuals", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_CalculateEffortDistributionAfterReplace", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_CalculateTaskAssignmentsDuration", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_GetCommittedDemandEffort", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_ValidateDeletion", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_SaveResourceRequests", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_LoadResourceRequests", TempDbUtility.TempDbObject.TempDbObjectType.SP),
                TempDbUtility.TempDbObject.Make("~PPW_SaveOpenTaskRestrictions", TempDbUtility.TempDbObject.TempDbObjectType.SP)

                #endregion
            }, resourceId, entityId, false);
        }
    }
}
