namespace Albezo.BusinessServices.Task
{
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Csla;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using System;
    using System.Data;
    using System.Data.Common;
    using System.Linq;

    /// <summary>
    /// Task open task access list which represents a list of <see cref="OpenTaskAccessEntity">task open task access</see>.
    /// </summary>
    [Serializable]
    public class OpenTaskAccessEntityList : CPBusinessListBase<OpenTaskAccessEntityList, OpenTaskAccessEntity>
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="OpenTaskAccessEntityList"/> class.
        /// </summary>
        public OpenTaskAccessEntityList()
        { 
            // Marked as a child so it is saved only through its parent task.
            this.MarkAsChild(); 
        }

        /// <summary>
        /// Find the task open task access for a user access inside the OpenTaskAccessEntity list.
        /// </summary>
        /// <param name="userAccessId">The user access id to search for.</param>
        /// <param name="accessType">The user access type to search for.</param>
        /// <returns>An instance of <see cref="OpenTaskAccessEntity"/> object if found, otherwise null.</returns>
        public OpenTaskAccessEntity FindItem(Guid userAccessId, UserAccess accessType)
        {
            // Matches on both id and type because one id could appear under more than one access
            // type.
            return this.FirstOrDefault(item => item.UserAccessId.Id.Equals(userAccessId) && item.AccessType == accessType);
        }

        /// <summary>
        /// Builds a list of <see cref="OpenTaskAccessEntity">task access</see> for a given task.
        /// </summary>
        /// <param name="task">The task for which to get all task access.</param>
        /// <returns>A list of task access (zero or more).</returns>
        public static OpenTaskAccessEntityList GetList(TaskEntity task)
        {
            return DataPortal.FetchChild<OpenTaskAccessEntityList>(new SingleCriteria<OpenTaskAccessEntityList, TaskEntity>(task));
        }

        #region Custom Methods

        /// <summary>
        /// Add a new task access object to this list.
        /// </summary>
        /// <returns>The new task access object.</returns>
        public OpenTaskAccessEntity NewItem()
        {
            // The cast to TaskEntity throws if the list has no task parent.
            OpenTaskAccessEntity item = DataPortal.CreateChild<OpenTaskAccessEntity>(new SingleCriteria<OpenTaskAccessEntity, TaskEntity>((TaskEntity)this.Parent));
            this.Add(item);
            return item;
        }

        #endregion

        #region Data Access

        #region Used by Foundation (or others) for validation

        /// <summary>
        /// Load the entities from the data reader.
        /// </summary>
        /// <param name="reader">The data reader.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Used when the caller passes a reader that is already open; items keep the default
            // rule-check setting of false.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.AddTaskAccessEntity
                    (reader);
            }

            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Generate a list of task access entity objects.
        /// </summary>
        /// <param name="criteria">A single criteria object to filter results.  Used by CSLA.NET to 
        /// pass in the Task</param>
        protected void Child_Fetch(SingleCriteria<OpenTaskAccessEntityList, TaskEntity> criteria)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            // UNION removes duplicate rows; the access codes must match what OpenTaskAccessEntity
            // parses and writes.
            using (DbCommand command = CPUtilities.GetSqlStringCommand(database,
                @"SELECT 'ROL' as AccessType, '00000000-0000-0000-0000-000000000000' as GlobalWorkgroupId, RoleId as UserAccessId, TaskId FROM OpenTaskRoles with(nolock) WHERE TaskId=@TaskId
UNION
SELECT 'GWG',GlobalWorkgroupId, GlobalWorkgroupId, TaskId FROM OpenTaskGlobalWorkgroups with(nolock) WHERE TaskId=@TaskId
UNION
SELECT 'WG', GlobalWorkgroupId, WorkgroupId, TaskId FROM OpenTaskWorkgroups with(nolock) WHERE TaskId=@TaskId".ToString()))
            {
                database.AddInParameter(command, "@TaskId", DbType.Guid, criteria.Value.TaskId);
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    // List-changed events are turned off during the bulk load and turned back on
                    // after it.
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        // Items take the task's rule-check setting.
                        this.AddTaskAccessEntity(reader, criteria.Value.SuppressRuleCheck);
                    }

                    this.RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Load the entities from an open data reader; items take the task's rule-check setting.
        /// </summary>
        /// <param name="reader">The data reader.</param>
        /// <param name="task">The task that owns the list.</param>
        private void Child_Fetch(CPSafeDataReader reader, TaskEntity task)
        {
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.AddTaskAccessEntity(reader, task.SuppressRuleCheck);
            }

            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// The reader and the task are passed to the data portal, which calls the Child_Fetch that
        /// takes both.
        /// </summary>
        internal static OpenTaskAccessEntityList GetItem(CPSafeDataReader reader, TaskEntity task)
        {
            return DataPortal.FetchChild<OpenTaskAccessEntityList>(reader, task);
        }

        internal static OpenTaskAccessEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<OpenTaskAccessEntityList>(reader);
        }

        internal static OpenTaskAccessEntityList NewList()
        {
            return new OpenTaskAccessEntityList();
        }
        #endregion

        private void AddTaskAccessEntity(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            OpenTaskAccessEntity item = OpenTaskAccessEntity.GetItem(reader);
            // The setter runs only when the value differs, so no extra change handling is
            // triggered.
            if (item.SuppressRuleCheck != suppressRuleCheck)
                item.SuppressRuleCheck = suppressRuleCheck;
            this.Add(item);
        }
        #endregion
    }
}
