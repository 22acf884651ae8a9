/*
 * Holds the payment records of one invoice as a CSLA child list. GetList(Guid) wraps the invoice
 * ID in a criteria object, and the data portal sends it to Child_Fetch. Child_Fetch queries the
 * payments that are not soft-deleted, along with the names of the people who created and updated
 * each one and its exchange rate, then adds one child item per row. NewItem appends a new child
 * tied to the list's parent, and FindItem looks up an existing child by its ID.
 */
using System;
using Albezo.CommonServices.BO;
using System.Linq;
using System.Data;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;
using System.Data.Common;
using System.Linq.Expressions;
using System.Text;

namespace Albezo.BusinessServices.Invoice
{
    /// <remarks/>
    [Serializable()]
    public class PaymentInfoEntityList : CPBusinessListBase<PaymentInfoEntityList, PaymentInfoEntity>
        
    {

#region Create Object Methods

        /// <summary>
        /// Creates a new <see cref="PaymentInfoEntity"/>, adds it to the list and returns it.
        /// </summary>
        public PaymentInfoEntity NewItem()
        {
			// The cast requires the list's parent to be an InvoicePaymentInfoEntity. Any other
			// parent type throws InvalidCastException before a child is created or added.
			PaymentInfoEntity child = DataPortal.CreateChild<PaymentInfoEntity>(new SingleCriteria<PaymentInfoEntity, InvoicePaymentInfoEntity>((InvoicePaymentInfoEntity)Parent));
			Add(child);
			return child;
        }

        /// <summary>
        /// Creates a new instance of the <see cref="PaymentInfoEntityList"/> type.
        /// </summary>
        internal static PaymentInfoEntityList NewList()
        {
			return new PaymentInfoEntityList();
        }

        /// <summary>
        /// Returns an instance of the <see cref="PaymentInfoEntityList"/> type.
        /// </summary>
        internal static PaymentInfoEntityList GetList(CPSafeDataReader reader)
        {
			return DataPortal.FetchChild<PaymentInfoEntityList>(reader);
		}

#endregion

#region Criteria Methods

		/// <summary>
		/// Returns a <see cref="PaymentInfoEntityList"/> type.
		/// </summary>
		public static PaymentInfoEntityList GetList(Guid invoiceId)
		{
			// Wrapping the ID in SingleCriteria<PaymentInfoEntityList, Guid> is what makes the
			// data portal pick the Child_Fetch overload below that takes this criteria type.
			return DataPortal.FetchChild<PaymentInfoEntityList>(new SingleCriteria<PaymentInfoEntityList, Guid>(invoiceId));
		}

        /// <summary>
        /// Returns the <see cref="PaymentInfoEntity"/> with the given payment info ID, or null if none is found.
        /// </summary>
        public PaymentInfoEntity FindItem(Guid paymentInfoID)
        {
            // This is a linear scan in list order. If two items share an ID, the first one is
            // returned. An empty list, or no match, falls through to null.
            using (var enumerator = GetEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    if (enumerator.Current.PaymentInfoID.Equals(paymentInfoID))
                    {
                        return enumerator.Current;
                    }
                }
            }
            return null;
		}

#endregion

#region Data Access Method Partials

		/// <summary>
		/// Loads a <see cref="PaymentInfoEntityList"/> collection from the database.
		/// </summary>
		/// <param name="criteria">The fetch criteria.</param>
		protected void Child_Fetch(SingleCriteria<PaymentInfoEntityList, Guid> criteria)
		{
			var database = CPUtilities.CreateDatabase();
            var command = new StringBuilder();
            command.Append("SELECT PaymentInfo.PaymentInfoID, ");
            command.Append("       PaymentInfo.PaymentCurrency, ");
            command.Append("       PaymentInfo.PaymentAmount, ");
            command.Append("       PaymentInfo.PaymentDate, ");
            command.Append("       PaymentInfo.[Description], ");
            command.Append("       ExchangeRates.ExchangeRateId, ");
            command.Append("       ExchangeRates.Rate AS ExchangeRate, ");
            command.Append("       PaymentInfo.CreatedBy, ");
            command.Append("       PaymentInfo.CreatedOn, ");
            command.Append("       PaymentInfo.UpdatedBy, ");
            command.Append("       PaymentInfo.UpdatedOn, ");
            command.Append("       PaymentInfo.Deleted, ");
            command.Append("       CB.Name          CreatedByName, ");
            command.Append("       CB.AlternateName CreatedByAlternateName, ");
            command.Append("       UB.Name          UpdatedByName, ");
            command.Append("       UB.AlternateName UpdatedByAlternateName ");
            // NOLOCK lets the query read uncommitted rows. The LEFT OUTER JOINs keep a payment
            // even when its creator, updater or exchange rate has no matching row, and those
            // joined columns then come back null.
            command.Append("FROM   PaymentInfo PaymentInfo WITH (NOLOCK) ");
            command.Append("       LEFT OUTER JOIN Resources cb WITH (NOLOCK) ");
            command.Append("         ON PaymentInfo.CreatedBy = cb.ResourceId ");
            command.Append("       LEFT OUTER JOIN Resources ub WITH (NOLOCK) ");
            command.Append("         ON PaymentInfo.UpdatedBy = ub.ResourceId ");
            command.Append("       LEFT OUTER JOIN ExchangeRates ExchangeRates WITH (NOLOCK) ");
            command.Append("         ON PaymentInfo.PaymentExchangeRate = ExchangeRates.ExchangeRateID ");
            command.Append("WHERE  PaymentInfo.InvoiceID = @InvoiceId ");
            // Soft-deleted payments are excluded, so only rows whose Deleted flag is zero are
            // loaded.
            command.Append("       AND PaymentInfo.Deleted = 0x0 ");
            // The extra sort keys fix the order of ties. For example, two payments on the same
            // date are ordered by amount, then by currency, then by description.
            command.Append("ORDER BY PaymentInfo.PaymentDate ASC, ");
            command.Append("         PaymentInfo.PaymentAmount ASC, ");
            command.Append("         PaymentInfo.PaymentCurrency ASC, ");
            command.Append("         PaymentInfo.[Description] ASC ");

            using (var cmd = CPUtilities.GetSqlStringCommand(database, command.ToString()))
            {
                // The invoice ID is passed as a typed Guid parameter and is not concatenated into
                // the SQL text.
                database.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.Value);

                using (var dataReader = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    // List-changed notifications are turned off while rows are added in bulk, so
                    // listeners are not notified once per row. They are turned back on after the
                    // last row.
                    RaiseListChangedEvents = false;
                    while (dataReader.Read())
                    {
                        Add(PaymentInfoEntity.GetItem(dataReader));
                    }

                    RaiseListChangedEvents = true;
                }
            }
		}

		#endregion
    }
}
