/*
 * Loads and holds the history rows of one task as child objects. Rows come from a reader a caller
 * has already opened, from such a reader together with the owning task, or from a query on
 * TaskHistory by task id. Every row passes through AddHistoryEntity, which builds the entity and
 * gives it a SuppressRuleCheck value before adding it. NewItem builds a fresh history entry from
 * the parent task and appends it.
 */
using System;
using Albezo.CommonServices.BO;
using Csla;
using Albezo.CommonServices.BO.Data;
using System.Data.Common;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Task
{
    [Serializable()]
    public class TaskHistoryEntityList : CPBusinessListBase<TaskHistoryEntityList, TaskHistoryEntity>
    {
        #region Construction

        /// <summary>
        /// Initializes a new instance of this business object.
        /// </summary>
        public TaskHistoryEntityList()
        {
            MarkAsChild();
        }

        public static TaskHistoryEntityList GetList(TaskEntity task)
        {
            return DataPortal.FetchChild<TaskHistoryEntityList>(new SingleCriteria<TaskHistoryEntityList, TaskEntity>(task));
        }

        /// <summary>
        /// Adds a new history item to the list.
        /// </summary>
        public TaskHistoryEntity NewItem()
        {
            // The cast requires Parent to be a TaskEntity, because Child_Create reads the
            // customer, engagement, project and task ids from it.
            TaskHistoryEntity item = Csla.DataPortal.CreateChild<TaskHistoryEntity>(new SingleCriteria<TaskHistoryEntity, TaskEntity>((TaskEntity) this.Parent));
            this.Add(item);
            return item;
        }

        #endregion

        #region Data Access

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // ListChanged events are switched off while rows are added and switched back on after
            // the last row.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                AddHistoryEntity(reader);
            }
            RaiseListChangedEvents = true;
        }

        protected void Child_Fetch(CPSafeDataReader reader, TaskEntity task)
        {
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                // Each row takes the owning task's SuppressRuleCheck value.
                AddHistoryEntity(reader, task.SuppressRuleCheck);
            }
            RaiseListChangedEvents = true;
        }

        protected void Child_Fetch(SingleCriteria<TaskHistoryEntityList, TaskEntity> criteria)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            // The inner join drops history rows whose ChangedBy has no matching Resources row;
            // ChangedByName is the column Fetch reads for the ChangedBy identity field.
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(database,"SELECT t.TaskHistoryId, t.CustomerId, t.EngagementId, t.ProjectId, t.TaskId,t.ChangeDate, t.AppliedDate, t.Billable, t.ChangedBy, r.Name as ChangedByName\r\nFROM TaskHistory t with(nolock)\r\nINNER JOIN Resources r with(nolock) ON t.ChangedBy=r.ResourceId \r\nWHERE t.TaskId=@TaskId"))
            {
                
                database.AddInParameter(cmd, "@TaskId", DbType.Guid, criteria.Value.TaskId);                
                using(CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {                    
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        AddHistoryEntity(reader, criteria.Value.SuppressRuleCheck);
                    }
                    RaiseListChangedEvents = true;
                }
            }

        }

        internal static TaskHistoryEntityList GetItem(CPSafeDataReader reader, TaskEntity task)
        {
            return DataPortal.FetchChild<TaskHistoryEntityList>(reader, task);
        }
        
        internal static TaskHistoryEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<TaskHistoryEntityList>(reader);
        }
        /// <summary>
        /// Builds an empty child list directly through the constructor, without the data portal.
        /// </summary>
        internal static TaskHistoryEntityList NewList()
        {
            return new TaskHistoryEntityList();
        }
        /// <summary>
        /// The single-reader overload calls this without a flag, so its items are given false.
        /// </summary>
        private void AddHistoryEntity(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            TaskHistoryEntity historyEntity = TaskHistoryEntity.GetItem(reader);
            // The flag is written only when it differs from the fetched entity's value.
            if (historyEntity.SuppressRuleCheck != suppressRuleCheck)
            {
                historyEntity.SuppressRuleCheck = suppressRuleCheck;
            }
            Add(historyEntity);
        }
        #endregion
    }
}
