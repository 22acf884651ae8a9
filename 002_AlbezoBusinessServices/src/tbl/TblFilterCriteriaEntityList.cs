/*
 * Holds a list of filter-criteria child entities. GetList hands a data reader to the data portal,
 * and Child_Fetch turns every remaining row into an item. NewItem creates a child through the data
 * portal, passing it this list's Parent, and appends it.
 */
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.tbl
{
    [System.Serializable()]
    public class TblFilterCriteriaEntityList : CPBusinessListBase<TblFilterCriteriaEntityList, TblFilterCriteriaEntity>
    {
        #region Factory Methods

        public TblFilterCriteriaEntity NewItem()
        {
            // Passes this list's Parent in a SingleCriteria, so the new child's create logic can
            // reach the owning object.
            TblFilterCriteriaEntity item = DataPortal.CreateChild<TblFilterCriteriaEntity>(new SingleCriteria<TblFilterCriteriaEntity, object>(Parent));
            Add(item);
            return item;
        }

        internal static TblFilterCriteriaEntityList NewList()
        {
            return new TblFilterCriteriaEntityList();
        }

        internal static TblFilterCriteriaEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<TblFilterCriteriaEntityList>(reader);
        }

        #endregion

        #region CSLA Methods

        /// <summary>
        /// Loads the list from the remaining rows of the reader
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            RaiseListChangedEvents = false;
            // Reads until the reader is exhausted, so the list takes every remaining row; the
            // caller must not need the reader positioned afterward.
            while (reader.Read())
            {
                Add(TblFilterCriteriaEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        #endregion
    }
}
