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
    /// Task product associate list which represents a list of <see cref="ProductAssociateEntity">task product</see>.
    /// </summary>
    [Serializable]
    public class ProductAssociateEntityList : CPBusinessListBase<ProductAssociateEntityList, ProductAssociateEntity>
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ProductAssociateEntityList"/> class.
        /// </summary>
        public ProductAssociateEntityList()
        { 
            // Marked as a child so it is saved only through its parent task.
            this.MarkAsChild(); 
        }

        /// <summary>
        /// Find the task product for a task and product inside the ProductAssociateEntityList.
        /// </summary>
        /// <param name="taskId">The task id to search for.</param>
        /// <param name="productId">The product id to search for.</param>
        /// <returns>An instance of <see cref="ProductAssociateEntity"/> object if found, otherwise null.</returns>
        public ProductAssociateEntity FindItem(Guid taskId, Guid productId)
        {
            // EntityId holds the task id, so this searches by task and product together.
            return this.FirstOrDefault(item => item.EntityId.Equals(taskId) && item.ProductId.Id.Equals(productId));
        }

        /// <summary>
        /// Builds a list of <see cref="ProductAssociateEntity">task product</see> for a given task.
        /// </summary>
        /// <param name="task">The task for which to get all task product.</param>
        /// <returns>A list of task product (zero or more).</returns>
        public static ProductAssociateEntityList GetList(TaskEntity task)
        {
            return DataPortal.FetchChild<ProductAssociateEntityList>(new SingleCriteria<ProductAssociateEntityList, TaskEntity>(task));
        }

        #region Custom Methods

        /// <summary>
        /// Add a new task product object to this list.
        /// </summary>
        /// <returns>The new task product object.</returns>
        public ProductAssociateEntity NewItem()
        {
            // The cast to TaskEntity throws if the list has no task parent.
            ProductAssociateEntity item = DataPortal.CreateChild<ProductAssociateEntity>(new SingleCriteria<ProductAssociateEntity, TaskEntity>((TaskEntity)this.Parent));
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
            // Used when an open reader is passed in; items keep the default rule-check setting of
            // false.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.AddProductAssociateEntity
                    (reader);
            }

            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Generate a list of task product entity objects.
        /// </summary>
        /// <param name="criteria">A single criteria object to filter results.  Used by CSLA.NET to 
        /// pass in the Task</param>
        protected void Child_Fetch(SingleCriteria<ProductAssociateEntityList, TaskEntity> criteria)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            using (DbCommand command = CPUtilities.GetSqlStringCommand(database,
                @"SELECT p.ProductName, pa.* FROM ProductAssociate pa with(nolock)
INNER JOIN Product p with(nolock) ON p.ProductId=pa.ProductId
WHERE pa.EntityCode='TSK' AND pa.EntityId=@TaskId"))
            {
                database.AddInParameter(command, "@TaskId", DbType.Guid, criteria.Value.TaskId);
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    // List-changed events are turned off while rows load and turned back on
                    // afterwards.
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        // Items take the task's rule-check setting.
                        this.AddProductAssociateEntity(reader, criteria.Value.SuppressRuleCheck);
                    }

                    this.RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Load the entities from the data reader, applying the task's rule-check setting.
        /// </summary>
        /// <param name="reader">The data reader.</param>
        /// <param name="task">The task that owns the entities.</param>
        protected void Child_Fetch(CPSafeDataReader reader, TaskEntity task)
        {
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.AddProductAssociateEntity(reader, task.SuppressRuleCheck);
            }

            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// The task is passed to the data portal together with the reader.
        /// </summary>
        internal static ProductAssociateEntityList GetItem(CPSafeDataReader reader, TaskEntity task)
        {
            return DataPortal.FetchChild<ProductAssociateEntityList>(reader, task);
        }

        internal static ProductAssociateEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductAssociateEntityList>(reader);
        }

        internal static ProductAssociateEntityList NewList()
        {
            return new ProductAssociateEntityList();
        }
        #endregion

        private void AddProductAssociateEntity(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            ProductAssociateEntity item = ProductAssociateEntity.GetItem(reader);
            // The setter runs only when the value differs, so no extra change handling is
            // triggered.
            if (item.SuppressRuleCheck != suppressRuleCheck)
                item.SuppressRuleCheck = suppressRuleCheck;
            this.Add(item);
        }
        #endregion
    }
}
