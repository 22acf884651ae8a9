/*
 * Holds the tax-schedule child rows of one invoice as a CSLA child list. The list is filled either
 * from a reader handed over by a parent fetch or by running a stored procedure keyed on an invoice
 * id. Both fetch paths switch list-change events off while rows are added one at a time through
 * InvoiceTaxScheduleEntity.GetItem, then switch them back on. NewItem creates a child tied to the
 * parent invoice and appends it. The two Find methods scan the list by different ids.
 */
using System;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.BusinessServices.Invoice;

namespace Albezo.BusinessServices.Invoice
{
    [Serializable()]
    public class InvoiceTaxScheduleEntityList : CPBusinessListBase<InvoiceTaxScheduleEntityList, InvoiceTaxScheduleEntity>
    {
        public InvoiceTaxScheduleEntity NewItem()
        {
            // Parent is cast to InvoiceEntity, so the list must already be attached to an invoice
            // for the new child's criteria to carry it.
            var item = DataPortal.CreateChild<InvoiceTaxScheduleEntity>(new SingleCriteria<InvoiceTaxScheduleEntity, InvoiceEntity>((InvoiceEntity) Parent));
            Add(item);
            return item;
        }

        internal static InvoiceTaxScheduleEntityList NewList()
        {
            return new InvoiceTaxScheduleEntityList();
        }

        internal static InvoiceTaxScheduleEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<InvoiceTaxScheduleEntityList>(reader);
        }

        public static InvoiceTaxScheduleEntityList GetList(Guid invoiceId)
        {
            return DataPortal.FetchChild<InvoiceTaxScheduleEntityList>(new SingleCriteria<InvoiceTaxScheduleEntityList, Guid>(invoiceId));
        }

        /// <summary>
        /// Linear scan that returns the first item whose id matches, or null when nothing matches
        /// or the list is empty.
        /// </summary>
        public InvoiceTaxScheduleEntity FindItem(Guid invoiceTaxScheduleId)
        {
            foreach (var item in this)
            {
                if (item.InvoiceTaxScheduleId.Equals(invoiceTaxScheduleId))
                {
                    return item;
                }
            }
            return null;
        }

        public InvoiceTaxScheduleEntity FindItemByTaxScheduleId(Guid taxScheduleId)
        {
            foreach (var item in this)
            {
                // Matches on the Id inside the item's TaxScheduleID field rather than on the row's
                // own key, so this finds the row for a given tax schedule.
                if (item.TaxScheduleID.Id.Equals(taxScheduleId))
                {
                    return item;
                }
            }
            return null;
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // The caller positions the reader; this loop consumes every remaining row. Suppressing
            // list-changed events avoids one notification per added row.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(InvoiceTaxScheduleEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        protected void Child_Fetch(SingleCriteria<InvoiceTaxScheduleEntityList, Guid> criteria)
        {
            var db = CPUtilities.CreateDatabase();
            // The stored procedure receives the invoice id and returns the rows that GetItem maps
            // one by one.
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db,"daInvoiceTaxSchedulesEdit_GetPK"))
            {
                db.AddInParameter(dbCommand, "@InvoiceId", System.Data.DbType.Guid, criteria.Value);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    RaiseListChangedEvents = false;
                    while (dr.Read())
                    {
                        Add(InvoiceTaxScheduleEntity.GetItem(dr));
                    }
                    RaiseListChangedEvents = true;
                }
            }
        }
    }
}
