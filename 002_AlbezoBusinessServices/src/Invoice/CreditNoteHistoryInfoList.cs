/*
 * Loads the status history rows of one credit note into a read-only list. GetItems wraps the
 * credit note id in a criteria object and passes it to the CSLA data portal, which calls
 * Child_Fetch. That method runs one parameterized query and builds a CreditNoteHistoryInfo from
 * each row through its GetItem factory, which reads the columns by name. The list accepts
 * additions only while rows are being loaded.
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
	#region CreditNoteHistoryInfoList

	/// <summary>
	/// CreditNoteHistoryInfoList (read only list).<br/>
	/// This is a generated <see cref="CreditNoteHistoryInfoList"/> business object.
	/// </summary>
    /// <stereotype>CPReadOnlyList</stereotype>
    /// <category>BusinessObject</category>    
	[Serializable]
	public class CreditNoteHistoryInfoList : CPReadOnlyListBase<CreditNoteHistoryInfoList, CreditNoteHistoryInfo>
    {
        /// <summary>
        /// Internal, so only code in this assembly can build the list; a credit note with no
        /// history rows yields an empty list.
        /// </summary>
        internal static CreditNoteHistoryInfoList GetItems(Guid id)
		{
			var criteria = new SingleCriteria<CreditNoteHistoryInfoList, Guid>(id);
			return DataPortal.FetchChild<CreditNoteHistoryInfoList>(criteria);
		}

        #region Data Access

		/// <summary>
        /// Loads all <see cref="CreditNoteHistoryInfo"/> objects for a given CreditNoteID.
        /// </summary>
        /// <param name="criteria">Single Criteria of Guid containing the <see cref="CreditNoteHistoryInfo"/> object CreditNoteID.</param>
		protected void Child_Fetch(SingleCriteria<CreditNoteHistoryInfoList, Guid> criteria)
		{
            var database = CPUtilities.CreateDatabase();
            
			var sbLoadSql = new StringBuilder();
			// Aliases such as BODescription, EngagementName, InvoiceNumber and StatusChangedByName
			// must match the column names CreditNoteHistoryInfo.Fetch reads; renaming one side
			// alone breaks loading of that property.
			sbLoadSql.Append("SELECT cnh.BillingOfficeID, ");
            sbLoadSql.Append("       cnh.EngagementID, ");
            sbLoadSql.Append("       cnh.InvoiceID, ");
            sbLoadSql.Append("       cnh.CreditNoteID, ");
            sbLoadSql.Append("       cnh.CreditNoteHistoryID, ");
            sbLoadSql.Append("       cnh.[Status], ");
            sbLoadSql.Append("       cnh.StatusChangedDate, ");
            sbLoadSql.Append("       cnh.StatusChangedBy, ");
            sbLoadSql.Append("       cnh.StatusChangeReason, ");
            sbLoadSql.Append("       S.Description    StatusDescription, ");
            sbLoadSql.Append("       BO.Description   BODescription, ");
            sbLoadSql.Append("       E.Name\t\t    EngagementName, ");
            sbLoadSql.Append("       E.AlternateName  EngagementAlternateName, ");
            sbLoadSql.Append("       I.DisplayInvoiceID InvoiceNumber, ");
            sbLoadSql.Append("       UB.Name          StatusChangedByName, ");
            sbLoadSql.Append("       UB.AlternateName StatusChangedByAlternateName ");
            sbLoadSql.Append("FROM   CreditNoteHistory cnh WITH (NOLOCK) ");
            // These inner joins drop any history row whose invoice, status code, billing office or
            // engagement has no matching row, so such rows never reach the list.
            sbLoadSql.Append("       INNER JOIN Invoice I WITH (NOLOCK) ");
            sbLoadSql.Append("         ON cnh.InvoiceId = I.InvoiceId ");
            sbLoadSql.Append("       INNER JOIN InvoiceStatus s WITH (NOLOCK) ");
            sbLoadSql.Append("         ON cnh.[Status] = s.Code ");
            sbLoadSql.Append("       INNER JOIN BillingOffice BO WITH (NOLOCK) ");
            sbLoadSql.Append("         ON cnh.BillingOfficeId = BO.BillingOfficeId ");
            sbLoadSql.Append("       INNER JOIN Engagement E WITH (NOLOCK) ");
            sbLoadSql.Append("         ON cnh.EngagementID = E.EngagementId ");
            // The outer join keeps rows whose StatusChangedBy is null or unmatched; the two name
            // columns then come back null, and the item reads them with GetNullableIdentityField.
            sbLoadSql.Append("       LEFT OUTER JOIN Resources ub WITH (NOLOCK) ");
            sbLoadSql.Append("         ON cnh.StatusChangedBy = ub.ResourceId ");
            // There is no ORDER BY, so the list order is whatever the database returns.
            sbLoadSql.Append("WHERE  cnh.CreditNoteID = @CreditNoteId ");
			
			using (var cmd = CPUtilities.GetSqlStringCommand(database, sbLoadSql.ToString()))
			{
				database.AddInParameter(cmd, "@CreditNoteId", DbType.Guid, criteria.Value);
				using (var reader = new CPSafeDataReader(database.ExecuteReader(cmd)))
				{
					// List-changed events are suppressed during the bulk load, and the read-only
					// flag is lifted because CSLA refuses Add on a read-only list; both are set
					// back after the last row.
					RaiseListChangedEvents = false;
					IsReadOnly = false;
					while (reader.Read())
					{
						this.Add(CreditNoteHistoryInfo.GetItem(reader));
					}
					IsReadOnly = true;
					RaiseListChangedEvents = true;
				}
			}
		}

		#endregion // Data Access
	}

	#endregion // CreditNoteHistoryInfoList
}
