/*
 * Holds the qualification items that belong to one resource, as a child collection managed through
 * the CSLA child data portal. The list starts empty or is filled from a data reader, and each new
 * item gets the parent resource as its creation criteria.
 */
using System;
using System.Data.SqlClient;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Enumerations;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Business Object QualificationEntityList provides a collection of
    /// Qualification
    /// </summary>
    [Serializable]
	public class QualificationEntityList : CPBusinessListBase<QualificationEntityList, QualificationEntity>
	{
        /// <summary>
        /// Adds new Item into the collection.
        /// </summary>
        public QualificationEntity NewItem()
        {
            // The parent is cast to ResourceEntity, so calling this while the list sits under
            // another parent type throws InvalidCastException.
            QualificationEntity newItem = DataPortal.CreateChild<QualificationEntity>(new SingleCriteria<QualificationEntity, ResourceEntity>((ResourceEntity)this.Parent));
            this.Add(newItem);
            return newItem;
        }

        #region Factory Methods

        internal static QualificationEntityList NewList()
        {
            return new QualificationEntityList();
        }

        internal static QualificationEntityList GetList(CPSafeDataReader reader)
        {
            // The child data portal calls Child_Fetch with this reader.
            return DataPortal.FetchChild<QualificationEntityList>(reader);
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Loads all QualificationEntityList.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Turning off change notification while loading avoids one ListChanged event per row;
            // it is turned back on after the last row.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                // Each Read moves to the next row, and GetItem builds an item from that current
                // row.
                Add(QualificationEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }
        #endregion

    }
}
