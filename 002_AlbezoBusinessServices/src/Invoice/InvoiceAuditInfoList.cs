/*
 * Loads the audit rows recorded for one invoice into a read-only list, newest first, and lets
 * callers look an entry up by its audit id. GetItems passes the invoice id through the CSLA data
 * portal to Child_Fetch. Child_Fetch runs one parameterized query and builds each InvoiceAuditInfo
 * from the current reader row via that type's GetItem factory. FindItem searches only what was
 * loaded.
 */
using System;
using Csla;
using System.Text;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Invoice 
{
	#region InvoiceAuditInfoList

	/// <summary>
	/// InvoiceAuditInfoList (read only list).<br/>
	/// This is a generated <see cref="InvoiceAuditInfoList"/> business object.
	/// </summary>
    /// <stereotype>CPReadOnlyList</stereotype>
    /// <category>BusinessObject</category>    
	[Serializable]
	public class InvoiceAuditInfoList : CPReadOnlyListBase<InvoiceAuditInfoList, InvoiceAuditInfo>
    {
        /// <summary>
        /// Internal factory; an invoice with no audit rows yields an empty list.
        /// </summary>
        internal static InvoiceAuditInfoList GetItems(System.Guid id)
		{
			var criteria = new SingleCriteria<InvoiceAuditInfoList, System.Guid>(id);
			return DataPortal.FetchChild<InvoiceAuditInfoList>(criteria);
		}

		#region Business Methods

			/// <summary>
			/// Finds the first InvoiceAuditInfo item with a given invoiceAuditId.
			/// </summary>
            public InvoiceAuditInfo FindItem(System.Guid invoiceAuditId)
			{
				// Linear scan in list order, so if ids repeat, the entry listed first, the one
				// with the latest CreatedOn, is returned; null when nothing matches.
				foreach (var item in this)
				{
					if (item.InvoiceAuditId.Equals(invoiceAuditId)) return item;
				}
				return null;
			}

        #endregion

        #region Data Access


 		/// <summary>
        /// Loads all <see cref="InvoiceAuditInfo"/> objects for the given InvoiceId.
        /// </summary>
        /// <param name="criteria">Single criteria of Guid containing the <see cref="InvoiceAuditInfoList"/> object InvoiceId.</param>
		protected void Child_Fetch(SingleCriteria<InvoiceAuditInfoList, System.Guid> criteria)
		{
            var database = CPUtilities.CreateDatabase();
            
			var sbLoadSql = new StringBuilder();
			// Every selected column name, including the CreatedByName and CreatedByAlternateName
			// aliases, must match a name InvoiceAuditInfo.Fetch reads, or loading that property
			// fails.
			sbLoadSql.Append("SELECT ia.InvoiceAuditId, ");
			sbLoadSql.Append("       ia.InvoiceId, ");
			sbLoadSql.Append("       ia.Trace, ");
            sbLoadSql.Append("       ia.Details, ");
			sbLoadSql.Append("       ia.TimeTotal, ");
			sbLoadSql.Append("       ia.WOTimeTotal, ");
            sbLoadSql.Append("       ia.TimeTotalAdj, ");
			sbLoadSql.Append("       ia.ExpenseTotal, ");
			sbLoadSql.Append("       ia.WOExpenseTotal, ");
			sbLoadSql.Append("       ia.ExpenseTotalAdj, ");
			sbLoadSql.Append("       ia.FixedFeeTotal, ");
			sbLoadSql.Append("       ia.ProductTotal, ");
			sbLoadSql.Append("       ia.WOProductTotal, ");
			sbLoadSql.Append("       ia.SupportTotal, ");
			sbLoadSql.Append("       ia.WOSupportTotal, ");
			sbLoadSql.Append("       ia.SupportTotalAdj, ");
			sbLoadSql.Append("       ia.AdditionalItemsTotal, ");
			sbLoadSql.Append("       ia.AdditionalItemsAdj, ");
			sbLoadSql.Append("       ia.InvoiceDate, ");
			sbLoadSql.Append("       ia.InvoiceTotal, ");
            sbLoadSql.Append("       ia.TaxTotal, ");
            sbLoadSql.Append("       ia.CreatedOn, ");
			sbLoadSql.Append("       ia.CreatedBy, ");
			sbLoadSql.Append("       CB.Name          CreatedByName, ");
			sbLoadSql.Append("       CB.AlternateName CreatedByAlternateName ");
            sbLoadSql.Append("FROM   InvoiceAudit ia WITH (NOLOCK) ");
			// The outer join keeps audit rows whose CreatedBy has no Resources row; the two name
			// columns are then null.
			sbLoadSql.Append("       LEFT OUTER JOIN Resources cb WITH (NOLOCK) ");
            sbLoadSql.Append("         ON ia.CreatedBy = cb.ResourceId ");
            sbLoadSql.Append("WHERE  InvoiceId = @InvoiceId ");
            // Descending CreatedOn puts the most recent audit entry at index 0; rows with equal
            // CreatedOn come back in no fixed order.
            sbLoadSql.Append("ORDER BY CreatedOn DESC ");
			
			using (var cmd = CPUtilities.GetSqlStringCommand(database, sbLoadSql.ToString()))
			{
				// The invoice id is bound as a Guid parameter rather than written into the SQL
				// text.
				database.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.Value);
				using (var reader = new CPSafeDataReader(database.ExecuteReader(cmd)))
				{
					// List-changed events are suppressed during the bulk load, and the read-only
					// flag is lifted because CSLA refuses Add on a read-only list; both are set
					// back after the last row.
					RaiseListChangedEvents = false;
					IsReadOnly = false;
					while (reader.Read())
					{
						this.Add(InvoiceAuditInfo.GetItem(reader));
					}
					IsReadOnly = true;
					RaiseListChangedEvents = true;
				}
			}
		}

		#endregion // Data Access
	}

	#endregion // InvoiceAuditInfoList
}
