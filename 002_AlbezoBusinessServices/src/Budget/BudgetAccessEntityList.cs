using System;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Editable child list of <see cref="BudgetAccessEntity"/> objects.
    /// </summary>
    [Serializable]
    public class BudgetAccessEntityList : CPBusinessListBase<BudgetAccessEntityList, BudgetAccessEntity>
    {
        #region Business Properties and Methods

        /// <summary>
        /// The list is always marked as a child so that it is saved through its parent's
        /// transaction and copied along with the parent.
        /// </summary>
        public BudgetAccessEntityList()
        {
            //Sometimes list items are marked as a child of an object even before the root element is saved.
            //This causes the whole object list deep copy to not properly happen, therefore we need to ensure an object
            //Is always a child.
            MarkAsChild();
        }

        /// <summary>
        /// Parent must be a BudgetEntity, since the cast throws otherwise, and the new entry takes
        /// its customer, engagement and budget ids from it.
        /// </summary>
        public BudgetAccessEntity NewBudgetAccessEntityItem()
        {
            BudgetAccessEntity child = DataPortal.CreateChild<BudgetAccessEntity>(new SingleCriteria<BudgetAccessEntity, BudgetEntity>((BudgetEntity)Parent));
            Add(child);
            return child;
        }

        internal static BudgetAccessEntityList NewList()
        {
            return new BudgetAccessEntityList();
        }

        /// <summary>
        /// Returns the first entry whose resource matches, or null when none does; entries are
        /// checked in list order.
        /// </summary>
        public BudgetAccessEntity FindItemByResourceId(Guid id)
        {
            foreach (BudgetAccessEntity item in this)
            {
                if (item.ResourceId.Id.Equals(id))
                {
                    return item;
                }
            }

            return null;
        }

        internal static BudgetAccessEntityList GetBudgetAccessEntityList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<BudgetAccessEntityList>(reader);
        }

        /// <summary>
        /// Reads every remaining row from the reader, so the reader must hold only this budget's
        /// access rows and is used up afterwards.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(BudgetAccessEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}
