using Csla;
using System;
using System.Data;
using System.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Enumerations;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// The collection of Budget Product Fiscal Period items for a given budget product.
    /// </summary>
    [Serializable]
    public class ProductFiscalPeriodEntityList : CPBusinessListBase<ProductFiscalPeriodEntityList, ProductFiscalPeriodEntity>
    {
        #region Factory Methods

        /// <summary>
        /// Creates a new child Product Fiscal Period, adds it to the collection and returns it to the caller.
        /// </summary>
        /// <returns></returns>
        public ProductFiscalPeriodEntity NewItem(Guid newFiscalPeriodId, decimal exchangeRate)
        {
            // List change notifications are suspended while the item is created and added, so
            // bound controls see no intermediate state. If CreateChild throws, they stay off,
            // because there is no try/finally.
            RaiseListChangedEvents = false;

            // Parent must be the owning ProductEntity; the cast throws if the list has no parent
            // or another parent type. The new period takes its product and budget ids from that
            // parent.
            var criteria = new ProductFiscalPeriodEntity.CriteriaCreateProductFiscalPeriodEntity(((ProductEntity)Parent).BudgetProductId, ((ProductEntity)Parent).BudgetId, newFiscalPeriodId, exchangeRate);
            var newItem = DataPortal.CreateChild<ProductFiscalPeriodEntity>(criteria);
            Add(newItem);
            RaiseListChangedEvents = true;
            return newItem;
        }
        /// <summary>
        /// Creates a new empty collection.
        /// </summary>
        /// <returns></returns>
        public static ProductFiscalPeriodEntityList NewList()
        {
            return new ProductFiscalPeriodEntityList();
        }

        /// <summary>
        /// Populates the collection with decendent objects populated
        /// from the database.
        /// </summary>
        internal static ProductFiscalPeriodEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductFiscalPeriodEntityList>(reader);
        }

        /// <summary>
        /// Finds Budget Product Fiscal Period inside the collection for the specified
        /// budget product and fiscal period.
        /// </summary>
        /// <param name="budgetProductId">Budget Product ID</param>
        /// <param name="fiscalPeriodId">Fiscal Period ID</param>
        /// <returns>Budget Product Fiscal Period or null</returns>
        public ProductFiscalPeriodEntity FindProductFiscalPeriod(Guid budgetProductId, Guid fiscalPeriodId)
        {
            // Returns the first match or null when none exists; duplicates for the same pair are
            // not detected.
            return this.Where(s => s.BudgetProductId == budgetProductId && s.FiscalPeriodId == fiscalPeriodId).FirstOrDefault();
        }
        #endregion

        #region Data Access

        /// <summary>
        /// Populates the collection with child objects populated
        /// from the database.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Events are off during the bulk load so that binding is not notified once per row.
            RaiseListChangedEvents = false;
            // Reads until the reader is exhausted, one child per row. An empty result leaves the
            // list empty.
            while (reader.Read())
            {
                Add(ProductFiscalPeriodEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        #endregion
    }
}
