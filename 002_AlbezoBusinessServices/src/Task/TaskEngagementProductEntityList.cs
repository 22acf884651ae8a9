namespace Albezo.BusinessServices.Task
{
    using System;
    using System.Data;
    using System.Data.Common;
    using System.Linq;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Csla;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

    /// <summary>
	/// Child - Task
	/// parent - Task
	/// </summary>
    [Serializable()]
    public class TaskEngagementProductEntityList : CPBusinessListBase<TaskEngagementProductEntityList, TaskEngagementProductEntity>
    {
        #region Factory Methods
        /// <summary>
        /// Initializes a new instance of the <see cref="TaskEngagementProductEntityList"/> class.
        /// </summary>
        /// <remarks> Do not use to create a Csla object. Use factory methods instead.</remarks>
        public TaskEngagementProductEntityList()
        {
            MarkAsChild();
        }

        /// <summary>
        /// finds the item given a key.
        /// </summary>
        /// <param name="taskId">task id for the item to find</param>
        /// <param name="engagementProductId">engagement product id for the item to find</param>
        /// <returns> a <see cref="TaskEngagementProductEntity"/> object.</returns>
        public TaskEngagementProductEntity FindItem(Guid taskId, Guid engagementProductId)
        {
            // Returns null when no item matches. If duplicate items exist, the first one in list
            // order is returned.
            return (from item in this where item.TaskId.Equals(taskId)
                && item.EngagementProductId.Id.Equals(engagementProductId)
                select item).FirstOrDefault();
        }
        #endregion

        #region Factory Methods
        /// <summary>
        /// Factory method. Loads a <see cref="TaskEngagementProductEntityList"/> collection.
        /// </summary>
        /// <param name="task"><see cref="TaskEntity"/> object.</param>
        /// <returns>A reference to the fetched <see cref="TaskEngagementProductEntityList"/> collection.</returns>
        public static TaskEngagementProductEntityList GetList(TaskEntity task)
        {
            return DataPortal.FetchChild<TaskEngagementProductEntityList>(new SingleCriteria<TaskEngagementProductEntityList, TaskEntity>(task));
        }

        /// <summary>
        /// Factory method. Creates a new item in the <see cref="TaskEngagementProductEntityList"/> collection.
        /// </summary>
        /// <returns>The new <see cref="TaskEngagementProductEntity"/>child object .</returns>
        public TaskEngagementProductEntity NewItem()
        {
            // The parent must be a TaskEntity; any other parent makes this cast throw. The new
            // item takes its TaskId from that task.
            var item = DataPortal.CreateChild<TaskEngagementProductEntity>(new SingleCriteria<TaskEngagementProductEntity, TaskEntity>((TaskEntity)this.Parent));
            // Adding the item to this list makes it part of the task's child graph, so it is
            // inserted when the task is saved.
            this.Add(item);
            return item;
        }

        /// <summary>
        /// Loads the <see cref="TaskEngagementProductEntityList"/> collection of the given task from the database.
        /// </summary>
        /// <param name="criteria">The criteria holding the parent task.</param>
        protected void Child_Fetch(SingleCriteria<TaskEngagementProductEntityList, TaskEntity> criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            // The nolock hints allow reads to see uncommitted rows. The joins mean a link whose
            // engagement product or product row is missing is left out of the results.
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, "SELECT ep.ProductDate, p.ProductName, tp.EngagementProductId, tp.TaskId\r\n    FROM TaskEngagementProduct tp with(nolock)\r\n    INNER JOIN EngagementProduct ep with(nolock) ON ep.EngagementProductId=tp.EngagementProductId\r\n    INNER JOIN Product p with(nolock) ON p.ProductId=ep.ProductId\r\n    WHERE tp.TaskId=@TaskId "))
            {
                // Only the links for this one task are loaded.
                db.AddInParameter(dbCommand, "@TaskId", DbType.Guid, criteria.Value.TaskId);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    // List-changed events are switched off during the bulk load, so that listeners
                    // are not notified once per row. They must be switched back on afterwards; an
                    // exception thrown while reading leaves them off.
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        // The parent task's SuppressRuleCheck setting is passed down to each
                        // loaded item.
                        this.AddTaskEngagementProductEntity(reader, criteria.Value.SuppressRuleCheck);
                    }

                    RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Loads the list from the given SafeDataReader
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                // Items loaded this way always have SuppressRuleCheck set to false.
                this.AddTaskEngagementProductEntity(reader);
            }

            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads the list from the given SafeDataReader for the given parent task
        /// </summary>
        private void Child_Fetch(CPSafeDataReader reader, TaskEntity task)
        {
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.AddTaskEngagementProductEntity(reader, task.SuppressRuleCheck);
            }

            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Factory method. Loads a <see cref="TaskEngagementProductEntityList"/> collection.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        /// <param name="task">The immediate parent.</param>
        /// <returns>A reference to the fetched <see cref="TaskEngagementProductEntityList"/> collection.</returns>
        internal static TaskEngagementProductEntityList GetItem(CPSafeDataReader reader, TaskEntity task)
        {
            // The task is passed to FetchChild as a second argument, so the Child_Fetch taking
            // a reader and a task is used.
            return DataPortal.FetchChild<TaskEngagementProductEntityList>(reader, task);
        }

        /// <summary>
        /// Factory method. Loads a <see cref="TaskEngagementProductEntityList"/> collection from the given SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        /// <returns>A reference to the fetched <see cref="TaskEngagementProductEntityList"/> collection.</returns>
        internal static TaskEngagementProductEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<TaskEngagementProductEntityList>(reader);
        }

        /// <summary>
        /// New TaskEngagementProductEntityList
        /// </summary>
        internal static TaskEngagementProductEntityList NewList()
        {
            // This is created directly rather than through the data portal, so the new list starts
            // empty and is already marked as a child.
            return new TaskEngagementProductEntityList();
        }

        /// <summary>
        /// add a new TaskEngagementProductEntity object from the data reader
        /// </summary>
        /// <param name="reader">datareader to get info from</param>
        /// <param name="suppressRuleCheck">whether rule checks of the object are suppressed</param>
        private void AddTaskEngagementProductEntity(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            TaskEngagementProductEntity newTaskEngagementProduct = TaskEngagementProductEntity.GetItem(reader);
            // The value is assigned only when it differs from the current one, so unchanged items
            // are not written to.
            if (newTaskEngagementProduct.SuppressRuleCheck != suppressRuleCheck)
            {
                newTaskEngagementProduct.SuppressRuleCheck = suppressRuleCheck;
            }

            this.Add(newTaskEngagementProduct);
        }
        #endregion
    }
}
