/*
 * Represents one fixed-fee line on an invoice as a CSLA child object. It is loaded from a data
 * reader row through GetItem, Child_Fetch and Fetch, and checked by a rule built from page-content
 * metadata. It is saved by writing itself out as an XML element. Insert, update and delete all go
 * through SerializeItem, which picks the database action from IsNew and IsDeleted and attaches the
 * element under the group node or the document root. That element then becomes the parent node for
 * any child objects updated through FieldManager. Properties without setters are filled only by
 * LoadProperty in Fetch.
 */
using System;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using System.Data;
using Csla;
using Csla.Core;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Globalization = Albezo.CommonServices.BO.Globalization;

namespace Albezo.BusinessServices.Invoice
{
    [Serializable()]
    public class InvoicedFixedFeeEntity : CPBusinessBase<InvoicedFixedFeeEntity>
    {
        #region Business Methods
        /// <summary>
        /// Key of the fixed fee; it is written as the FFId attribute in every action, and the
        /// loaded rule requires it to be a non-empty Guid.
        /// </summary>
        public static readonly PropertyInfo<Guid> FixedFeeIDProperty = RegisterProperty<Guid>(p => p.FixedFeeID);
        public Guid FixedFeeID { get { return GetProperty(FixedFeeIDProperty); } set { SetProperty(FixedFeeIDProperty, value); } }

        public static readonly PropertyInfo<Guid?> CreditNoteIDProperty = RegisterProperty<Guid?>(p => p.CreditNoteID);
        public Guid? CreditNoteID { get { return GetProperty(CreditNoteIDProperty); } set { SetProperty(CreditNoteIDProperty, value); } }

        /// <summary>
        /// Only the date part is serialized, so any time of day held here is dropped on save.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> BillingDateProperty = RegisterProperty<SmartDate>(p => p.BillingDate);
        public SmartDate BillingDate { get { return GetProperty(BillingDateProperty); } set { SetProperty(BillingDateProperty, value); } }

        public static readonly PropertyInfo<string> DeliverableProperty = RegisterProperty<string>(p => p.Deliverable);
        public string Deliverable { get { return GetProperty(DeliverableProperty); } set { SetProperty(DeliverableProperty, value); } }

        /// <summary>
        /// Read from the "Amount" column and written back under the same attribute name, not under
        /// the property name.
        /// </summary>
        public static readonly PropertyInfo<decimal> BillingAmountProperty = RegisterProperty<decimal>(p => p.BillingAmount);
        public decimal BillingAmount { get { return GetProperty(BillingAmountProperty); } set { SetProperty(BillingAmountProperty, value); } }

        public static readonly PropertyInfo<decimal> TaxAmountProperty = RegisterProperty<decimal>(p => p.TaxAmount);
        public decimal TaxAmount { get { return GetProperty(TaxAmountProperty); } set { SetProperty(TaxAmountProperty, value); } }

        /// <summary>
        /// IdentityField pairs an id with its display name (loaded from TaxScheduleId and
        /// TaxScheduleName); only its DBValue is sent on save.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> TaxScheduleIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.TaxScheduleId);
        public IdentityField<Guid> TaxScheduleId { get { return GetProperty(TaxScheduleIdProperty); } set { SetProperty(TaxScheduleIdProperty, value); } }

        #region Read-Only Props
        /// <summary>
        /// No setter, so Billed can change only through LoadProperty during Fetch.
        /// </summary>
        public static readonly PropertyInfo<bool> BilledProperty = RegisterProperty<bool>(c => c.Billed);
        public bool Billed { get { return GetProperty(BilledProperty); } }

        /// <summary>
        /// Unlike its neighbours this one has a public setter; it is loaded from FFSplitBillPercent
        /// and sent as SplitBilling in both the save and delete XML.
        /// </summary>
        public static readonly PropertyInfo<decimal> SplitBillPercentProperty = RegisterProperty<decimal>(c => c.SplitBillPercent);
        public decimal SplitBillPercent { get { return GetProperty(SplitBillPercentProperty); } set { SetProperty(SplitBillPercentProperty, value); } }

        public static readonly PropertyInfo<string> SplitBillOverrideTypeProperty = RegisterProperty<string>(c => c.SplitBillOverrideType);
        public string SplitBillOverrideType { get { return GetProperty(SplitBillOverrideTypeProperty); } }

        //Work Location Group, Work Location, Work Code Category, Work Code are calculated in DB/Billing Manager and transferred to Invoice
        public static readonly PropertyInfo<IdentityField<Guid>> WorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkLocationGroupId);
        /// <summary>
        /// Each of these four identity fields is loaded from an id column plus a matching name
        /// column and is never serialized back.
        /// </summary>
        public IdentityField<Guid> WorkLocationGroupId { get { return GetProperty(WorkLocationGroupIdProperty); } }

