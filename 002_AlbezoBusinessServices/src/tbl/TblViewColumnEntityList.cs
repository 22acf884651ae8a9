/*
 * Holds the view columns as an editable CSLA child list. GetList fills it from a reader, creating
 * one item per row through TblViewColumnEntity.GetItem. NewItem creates a child through the data
 * portal and adds it. FindItem looks items up by ColumnKeyId.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.tbl
{
    #region TblViewColumnEntityList

    [Serializable()]
    public class TblViewColumnEntityList : CPBusinessListBase<TblViewColumnEntityList, TblViewColumnEntity>
    {
        #region Properties

        #endregion

        #region SummaryProperties

        #endregion

        #region Constructors

        #endregion

        #region Business Methods

        public TblViewColumnEntity NewItem()
        {
            TblViewColumnEntity item = DataPortal.CreateChild<TblViewColumnEntity>(new SingleCriteria<TblViewColumnEntity, object>(Parent));
            // The new child is added here, so it is saved together with this list.
            this.Add(item);
            return item;
        }


        #endregion

        #region Factory Methods

        internal static TblViewColumnEntityList NewList()
        {
            return new TblViewColumnEntityList();
        }

        internal static TblViewColumnEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<TblViewColumnEntityList>(reader);
        }
        #endregion

        /// <summary>
        /// Linear scan that returns the first item whose ColumnKeyId matches, or null when none
        /// does.
        /// </summary>
        public TblViewColumnEntity FindItem(Guid ColumnKeyId)
        {
            foreach (TblViewColumnEntity item in this)
            {
                if (item.ColumnKeyId.Equals(ColumnKeyId))
                {
                    return item;
                }
            }
            return null;
        }

        #region Versioning

        #endregion

        #region Constructor

        public TblViewColumnEntityList()
            : base()
        { }

        #endregion

        #region Data Access

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // ListChanged events are suppressed while rows are added in bulk and turned back on
            // after the reader is exhausted.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(TblViewColumnEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        #endregion
    }

    #endregion
}
