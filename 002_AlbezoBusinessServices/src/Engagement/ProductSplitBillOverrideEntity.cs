/*
 * Defines an editable child business object for one split-billing override on an engagement
 * product: which customer and main contact share the bill, and whether the share is a fixed amount
 * or a percentage. Validation rules are built in AddBusinessRules from a loaded rules command and
 * checked after every create or fetch. The parent drives the data portal, which calls Child_Fetch
 * with a data reader or the Child_Insert, Child_Update and Child_DeleteSelf handlers with an XML
 * document. Each handler calls SerializeItem to turn the object into one XML element whose
 * DBAction attribute tells the receiving side which row operation to apply.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml;
using FluentValidation;
using Csla;
using Csla.Core;
using Csla.Rules;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared.CommandObjects;

namespace Albezo.BusinessServices.Engagement
{
    /// <summary>
    /// Serializable so the object can be carried across the data portal.
    /// </summary>
    [Serializable()]
    public class ProductSplitBillOverrideEntity : CPBusinessBase<ProductSplitBillOverrideEntity>
    {
        #region BusinessRules

        /// <summary>
        /// Holds the customer key together with its display name and alternate name, as read by
        /// Fetch; its DBValue is what SerializeItem writes.
        /// </summary>
        public IdentityField<Guid> CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> CustomerIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CustomerId);

        public IdentityField<Guid> MainContactId
        {
            get { return GetProperty(MainContactIdProperty); }
            set { SetProperty(MainContactIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> MainContactIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.MainContactId);


        /// <summary>
        /// Written as a key attribute even for deleted rows, so deletes can still identify the
        /// record.
        /// </summary>
        public Guid SplitEngagementId
        {
            get { return GetProperty(SplitEngagementIdProperty); }
            set { SetProperty(SplitEngagementIdProperty, value); }
        }
        public static readonly PropertyInfo<Guid> SplitEngagementIdProperty = RegisterProperty<Guid>(p => p.SplitEngagementId);

        /// <summary>
        /// Set from the entityId argument in Child_Create, or from the reader in Fetch.
        /// </summary>
        public Guid EngagementProductID
        {
            get { return GetProperty(engagementProductIDProperty); }
            set { SetProperty(engagementProductIDProperty, value); }
        }
        public static readonly PropertyInfo<Guid> engagementProductIDProperty = RegisterProperty<Guid>(p => p.EngagementProductID);

        /// <summary>
        /// Under split by percentage it must be above 0 and at most 100; under split by amount it
        /// must be exactly 0.
        /// </summary>
        public decimal Percentage
        {
            get { return GetProperty(PercentageProperty); }
            set { SetProperty(PercentageProperty, value); }
        }
        public static readonly PropertyInfo<decimal> PercentageProperty = RegisterProperty<decimal>(p => p.Percentage);

        public decimal Amount
        {
            get { return GetProperty(AmountProperty); }
            set { SetProperty(AmountProperty, value); }
        }
        public static readonly PropertyInfo<decimal> AmountProperty = RegisterProperty<decimal>(p => p.Amount);

        /// <summary>
        /// Selects which of Amount and Percentage carries the split; the other one must stay 0.
        /// </summary>
        public bool SplitByAmount
        {
            get { return GetProperty(SplitByAmountProperty); }
            set { SetProperty(SplitByAmountProperty, value); }
        }
        public static readonly PropertyInfo<bool> SplitByAmountProperty = RegisterProperty<bool>(p => p.SplitByAmount);

        /// <summary>
        /// Has no setter and is only loaded in Fetch; SerializeItem never writes it.
        /// </summary>
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);

        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);

        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);

        /// <summary>
        /// The only nullable audit identity; SerializeItem writes an empty string when the field
        /// itself is null.
        /// </summary>
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);

        /// <summary>
        /// Loaded for display by Fetch but not written by SerializeItem.
        /// </summary>
        public string EngagementProductName
        {
            get { return GetProperty(EngagementProductNameProperty); }
            set { SetProperty(EngagementProductNameProperty, value); }
        }
        public static readonly PropertyInfo<string> EngagementProductNameProperty = RegisterProperty<string>(p => p.EngagementProductName);

        #region Business Rules

        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // Keys of the page content to load; the first one is looked up again in AddRules as
            // the main contact caption.
            MobileList<string> list = new MobileList<string>();
            list.Add("62305");
            list.Add("96054");
            list.Add("90814");

            // Runs the loader command synchronously, so the page content and metadata are already
            // there when the rules are added.
            BusinessRulesLoaderCommand rcCmd = BusinessRulesLoaderCommand.Execute(list, "");

            AddRules(rcCmd.PageContent, rcCmd.MetaData);

        }

        /// <summary>
        /// Metadata-driven rules are added first; the required and amount rules below are added
        /// only when page content was returned, so a null page content list leaves both identity
        /// fields and the split values unchecked here.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager, CPMetadataMode.Page);
            }

            // The customer caption comes from this description lookup, while the main contact
            // caption comes from page content.
            GetDescriptionCommand descCmd = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Customer");
            if (pc != null)
            {
                string strCaption = pc.GetPageContentValue("62305");

                BusinessRules.AddRule(new GuidRequiredRule(CustomerIdProperty, descCmd.Description, "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(MainContactIdProperty, strCaption, "60055", -9));
                // Registered with no primary property, so it is an object-level rule that reads
                // several fields of the target at once.
                BusinessRules.AddRule(new ValidatePrdSplitBillingAmount(null, string.Empty, -1)); 
            }
        }

        #region Validation Logic

        /// <summary>
        /// Checks that exactly one of Amount and Percentage carries the split. It stops at the
        /// first failure, so it reports at most one error per run.
        /// </summary>
        private class ValidatePrdSplitBillingAmount : CPBusinessRule
        {
            public ValidatePrdSplitBillingAmount(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                PageContentNameValueList.GetStrings(new[] { "71746", "61279" });
                string strError= string.Empty;
                ProductSplitBillOverrideEntity obj = (ProductSplitBillOverrideEntity)context.Target;
              
                // Runs only for an external client whose values have changed; for any other object
                // the rule adds no result.
                if( obj.ExternalClient && obj.IsDirty )
                {
                    //1) If split by amount is selected, the amount should greater than 0 and the % should be 0.
                    //2) If split by % is selected, the % should greater than 0 and the amount should be 0.
                    if (obj.SplitByAmount)
                    {
                        // For example, SplitByAmount true, Amount 250, Percentage 0 passes;
                        // Percentage 10 fails here before Amount is checked.
                        if (obj.Percentage != 0)
                        {
                            strError = "X'Split billing is using split by amount, percenateg has to be 0.";
                            context.AddErrorResult(strError);
                            return;
                        }
                        if (obj.Amount == 0)
                        {
                            strError = "X'Split billing amount cannot be 0.";
                            context.AddErrorResult(strError);
                            return;
                        }
                       }
                    else
                    {
                        // For example, SplitByAmount false, Amount 0, Percentage 100 passes;
                        // Percentage 100.5 or 0 fails the range check below.
                        if (obj.Amount != 0)
                        {
                            strError = "X'Split billing is using split by percenatge, amount has to be 0.";
                            context.AddErrorResult(strError);
                            return;
                        }
                        if (obj.Percentage <= 0 || obj.Percentage > 100  )
                        {
                            strError = strError + "X'Split billing percentage has to be greated than 0 and cannot exceed 100.";
                            context.AddErrorResult(strError);
                            return;
                        }
                    }
                }
             }
            }

        #endregion

        #endregion  // BusinessRules
        #endregion

        #region Factory Methods

        /// <summary>
        /// Turns off data binding's IEditableObject handling, so BeginEdit and CancelEdit calls
        /// from bound controls do not snapshot or undo this object.
        /// </summary>
        public ProductSplitBillOverrideEntity()
        {
            base.DisableIEditableObject = true;
        }

        /// <summary>
        /// The data portal calls Child_Fetch with this reader; the reader must be positioned on the
        /// row to load.
        /// </summary>
        internal static ProductSplitBillOverrideEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductSplitBillOverrideEntity>(reader);
        }

        protected void InitializeLists()
        {
        }

        #endregion

        #region Data Access

        /// <summary>
        /// RunLocal keeps creation on the calling side, with no trip to the data portal server.
        /// </summary>
        [RunLocal]
        protected void Child_Create(Guid entityId)
        {
            InitializeIdentityFields();
            InitializeLists();

            // LoadProperty sets the value without running rules or marking the property dirty.
            LoadProperty(engagementProductIDProperty, entityId);

            // Checks the rules right away, so a new object with empty customer and contact Guids
            // shows as invalid at once.
            BusinessRules.CheckRules();

        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();

            // Fetch must run before CheckRules so the rules see the loaded values instead of the
            // defaults.
            Fetch(reader);

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Reads each column by name, so every named column must be in the result set. UpdatedBy
        /// uses the nullable reader because a row may never have been updated.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));
            LoadProperty(MainContactIdProperty, reader.GetIdentityField("MainContactId", "MainContactName"));
            LoadProperty(SplitEngagementIdProperty, reader.GetGuid("SplitEngagementId"));
            LoadProperty(engagementProductIDProperty, reader.GetGuid("EngagementProductID"));
            LoadProperty(EngagementProductNameProperty, reader.GetString("EngagementProductName"));
            LoadProperty(PercentageProperty, reader.GetDecimal("Percentage"));
            LoadProperty(SplitByAmountProperty, reader.GetBoolean("SplitByAmount"));
            LoadProperty(AmountProperty, reader.GetDecimal("Amount"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));           
        }

        protected void Child_Insert(XmlDocument xmlDoc, XmlElement groupNode)
        {
            // The returned element becomes the parent node for any child objects, so their XML
            // nests under this item.
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        protected void Child_Update(XmlDocument xmlDoc, XmlElement groupNode)
        {
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        protected void Child_DeleteSelf(XmlDocument xmlDoc, XmlElement groupNode)
        {
            // Deletion goes through the same serializer; SerializeItem sees IsDeleted and writes
            // only the key attributes.
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        private XmlElement SerializeItem(XmlDocument xmlDoc, XmlElement groupNode)
        {
            XmlElement xmlEnagementProduct = xmlDoc.CreateElement("ProductSplitBillOverrideEntity");

            XmlAttribute attribElement = xmlDoc.CreateAttribute("DBAction");
            // IsDeleted is tested first, so an object that is both new and deleted is still sent
            // as Delete.
            attribElement.Value = (IsDeleted ? "Delete" : (IsNew ? "Insert" : "Update"));
            xmlEnagementProduct.Attributes.Append(attribElement);

            attribElement = xmlDoc.CreateAttribute("CustomerId");
            attribElement.Value = ReadProperty(CustomerIdProperty).DBValue.ToString();
            xmlEnagementProduct.Attributes.Append(attribElement);

            attribElement = xmlDoc.CreateAttribute("EngagementProductId");
            attribElement.Value = ReadProperty(engagementProductIDProperty).ToString();
            xmlEnagementProduct.Attributes.Append(attribElement);

            attribElement = xmlDoc.CreateAttribute("SplitEngagementId");
            attribElement.Value = ReadProperty(SplitEngagementIdProperty).ToString();
            xmlEnagementProduct.Attributes.Append(attribElement);

            // Deleted rows carry only DBAction, CustomerId, EngagementProductId and
            // SplitEngagementId.
            if (!IsDeleted)
            {
                attribElement = xmlDoc.CreateAttribute("MainContactId");
                attribElement.Value = ReadProperty(MainContactIdProperty).DBValue.ToString();
                xmlEnagementProduct.Attributes.Append(attribElement);

                attribElement = xmlDoc.CreateAttribute("Percentage");
                // Invariant formatting keeps the decimal point, so 12.5 is written as "12.5" under
                // any culture and never as "12,5".
                attribElement.Value = ReadProperty(PercentageProperty).ToString(NumberFormatInfo.InvariantInfo);
                xmlEnagementProduct.Attributes.Append(attribElement);

                attribElement = xmlDoc.CreateAttribute("Amount");
                attribElement.Value = ReadProperty(AmountProperty).ToString(NumberFormatInfo.InvariantInfo);
                xmlEnagementProduct.Attributes.Append(attribElement);

                attribElement = xmlDoc.CreateAttribute("SplitByAmount");
                // The flag is written as "1" or "0", not as "True" or "False".
                attribElement.Value = ReadProperty(SplitByAmountProperty) ? "1" : "0";
                xmlEnagementProduct.Attributes.Append(attribElement);

                attribElement = xmlDoc.CreateAttribute("CreatedBy");
                attribElement.Value = ReadProperty(CreatedByProperty).DBValue.ToString();
                xmlEnagementProduct.Attributes.Append(attribElement);

                attribElement = xmlDoc.CreateAttribute("UpdatedBy");
                attribElement.Value = (ReadProperty(UpdatedByProperty) != null ? ReadProperty(UpdatedByProperty).DBValue.ToString() : "");
                xmlEnagementProduct.Attributes.Append(attribElement);
            }

            // With no group node the element goes under the document root, so xmlDoc must already
            // have a DocumentElement.
            if (groupNode != null)
            {
                groupNode.AppendChild(xmlEnagementProduct);
            }
            else
            {
                xmlDoc.DocumentElement.AppendChild(xmlEnagementProduct);
            }
            return xmlEnagementProduct;
        }

        #endregion

    }
}
