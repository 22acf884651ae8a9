using System;
using System.Linq;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using Csla;
using Csla.Data;

using BO = Albezo.CommonServices.BO;


namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// List business object for Additional Items transaction
    /// </summary>
    [Serializable]
    public class AdditionalItemsEntityList
        : BO.CPBusinessListBase<AdditionalItemsEntityList, AdditionalItemsEntity>
    {

        //This region contains public methods which are invoked by external apps/code

        #region "Methods - Public Methods"


        /// <summary>
        /// Creates a new AdditionalItemsEntity, initializes some of its fields
        /// and adds it to the list.
        /// </summary>
        /// <returns>The newly created item</returns>
        public AdditionalItemsEntity NewItem()
        {
            AdditionalItemsEntity i;
            Csla.SingleCriteria<AdditionalItemsEntity, InvoiceEntity> experienceParentCriteria;

            // The new child gets the owning invoice as its criteria, so this list must already sit
            // under an InvoiceEntity parent; any other parent type makes this cast throw.
            experienceParentCriteria = new Csla.SingleCriteria<AdditionalItemsEntity, InvoiceEntity>((InvoiceEntity)this.Parent);

            // CreateChild keeps the new entity a child object, so it is saved through the invoice
            // rather than on its own.
            i = Csla.DataPortal.CreateChild<AdditionalItemsEntity>(experienceParentCriteria);
            this.Add(i);
            return i;

        }





        #endregion



        //This region creates/populates the Additional Items List
        #region "Creation and Retrieval methods"

        /// <summary>
        /// Creates a new list object
        /// </summary>
        /// <returns>The newly created list</returns>
        internal static AdditionalItemsEntityList NewList()
        {
            return new AdditionalItemsEntityList();
        }

        
        /// <summary>
        /// Gets a list object populated with data retrieved
        /// from the datareader
        /// </summary>
        /// <returns>The retrieved list</returns>
        internal static AdditionalItemsEntityList GetList(BO.Data.CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<AdditionalItemsEntityList>(reader);
        }


        /// <summary>
        /// Fetches child items from the datareader and loads one by one
        /// into the list
        /// </summary>
        /// <param name="reader">The retrieved data</param>
        protected void Child_Fetch(BO.Data.CPSafeDataReader reader)
        {
            // Change notifications stay off while rows are loaded, so bound controls hear nothing
            // for each added row; they are turned back on once the reader runs out.
            this.RaiseListChangedEvents = false;

            while (reader.Read())
            {
                // Each call reads the columns of the current row only; the loop moves the reader
                // forward, so an empty result leaves the list empty.
                this.Add(AdditionalItemsEntity.GetItem(reader));
            }

            this.RaiseListChangedEvents = true;
        }



        public static AdditionalItemsEntityList GetList(InvoiceEntity invoice)
        {
            // The whole invoice goes in as the criteria, and the fetch reads its ID, status, date
            // and tax flags from it.
            return DataPortal.FetchChild<AdditionalItemsEntityList>(new SingleCriteria<AdditionalItemsEntity,InvoiceEntity>(invoice));
        }

        protected void Child_Fetch(SingleCriteria<AdditionalItemsEntity,InvoiceEntity> criteria)
        {
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase DB = CPUtilities.CreateDatabase();

            //create the command
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(DB, "daAdditionalItemsEdit_GetPK"))
            {
                //add the parameters to the store proc
                DB.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.Value.InvoiceID);
                // The status is sent as its database value rather than as the enum, because the
                // stored procedure filters on the stored text.
                DB.AddInParameter(cmd, "@InvoiceStatus", DbType.String, criteria.Value.Status.DBValue);
                DB.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.Value.InvoiceDate);
                // TaxOnRecordDate on the invoice maps to the procedure's @TaxOnItemDate parameter.
                DB.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.Value.TaxOnRecordDate);
                DB.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, criteria.Value.TaxExempt);

                // The safe reader wraps the raw reader, and disposing it closes the result set
                // before the command is disposed.
                using (var reader = new BO.Data.CPSafeDataReader(DB.ExecuteReader(cmd)))
                {
                    // Notifications are held back during loading, just as in the reader-based
                    // fetch.
                    this.RaiseListChangedEvents = false;

                    while (reader.Read())
                    {
                        this.Add(AdditionalItemsEntity.GetItem(reader));
                    }

                    this.RaiseListChangedEvents = true;
                }
            }

        }



        /// <summary>
        /// Get Additional Items list from the database based on the Invoice
        /// </summary>
        /// <param name="invoiceId">The criteria for the Invoice retrieval</param>
        /// <returns>The retrieved list</returns>
        public static AdditionalItemsEntityList GetList(Guid invoiceId, string invoiceStatus, SmartDate invoiceDate, bool taxOnItemDate, bool taxExempt) 
        {
            // This overload takes the invoice fields one by one, so callers do not need a loaded
            // InvoiceEntity; it runs the same stored procedure as the invoice-based fetch.
            return Csla.DataPortal.FetchChild<AdditionalItemsEntityList>(new CriteriaGetAdditionalItems(invoiceId, invoiceStatus, invoiceDate, taxOnItemDate, taxExempt));
        }
        
        
        //This method retrieves all the additional items for modify
        /// <summary>
        /// Determines the criteria in which the existing list
        /// should be filtered
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetAdditionalItems
            : BO.CPCriteriaBase<CriteriaGetAdditionalItems>
        {
            /// <summary>
            /// The data portal needs a parameterless constructor to rebuild the criteria after
            /// serialization.
            /// </summary>
            internal CriteriaGetAdditionalItems() { /* Required by DataPortal */ }

            public CriteriaGetAdditionalItems(Guid invoiceId, string invoiceStatus, SmartDate invoiceDate, bool taxOnItemDate, bool taxExempt)
            {
                InvoiceId = invoiceId;
                InvoiceStatus = invoiceStatus;
                InvoiceDate = invoiceDate;
                TaxOnItemDate = taxOnItemDate;
                TaxExempt = taxExempt;
            }


            internal Guid InvoiceId
            {
                get { return ReadProperty(InvoiceIdProperty); }
                set { LoadProperty(InvoiceIdProperty, value); }
            }

            internal string InvoiceStatus
            {
                get { return ReadProperty(InvoiceStatusProperty); }
                set { LoadProperty(InvoiceStatusProperty, value); }
            }

            internal SmartDate InvoiceDate
            {
                get { return ReadProperty(InvoiceDateProperty); }
                set { LoadProperty(InvoiceDateProperty, value); }
            }

            internal bool TaxOnItemDate
            {
                // ReadProperty is already typed as bool, so the cast changes nothing.
                get { return ReadProperty(TaxOnItemDateProperty); }
                set { LoadProperty(TaxOnItemDateProperty, value); }
            }

            internal bool TaxExempt
            {
                get { return ReadProperty(TaxExemptProperty); }
                set { LoadProperty(TaxExemptProperty, value); }
            }

            /// <summary>
            /// These registrations bind each field to its property, which lets the criteria travel
            /// through the data portal with its values.
            /// </summary>
            public static readonly PropertyInfo<Guid> InvoiceIdProperty = RegisterProperty<Guid>(c => c.InvoiceId);
            public static readonly PropertyInfo<String> InvoiceStatusProperty = RegisterProperty<String>(c => c.InvoiceStatus);
            public static readonly PropertyInfo<SmartDate> InvoiceDateProperty = RegisterProperty<SmartDate>(c => c.InvoiceDate);
            public static readonly PropertyInfo<bool> TaxOnItemDateProperty = RegisterProperty<bool>(c => c.TaxOnItemDate);
            internal static PropertyInfo<bool> TaxExemptProperty = RegisterProperty<bool>(c => c.TaxExempt);
        }


        /// <summary>
        /// Fetches child items from the database and loads them one
        /// by one into the list
        /// </summary>
        /// <param name="criteria">The criteria for the retrieval</param>
        protected void Child_Fetch(CriteriaGetAdditionalItems criteria)
        {
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase DB = CPUtilities.CreateDatabase();

            //create the command
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(DB, "daAdditionalItemsEdit_GetPK"))
            {
                //add the parameters to the store proc
                DB.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.InvoiceId);
                // Here the status is passed exactly as the caller gave it, with no conversion to a
                // database value.
                DB.AddInParameter(cmd, "@InvoiceStatus", DbType.String, criteria.InvoiceStatus);
                // The SmartDate is passed straight through as the DateTime parameter value.
                DB.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.InvoiceDate);
                DB.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.TaxOnItemDate);
                DB.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, criteria.TaxExempt);

                using (var reader = new BO.Data.CPSafeDataReader(DB.ExecuteReader(cmd)))
                {
                    // Loading matches the other fetches: no change events per row, and one state
                    // restored at the end.
                    this.RaiseListChangedEvents = false;

                    while (reader.Read())
                    {
                        this.Add(AdditionalItemsEntity.GetItem(reader));
                    }

                    this.RaiseListChangedEvents = true;
                }
            }
            
        }
        
        
        #endregion

        //{ Helpers

        internal void MakeAllChildrenDirty()
        {
            // Every child is forced dirty, so the next save writes all lines again even when
            // nothing has changed in them.
            foreach (AdditionalItemsEntity childObject in this)
            {
                childObject.ForceDirty();
            }

        }

        /// <summary>
        /// This is a linear search over the loaded lines; the first match wins, and the method
        /// returns null when the ID is not present or the list is empty.
        /// </summary>
        public AdditionalItemsEntity FindItem(Guid additionalItemsId)
        {
            

            foreach (AdditionalItemsEntity aItem in this)
            {
                // Guid equality compares values, so an ID read from the database matches one
                // passed in by the caller.
                if (aItem.AdditionalItemsId.Equals(additionalItemsId))
                {
                    return aItem;
                }
            }
            return null;
            
        }

        //} Helpers
    }
}
