using Csla;
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// The collection of Budget Milestone items for a given budget product.
    /// </summary>
    [Serializable]
    public class ProductMilestoneEntityList : CPBusinessListBase<ProductMilestoneEntityList, MilestoneEntity>
    {
        #region Factory Methods

        /// <summary>
        /// Creates a new child Product Milestone, adds it to the collection and returns it to the caller.
        /// </summary>
        /// <returns></returns>
        public MilestoneEntity NewItem(Guid newBudgetProductId)
        {
            // The criteria pairs the parent's product, budget and revision ids with the caller's
            // newBudgetProductId. The cast requires Parent to be a ProductEntity.
            var newItem = DataPortal.CreateChild<MilestoneEntity>(
                new MilestoneEntity.CriteriaCreateByXML("ProductEntity", ((ProductEntity)Parent).BudgetProductId, ((ProductEntity)Parent).BudgetId, ((ProductEntity)Parent).RevisionId, newBudgetProductId)
                );
            // Unlike the fiscal period list, events stay enabled here, so binding is notified of
            // this add.
            Add(newItem);
            return newItem;
        }
        /// <summary>
        /// Creates a new empty collection.
        /// </summary>
        /// <returns></returns>
        public static ProductMilestoneEntityList NewList()
        {
            return new ProductMilestoneEntityList();
        }

        /// <summary>
        /// Populates the collection with child objects populated
        /// from the database.
        /// </summary>
        internal static ProductMilestoneEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductMilestoneEntityList>(reader);
        }

        /// <summary>
        /// Linear search by BudgetMilestoneID. Returns the first match in list order, or null.
        /// </summary>
        public MilestoneEntity FindMilestone(Guid id)
        {
            foreach (MilestoneEntity milestone in this)
            {
                if (milestone.BudgetMilestoneID.Equals(id))
                {
                    return milestone;
                }
            }
            return null;
        }
        #endregion

        #region Data Access

        /// <summary>
        /// Populates the collection with child objects populated
        /// from the database.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Events are off during the bulk load and are restored afterwards. An exception while
            // reading leaves them off.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(MilestoneEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}
