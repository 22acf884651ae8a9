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
	#region CreditNoteHistoryInfo

	/// <summary>
	/// CreditNoteHistoryInfo (read only object).<br/>
	/// This is a generated <see cref="CreditNoteHistoryInfo"/> business object.
	/// </summary>
    /// <stereotype>CPReadOnly</stereotype>
    /// <category>BusinessObject</category>    
	[Serializable]
	public class CreditNoteHistoryInfo : CPReadOnlyBase<CreditNoteHistoryInfo>
	{
		#region Business Methods

		/// <summary>
		/// Maintains metadata about <see cref="BillingOfficeID"/> property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> BillingOfficeIDProperty = RegisterProperty<IdentityField<Guid>>(p => p.BillingOfficeID);
		/// <summary>
		/// Gets the Billing Office ID.
		/// </summary>
		public IdentityField<Guid> BillingOfficeID
		{
			get { return GetProperty(BillingOfficeIDProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="EngagementID"/> property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> EngagementIDProperty = RegisterProperty<IdentityField<Guid>>(p => p.EngagementID);
		/// <summary>
		/// Gets the Engagement ID.
		/// </summary>
		public IdentityField<Guid> EngagementID
		{
			get { return GetProperty(EngagementIDProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="InvoiceID"/> property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> InvoiceIDProperty = RegisterProperty<IdentityField<Guid>>(p => p.InvoiceID);
		/// <summary>
		/// Gets the Invoice ID.
		/// </summary>
		public IdentityField<Guid> InvoiceID
		{
			get { return GetProperty(InvoiceIDProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="CreditNoteID"/> property.
		/// </summary>
		public static readonly PropertyInfo<Guid> CreditNoteIDProperty = RegisterProperty<Guid>(p => p.CreditNoteID);
		/// <summary>
		/// Gets the Credit NoteID.
		/// </summary>
		public Guid CreditNoteID
		{
			get { return GetProperty(CreditNoteIDProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="CreditNoteHistoryID"/> property.
		/// </summary>
		public static readonly PropertyInfo<Guid> CreditNoteHistoryIDProperty = RegisterProperty<Guid>(p => p.CreditNoteHistoryID);
		/// <summary>
		/// Gets the Credit note history ID.
		/// </summary>
		public Guid CreditNoteHistoryID
		{
			get { return GetProperty(CreditNoteHistoryIDProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="Status"/> property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<string>> StatusProperty = RegisterProperty<IdentityField<string>>(p => p.Status);
		/// <summary>
		/// Gets the Status.
		/// </summary>
		public IdentityField<string> Status
		{
			get { return GetProperty(StatusProperty); }
		}

        /// <summary>
		/// Maintains metadata about <see cref="StatusChangedDate"/> property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> StatusChangedDateProperty = RegisterProperty<SmartDate>(p => p.StatusChangedDate);
		/// <summary>
		/// Gets the Status changed date.
		/// </summary>
		public SmartDate StatusChangedDate
		{
			get { return GetProperty(StatusChangedDateProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="StatusChangedBy"/> property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid?>> StatusChangedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.StatusChangedBy);
		/// <summary>
		/// Gets the Status changed by.
		/// </summary>
		public IdentityField<Guid?> StatusChangedBy
		{
			get { return GetProperty(StatusChangedByProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="StatusChangeReason"/> property.
		/// </summary>
		public static readonly PropertyInfo<String> StatusChangeReasonProperty = RegisterProperty<String>(p => p.StatusChangeReason);
		/// <summary>
		/// Gets the Status change reason.
		/// </summary>
		public String StatusChangeReason
		{
			get { return GetProperty(StatusChangeReasonProperty); }
		}

		#endregion // Business Methods

		#region Factory Methods

        /// <summary>
        /// Only the list's fetch creates these, one per reader row, so the reader must already be
        /// positioned on a row with every column Fetch reads.
        /// </summary>
        internal static CreditNoteHistoryInfo GetItem(CPSafeDataReader reader)
		{
			// FetchChild marks the object as a child, so it is never saved or fetched on its own
			// and always belongs to a CreditNoteHistoryInfoList.
			return DataPortal.FetchChild<CreditNoteHistoryInfo>(reader);
		}

		#endregion // Factory Methods

		#region Data Access

        /// <summary>
        /// CSLA calls this by name through the data portal when GetItem runs FetchChild with a
        /// reader argument; renaming it or changing its parameter type breaks the load.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
		{
            Fetch(reader);
        }

        /// <summary>
		/// Loads a <see cref="CreditNoteHistoryInfo"/> object from the CreditNoteHistory.
		/// </summary>
		/// <exception cref="NullReferenceException"><paramref name="reader"/> is <see langword="null"/>.</exception>
        protected void Fetch(CPSafeDataReader reader)
		{
			// Each identity field pairs the key column with its display columns, so the query must
			// alias the joined descriptions to exactly these names.
			LoadProperty(BillingOfficeIDProperty, reader.GetIdentityField("BillingOfficeID", "BODescription"));
			// Engagement carries both a name and an alternate name, matching the two aliased
			// columns the list query selects from Engagement.
			LoadProperty(EngagementIDProperty, reader.GetIdentityField("EngagementID", "EngagementName", "EngagementAlternateName"));
			LoadProperty(InvoiceIDProperty, reader.GetIdentityField("InvoiceID", "InvoiceNumber"));
			// The credit note and history keys are plain Guids, not identity fields, because no
			// description column is joined for them.
			LoadProperty(CreditNoteIDProperty, reader.GetGuid("CreditNoteID"));
			LoadProperty(CreditNoteHistoryIDProperty, reader.GetGuid("CreditNoteHistoryID"));
			// Status is read as a code field, the string code paired with the InvoiceStatus
			// description the query joins on.
			LoadProperty(StatusProperty, reader.GetCodeField("Status", "StatusDescription"));
			LoadProperty(StatusChangedDateProperty, reader.GetSmartDate("StatusChangedDate"));
			// The changer comes from a LEFT OUTER JOIN to Resources, so the key and both name
			// columns may be null; the nullable reader keeps such rows loadable.
			LoadProperty(StatusChangedByProperty, reader.GetNullableIdentityField("StatusChangedBy", "StatusChangedByName", "StatusChangedByAlternateName"));
			// The reason is read as a plain string with no description column.
			LoadProperty(StatusChangeReasonProperty, reader.GetString("StatusChangeReason"));
		}

		 #endregion // Data Access
	}

	#endregion // CreditNoteHistoryInfo
}
