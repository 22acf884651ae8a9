/*
 * Holds one invoiced expense line as a CSLA child business object: identifiers, amounts, tax,
 * exchange-rate and write-off details. A parent reaches it through GetItem, which has the data
 * portal run Child_Fetch to copy one reader row into the registered properties; Child_Create
 * builds a new line with a fresh key instead. Both paths end by running the validation rules that
 * AddBusinessRules registers from loaded page content. On save, the insert, update and delete
 * handlers write the object's state as one XML element under a shared document that the parent
 * builds. Child objects are then nested under that element.
 */
using System;
using Csla;
using Csla.Core;
using System.Xml.Linq;
using System.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;

namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// Invoiced Expense Entity
    /// </summary>	
    [Serializable]
    public class InvoicedExpensesEntity : CPBusinessBase<InvoicedExpensesEntity>
    {
        #region Properties
        /// <summary>
        /// Properties with a public setter can be changed by callers and go through CSLA's
        /// SetProperty, which runs rules and marks the object dirty; read-only ones are filled only
        /// through LoadProperty in the create or fetch path.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ProjectIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.ProjectId);

        /// <summary>
        /// Identity fields hold a key plus a display name; only the key (DBValue) is written to the
        /// XML on save.
        /// </summary>
        public IdentityField<Guid> ProjectId
        {
            get { return GetProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> GlobalWorkgroupIdProperty = RegisterProperty<Guid>(p => p.GlobalWorkgroupId);

        public Guid GlobalWorkgroupId
        {
            get { return GetProperty(GlobalWorkgroupIdProperty); }
            set { SetProperty(GlobalWorkgroupIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> WorkgroupIdProperty = RegisterProperty<Guid>(p => p.WorkgroupId);

        public Guid WorkgroupId
        {
            get { return GetProperty(WorkgroupIdProperty); }
            set { SetProperty(WorkgroupIdProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);

        public IdentityField<Guid> ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> CategoryIdProperty = RegisterProperty<Guid>(p => p.CategoryId);

        public Guid CategoryId
        {
            get { return GetProperty(CategoryIdProperty); }
            set { SetProperty(CategoryIdProperty, value); }
        }

        public static readonly PropertyInfo<int> ExpenseReportNumberProperty = RegisterProperty<int>(p => p.ExpenseReportNumber);

        /// <summary>
        /// Read-only: filled from the "ExpenseReportNumber" column on fetch and not written back by
        /// SerializeItem.
        /// </summary>
        public int ExpenseReportNumber
        {
            get { return GetProperty(ExpenseReportNumberProperty); }
        }

        public static readonly PropertyInfo<Guid> ExpenseIdProperty = RegisterProperty<Guid>(p => p.ExpenseId);

        public Guid ExpenseId
        {
            get { return GetProperty(ExpenseIdProperty); }
            set { SetProperty(ExpenseIdProperty, value); }
        }

        public static readonly PropertyInfo<decimal> ExpenseAmountProperty = RegisterProperty<decimal>(p => p.ExpenseAmount);

        /// <summary>
        /// Loaded from the "Total" column, but only when the row's exchange rate is above zero;
        /// otherwise it keeps its default.
        /// </summary>
        public decimal ExpenseAmount
        {
            get { return GetProperty(ExpenseAmountProperty); }
            set { SetProperty(ExpenseAmountProperty, value); }
        }

        public static readonly PropertyInfo<Guid?> CreditNoteIDProperty = RegisterProperty<Guid?>(p => p.CreditNoteID);

        public Guid? CreditNoteID
        {
            get { return GetProperty(CreditNoteIDProperty); }
            set { SetProperty(CreditNoteIDProperty, value); }
        }

        public static readonly PropertyInfo<decimal> SplitBillingProperty = RegisterProperty<decimal>(p => p.SplitBilling);

        /// <summary>
        /// Written to the XML as "SB" for every action, including delete.
        /// </summary>
        public decimal SplitBilling
        {
            get { return GetProperty(SplitBillingProperty); }
            set { SetProperty(SplitBillingProperty, value); }
        }

        public static readonly PropertyInfo<decimal?> SplitBillingOverrideProperty = RegisterProperty<decimal?>(p => p.SplitBillingOverride);

        /// <summary>
        /// Nullable so a missing override stays distinct from zero; read from the database only and
        /// never serialized.
        /// </summary>
        public decimal? SplitBillingOverride
        {
            get { return GetProperty(SplitBillingOverrideProperty); }
        }

        public static readonly PropertyInfo<Guid> InvoicedExpensesIDProperty = RegisterProperty<Guid>(p => p.InvoicedExpensesID);

        /// <summary>
        /// Primary key of the line: a new Guid on create, the stored value on fetch. It is required
        /// by a validation rule and sent as "IEId" for every action.
        /// </summary>
        public Guid InvoicedExpensesID
        {
            get { return GetProperty(InvoicedExpensesIDProperty); }
        }

        public static readonly PropertyInfo<decimal> TaxAmountProperty = RegisterProperty<decimal>(p => p.TaxAmount);

        public decimal TaxAmount
        {
            get { return GetProperty(TaxAmountProperty); }
            set { SetProperty(TaxAmountProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> TaxScheduleIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.TaxScheduleId);

        public IdentityField<Guid> TaxScheduleId
        {
            get { return GetProperty(TaxScheduleIdProperty); }
            set { SetProperty(TaxScheduleIdProperty, value); }
        }

        public static readonly PropertyInfo<decimal> TaxSchedulePercentageProperty = RegisterProperty<decimal>(c => c.TaxSchedulePercentage);

        /// <summary>
        /// Read-only rate shown with the tax schedule; loaded on fetch and not part of the save
        /// XML.
        /// </summary>
        public decimal TaxSchedulePercentage
        {
            get { return GetProperty(TaxSchedulePercentageProperty); }
        }

        public static readonly PropertyInfo<decimal> QuantityProperty = RegisterProperty<decimal>(p => p.Quantity);

        public decimal Quantity
        {
            get { return GetProperty(QuantityProperty); }
            set { SetProperty(QuantityProperty, value); }
        }

        public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(p => p.ExchangeRate);

        public decimal ExchangeRate
        {
            get { return GetProperty(ExchangeRateProperty); }
            set { SetProperty(ExchangeRateProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> WorkLocationIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkLocationId);

        public IdentityField<Guid> WorkLocationId
        {
            get { return GetProperty(WorkLocationIdProperty); }
            set { SetProperty(WorkLocationIdProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> WorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkLocationGroupId);

        public IdentityField<Guid> WorkLocationGroupId
        {
            get { return GetProperty(WorkLocationGroupIdProperty); }
            set { SetProperty(WorkLocationGroupIdProperty, value); }
        }

        public static readonly PropertyInfo<decimal> UnitPriceProperty = RegisterProperty<decimal>(c => c.UnitPrice);

        public decimal UnitPrice
        {
            get { return GetProperty(UnitPriceProperty); }
            set { SetProperty(UnitPriceProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<string>> CurrencyProperty = RegisterProperty<IdentityField<String>>(c => c.Currency);
        /// <summary>
        /// Read-only code field built from the currency code and description columns; it is not
        /// serialized on save.
        /// </summary>
        public IdentityField<String> Currency
        {
            get
            {
                return GetProperty(CurrencyProperty);
            }
        }

        public static readonly PropertyInfo<int> TaxSchEffectiveProperty = RegisterProperty<int>(c => c.TaxSchEffective);

        public int TaxSchEffective
        {
            get { return GetProperty(TaxSchEffectiveProperty); }
            set { SetProperty(TaxSchEffectiveProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> ExpenseDateProperty = RegisterProperty<SmartDate>(c => c.ExpenseDate);

        public SmartDate ExpenseDate
        {
            get { return GetProperty(ExpenseDateProperty); }
            set { SetProperty(ExpenseDateProperty, value); }
        }

        public static readonly PropertyInfo<decimal> RecTaxAmountProperty = RegisterProperty<decimal>(c => c.RecTaxAmount);

        public decimal RecTaxAmount
        {
            get { return GetProperty(RecTaxAmountProperty); }
            set { SetProperty(RecTaxAmountProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> TaxScheduleEffDateProperty = RegisterProperty<SmartDate>(p => p.TaxScheduleEffDate);

        public SmartDate TaxScheduleEffDate
        {
            get { return GetProperty(TaxScheduleEffDateProperty); }
            set { SetProperty(TaxScheduleEffDateProperty, value); }
        }

        public static readonly PropertyInfo<string> TaxRateInfoProperty = RegisterProperty<string>(p => p.TaxRateInfo);

        /// <summary>
        /// Read-only text loaded from the row and not written back.
        /// </summary>
        public string TaxRateInfo
        {
            get { return GetProperty(TaxRateInfoProperty); }
        }

        public static readonly PropertyInfo<Guid> WOExpensesIDProperty = RegisterProperty<Guid>(c => c.WOExpensesID);

        /// <summary>
        /// Sent as "WOId" on every action, including delete, together with the written-off amount
        /// and reason on insert or update.
        /// </summary>
        public Guid WOExpensesID
        {
            get { return GetProperty(WOExpensesIDProperty); }
            set { SetProperty(WOExpensesIDProperty, value); }
        }

        public static readonly PropertyInfo<decimal> AmountWrittenOffProperty = RegisterProperty<decimal>(c => c.AmountWrittenOff);

        public decimal AmountWrittenOff
        {
            get { return GetProperty(AmountWrittenOffProperty); }
            set { SetProperty(AmountWrittenOffProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> ReasonIDProperty = RegisterProperty<IdentityField<Guid>>(c => c.ReasonID);

        public IdentityField<Guid> ReasonID
        {
            get { return GetProperty(ReasonIDProperty); }
            set { SetProperty(ReasonIDProperty, value); }
        }

        public static readonly PropertyInfo<string> WriteOffDescriptionProperty = RegisterProperty<String>(c => c.WriteOffDescription);
        public String WriteOffDescription
        {
            get { return GetProperty(WriteOffDescriptionProperty); }
            set { SetProperty(WriteOffDescriptionProperty, value); }
        }

        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }
        #endregion

        #region Business Rules

        /// <summary>
        /// CSLA calls this once per type to set up its rules. The rules depend on page content that
        /// is fetched here, so the message text must be loaded before any rule is added.
        /// </summary>
        protected override void AddBusinessRules()
        {

            base.AddBusinessRules();

            // Page Keys: WriteOffInvoice_Expense

            MobileList<string> keys = new MobileList<string>();
            // The numeric keys select the page-content sets whose messages the rules use; "60055"
            // is also the message key passed to each rule in AddRules.
            keys.Add("99999"); /* Common.PageContentFieldNameMissingMsg */
            keys.Add("99998"); /* Common.PageContentMissingResults */
            keys.Add("60055"); /* WriteOffInvoice.InvalidValue */

            // Runs the loader command for these keys and returns both the page content and the
            // metadata in one result.
            BusinessRulesLoaderCommand result = BusinessRulesLoaderCommand.Execute(keys);
            // The metadata is passed on but AddRules only uses the page content.
            AddRules(result.PageContent, result.MetaData);
        }

        /// <summary>
        /// After loading the multi language messages and the metadata, call AddRule for each business or validation rule.  
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // If the page content could not be loaded, no required-field rules are added, so the
            // five Guid properties go unchecked.
            if (pc != null)
            {
                // pc is not null

                BusinessRules.AddRule(new GuidRequiredRule(InvoicedExpensesIDProperty, pc.GetPageContentValue("X-InvoicedExpensesID"), "60055", -9));
                // Each rule marks the object invalid while its Guid property is empty. The display
                // name comes from the page content, and the message key and the -9 argument are
                // the same for all five rules.
                BusinessRules.AddRule(new GuidRequiredRule(ProjectIdProperty, pc.GetPageContentValue("X-ProjectId"), "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(ResourceIdProperty, pc.GetPageContentValue("X-ResourceId"), "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(CategoryIdProperty, pc.GetPageContentValue("X-CategoryId"), "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(ExpenseIdProperty, pc.GetPageContentValue("X-ExpenseId"), "60055", -9));
            }
        }

        #endregion

        #region Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="InvoicedExpensesEntity"/> class.
        /// </summary>
        public InvoicedExpensesEntity()
        {
            // Turns off CSLA's IEditableObject handling, so data-binding BeginEdit/CancelEdit
            // calls do not snapshot or undo this child.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Internal factory for the parent collection: FetchChild creates the instance and calls
        /// Child_Fetch with this same reader, which must already be positioned on the row to read.
        /// </summary>
        internal static InvoicedExpensesEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<InvoicedExpensesEntity>(reader);
        }
        #endregion

        #region OnCreate
        /// <summary>
        /// Empty hook called on both create and fetch before any data is loaded.
        /// </summary>
        protected void InitializeLists()
        {                      
        }

        /// <summary>
        /// Called by the data portal for a new child. The criteria argument is not read.
        /// </summary>
        protected void Child_Create(SingleCriteria<InvoicedExpensesEntity, InvoiceEntity> criteria)
        {
            // Sets up the identity fields before anything is loaded into them.
            InitializeIdentityFields();
            InitializeLists();            
            // LoadProperty sets the key without running rules or marking the object dirty. That
            // leaves the InvoicedExpensesID required rule satisfied when rules are checked next.
            LoadProperty(InvoicedExpensesIDProperty, Guid.NewGuid());
            // Runs all rules once so broken rules, such as empty ProjectId or ExpenseId on a new
            // line, show right away.
            BusinessRules.CheckRules();
        }
        #endregion
        #region Data Access

        /// <summary>
        /// Same setup order as Child_Create, but the key and all other values come from the reader
        /// instead of Guid.NewGuid.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            // Checking rules after loading lets a stored row with an empty required Guid come back
            // already marked invalid.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Maps reader columns to properties with LoadProperty, so no rules run and the object
        /// stays clean until CheckRules in Child_Fetch.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(InvoicedExpensesIDProperty, reader.GetGuid("InvoicedExpensesId"));
            // GetIdentityField pairs a key column with a name column, for example "ProjectId" with
            // "ProjectName".
            LoadProperty(ProjectIdProperty, reader.GetIdentityField("ProjectId", "ProjectName"));
            LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "ResourceName"));
            LoadProperty(GlobalWorkgroupIdProperty, reader.GetGuid("GlobalWorkgroupId"));
            LoadProperty(WorkgroupIdProperty, reader.GetGuid("WorkgroupId"));
            LoadProperty(CategoryIdProperty, reader.GetGuid("CategoryId"));
            LoadProperty(ExpenseReportNumberProperty, reader.GetInt32("ExpenseReportNumber"));            
            LoadProperty(ExpenseIdProperty, reader.GetGuid("ExpenseId"));
            LoadProperty(ExpenseDateProperty, reader.GetSmartDate("ExpenseDate"));
            LoadProperty(QuantityProperty, reader.GetDecimal("Quantity"));
            LoadProperty(UnitPriceProperty, reader.GetDecimal("UnitPrice"));
            // Currency is read as a code field, so its key is a string code rather than a Guid.
            LoadProperty(CurrencyProperty, reader.GetCodeField("CurrencyCode", "CurrencyDescription"));
            LoadProperty(WorkLocationIdProperty, reader.GetIdentityField("WorkLocationId", "WorkLocationName"));
            LoadProperty(WorkLocationGroupIdProperty, reader.GetIdentityField("WorkLocationGroupId", "WorkLocationGroupName"));
            LoadProperty(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));
            // The three amounts are loaded only when the rate is above zero. With a rate of 0,
            // ExpenseAmount, RecTaxAmount and TaxAmount keep their defaults even if the row holds
            // values. Those defaults are then what SerializeItem writes as "EAmt", "RecTax" and
            // "TA" on a later save.
            if (reader.GetDecimal("ExchangeRate") > decimal.Zero)
            {
                LoadProperty(ExpenseAmountProperty, reader.GetDecimal("Total"));
                LoadProperty(RecTaxAmountProperty, reader.GetDecimal("RecTaxAmount"));
                // TaxAmount comes from the "ExpTaxAmount" column, not a column named "TaxAmount".
                LoadProperty(TaxAmountProperty, reader.GetDecimal("ExpTaxAmount"));
            }            
            LoadProperty(DescriptionProperty, reader.GetString("Description"));            
            LoadProperty(WOExpensesIDProperty, reader.GetGuid("WOExpensesID"));
            LoadProperty(AmountWrittenOffProperty, reader.GetDecimal("AmountWrittenOff"));
            // The property name and the column name differ here ("WriteOffExpensesDescription").
            LoadProperty(WriteOffDescriptionProperty, reader.GetString("WriteOffExpensesDescription"));            
            // The reason's display name comes from "WriteOffReasonDescription".
            LoadProperty(ReasonIDProperty, reader.GetIdentityField("ReasonID", "WriteOffReasonDescription"));
            LoadProperty(TaxScheduleIdProperty, reader.GetIdentityField("TaxScheduleId", "TaxScheduleName"));
            LoadProperty(TaxSchedulePercentageProperty, reader.GetDecimal("TaxPercentage"));
            LoadProperty(TaxSchEffectiveProperty, reader.GetInt32("TaxSchEffective"));
            LoadProperty(TaxScheduleEffDateProperty, reader.GetSmartDate("TaxSchEffectiveDate"));
            LoadProperty(TaxRateInfoProperty, reader.GetString("TaxRateInfo"));
            LoadProperty(SplitBillingProperty, reader.GetDecimal("SplitBilling"));
            // Uses the nullable reader call so a database NULL stays null instead of becoming
            // zero.
            LoadProperty(SplitBillingOverrideProperty, reader.GetNullableDecimal("SplitBillingOverride"));       
        }

        #endregion

        #region Data Update
                
        /// <summary>
        /// Called by the parent's FieldManager on save for a new child; xmlDoc is the shared
        /// document and groupNode the parent's element, or null.
        /// </summary>
        protected void Child_Insert(XElement xmlDoc, XElement groupNode)
        {
            // Reuses groupNode for the element just written, so any child objects of this entity
            // nest inside it rather than beside it.
            groupNode = SerializeItem(xmlDoc, groupNode);
            // Passes the same document and the new element down to any child fields of this
            // object.
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        /// <summary>
        /// Same steps as insert; SerializeItem reads IsNew and IsDeleted to pick the DBAction, so
        /// both handlers give the right result.
        /// </summary>
        protected void Child_Update(XElement xmlDoc, XElement groupNode)
        {
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        /// <summary>
        /// Also uses SerializeItem, which sees IsDeleted and writes the short delete form of the
        /// element.
        /// </summary>
        protected void Child_DeleteSelf(XElement xmlDoc, XElement groupNode)
        {
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        /// <summary>
        /// Builds one "InvoicedExpensesEntity" element and attaches it to groupNode when given, or
        /// else straight to xmlDoc. For a line that is not deleted, DBAction is "Insert" when IsNew
        /// and "Update" otherwise, and the element carries all keys, amounts and write-off fields.
        /// Identity fields are written by their DBValue. Decimals use invariant formatting, so
        /// 1234.5 is written as "1234.5" whatever the thread culture. A deleted line gets DBAction
        /// "Delete" with only IEId, EId, Qty, WOId and SB.
        /// </summary>
        private XElement SerializeItem(XElement xmlDoc, XElement groupNode)
        {
            // Read-only values such as Currency, TaxSchedulePercentage and SplitBillingOverride,
            // and the work-location fields, are not among the written attributes.
            XElement xEle;
            /* Element for each type of operation */

            if (!IsDeleted)
            {
                /* Element for new or update */
                xEle = new XElement("InvoicedExpensesEntity", 
                    new XAttribute("DBAction", IsNew ? "Insert" : "Update"), 
                    new XAttribute("IEId", ReadProperty(InvoicedExpensesIDProperty).ToString()),                     
                    new XAttribute("PrjId", ReadProperty(ProjectIdProperty).DBValue.ToString()),
                    new XAttribute("GWId", ReadProperty(GlobalWorkgroupIdProperty).ToString()),
                    new XAttribute("WId", ReadProperty(WorkgroupIdProperty).ToString()),
                    new XAttribute("ResId", ReadProperty(ResourceIdProperty).DBValue.ToString()),
                    new XAttribute("CatId", ReadProperty(CategoryIdProperty).ToString()),
                    new XAttribute("EId", ReadProperty(ExpenseIdProperty).ToString()),
                    new XAttribute("EAmt", ReadProperty(ExpenseAmountProperty).ToString(NumberFormatInfo.InvariantInfo)),
                    new XAttribute("RecTax", ReadProperty(RecTaxAmountProperty).ToString(NumberFormatInfo.InvariantInfo)),
                    new XAttribute("TA", ReadProperty(TaxAmountProperty).ToString(NumberFormatInfo.InvariantInfo)),
                    new XAttribute("TSId", ReadProperty(TaxScheduleIdProperty).DBValue.ToString()),
                    new XAttribute("Qty", ReadProperty(QuantityProperty).ToString(NumberFormatInfo.InvariantInfo)),
                    new XAttribute("ExchR", ReadProperty(ExchangeRateProperty).ToString(NumberFormatInfo.InvariantInfo)),
                    new XAttribute("Des", ReadProperty(DescriptionProperty).ToString()),                                                            
                    new XAttribute("WOId", ReadProperty(WOExpensesIDProperty).ToString()),
                    new XAttribute("WOA", ReadProperty(AmountWrittenOffProperty).ToString(NumberFormatInfo.InvariantInfo)),
                    new XAttribute("WOD", ReadProperty(WriteOffDescriptionProperty).ToString()),
                    new XAttribute("WORId", ReadProperty(ReasonIDProperty).DBValue.ToString()),
                    new XAttribute("SB", ReadProperty(SplitBillingProperty).ToString(NumberFormatInfo.InvariantInfo))
                );
            }
            else
            {
                /* Element for delete */
                xEle = new XElement("InvoicedExpensesEntity", 
                    new XAttribute("DBAction", "Delete"), 
                    new XAttribute("IEId", ReadProperty(InvoicedExpensesIDProperty).ToString()),                     
                    new XAttribute("EId", ReadProperty(ExpenseIdProperty).ToString()),
                    new XAttribute("Qty", ReadProperty(QuantityProperty).ToString(NumberFormatInfo.InvariantInfo)),
                    new XAttribute("WOId", ReadProperty(WOExpensesIDProperty).ToString()),
                    new XAttribute("SB", ReadProperty(SplitBillingProperty).ToString(NumberFormatInfo.InvariantInfo))
                );
            }
            /* Append the node to the parent nodes. */
            if (groupNode != null)
            {
                /* Append to group node */
                groupNode.Add(xEle);
            }
            else
            {
                /* Append to document node */
                xmlDoc.Add(xEle);
            }

            // The returned element becomes the parent node for this object's children in the
            // calling handler.
            return xEle;
        }
        #endregion
    }
}
