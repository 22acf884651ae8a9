namespace Albezo.BusinessServices.WebEntities.Locks
{
    using Albezo.CommonServices.Framework;
    using Albezo.CommonServices.Locking;
    using Albezo.WebApi.Models;

    /// <summary>
    /// Locks a project planning worksheet so only one user at a time can edit its planning data.
    /// </summary>
    public class ProjectPlanningWorksheetLocker : EntityLock
    {
        /// <summary>
        /// Always locks under the project planning worksheet record type; callers cannot choose another lock type.
        /// </summary>
        public ProjectPlanningWorksheetLocker(IConnectionProvider connectionProvider) : base(connectionProvider, RecordLockType.ProjectPlanningWorksheet)
        {
        }
    }
}