        public static readonly PropertyInfo<IdentityField<Guid>> WorkLocationIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkLocationId);
        public IdentityField<Guid> WorkLocationId { get { return GetProperty(WorkLocationIdProperty); } }

        public static readonly PropertyInfo<IdentityField<Guid>> WorkCodeCategoryIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkCodeCategoryId);
        public IdentityField<Guid> WorkCodeCategoryId { get { return GetProperty(WorkCodeCategoryIdProperty); } }

        public static readonly PropertyInfo<IdentityField<Guid>> WorkCodeIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkCodeId);
        public IdentityField<Guid> WorkCodeId { get { return GetProperty(WorkCodeIdProperty); } }

        public static readonly PropertyInfo<decimal> PercentageProperty = RegisterProperty<decimal>(c => c.Percentage);
        public decimal Percentage { get { return GetProperty(PercentageProperty); } }

        /// <summary>
        /// Loaded as a raw Int32 and exposed without interpretation; nothing here reads it.
        /// </summary>
        public static readonly PropertyInfo<int> TaxSchEffectiveProperty = RegisterProperty<int>(c => c.TaxSchEffective);
        public int TaxSchEffective { get { return GetProperty(TaxSchEffectiveProperty); } }

        public static readonly PropertyInfo<SmartDate> TaxScheduleEffDateProperty = RegisterProperty<SmartDate>(p => p.TaxScheduleEffDate);
        public SmartDate TaxScheduleEffDate { get { return GetProperty(TaxScheduleEffDateProperty); } }
        #endregion read-only

        /// <summary>
        /// Byte flags loaded straight from the row; neither is serialized on save.
        /// </summary>
        public static readonly PropertyInfo<byte> HasTimeProperty = RegisterProperty<byte>(c => c.HasTime);
        public byte HasTime { get { return GetProperty(HasTimeProperty); } }

        public static readonly PropertyInfo<byte> HasRequestTimeProperty = RegisterProperty<byte>(c => c.HasRequestTime);
        public byte HasRequestTime { get { return GetProperty(HasRequestTimeProperty); } }

        #region Validation & Business Rules

        /// <summary>
        /// Executes a loader command for the fixed-fee and common invoicing page content under the
        /// invoiced-fixed-fees security resource, then builds rules from what it returns.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            MobileList<string> pageContentNames = new MobileList<string>();
            pageContentNames.Add(Globalization.PageContentNames.PCN.Invoice.InvoicingOption.PageContentNames.Types.FixedFees);
            pageContentNames.Add(Globalization.PageContentNames.PCN.Invoice.InvoicingOption.PageContentNames.Fields.Common);
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(pageContentNames, Albezo.CommonServices.BO.Constants.SecurityResources.BillingManager.InvoicedFixedFees);
            AddRules(cmd.PageContent, cmd.MetaData);
        }

        /// <summary>
        /// Adds rules only when page content came back; with a null list no rule is registered, so
        /// FixedFeeID is not checked at all.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // The rule message comes from the "X-FixedFeeID" page-content entry.
            if (pc != null)
            {
                //Required Guid
                BusinessRules.AddRule(new GuidRequiredRule(FixedFeeIDProperty, pc.GetPageContentValue("X-FixedFeeID"), "60055", -9));
            }
        }

        #endregion //end Validation & Business Rules


        #endregion

        /// <summary>
        /// The data portal builds instances through this constructor before calling Child_Create or
        /// Child_Fetch.
        /// </summary>
        public InvoicedFixedFeeEntity()
        {
            // When EditLevel is Zero the child object is read only
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Fetches an existing child object from a data reader.
        /// </summary>
        internal static InvoicedFixedFeeEntity GetItem(CPSafeDataReader reader)
        {
            // FetchChild routes to Child_Fetch with the same reader, so the caller must already
            // have the reader on the row for this item and must advance it itself.
            return DataPortal.FetchChild<InvoicedFixedFeeEntity>(reader);
        }

        // we do not initialise lists as we are not using any of them at the moment

        protected void InitializeLists()
        {
            
        }

        #region Data Access

        /// <summary>
        /// Used by Child DataPortal methods to initialize a new child object during create operations.
        /// </summary>
        protected void Child_Create(SingleCriteria<InvoicedFixedFeeEntity, InvoiceEntity> criteria)
        {
            // Initialize identity fields
            this.InitializeIdentityFields();

            // Initialize lists
            this.InitializeLists();

            // Rules run right after setup, so a new item with an empty FixedFeeID is reported
            // invalid before any value is set.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Identity fields are initialized before Fetch so the loaded values replace the defaults
        /// rather than the other way round.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Initialize identity fields
            this.InitializeIdentityFields();

            // Initialize lists
            this.InitializeLists();

            // Reads the current row only; it never calls Read on the reader.
            Fetch(reader);

            // Rules are checked against the loaded values, so a row with an empty FixedFeeId
            // yields a broken-rule object rather than an exception.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fetch data from IDataReader
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            // LoadProperty sets values without marking the object dirty or running rules, so a
            // freshly fetched item stays clean. Several column names differ from property names
            // (Amount, FFSplitBillPercent, TaxSchEffectiveDate).
            LoadProperty(FixedFeeIDProperty, reader.GetGuid("FixedFeeId"));
            LoadProperty(BilledProperty, reader.GetBoolean("Billed"));
            // BillingDate comes through GetDateTime and a cast, while TaxScheduleEffDate below
            // uses GetSmartDate.
            LoadProperty(BillingDateProperty, (SmartDate)reader.GetDateTime("BillingDate"));
            LoadProperty(DeliverableProperty, reader.GetString("Deliverable"));
            LoadProperty(BillingAmountProperty, reader.GetDecimal("Amount"));
            LoadProperty(WorkLocationGroupIdProperty, reader.GetIdentityField("WorkLocationGroupId", "WorkLocationGroupName"));
            LoadProperty(WorkLocationIdProperty, reader.GetIdentityField("WorkLocationId", "WorkLocationName"));
            LoadProperty(WorkCodeCategoryIdProperty, reader.GetIdentityField("WorkCodeCategoryId", "WorkCodeCategoryName"));
            LoadProperty(WorkCodeIdProperty, reader.GetIdentityField("WorkCodeId", "WorkCodeName"));
            LoadProperty(TaxAmountProperty, reader.GetDecimal("TaxAmount"));
            LoadProperty(TaxScheduleIdProperty, reader.GetIdentityField("TaxScheduleId", "TaxScheduleName"));
            LoadProperty(PercentageProperty, reader.GetDecimal("Percentage"));
            LoadProperty(TaxSchEffectiveProperty, reader.GetInt32("TaxSchEffective"));
            LoadProperty(TaxScheduleEffDateProperty, reader.GetSmartDate("TaxSchEffectiveDate"));
            LoadProperty(SplitBillPercentProperty, reader.GetDecimal("FFSplitBillPercent"));
            LoadProperty(SplitBillOverrideTypeProperty, reader.GetString("SplitBillOverrideType"));
            LoadProperty(HasTimeProperty, reader.GetByte("HasTime"));
            LoadProperty(HasRequestTimeProperty, reader.GetByte("HasRequestTime"));
        }

        /// <summary>
        /// Used by Child DataPortal methods to insert a new child object within the parent object.
        /// </summary>
        protected void Child_Insert(XElement xmlDoc, XElement groupNode)
        {
            // The returned element replaces groupNode so that child objects nest their XML inside
            // this item's element instead of beside it.
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        /// <summary>
        /// Used by Child DataPortal methods to update a child collection withing the parent object.
        /// </summary>

        protected void Child_Update(XElement xmlDoc, XElement groupNode)
        {
            // Same path as insert; SerializeItem tells the two apart through IsNew.
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        protected void Child_DeleteSelf(XElement xmlDoc, XElement groupNode)
        {
            // IsDeleted is true here, so SerializeItem takes its Delete branch.
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        /// <summary>
        /// Builds one XML element for this item and attaches it to the tree. Decimals use invariant
        /// formatting, so 1500.25 is written "1500.25" on every machine culture, never "1500,25".
        /// </summary>
        private XElement SerializeItem(XElement xmlDoc, XElement groupNode)
        {
            XElement xmlItem;
            // A non-deleted item is tagged Insert when new, otherwise Update, and carries the full
            // set of saved fields.
            if (!IsDeleted)
            {
                xmlItem =
                    new XElement("InvoicedFixedFeeEntity",
                    new XAttribute("DBAction", IsNew ? "Insert" : "Update"),
                    new XAttribute("FFId", ReadProperty(FixedFeeIDProperty).ToString()),
                    new XAttribute("BD", System.Xml.XmlConvert.ToString(ReadProperty(BillingDateProperty).Date, System.Xml.XmlDateTimeSerializationMode.RoundtripKind)),
                    new XAttribute("Del", ReadProperty(DeliverableProperty).ToString()),
                    new XAttribute("Amount", ReadProperty(BillingAmountProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),                    
                    new XAttribute("TaxScheduleId", ReadProperty(TaxScheduleIdProperty).DBValue.ToString()),
                    new XAttribute("TaxAmount", ReadProperty(TaxAmountProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                    new XAttribute("SplitBilling", ReadProperty(SplitBillPercentProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
                    );
            }
            else
            {
                // The delete element carries only the key, the amount and the split percentage.
                xmlItem =
                    new XElement("InvoicedFixedFeeEntity",
                    new XAttribute("DBAction", "Delete"),
                    new XAttribute("FFId", ReadProperty(FixedFeeIDProperty).ToString()),
                    new XAttribute("Amount", ReadProperty(BillingAmountProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                    new XAttribute("SplitBilling", ReadProperty(SplitBillPercentProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
                    );
            }
            // With no group node the element goes directly under the document root.
            if (groupNode != null)
                groupNode.Add(xmlItem);
            else
                xmlDoc.Add(xmlItem);

            // Returned so the caller can pass it on as the parent node for children.
            return xmlItem;
        }

        #endregion

        /// <summary>
        /// Lets code in this assembly force this item into the next save as an Update (or Insert if
        /// new) even when no property changed.
        /// </summary>
        internal void ForceDirty()
        {
            // The true argument suppresses the property-changed notification while still setting
            // the dirty flag.
            MarkDirty(true);
        }
    }
}
