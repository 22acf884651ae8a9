namespace Albezo.BusinessServices.Task
{
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Csla;
    using Csla.Core;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using System;
    using System.Data;
    using System.Data.Common;
    using System.Linq;

    /// <summary>
    /// Task dependency list which represents a list of <see cref="DependencyEntity">task dependency</see>.
    /// </summary>
    [Serializable]
    public class DependencyEntityList : CPBusinessListBase<DependencyEntityList, DependencyEntity>
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="DependencyEntityList"/> class.
        /// </summary>
        public DependencyEntityList()
        { 
            // Marked as a child so CSLA saves and loads it only through its parent task, never on
            // its own.
            this.MarkAsChild(); 
        }

        /// <summary>
        /// Find a dependency by the given id.
        /// </summary>
        /// <param name="projectTaskDependencyId">The dependency id to search for.</param>
        /// <returns>An instance of <see cref="DependencyEntity"/> object if found, otherwise null.</returns>
        public DependencyEntity FindDependency(Guid projectTaskDependencyId)
        {
            // Returns the first match, or null when no dependency has this id; a duplicate id
            // would shadow later entries.
            return this.FirstOrDefault(a => a.ProjectTaskDependencyId.Equals(projectTaskDependencyId));
        }

        /// <summary>
        /// Builds a list of <see cref="DependencyEntity">task dependency</see> for a given task.
        /// </summary>
        /// <param name="task">The task for which to get all dependencies.</param>
        /// <returns>A list of dependencies (zero or more).</returns>
        public static DependencyEntityList GetList(TaskEntity task)
        {
            return DataPortal.FetchChild<DependencyEntityList>(new SingleCriteria<DependencyEntityList, TaskEntity>(task));
        }

        #region Custom Methods

        /// <summary>
        /// Add a new dependency object to this list.
        /// </summary>
        /// <returns>The new dependency object.</returns>
        public DependencyEntity NewItem()
        {
            // The parent must be a TaskEntity; the cast throws if the list was attached to
            // anything else or has no parent.
            DependencyEntity item = DataPortal.CreateChild<DependencyEntity>(new SingleCriteria<DependencyEntity, TaskEntity>((TaskEntity)this.Parent));
            this.Add(item);
            return item;
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Generate a list of dependency entity objects.
        /// </summary>
        /// <param name="criteria">A single criteria object to filter results.  Used by CSLA.NET to 
        /// pass in the Task</param>
        protected void Child_Fetch(SingleCriteria<DependencyEntityList, TaskEntity> criteria)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            bool deleted = false;
            // Both flags start false, so normal views see only tasks that are neither deleted nor
            // drafts.
            bool draft = false;
            // If the UI is Change of Work then include Deleted and Draft tasks
            if (criteria.Value.UserInterface == UserInterface.ChangeOfWork)
            {
                // Change of Work flips both flags, which also admits parent tasks that are
                // deleted, draft or both.
                deleted = true;
                draft = true;
            }
            using (DbCommand command = CPUtilities.GetSqlStringCommand(database,
                          @"SELECT ptd.ProjectTaskDependencyId, ptd.ProjectId, ptd.TaskId, ptd.ParentProjectId,
    p.Name as ParentProject, t.Name as ParentTask, ptd.ParentTaskId, ptd.Type, ptd.LagTime,
    ptd.AffectedTaskCanStartAnyTime, ptd.SendNotification, ptd.MoveAffectedTaskDate, UPPER(ptd.DependencyType) AS DependencyType
FROM ProjectTaskDependencies ptd  WITH (NOLOCK)
INNER JOIN Project p  WITH (NOLOCK) ON ptd.ParentProjectId = p.ProjectId AND p.Deleted = 0x0
INNER JOIN Tasks t  WITH (NOLOCK) ON ptd.ParentTaskid = t.TaskId AND (t.Deleted = 0x0 OR t.Deleted = @Deleted) AND (t.Draft = 0x0 OR t.Draft = @Draft)
WHERE ptd.Taskid = @TaskId "))
            {
                // The deleted and draft flags filter the parent task row, not the dependency row
                // itself.
                database.AddInParameter(command, "@Deleted", DbType.Boolean, deleted);
                database.AddInParameter(command, "@Draft", DbType.Boolean, draft);
                database.AddInParameter(command, "@TaskId", DbType.Guid, criteria.Value.TaskId);
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    // List-changed events are turned off while rows load so bound views are not
                    // notified once per row; they are turned back on after the loop.
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        DependencyEntity item = DependencyEntity.GetItem(reader);
                        // Each loaded item takes the task's rule-check setting, so validation
                        // follows the owning task.
                        if (item.SuppressRuleCheck != criteria.Value.SuppressRuleCheck)
                        {
                            item.SuppressRuleCheck = criteria.Value.SuppressRuleCheck;
                        }

                        this.Add(item);
                    }

                    this.RaiseListChangedEvents = true;
                }
            }
        }

        #endregion

        /// <summary>
        /// Used when one shared reader loads the whole task tree; validation for the new item is
        /// bypassed through the task tree helper.
        /// </summary>
        internal void AddDependencyEntity(CPSafeDataReader reader)
        {
            DependencyEntity dependencyEntity = DependencyEntity.GetItem(reader);
            this.Add(dependencyEntity);
            TaskTreeEntity.SetBypassValidationForGrandChildrenList(dependencyEntity);
        }

        /// <summary>
        /// Gives the task tree access to removed dependencies so they can be written as deletions.
        /// </summary>
        internal MobileList<DependencyEntity> GetDeletedDependencies()
        {
            return DeletedList;
        }

        internal static DependencyEntityList NewList()
        {
            return new DependencyEntityList();
        }
    }
}
