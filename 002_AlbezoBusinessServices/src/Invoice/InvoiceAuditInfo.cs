using System;
using Csla;
using System.Text;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Invoice 
{
	#region InvoiceAuditInfo

	/// <summary>
	/// InvoiceAuditInfo (read only object).<br/>
	/// This is a generated <see cref="InvoiceAuditInfo"/> business object.
	/// </summary>
    /// <stereotype>CPReadOnly</stereotype>
    /// <category>BusinessObject</category>    
	[Serializable]
	public class InvoiceAuditInfo : CPReadOnlyBase<InvoiceAuditInfo>
	{
		#region Business Methods

		/// <summary>
		/// Maintains metadata about <see cref="InvoiceAuditId"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Guid> InvoiceAuditIdProperty = RegisterProperty<System.Guid>(p => p.InvoiceAuditId);
		/// <summary>
		/// Gets the Invoice Audit Id value.
		/// </summary>
		public System.Guid InvoiceAuditId
		{
			get { return GetProperty(InvoiceAuditIdProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="InvoiceId"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Guid> InvoiceIdProperty = RegisterProperty<System.Guid>(p => p.InvoiceId);
		/// <summary>
		/// Gets the Invoice Id value.
		/// </summary>
		public System.Guid InvoiceId
		{
			get { return GetProperty(InvoiceIdProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="Trace"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.String> TraceProperty = RegisterProperty<System.String>(p => p.Trace);
		/// <summary>
		/// Gets the Trace value.
		/// </summary>
		public System.String Trace
		{
			get { return GetProperty(TraceProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="Details"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.String> DetailsProperty = RegisterProperty<System.String>(p => p.Details);
		/// <summary>
		/// Gets the Details value.
		/// </summary>
		public System.String Details
		{
			get { return GetProperty(DetailsProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="TimeTotal"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> TimeTotalProperty = RegisterProperty<System.Decimal>(p => p.TimeTotal);
		/// <summary>
		/// Gets the Time Total value.
		/// </summary>
		public System.Decimal TimeTotal
		{
			get { return GetProperty(TimeTotalProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="WOTimeTotal"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> WOTimeTotalProperty = RegisterProperty<System.Decimal>(p => p.WOTimeTotal);
		/// <summary>
		/// Gets the WO Time Total value.
		/// </summary>
		public System.Decimal WOTimeTotal
		{
			get { return GetProperty(WOTimeTotalProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="TimeTotalAdj"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> TimeTotalAdjProperty = RegisterProperty<System.Decimal>(p => p.TimeTotalAdj);
		/// <summary>
		/// Gets the Time Total Adj value.
		/// </summary>
		public System.Decimal TimeTotalAdj
		{
			get { return GetProperty(TimeTotalAdjProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="ExpenseTotal"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> ExpenseTotalProperty = RegisterProperty<System.Decimal>(p => p.ExpenseTotal);
		/// <summary>
		/// Gets the Expense Total value.
		/// </summary>
		public System.Decimal ExpenseTotal
		{
			get { return GetProperty(ExpenseTotalProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="WOExpenseTotal"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> WOExpenseTotalProperty = RegisterProperty<System.Decimal>(p => p.WOExpenseTotal);
		/// <summary>
		/// Gets the WO Expense Total value.
		/// </summary>
		public System.Decimal WOExpenseTotal
		{
			get { return GetProperty(WOExpenseTotalProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="ExpenseTotalAdj"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> ExpenseTotalAdjProperty = RegisterProperty<System.Decimal>(p => p.ExpenseTotalAdj);
		/// <summary>
		/// Gets the Expense Total Adj value.
		/// </summary>
		public System.Decimal ExpenseTotalAdj
		{
			get { return GetProperty(ExpenseTotalAdjProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="FixedFeeTotal"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> FixedFeeTotalProperty = RegisterProperty<System.Decimal>(p => p.FixedFeeTotal);
		/// <summary>
		/// Gets the Fixed Fee Total value.
		/// </summary>
		public System.Decimal FixedFeeTotal
		{
			get { return GetProperty(FixedFeeTotalProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="ProductTotal"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> ProductTotalProperty = RegisterProperty<System.Decimal>(p => p.ProductTotal);
		/// <summary>
		/// Gets the Product Total value.
		/// </summary>
		public System.Decimal ProductTotal
		{
			get { return GetProperty(ProductTotalProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="WOProductTotal"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> WOProductTotalProperty = RegisterProperty<System.Decimal>(p => p.WOProductTotal);
		/// <summary>
		/// Gets the WO Product Total value.
		/// </summary>
		public System.Decimal WOProductTotal
		{
			get { return GetProperty(WOProductTotalProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="SupportTotal"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> SupportTotalProperty = RegisterProperty<System.Decimal>(p => p.SupportTotal);
		/// <summary>
		/// Gets the SupportTotal value.
		/// </summary>
		public System.Decimal SupportTotal
		{
			get { return GetProperty(SupportTotalProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="WOSupportTotal"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> WOSupportTotalProperty = RegisterProperty<System.Decimal>(p => p.WOSupportTotal);
		/// <summary>
		/// Gets the WO Support Total value.
		/// </summary>
		public System.Decimal WOSupportTotal
		{
			get { return GetProperty(WOSupportTotalProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="SupportTotalAdj"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> SupportTotalAdjProperty = RegisterProperty<System.Decimal>(p => p.SupportTotalAdj);
		/// <summary>
		/// Gets the Support Total Adj value.
		/// </summary>
		public System.Decimal SupportTotalAdj
		{
			get { return GetProperty(SupportTotalAdjProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="AdditionalItemsTotal"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> AdditionalItemsTotalProperty = RegisterProperty<System.Decimal>(p => p.AdditionalItemsTotal);
		/// <summary>
		/// Gets the Additional Items Total value.
		/// </summary>
		public System.Decimal AdditionalItemsTotal
		{
			get { return GetProperty(AdditionalItemsTotalProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="AdditionalItemsAdj"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> AdditionalItemsAdjProperty = RegisterProperty<System.Decimal>(p => p.AdditionalItemsAdj);
		/// <summary>
		/// Gets the Additional Items value Adj.
		/// </summary>
		public System.Decimal AdditionalItemsAdj
		{
			get { return GetProperty(AdditionalItemsAdjProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="InvoiceDate"/> property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> InvoiceDateProperty = RegisterProperty<SmartDate>(p => p.InvoiceDate);
		/// <summary>
		/// Gets the Invoice Date value.
		/// </summary>
        public SmartDate InvoiceDate
		{
			get { return GetProperty(InvoiceDateProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="InvoiceTotal"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> InvoiceTotalProperty = RegisterProperty<System.Decimal>(p => p.InvoiceTotal);
		/// <summary>
		/// Gets the Invoice Total value.
		/// </summary>
		public System.Decimal InvoiceTotal
		{
			get { return GetProperty(InvoiceTotalProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="TaxTotal"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> TaxTotalProperty = RegisterProperty<System.Decimal>(p => p.TaxTotal);
		/// <summary>
		/// Gets the Tax Total value.
		/// </summary>
		public System.Decimal TaxTotal
		{
			get { return GetProperty(TaxTotalProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="CreatedOn"/> property.
		/// </summary>
		public static readonly PropertyInfo<System.DateTime> CreatedOnProperty = RegisterProperty<System.DateTime>(p => p.CreatedOn);
		/// <summary>
		/// Gets the Created On value.
		/// </summary>
		public System.DateTime CreatedOn
		{
			get { return GetProperty(CreatedOnProperty); }
		}

		/// <summary>
		/// Maintains metadata about <see cref="CreatedBy"/> property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<System.Guid>> CreatedByProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CreatedBy);
		/// <summary>
		/// Gets the Created By value.
		/// </summary>
		public IdentityField<System.Guid> CreatedBy
		{
			get { return GetProperty(CreatedByProperty); }
		}

		#endregion // Business Methods

		#region Factory Methods


        /// <summary>
        /// Only the audit list's fetch creates these, one per reader row, so the reader must be
        /// positioned on a row that has every column Fetch reads.
        /// </summary>
        internal static InvoiceAuditInfo GetItem(CPSafeDataReader reader)
		{
			// FetchChild marks the snapshot as a child of an InvoiceAuditInfoList; it has no fetch
			// of its own.
			return DataPortal.FetchChild<InvoiceAuditInfo>(reader);
		}

		#endregion // Factory Methods

		#region Data Access

        /// <summary>
        /// CSLA finds this by name and parameter type when GetItem calls FetchChild with a reader.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
		{
            Fetch(reader);
        }
       
        /// <summary>
		/// Loads a <see cref="InvoiceAuditInfo"/> object from the database.
		/// </summary>
        protected void Fetch(CPSafeDataReader reader)
		{
		// The column names here must match the aliases selected by InvoiceAuditInfoList; the audit
		// table fields are read one for one.
		LoadProperty(InvoiceAuditIdProperty, reader.GetGuid("InvoiceAuditId"));
		LoadProperty(InvoiceIdProperty, reader.GetGuid("InvoiceId"));
		// Trace and Details are plain strings read straight from the audit row.
		LoadProperty(TraceProperty, reader.GetString("Trace"));
		LoadProperty(DetailsProperty, reader.GetString("Details"));
		// Each category stores its total, its WO amount and, where present, an Adj amount as
		// separate decimals; none is computed here, so a snapshot shows the stored figures even if
		// they do not add up.
		LoadProperty(TimeTotalProperty, reader.GetDecimal("TimeTotal"));
		LoadProperty(WOTimeTotalProperty, reader.GetDecimal("WOTimeTotal"));
		LoadProperty(TimeTotalAdjProperty, reader.GetDecimal("TimeTotalAdj"));
		LoadProperty(ExpenseTotalProperty, reader.GetDecimal("ExpenseTotal"));
		LoadProperty(WOExpenseTotalProperty, reader.GetDecimal("WOExpenseTotal"));
		LoadProperty(ExpenseTotalAdjProperty, reader.GetDecimal("ExpenseTotalAdj"));
		// Fixed-fee has only a total column, with no WO or Adj counterpart.
		LoadProperty(FixedFeeTotalProperty, reader.GetDecimal("FixedFeeTotal"));
		LoadProperty(ProductTotalProperty, reader.GetDecimal("ProductTotal"));
		LoadProperty(WOProductTotalProperty, reader.GetDecimal("WOProductTotal"));
		// Support has all three figures, total, WO and Adj, like time and expense.
		LoadProperty(SupportTotalProperty, reader.GetDecimal("SupportTotal"));
		LoadProperty(WOSupportTotalProperty, reader.GetDecimal("WOSupportTotal"));
		LoadProperty(SupportTotalAdjProperty, reader.GetDecimal("SupportTotalAdj"));
		// Additional items have a total and an Adj, with no WO column.
		LoadProperty(AdditionalItemsTotalProperty, reader.GetDecimal("AdditionalItemsTotal"));
		LoadProperty(AdditionalItemsAdjProperty, reader.GetDecimal("AdditionalItemsAdj"));
		// InvoiceDate is a SmartDate, so a null database date loads as an empty date instead of
		// failing.
		LoadProperty(InvoiceDateProperty, reader.GetSmartDate("InvoiceDate"));
		// InvoiceTotal and TaxTotal are stored values, not sums of the category figures above.
		LoadProperty(InvoiceTotalProperty, reader.GetDecimal("InvoiceTotal"));
		LoadProperty(TaxTotalProperty, reader.GetDecimal("TaxTotal"));
		// CreatedOn is a plain DateTime, so this column must hold a value on every audit row.
		LoadProperty(CreatedOnProperty, reader.GetDateTime("CreatedOn"));
		// The creator's names come from a LEFT OUTER JOIN to Resources, so they are null when no
		// resource matches while the key is still read as a Guid identity.
		LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
		}

		#endregion // Data Access
	}

	#endregion // InvoiceAuditInfo
}
