/*
 * Represents one invoiced product line as a CSLA child business object that is loaded from a data
 * reader and saved by writing itself into an XML document. Parent code creates it through NewChild
 * or GetItem, and the data portal then runs Child_Create or Child_Fetch. Both of those load
 * property values without firing rules and then run all rules once at the end. Validation rules
 * come from page content fetched by a loader command when the type's rules are first set up.
 * Insert, update and delete all go through SerializeItem, which picks the XML shape from IsNew,
 * IsDeleted and whether EngagementProductId has a value.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.ComponentModel.DataAnnotations;
using System.Xml.Linq;
using Csla;
using Csla.Data;
using Csla.Rules;
using Csla.Rules.CommonRules;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;



namespace Albezo.BusinessServices.Invoice
{
	/// <summary>
	/// Marked serializable so the CSLA data portal can serialize the object when it moves it
	/// between client and server. Every property is registered with CSLA's field manager, so values
	/// live in managed fields rather than in backing fields.
	/// </summary>
	[Serializable]
	public class InvoicedProductEntity : CPBusinessBase<InvoicedProductEntity>
	{
        #region Constructors and Factory Methods
        /// <summary>
        /// Initializes a new instance of the <see cref="InvoicedProductEntity"/> class.
        /// </summary>
        public InvoicedProductEntity()
        {
            // Turns off the IEditableObject begin, cancel and end edit cycle that data-binding
            // controls would otherwise drive on this child, so grid edits do not start or roll
            // back undo levels on their own.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Only code in the same assembly can call this. The data portal routes it to Child_Create,
        /// passing a SingleCriteria whose value is null; Child_Create never reads the criteria, so
        /// the null has no effect.
        /// </summary>
        internal static InvoicedProductEntity NewChild()
        {
            return DataPortal.CreateChild<InvoicedProductEntity>(new SingleCriteria<InvoicedProductEntity, InvoiceEntity>(null));
        }

        /// <summary>
        /// The reader must already be positioned on a row, because the data portal passes it
        /// straight to Child_Fetch, and Fetch only reads the current row's columns and never
        /// advances the reader.
        /// </summary>
        internal static InvoicedProductEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<InvoicedProductEntity>(reader);
        }
        #endregion
        #region Properties 
    
		#region ProductCategory
        /// <summary>
        /// Identifies the <see cref="ProductCategory"/> field
        /// </summary>
        public static readonly PropertyInfo<Guid> ProductCategoryProperty = RegisterProperty<Guid>(p => p.ProductCategory);
        /// <summary>
        /// Requires Guid
        /// </summary>
		public Guid ProductCategory
        {
            // Loaded from the ProductCategoryId column and written as the CatId attribute on
            // insert and update. When rules load, a required-Guid rule is attached to it.
            get { return GetProperty(ProductCategoryProperty); }
            set { SetProperty(ProductCategoryProperty, value); }
        }
		#endregion
		#region ProductId
        /// <summary>
        /// Identifies the <see cref="ProductId"/> field
        /// </summary>
        public static readonly PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(p => p.ProductId);
        /// <summary>
        /// Requires Guid
        /// </summary>
		public Guid ProductId
        {
            // Written as PrdId on insert and update, but left out of delete elements. It carries a
            // required-Guid rule when page content is available.
            get { return GetProperty(ProductIdProperty); }
            set { SetProperty(ProductIdProperty, value); }
        }
		#endregion
		#region RequestId
        /// <summary>
        /// Identifies the <see cref="RequestId"/> field
        /// </summary>
        public static readonly PropertyInfo<Guid?> RequestIdProperty = RegisterProperty<Guid?>(p => p.RequestId);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public Guid? RequestId
        {
            // Written as ReqId only when EngagementProductId has no value. A null Guid? turns into
            // an empty string through ToString, so a line with neither id gets ReqId="".
            get { return GetProperty(RequestIdProperty); }
            set { SetProperty(RequestIdProperty, value); }
        }
		#endregion
		#region CreditNoteId
        /// <summary>
        /// Identifies the <see cref="CreditNoteId"/> field
        /// </summary>
        public static readonly PropertyInfo<Guid?> CreditNoteIdProperty = RegisterProperty<Guid?>(p => p.CreditNoteId);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public Guid? CreditNoteId
        {
            get { return GetProperty(CreditNoteIdProperty); }
            set { SetProperty(CreditNoteIdProperty, value); }
        }
		#endregion
		#region EngagementProductId
        /// <summary>
        /// Identifies the <see cref="EngagementProductId"/> field
        /// </summary>
        public static readonly PropertyInfo<Guid?> EngagementProductIdProperty = RegisterProperty<Guid?>(p => p.EngagementProductId);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public Guid? EngagementProductId
        {
            // Picks the XML shape: when it has a value, EngPrdId is written and ReqId is left out,
            // both for saves and for deletes.
            get { return GetProperty(EngagementProductIdProperty); }
            set { SetProperty(EngagementProductIdProperty, value); }
        }
		#endregion
		#region SplitBillPercent
        /// <summary>
        /// Identifies the <see cref="SplitBillPercent"/> field
        /// </summary>
        public static readonly PropertyInfo<decimal> SplitBillPercentProperty = RegisterProperty<decimal>(p => p.SplitBillPercent);
        /// <summary>
        /// Requires decimal
        /// </summary>
		public decimal SplitBillPercent
        {
            // Loaded from the PrdSplitBillPercent column and written as SplitBilling in invariant
            // culture in all four XML shapes, deletes included.
            get { return GetProperty(SplitBillPercentProperty); }
            set { SetProperty(SplitBillPercentProperty, value); }
        }
		#endregion
		#region SplitBillOverrideType
        /// <summary>
        /// Identifies the <see cref="SplitBillOverrideType"/> field
        /// </summary>
        public static readonly PropertyInfo<String> SplitBillOverrideTypeProperty = RegisterProperty<String>(c => c.SplitBillOverrideType);
        /// <summary>
        /// Gets the value
        /// </summary>
		public String SplitBillOverrideType
        {
            // Read-only from outside. The only place that sets it is Fetch, through LoadProperty,
            // and it is never written to the XML.
            get { return GetProperty(SplitBillOverrideTypeProperty); }
        }
		#endregion
		#region InvoicedProductId
        /// <summary>
        /// Identifies the <see cref="InvoicedProductId"/> field
        /// </summary>
        public static readonly PropertyInfo<Guid> InvoicedProductIdProperty = RegisterProperty<Guid>(p => p.InvoicedProductId);
        /// <summary>
        /// Requires Guid
        /// </summary>
		public Guid InvoicedProductId
        {
            // The line's key. Child_Create gives it a fresh Guid, Fetch reads it from the row, and
            // it is the only identifier that every XML shape carries as IPrdId.
            get { return GetProperty(InvoicedProductIdProperty); }
            set { SetProperty(InvoicedProductIdProperty, value); }
        }
		#endregion
		#region Quantity
        /// <summary>
        /// Identifies the <see cref="Quantity"/> field
        /// </summary>
        public static readonly PropertyInfo<decimal> QuantityProperty = RegisterProperty<decimal>(p => p.Quantity);
        /// <summary>
        /// Requires decimal
        /// </summary>
		public decimal Quantity
        {
            // Written as Qty with NumberFormatInfo.InvariantInfo, so 2.5 becomes "2.5" under any
            // thread culture rather than "2,5". It is included in delete elements too.
            get { return GetProperty(QuantityProperty); }
            set { SetProperty(QuantityProperty, value); }
        }
		#endregion
		#region ProductTotal
        /// <summary>
        /// Identifies the <see cref="ProductTotal"/> field
        /// </summary>
        public static readonly PropertyInfo<decimal> ProductTotalProperty = RegisterProperty<decimal>(p => p.ProductTotal);
        /// <summary>
        /// Requires decimal
        /// </summary>
		public decimal ProductTotal
        {
            // Written as the IC attribute on insert and update, in invariant culture.
            get { return GetProperty(ProductTotalProperty); }
            set { SetProperty(ProductTotalProperty, value); }
        }
		#endregion
		#region ProductCurrencyID
        /// <summary>
        /// Identifies the <see cref="ProductCurrencyID"/> field
        /// </summary>
        public static readonly PropertyInfo<Guid?> ProductCurrencyIDProperty = RegisterProperty<Guid?>(p => p.ProductCurrencyID);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public Guid? ProductCurrencyID
        {
            // A null currency is written as the all-zero Guid string instead of an empty
            // attribute, as the conditional in SerializeItem shows.
            get { return GetProperty(ProductCurrencyIDProperty); }
            set { SetProperty(ProductCurrencyIDProperty, value); }
        }
		#endregion
		#region TaxAmount
        /// <summary>
        /// Identifies the <see cref="TaxAmount"/> field
        /// </summary>
        public static readonly PropertyInfo<decimal> TaxAmountProperty = RegisterProperty<decimal>(p => p.TaxAmount);
        /// <summary>
        /// Requires decimal
        /// </summary>
		public decimal TaxAmount
        {
            // Written as the TaxAmount attribute in invariant culture on insert and update.
            get { return GetProperty(TaxAmountProperty); }
            set { SetProperty(TaxAmountProperty, value); }
        }
		#endregion
		#region ShipToWorkLocationGroupId
        /// <summary>
        /// Identifies the <see cref="ShipToWorkLocationGroupId"/> field
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ShipToWorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ShipToWorkLocationGroupId);
        /// <summary>
        /// Requires IdentityField<Guid>
        /// </summary>
		public IdentityField<Guid> ShipToWorkLocationGroupId
        {
            // An IdentityField loaded from a pair of id and name columns (WorkLocationGroupId,
            // WorkLocationGroupName). Only its DBValue goes into the ShipGroupId attribute, and it
            // carries a required-Guid rule.
            get { return GetProperty(ShipToWorkLocationGroupIdProperty); }
            set { SetProperty(ShipToWorkLocationGroupIdProperty, value); }
        }
		#endregion
		#region ShipToWorkLocationId
        /// <summary>
        /// Identifies the <see cref="ShipToWorkLocationId"/> field
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ShipToWorkLocationIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ShipToWorkLocationId);
        /// <summary>
        /// Requires IdentityField<Guid>
        /// </summary>
		public IdentityField<Guid> ShipToWorkLocationId
        {
            // Loaded from WorkLocationId and WorkLocationName. Its DBValue is written as
            // ShipLocId, and it carries a required-Guid rule.
            get { return GetProperty(ShipToWorkLocationIdProperty); }
            set { SetProperty(ShipToWorkLocationIdProperty, value); }
        }
		#endregion
		#region TaxScheduleId
        /// <summary>
        /// Identifies the <see cref="TaxScheduleId"/> field
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> TaxScheduleIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.TaxScheduleId);
        /// <summary>
        /// Requires IdentityField<Guid>
        /// </summary>
		public IdentityField<Guid> TaxScheduleId
        {
            // Loaded from TaxScheduleId and TaxScheduleName, with its DBValue written as TSchId.
            // No rule is attached to it.
            get { return GetProperty(TaxScheduleIdProperty); }
            set { SetProperty(TaxScheduleIdProperty, value); }
        }
		#endregion
		#region Percentage
        /// <summary>
        /// Identifies the <see cref="Percentage"/> field
        /// </summary>
        public static readonly PropertyInfo<decimal> PercentageProperty = RegisterProperty<decimal>(c => c.Percentage);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public decimal Percentage
        {
            // Loaded from the Percentage column but never written into the XML, so a change here
            // is not saved by SerializeItem.
            get { return GetProperty(PercentageProperty); }
            set { SetProperty(PercentageProperty, value); }
        }
		#endregion
		#region TaxSchEffective
        /// <summary>
        /// Identifies the <see cref="TaxSchEffective"/> field
        /// </summary>
        public static readonly PropertyInfo<int> TaxSchEffectiveProperty = RegisterProperty<int>(c => c.TaxSchEffective);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public int TaxSchEffective
        {
            // An int read from the TaxSchEffective column. SerializeItem does not write it.
            get { return GetProperty(TaxSchEffectiveProperty); }
            set { SetProperty(TaxSchEffectiveProperty, value); }
        }
		#endregion
		#region TaxScheduleEffDate
        /// <summary>
        /// Identifies the <see cref="TaxScheduleEffDate"/> field
        /// </summary>
        public static readonly PropertyInfo<SmartDate> TaxScheduleEffDateProperty = RegisterProperty<SmartDate>(p => p.TaxScheduleEffDate);
        /// <summary>
        /// Requires SmartDate
        /// </summary>
		public SmartDate TaxScheduleEffDate
        {
            // Loaded from the column TaxSchEffectiveDate, whose name differs from the property's
            // name. It is not serialized.
            get { return GetProperty(TaxScheduleEffDateProperty); }
            set { SetProperty(TaxScheduleEffDateProperty, value); }
        }
		#endregion
		#region UnitPriceFound
        /// <summary>
        /// Identifies the <see cref="UnitPriceFound"/> field
        /// </summary>
        public static readonly PropertyInfo<int> UnitPriceFoundProperty = RegisterProperty<int>(c => c.UnitPriceFound);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public int UnitPriceFound
        {
            // An int read from the UnitPriceFound column. It is not part of the saved XML.
            get { return GetProperty(UnitPriceFoundProperty); }
            set { SetProperty(UnitPriceFoundProperty, value); }
        }
		#endregion
		#region UnitPrice
        /// <summary>
        /// Identifies the <see cref="UnitPrice"/> field
        /// </summary>
        public static readonly PropertyInfo<decimal> UnitPriceProperty = RegisterProperty<decimal>(c => c.UnitPrice);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public decimal UnitPrice
        {
            // Written under the attribute name SC rather than its own name, in invariant culture.
            get { return GetProperty(UnitPriceProperty); }
            set { SetProperty(UnitPriceProperty, value); }
        }
		#endregion
		#region Billed
        /// <summary>
        /// Identifies the <see cref="Billed"/> field
        /// </summary>
        public static readonly PropertyInfo<bool> BilledProperty = RegisterProperty<bool>(c => c.Billed);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public bool Billed
        {
            // Loaded from the row only. No XML shape includes it.
            get { return GetProperty(BilledProperty); }
            set { SetProperty(BilledProperty, value); }
        }
		#endregion
		#region RequestNum
        /// <summary>
        /// Identifies the <see cref="RequestNum"/> field
        /// </summary>
        public static readonly PropertyInfo<string> RequestNumProperty = RegisterProperty<string>(c => c.RequestNum);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public string RequestNum
        {
            // Loaded from the row for display. SerializeItem never writes it.
            get { return GetProperty(RequestNumProperty); }
            set { SetProperty(RequestNumProperty, value); }
        }
		#endregion
		#region ProductName
        /// <summary>
        /// Identifies the <see cref="ProductName"/> field
        /// </summary>
        public static readonly PropertyInfo<string> ProductNameProperty = RegisterProperty<string>(c => c.ProductName);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public string ProductName
        {
            // Loaded from the row. It is not serialized.
            get { return GetProperty(ProductNameProperty); }
            set { SetProperty(ProductNameProperty, value); }
        }
		#endregion
		#region ProductDate
        /// <summary>
        /// Identifies the <see cref="ProductDate"/> field
        /// </summary>
        public static readonly PropertyInfo<SmartDate?> ProductDateProperty = RegisterProperty<SmartDate?>(c => c.ProductDate);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public SmartDate? ProductDate
        {
            // Declared as SmartDate? but filled from GetSmartDate, so after a fetch it always
            // holds a SmartDate value, never null.
            get { return GetProperty(ProductDateProperty); }
            set { SetProperty(ProductDateProperty, value); }
        }
		#endregion
		#region FilterDate
        /// <summary>
        /// Identifies the <see cref="FilterDate"/> field
        /// </summary>
        public static readonly PropertyInfo<SmartDate?> FilterDateProperty = RegisterProperty<SmartDate?>(c => c.FilterDate);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public SmartDate? FilterDate
        {
            // Loaded like ProductDate from its own column. It is not written into the XML.
            get { return GetProperty(FilterDateProperty); }
            set { SetProperty(FilterDateProperty, value); }
        }
		#endregion
		#region ProjectId
        /// <summary>
        /// Identifies the <see cref="ProjectId"/> field
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ProjectIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ProjectId);
        /// <summary>
        /// Requires IdentityField<Guid>
        /// </summary>
		public IdentityField<Guid> ProjectId
        {
            // Loaded from ProjectId and ProjectName, with its DBValue written as PrjId.
            get { return GetProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }
		#endregion
		#region WriteOffProductId
        /// <summary>
        /// Identifies the <see cref="WriteOffProductId"/> field
        /// </summary>
        public static readonly PropertyInfo<Guid> WriteOffProductIdProperty = RegisterProperty<Guid>(c => c.WriteOffProductId);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public Guid WriteOffProductId
        {
            // A non-nullable Guid written as WOId in all four shapes, so a line with no write-off
            // sends the all-zero Guid string.
            get { return GetProperty(WriteOffProductIdProperty); }
            set { SetProperty(WriteOffProductIdProperty, value); }
        }
		#endregion
		#region AmountWrittenOff
        /// <summary>
        /// Identifies the <see cref="AmountWrittenOff"/> field
        /// </summary>
        public static readonly PropertyInfo<decimal> AmountWrittenOffProperty = RegisterProperty<decimal>(c => c.AmountWrittenOff);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public decimal AmountWrittenOff
        {
            // Written as WOA in invariant culture on insert and update.
            get { return GetProperty(AmountWrittenOffProperty); }
            set { SetProperty(AmountWrittenOffProperty, value); }
        }
		#endregion
		#region ReasonId
        /// <summary>
        /// Identifies the <see cref="ReasonId"/> field
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ReasonIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.ReasonId);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public IdentityField<Guid> ReasonId
        {
            // Loaded from the ReasonID and WriteOffReasonDescription columns, with its DBValue
            // written as WOR.
            get { return GetProperty(ReasonIdProperty); }
            set { SetProperty(ReasonIdProperty, value); }
        }
		#endregion
		#region WriteOffDescription
        /// <summary>
        /// Identifies the <see cref="WriteOffDescription"/> field
        /// </summary>
        public static readonly PropertyInfo<string> WriteOffDescriptionProperty = RegisterProperty<string>(c => c.WriteOffDescription);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public string WriteOffDescription
        {
            // Written as the WOD attribute on insert and update.
            get { return GetProperty(WriteOffDescriptionProperty); }
            set { SetProperty(WriteOffDescriptionProperty, value); }
        }
		#endregion
		#region Description
        /// <summary>
        /// Identifies the <see cref="Description"/> field
        /// </summary>
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
        /// <summary>
        /// Gets and sets the value
        /// </summary>
		public string Description
        {
            // Written as the Desc attribute on insert and update.
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }
		#endregion
  
        #endregion // Properties

        #region Business/Validation Rules

		/// <summary>
		/// Adds the object business rules.
		/// </summary>
		protected override void AddBusinessRules() {
			// Base rules are added first so any inherited rules are in place before the
			// page-content-driven rules below.
			base.AddBusinessRules();

            // Two lookup names are passed to the loader command, which returns the page content
            // and metadata used to build the rules.
            List<string> lookupNames = new List<string>()
            {
                "99999",
                "99998"
            };

            // Runs the loader command and returns the executed command. Its PageContent and
            // MetaData results are read on the next line.
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(lookupNames, null);

            // Because AddBusinessRules runs when CSLA first sets up rules for the type, this
            // loader command runs at that point, not once for every instance.
            AddRules(cmd.PageContent, cmd.MetaData);
        }
        
		/// <summary>
		/// When pc is null, no rules are added at all, so none of the five required-Guid checks
		/// apply and the object can be valid with empty ids.
		/// </summary>
		private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
		{
			if (pc != null)
			{
				// Each rule takes its display text from a page-content key. The same two trailing
				// arguments, "60055" and -9, are passed to all five rules.
				BusinessRules.AddRule(new GuidRequiredRule(ProductCategoryProperty, pc.GetPageContentValue("X-ProductCategory"), "60055", -9));
				BusinessRules.AddRule(new GuidRequiredRule(ProductIdProperty, pc.GetPageContentValue("X-Product"), "60055", -9));
				// InvoicedProductId is always set by Child_Create or Fetch, so this rule mainly
				// guards values assigned later through the setter.
				BusinessRules.AddRule(new GuidRequiredRule(InvoicedProductIdProperty, pc.GetPageContentValue("X-InvoicedProductId"), "60055", -9));
				// The two ship-to rules are added to IdentityField<Guid> properties, not plain
				// Guid ones, and use the same GuidRequiredRule type.
				BusinessRules.AddRule(new GuidRequiredRule(ShipToWorkLocationGroupIdProperty, pc.GetPageContentValue("X-ShipToWorkLocationGroupId"), "60055", -9));
				BusinessRules.AddRule(new GuidRequiredRule(ShipToWorkLocationIdProperty, pc.GetPageContentValue("X-ShipToWorkLocationId"), "60055", -9));
			}
		}
		#endregion
 
 		#region Data Access

        /// <summary>
        /// Initializes the lists for a new creation operation
        /// </summary>
		protected void InitializeLists()
		{
        }
		#region Child_Create Methods
        /// <summary>
        /// Loads default values for the <see cref="InvoicedProductEntity"/> object properties.
        /// </summary>
        protected void Child_Create(SingleCriteria<InvoicedProductEntity, InvoiceEntity> criteria)
        {
            // Runs first in both the create and fetch paths, before any property is loaded.
            InitializeIdentityFields();
            InitializeLists();

			// LoadProperty sets the value without running rules or marking the object dirty, so
			// the new line gets a unique key without firing property-change logic.
			LoadProperty(InvoicedProductIdProperty, Guid.NewGuid());
	
			// Needed because LoadProperty skips rules. This runs every rule once, so broken rules
			// for required fields that are still unset show up as soon as the line is created.
			BusinessRules.CheckRules();
        }
		#endregion
		#region Child_Fetch Methods
        /// <summary>
        /// Loads a <see cref="InvoicedProductEntity"/> object from the CPSafeDataReader.
        /// </summary>
        /// <param name="reader">The CPSafeDataReader to use.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Uses the same order as Child_Create: identity fields, then lists, then values, then
            // rules.
            InitializeIdentityFields();
            InitializeLists();
            // Fetch fills every field with LoadProperty, so it leaves the object clean with no
            // rules run. The next line then checks them.
            Fetch(reader);
			// Without this call, a fetched line would report no broken rules until a property
			// changed.
			BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads a <see cref="InvoicedProductEntity"/> object from the CPSafeDataReader.
        /// </summary>
        /// <param name="reader">The CPSafeDataReader to use.</param>
		protected void Fetch(CPSafeDataReader reader)
        {
			// Value properties
			LoadProperty(RequestNumProperty, reader.GetString("RequestNum"));
			// Guid? properties use GetNullableGuid, so a null column stays null instead of
			// becoming an empty Guid.
			LoadProperty(RequestIdProperty, reader.GetNullableGuid("RequestId"));
			LoadProperty(ProductNameProperty, reader.GetString("ProductName"));
			LoadProperty(ProductIdProperty, reader.GetGuid("ProductId"));
			// The column name ProductCategoryId differs from the property name ProductCategory.
			LoadProperty(ProductCategoryProperty, reader.GetGuid("ProductCategoryId"));
			LoadProperty(InvoicedProductIdProperty, reader.GetGuid("InvoicedProductId"));
			LoadProperty(BilledProperty, reader.GetBoolean("Billed"));
			LoadProperty(UnitPriceProperty, reader.GetDecimal("UnitPrice"));
			LoadProperty(QuantityProperty, reader.GetDecimal("Quantity"));
			LoadProperty(ProductTotalProperty, reader.GetDecimal("ProductTotal"));
			LoadProperty(ProductCurrencyIDProperty, reader.GetNullableGuid("ProductCurrencyId"));
			// GetIdentityField combines an id column and a name column into one IdentityField
			// value.
			LoadProperty(ShipToWorkLocationGroupIdProperty, reader.GetIdentityField("WorkLocationGroupId", "WorkLocationGroupName"));
			LoadProperty(ShipToWorkLocationIdProperty, reader.GetIdentityField("WorkLocationId", "WorkLocationName"));
			LoadProperty(TaxAmountProperty, reader.GetDecimal("TaxAmount"));
			LoadProperty(TaxScheduleIdProperty, reader.GetIdentityField("TaxScheduleId", "TaxScheduleName"));
			LoadProperty(PercentageProperty, reader.GetDecimal("Percentage"));
			LoadProperty(TaxSchEffectiveProperty, reader.GetInt32("TaxSchEffective"));
			// Reads the TaxSchEffectiveDate column into the TaxScheduleEffDate property.
			LoadProperty(TaxScheduleEffDateProperty, reader.GetSmartDate("TaxSchEffectiveDate"));
			LoadProperty(UnitPriceFoundProperty, reader.GetInt32("UnitPriceFound"));
			LoadProperty(EngagementProductIdProperty, reader.GetNullableGuid("EngagementProductId"));
			LoadProperty(ProductDateProperty, reader.GetSmartDate("ProductDate"));
			LoadProperty(FilterDateProperty, reader.GetSmartDate("FilterDate"));
			LoadProperty(WriteOffProductIdProperty, reader.GetGuid("WriteOffProductId"));
			LoadProperty(AmountWrittenOffProperty, reader.GetDecimal("AmountWrittenOff"));
			// The column name casing here is ReasonID, and the display text comes from
			// WriteOffReasonDescription.
			LoadProperty(ReasonIdProperty, reader.GetIdentityField("ReasonID", "WriteOffReasonDescription"));
			LoadProperty(WriteOffDescriptionProperty, reader.GetString("WriteOffDescription"));
			LoadProperty(ProjectIdProperty, reader.GetIdentityField("ProjectId", "ProjectName"));
			LoadProperty(DescriptionProperty, reader.GetString("Description"));
			// The split-bill percent is read from the column PrdSplitBillPercent.
			LoadProperty(SplitBillPercentProperty, reader.GetDecimal("PrdSplitBillPercent"));
			// LoadProperty is the only way to set this property, since it has no setter.
			LoadProperty(SplitBillOverrideTypeProperty, reader.GetString("SplitBillOverrideType"));
        }
		#endregion
		#region Child_Insert Methods
		/// <summary>
		/// Insert a <see cref="InvoicedProductEntity"/> object in the database.
		/// </summary>
		protected void Child_Insert(XElement xmlDoc, XElement groupNode)
		{
            // Insert, update and delete-self share one body. SerializeItem chooses the DBAction,
            // and groupNode is reassigned to this line's own element so children nest under it.
            groupNode = SerializeItem(xmlDoc, groupNode);
            // Any child objects in the field manager get the same document and this line's element
            // as their group node, so their XML lands inside this line's element.
            FieldManager.UpdateChildren(xmlDoc, groupNode);
		}
		#endregion
		#region Child_Update Methods
        /// <summary>
        /// Update a <see cref="InvoicedProductEntity"/> object in the database.
        /// </summary>
		protected void Child_Update(XElement xmlDoc, XElement groupNode)
		{
            // Runs the same steps as Child_Insert. IsNew is false here, so the element gets
            // DBAction="Update".
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
		}
		#endregion
		#region Child_DeleteSelf Methods
		/// <summary>
		/// Self deletes the <see cref="InvoicedProductEntity"/> object from database.
		/// </summary>
		/// <param name="xmlDoc">The XML doc.</param>
		/// <param name="groupNode">The group node.</param>
		protected void Child_DeleteSelf(XElement xmlDoc, XElement groupNode)
		{
            // IsDeleted is true on this path, so SerializeItem writes one of the two short Delete
            // shapes.
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
		}
		#endregion
		#region SerializeItem Method

        /// <summary>
        /// Builds one InvoicedProductEntity element in one of four shapes: save or delete, each
        /// split by whether EngagementProductId has a value. It appends the element to groupNode if
        /// one is given, otherwise to xmlDoc, and returns it.
        /// </summary>
        private XElement SerializeItem(XElement xmlDoc, XElement groupNode)
        {
            XElement xitem;

            // Non-deleted lines get DBAction "Insert" when IsNew and "Update" otherwise, and carry
            // the full attribute set.
            if (!IsDeleted)
            {
                // With an engagement product, EngPrdId replaces ReqId. The two save shapes are
                // otherwise the same attribute list.
                if (ReadProperty(EngagementProductIdProperty).HasValue)
                {
                    // Every decimal is formatted with InvariantInfo so the XML reads the same
                    // under any thread culture. Guids use their default ToString form.
                    xitem = new XElement("InvoicedProductEntity",
                        new XAttribute("DBAction", IsNew ? "Insert" : "Update"),
						new XAttribute("CatId", ReadProperty(ProductCategoryProperty).ToString()),
						new XAttribute("PrdId", ReadProperty(ProductIdProperty).ToString()),
						new XAttribute("IPrdId", ReadProperty(InvoicedProductIdProperty).ToString()),
						new XAttribute("Qty", ReadProperty(QuantityProperty).ToString(NumberFormatInfo.InvariantInfo)),
						new XAttribute("SC", ReadProperty(UnitPriceProperty).ToString(NumberFormatInfo.InvariantInfo)),
						new XAttribute("IC", ReadProperty(ProductTotalProperty).ToString(NumberFormatInfo.InvariantInfo)),
						new XAttribute("EngPrdId", ReadProperty(EngagementProductIdProperty).ToString()),
						new XAttribute("CurrId", ReadProperty(ProductCurrencyIDProperty) == null ? Guid.Empty.ToString() : ReadProperty(ProductCurrencyIDProperty).ToString()),
						new XAttribute("TaxAmount", ReadProperty(TaxAmountProperty).ToString(NumberFormatInfo.InvariantInfo)),
						new XAttribute("ShipGroupId", ReadProperty(ShipToWorkLocationGroupIdProperty).DBValue.ToString()),
						new XAttribute("ShipLocId", ReadProperty(ShipToWorkLocationIdProperty).DBValue.ToString()),
						new XAttribute("TSchId", ReadProperty(TaxScheduleIdProperty).DBValue.ToString()),
						new XAttribute("PrjId", ReadProperty(ProjectIdProperty).DBValue.ToString()),
						new XAttribute("Desc", ReadProperty(DescriptionProperty).ToString()),
						new XAttribute("WOId", ReadProperty(WriteOffProductIdProperty).ToString()),
						new XAttribute("WOA", ReadProperty(AmountWrittenOffProperty).ToString(NumberFormatInfo.InvariantInfo)),
						new XAttribute("WOD", ReadProperty(WriteOffDescriptionProperty).ToString()),
						new XAttribute("WOR", ReadProperty(ReasonIdProperty).DBValue.ToString()),
						new XAttribute("SplitBilling", ReadProperty(SplitBillPercentProperty).ToString(NumberFormatInfo.InvariantInfo))
					);
				}
				else
				{
                    // Without an engagement product, ReqId is written and EngPrdId is left out. A
                    // null RequestId gives ReqId="".
                    xitem = new XElement("InvoicedProductEntity",
                        new XAttribute("DBAction", IsNew ? "Insert" : "Update"),
						new XAttribute("CatId", ReadProperty(ProductCategoryProperty).ToString()),
						new XAttribute("PrdId", ReadProperty(ProductIdProperty).ToString()),
						new XAttribute("IPrdId", ReadProperty(InvoicedProductIdProperty).ToString()),
						new XAttribute("ReqId", ReadProperty(RequestIdProperty).ToString()),
						new XAttribute("Qty", ReadProperty(QuantityProperty).ToString(NumberFormatInfo.InvariantInfo)),
						new XAttribute("SC", ReadProperty(UnitPriceProperty).ToString(NumberFormatInfo.InvariantInfo)),
						new XAttribute("IC", ReadProperty(ProductTotalProperty).ToString(NumberFormatInfo.InvariantInfo)),
						new XAttribute("CurrId", ReadProperty(ProductCurrencyIDProperty) == null ? Guid.Empty.ToString() : ReadProperty(ProductCurrencyIDProperty).ToString()),
						new XAttribute("TaxAmount", ReadProperty(TaxAmountProperty).ToString(NumberFormatInfo.InvariantInfo)),
						new XAttribute("ShipGroupId", ReadProperty(ShipToWorkLocationGroupIdProperty).DBValue.ToString()),
						new XAttribute("ShipLocId", ReadProperty(ShipToWorkLocationIdProperty).DBValue.ToString()),
						new XAttribute("TSchId", ReadProperty(TaxScheduleIdProperty).DBValue.ToString()),
						new XAttribute("PrjId", ReadProperty(ProjectIdProperty).DBValue.ToString()),
						new XAttribute("Desc", ReadProperty(DescriptionProperty).ToString()),
						new XAttribute("WOId", ReadProperty(WriteOffProductIdProperty).ToString()),
						new XAttribute("WOA", ReadProperty(AmountWrittenOffProperty).ToString(NumberFormatInfo.InvariantInfo)),
						new XAttribute("WOD", ReadProperty(WriteOffDescriptionProperty).ToString()),
						new XAttribute("WOR", ReadProperty(ReasonIdProperty).DBValue.ToString()),
						new XAttribute("SplitBilling", ReadProperty(SplitBillPercentProperty).ToString(NumberFormatInfo.InvariantInfo))
					);
                }
            }
			else
			{
				// Delete elements carry only the key, the linking id, Qty, WOId and SplitBilling.
				// No amounts, tax, ship-to or project values are sent.
				if (ReadProperty(EngagementProductIdProperty).HasValue)
				{
					// The engagement-linked delete shape uses EngPrdId.
					xitem = new XElement("InvoicedProductEntity",
						new XAttribute("DBAction", "Delete"),
						new XAttribute("IPrdId", ReadProperty(InvoicedProductIdProperty).ToString()),
						new XAttribute("EngPrdId", ReadProperty(EngagementProductIdProperty).ToString()),
						new XAttribute("Qty", ReadProperty(QuantityProperty).ToString(NumberFormatInfo.InvariantInfo)),
						new XAttribute("WOId", ReadProperty(WriteOffProductIdProperty).ToString()),
						new XAttribute("SplitBilling", ReadProperty(SplitBillPercentProperty).ToString(NumberFormatInfo.InvariantInfo))
					);
				}
				else
				{
					// The request-linked delete shape writes ReqId in place of EngPrdId.
					xitem = new XElement("InvoicedProductEntity",
						new XAttribute("DBAction", "Delete"),
						new XAttribute("IPrdId", ReadProperty(InvoicedProductIdProperty).ToString()),
						new XAttribute("ReqId", ReadProperty(RequestIdProperty).ToString()),
						new XAttribute("Qty", ReadProperty(QuantityProperty).ToString(NumberFormatInfo.InvariantInfo)),
						new XAttribute("WOId", ReadProperty(WriteOffProductIdProperty).ToString()),
						new XAttribute("SplitBilling", ReadProperty(SplitBillPercentProperty).ToString(NumberFormatInfo.InvariantInfo))
					);
				}
			}

            // When there is no group node, the element is added directly under the document root.
            if (groupNode != null)
                groupNode.Add(xitem);
            else
                xmlDoc.Add(xitem);

            // The returned element becomes the groupNode that the Child_ methods pass on to child
            // objects.
            return xitem;
        }

        #endregion
		#region SetBusinessRulesRun
		/// <summary>
		/// Lets callers in the assembly force a save of this line even when no property changed,
		/// since its parent's save only sends dirty children to Child_Update.
		/// </summary>
		internal void ForceDirty()
		{
			// The true argument suppresses the property-changed notification, so the object
			// becomes dirty without raising data-binding events.
			MarkDirty(true);
		}
        #endregion
        #endregion  
	}
}
