/*
 * Holds the tax lines of one invoice as InvoiceTaxEntity children and fills them in one of three
 * ways: from a reader the caller already has, from a stored procedure keyed by invoice id, or from
 * a procedure that takes a tax schedule XML string. Each fetch path walks its reader row by row
 * and hands each row to InvoiceTaxEntity.GetItem, whose Fetch reads the InvoiceTaxId, TaxAmount,
 * ShowSeparately, TaxRateId, Code, DESCRIPTION and TaxAmountAdj columns. Both procedures used here
 * must therefore return those columns. New lines come from NewItem, which expects the list's
 * parent to be an InvoiceEntity.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Data.Common;
using System.Dynamic;
using System.Linq;
using System.Linq.Expressions;
using System.Security.Principal;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Csla.Core;
using Csla.Data;
using Albezo.CommonServices.DataAccess;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Enumerations;
using Albezo.BusinessServices.Invoice;

namespace Albezo.BusinessServices.Invoice
{
    #region Free-Formed Code

    [System.Serializable]
    public class InvoiceTaxEntityList : CPBusinessListBase<InvoiceTaxEntityList, InvoiceTaxEntity>
    {
        #region Methods

        public InvoiceTaxEntity NewItem()
        {
            // Parent is cast to InvoiceEntity and passed as the criteria, so the cast throws if
            // the list sits under some other type of parent. InvoiceTaxEntity.Child_Create gives
            // the new item a fresh InvoiceTaxId and runs its rules.
            InvoiceTaxEntity ol = DataPortal.CreateChild<InvoiceTaxEntity>(new SingleCriteria<InvoiceTaxEntity, InvoiceEntity>((InvoiceEntity)Parent));
            // The new item is added to this list and the same instance is returned so the caller
            // can fill in its values.
            this.Add(ol);
            return ol;
        }

        #endregion //Methods

        #region Factory Methods

        public InvoiceTaxEntityList()
        { /* Use factory methods and do not use direct creation. */ }

        /// <summary>
        /// Builds an empty list directly, without the data portal, so no fetch runs.
        /// </summary>
        internal static InvoiceTaxEntityList NewList()
        {
            return new InvoiceTaxEntityList();
        }

        /// <summary>
        /// For a caller that already holds an open reader; Child_Fetch reads it to its end but does
        /// not dispose it.
        /// </summary>
        internal static InvoiceTaxEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<InvoiceTaxEntityList>(reader);
        }

        public static InvoiceTaxEntityList GetList(Guid invoiceId)
        {
            // Routes to the Guid-criteria Child_Fetch, which runs daInvoiceTaxEdit_GetPK for this
            // invoice.
            return DataPortal.FetchChild<InvoiceTaxEntityList>(new SingleCriteria<InvoiceTaxEntityList, Guid>(invoiceId));
        }  //GetList

        /// <summary>
        /// Gets a list of invoiceTaxSchedules.
        /// </summary>
        /// <param name="taxScheduleXML">XML Taxschedule list</param>
        /// <returns>List of Tax info.</returns>
        public static InvoiceTaxEntityList BreakOutTaxSchedules(string taxScheduleXML)
        {
            // Routes to the string-criteria Child_Fetch; each row returned is read exactly like a
            // stored tax line.
            return DataPortal.FetchChild<InvoiceTaxEntityList>(new SingleCriteria<InvoiceTaxEntityList, String>(taxScheduleXML));
        }  //BreakOutTaxSchedules

        /// <summary>
        /// Finds an item.
        /// </summary>
        /// <param name="invoiceTaxId">the item</param>
        public InvoiceTaxEntity FindItem(Guid invoiceTaxId)
        {
            // Linear scan in list order that returns the first match, or null when no item has
            // that id.
            foreach (InvoiceTaxEntity item in this)
            {
                if (item.InvoiceTaxId.Equals(invoiceTaxId))
                {
                    return item;
                }
            }

            return null;
        }

        public InvoiceTaxEntity FindItemByTaxRateId(Guid taxRateId)
        {
            // If two lines share a rate, only the earlier one is returned; null when none match.
            foreach (var i in this)
            {
                if (i.TaxRateId.Equals(taxRateId))
                    return i;
            }
            return null;
        }

        /// <summary>
        /// Used by the Framework to populate the list data.
        /// </summary>
        /// <param name="reader">Contains the domain object to copy values from.</param>
        [RunLocal]
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List-changed events are turned off while rows are added, so bound listeners are not
            // notified once per row, and turned back on after the loop.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(InvoiceTaxEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Used by the Framework to populate the list data.
        /// </summary>
        /// <param name="criteria">Contains the invoice id.</param>
        [RunLocal]
        protected void Child_Fetch(SingleCriteria<InvoiceTaxEntityList, Guid> criteria)
        {
            SqlDatabase sqlDB = CPUtilities.CreateDatabase();
            // The using blocks dispose the command and then the reader once every row has been
            // read.
            using (DbCommand dbCmd = CPUtilities.GetStoredProcCommand(sqlDB, "daInvoiceTaxEdit_GetPK"))
            {
                sqlDB.AddInParameter(dbCmd, "@InvoiceId", DbType.Guid, criteria.Value);
                using (CPSafeDataReader reader = new CPSafeDataReader(sqlDB.ExecuteReader(dbCmd)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        Add(InvoiceTaxEntity.GetItem(reader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Gets a list of InvoiceTaxEntity objects. 
        /// </summary>
        /// <param name="criteria">The criteria used.</param>
        [RunLocal]
        protected void Child_Fetch(SingleCriteria<InvoiceTaxEntityList, string> criteria)
        {
            SqlDatabase sqlDB = CPUtilities.CreateDatabase();
            using (DbCommand dbCmd = CPUtilities.GetStoredProcCommand(sqlDB, "daInvoice_BreakOutTaxSchedules"))
            {
                // The whole XML text goes in one string parameter; parsing it is left to the
                // procedure.
                sqlDB.AddInParameter(dbCmd, "@STRXML", DbType.String, criteria.Value);
                using (CPSafeDataReader reader = new CPSafeDataReader(sqlDB.ExecuteReader(dbCmd)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        Add(InvoiceTaxEntity.GetItem(reader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }

        #endregion //Factory Methods

    }

    #endregion //Free-Formed Code
}
