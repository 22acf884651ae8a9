/*
 * This is a CSLA child business object that holds one fixed-fee split-billing override row. The
 * row links a customer and main contact to a split engagement and a fixed fee, and splits either
 * by a percentage or by an amount. It is loaded through GetItem, Child_Fetch and Fetch, or built
 * empty through Child_Create, and both paths end with a rules check. Its rules come from metadata
 * and page content loaded in AddBusinessRules, plus a nested rule that allows only one of
 * percentage or amount. Each save method writes the row as an XML element into the caller's
 * XmlDocument, then hands the same document to FieldManager.UpdateChildren.
 */
using System;
using System.Linq;
using System.Text;
using Csla;
using Albezo.CommonServices.BO.DataTypes;
using System.Xml;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Security;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared.CommandObjects;
using Albezo.CommonServices.BO.Globalization;

namespace Albezo.BusinessServices.Engagement
{
    /// <summary>
    /// FixedFeeSplitBillOverrideEntity, Business class deriving from CPBusinessBase
    /// </summary>
    [Serializable]
    public class FixedFeeSplitBillOverrideEntity : CPBusinessBase<FixedFeeSplitBillOverrideEntity>
    {
        #region Properties
        ///<summary>
        ///Gets the CustomerId.
        ///</summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> CustomerIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CustomerId);
        /// <summary>
        /// Gets or sets the CustomerId value.
        /// </summary>
        public IdentityField<System.Guid> CustomerId
        {
            // The IdentityField wraps the id together with the names read in Fetch, and
            // SerializeItem writes only its DBValue.
            get
            {
                return GetProperty<IdentityField<System.Guid>>(CustomerIdProperty);
            }
            set
            {
                // SetProperty goes through CSLA change tracking and marks the object dirty, which
                // the split rule checks; Fetch uses LoadProperty instead, which does not.
                SetProperty<IdentityField<System.Guid>>(CustomerIdProperty, value);
            }
        }

        /// <summary>
        /// Get the Main contact Id.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> MainContactIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.MainContactId);
        /// <summary>
        /// Gets or sets the Main contact Id value
        /// </summary>
        public IdentityField<System.Guid> MainContactId
        {
            // The required rule's caption for this field comes from page content key 62305, which
            // AddBusinessRules loads.
            get
            {
                return GetProperty<IdentityField<System.Guid>>(MainContactIdProperty);
            }
            set
            {
                SetProperty<IdentityField<System.Guid>>(MainContactIdProperty, value);
            }
        }

        /// <summary>
        /// Gets the SplitEngagementId.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> SplitEngagementIdProperty = RegisterProperty<System.Guid>(p => p.SplitEngagementId);
        /// <summary>
        /// Gets or sets the SplitEngagementId value.
        /// </summary>
        public System.Guid SplitEngagementId
        {
            get
            {
                return GetProperty<System.Guid>(SplitEngagementIdProperty);
            }
            set
            {
                SetProperty<System.Guid>(SplitEngagementIdProperty, value);
            }
        }
        /// <summary>
        /// Gets the EngagementFixedFeeId.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> EngagementFixedFeeIdProperty = RegisterProperty<System.Guid>(p => p.EngagementFixedFeeId);
        /// <summary>
        /// Gets or sets the EngagementFixedFeeId value.
        /// </summary>
        public System.Guid EngagementFixedFeeId
        {
            get
            {
                return GetProperty<System.Guid>(EngagementFixedFeeIdProperty);
            }
            set
            {
                SetProperty<System.Guid>(EngagementFixedFeeIdProperty, value);
            }
        }
        /// <summary>
        /// Gets the Percentage.
        /// </summary>
        public static readonly PropertyInfo<decimal> PercentageProperty = RegisterProperty<decimal>(p => p.Percentage);

        /// <summary>
        /// Gets or sets the Percentage value.
        /// </summary>
        public decimal Percentage
        {
            // When SplitByAmount is false, the split rule needs this to be above 0 and at most
            // 100. When it is true, this must be exactly 0.
            get
            {
                return GetProperty<decimal>(PercentageProperty);
            }
            set
            {
                SetProperty<decimal>(PercentageProperty, value);
            }
        }

        /// <summary>
        /// Gets the Amount.
        /// </summary>
        public static readonly PropertyInfo<decimal> AmountProperty = RegisterProperty<decimal>(p => p.Amount);
        /// <summary>
        /// Gets or sets the Amount value.
        /// </summary>
        public decimal Amount
        {
            // This must be nonzero when SplitByAmount is true and exactly 0 when it is false, so
            // only one of Amount and Percentage ever carries the split.
            get
            {
                return GetProperty<decimal>(AmountProperty);
            }
            set
            {
                SetProperty<decimal>(AmountProperty, value);
            }
        }
        /// <summary>
        /// Gets the SplitByAmount.
        /// </summary>
        public static readonly PropertyInfo<bool> SplitByAmountProperty = RegisterProperty<bool>(p => p.SplitByAmount);
        /// <summary>
        /// Gets or sets the SplitByAmount value.
        /// </summary>
        public bool SplitByAmount
        {
            // This flag picks which branch of ValidateFFSplitBillingAmount applies, and
            // SerializeItem writes it as "1" or "0".
            get
            {
                return GetProperty<bool>(SplitByAmountProperty);
            }
            set
            {
                SetProperty<bool>(SplitByAmountProperty, value);
            }
        }
        /// <summary>
        /// Gets the CreatedOn.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        /// <summary>
        /// Gets the CreatedOn value.
        /// </summary>
        public SmartDate CreatedOn
        {
            // The property has no setter, so its value only arrives through LoadProperty in Fetch,
            // and SerializeItem never writes it.
            get
            {
                return GetProperty<SmartDate>(CreatedOnProperty);
            }
        }
        /// <summary>
        /// Gets the CreatedBy.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> CreatedByProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CreatedBy);
        /// <summary>
        /// Gets or sets the CreatedBy value.
        /// </summary>
        public IdentityField<System.Guid> CreatedBy
        {
            get
            {
                return GetProperty<IdentityField<System.Guid>>(CreatedByProperty);
            }
            set
            {
                SetProperty<IdentityField<System.Guid>>(CreatedByProperty, value);
            }
        }
        /// <summary>
        /// Gets the UpdatedOn.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        /// <summary>
        /// Gets the UpdatedOn value.
        /// </summary>
        public SmartDate UpdatedOn
        {
            // This is read-only in the same way as CreatedOn: Fetch fills it, and it is not
            // serialized.
            get
            {
                return GetProperty<SmartDate>(UpdatedOnProperty);
            }
        }
        /// <summary>
        /// Gets the UpdatedBy.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.UpdatedBy);
        /// <summary>
        /// Gets or sets the UpdatedBy value.
        /// </summary>
        public IdentityField<System.Guid?> UpdatedBy
        {
            // The wrapped Guid is nullable, so Fetch reads it with GetNullableIdentityField.
            // SerializeItem writes an empty string when the property itself is null.
            get
            {
                return GetProperty<IdentityField<System.Guid?>>(UpdatedByProperty);
            }
            set
            {
                SetProperty<IdentityField<System.Guid?>>(UpdatedByProperty, value);
            }
        }
        /// <summary>
        /// Fetch loads this from the FixedFeeName column. It is not part of the XML that
        /// SerializeItem writes.
        /// </summary>
        public static readonly PropertyInfo<string> EngagementFixedFeeNameProperty = RegisterProperty<string>(p => p.EngagementFixedFeeName);
        /// <summary>
        /// Gets or sets the EngagementFixedFeeName value.
        /// </summary>
        public string EngagementFixedFeeName
        {
            get
            {
                return GetProperty<string>(EngagementFixedFeeNameProperty);
            }
            set
            {
                SetProperty<string>(EngagementFixedFeeNameProperty, value);
            }
        }
        /// <summary>
        /// Gets the ParentFixedFeeId.
        /// </summary>

        public static readonly PropertyInfo<IdentityField<Guid>> ParentFixedFeeIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ParentFixedFeeId);
        /// <summary>
        /// Gets or sets the ParentFixedFeeId value.
        /// </summary>
        public IdentityField<Guid> ParentFixedFeeId
        {
            // Fetch loads this from the lowercase parentfixedfeeid column together with
            // ParentFixedFeeName, and SerializeItem does not write it.
            get
            {
                return GetProperty<IdentityField<Guid>>(ParentFixedFeeIdProperty);
            }
            set
            {
                SetProperty<IdentityField<Guid>>(ParentFixedFeeIdProperty, value);
            }
        }
        #endregion

        #region Business Methods
        /// <summary>
        /// AddBusinessRules
        /// </summary>
        protected override void AddBusinessRules()
        {
            // The base rules are added first, and the rules in AddRules are then added on top of
            // them.
            base.AddBusinessRules();
            // The loader fetches these three page-content keys, and AddRules later uses key 62305
            // as the main contact caption.
            var keys = new Csla.Core.MobileList<string>() { "62305", "96054", "90814" };
            // One command call returns both the page content and the metadata, and AddRules
            // handles a null for either.
            var command = BusinessRulesLoaderCommand.Execute(keys, "");
            AddRules(command.PageContent, command.MetaData);
        }

        /// <summary>
        /// Method to add Rules
        /// </summary>
        /// <param name="pc"></param>
        /// <param name="metaData"></param>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Metadata-driven rules are added in Edit mode only when metadata came back, and they
            // do not depend on the page content.
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.Edit);
            }
            // The customer caption comes from a caption lookup instead of the page content loaded
            // above.
            GetDescriptionCommand getCustLabel = Albezo.CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Customer");
            // If no page content was returned, none of the three explicit rules is added,
            // including the split-amount validation.
            if (pc != null)
            {
                // Both required rules share the same message key and API error code; only their
                // captions differ.
                BusinessRules.AddRule(new GuidRequiredRule(CustomerIdProperty, getCustLabel.Description, "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(MainContactIdProperty, pc.GetPageContentValue("62305"), "60055", -9));
                // The null primary property makes this an object-level rule on the whole entity
                // rather than on a single field.
                BusinessRules.AddRule(new ValidateFFSplitBillingAmount(null, string.Empty, -1));
            }
        }
        /// <summary>
        /// Validate the fixed fee split billing amount
        /// </summary>
        private class ValidateFFSplitBillingAmount : CPBusinessRule
        {
            /// <summary>
            /// The rule passes an empty string as the base's second argument, and the caption and
            /// API error code go straight through.
            /// </summary>
            public ValidateFFSplitBillingAmount(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode) { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                // The rule is only registered on this entity type, so the cast matches the
                // registration in AddRules.
                FixedFeeSplitBillOverrideEntity target = (FixedFeeSplitBillOverrideEntity)context.Target;

                // Validation is skipped unless the ExternalClient flag is set and the object has
                // changes. A newly created object counts as dirty in CSLA.
                if (target.ExternalClient && target.IsDirty)
                {
                    // With SplitByAmount set, Percentage must be 0 and Amount nonzero. Percentage
                    // 0 with Amount 250 passes, while Percentage 10 fails with 56402 before Amount
                    // is looked at.
                    if (target.SplitByAmount == true)
                    {
                        if (target.Percentage != 0)
                        {
                            // Each message is fetched by its key only when the error happens. The
                            // else-if chain means a single run adds at most one error.
                            string invalidPercentageMessage = PageContentNameValueList.GetStrings(new string[] { "56402" }).GetPageContentValue("56402");
                            context.AddErrorResult(invalidPercentageMessage);
                        }
                        else if (target.Amount == 0)
                        {
                            string invalidAmountMessage = PageContentNameValueList.GetStrings(new string[] { "56403" }).GetPageContentValue("56403");
                            context.AddErrorResult(invalidAmountMessage);
                        }
                    }
                    else
                    {
                        // With a percentage split, Amount must be 0 and Percentage must be in (0,
                        // 100]. Amount 0 with Percentage 100 passes, Percentage 0 or 100.5 fails
                        // with 56405, and Amount 5 fails with 56404 first.
                        if (target.Amount != 0)
                        {
                            string invalidAmountMessage = PageContentNameValueList.GetStrings(new string[] { "56404" }).GetPageContentValue("56404");
                            context.AddErrorResult(invalidAmountMessage);
                        }
                        else if (target.Percentage <= 0 || target.Percentage > 100)
                        {
                            string invalidPercentageMessage = PageContentNameValueList.GetStrings(new string[] { "56405" }).GetPageContentValue("56405");
                            context.AddErrorResult(invalidPercentageMessage);
                        }
                    }
                }
            }

        }
        #endregion

        #region Constructor
        /// <summary>
        /// Default Constructor
        /// </summary>
        public FixedFeeSplitBillOverrideEntity()
        {
            // This switches off CSLA's IEditableObject handling, so data binding does not drive
            // BeginEdit and CancelEdit on this child.
            DisableIEditableObject = true;
        }
        #endregion

        #region Factory Methods
        /// <summary>
        /// Factory Methods to deserialize from the datareader
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        internal static FixedFeeSplitBillOverrideEntity GetItem(CPSafeDataReader reader)
        {
            // The child data portal sends the reader to Child_Fetch. The caller must already have
            // the reader positioned on the row to load.
            return DataPortal.FetchChild<FixedFeeSplitBillOverrideEntity>(reader);
        }

        /// <summary>
        /// Method to initialize the lists
        /// </summary>
        protected void InitializeLists()
        {
        }

        /// <summary>
        /// Child_Create, Invoked when a new child object is created
        /// </summary>
        /// 
        [RunLocal()]
        protected void Child_Create(Guid entityId)
        {
            // RunLocal keeps creation on the calling side. The parent's entityId becomes
            // EngagementFixedFeeId, and the rules check runs at once. With ExternalClient set, a
            // fresh row with Percentage 0 and Amount 0 already breaks the 56405 rule.
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(EngagementFixedFeeIdProperty, entityId);
            BusinessRules.CheckRules();
        }
        /// <summary>
        /// Child_Fetch, Invoked when the child object is retrieved from from server
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // The same setup as Child_Create runs first, then the columns are loaded, then the
            // rules are checked against the loaded values.
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
        }
        #endregion

        #region Data Access
        /// <summary>
        /// Fetch method to deserialize using safedatareader
        /// </summary>
        /// <param name="reader"></param>
        private void Fetch(CPSafeDataReader reader)
        {
            // Each IdentityField is built from an id column plus its display-name columns, so the
            // reader must supply all of the named columns.
            LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));
            LoadProperty(MainContactIdProperty, reader.GetIdentityField("MainContactId", "MainContactName"));
            LoadProperty(SplitEngagementIdProperty, reader.GetGuid("SplitEngagementId"));
            LoadProperty(EngagementFixedFeeIdProperty, reader.GetGuid("EngagementFixedFeeId"));
            LoadProperty(EngagementFixedFeeNameProperty, reader.GetString("FixedFeeName"));
            LoadProperty(PercentageProperty, reader.GetDecimal("Percentage"));
            LoadProperty(SplitByAmountProperty, reader.GetBoolean("SplitByAmount"));
            LoadProperty(AmountProperty, reader.GetDecimal("Amount"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            // UpdatedBy can be absent for rows that were never updated, so it is read through the
            // nullable variant.
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            // The column name here is lowercase, unlike the others. Whether that matters depends
            // on how CPSafeDataReader matches names.
            LoadProperty(ParentFixedFeeIdProperty, reader.GetIdentityField("parentfixedfeeid", "ParentFixedFeeName"));
        }

        /// <summary>
        /// Method to serialize and save the FixedFeeSplitBillOverrideEntity
        /// </summary>
        /// <param name="xmlDoc"></param>
        /// <param name="groupNode"></param>
        protected void Child_Insert(XmlDocument xmlDoc, XmlElement groupNode)
        {
            // Insert, update and delete all serialize the same way, and the DBAction attribute
            // tells the consumer which one applies. Reassigning groupNode makes UpdateChildren
            // nest any child elements under this row's element.
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }
        /// <summary>
        /// Method to serialize and save the Fixed Fee Split Bill Override Entity
        /// </summary>
        /// <param name="xmlDoc"></param>
        /// <param name="groupNode"></param>
        protected void Child_Update(XmlDocument xmlDoc, XmlElement groupNode)
        {
            // This is identical to Child_Insert, because SerializeItem works out DBAction from
            // IsNew and IsDeleted.
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }
        /// <summary>
        /// Method to serialize and save the Split fixed fee bill Override Entity
        /// </summary>
        /// <param name="xmlDoc"></param>
        /// <param name="groupNode"></param>
        protected void Child_DeleteSelf(XmlDocument xmlDoc, XmlElement groupNode)
        {
            // For a deleted row, SerializeItem writes only DBAction and the three key attributes.
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        /// <summary>
        /// Method to Seriralize the Fixed Fee Split Bill Override Entity
        /// </summary>
        /// <param name="xmlDoc"></param>
        /// <param name="groupNode"></param>
        /// <returns></returns>
        private XmlElement SerializeItem(XmlDocument xmlDoc, XmlElement groupNode)
        {
            XmlElement node;
            XmlAttribute attrib;

            // Each row becomes one element named after the entity, and its attributes hold the
            // values.
            node = xmlDoc.CreateElement("FixedFeeSplitBillOverrideEntity");
            attrib = xmlDoc.CreateAttribute("DBAction");
            // Deletion takes precedence over newness, so a new object that is also marked deleted
            // is written as "Delete", not "Insert".
            attrib.Value = (IsDeleted == true ? "Delete" : IsNew == true ? "Insert" : "Update");
            node.Attributes.Append(attrib);
            attrib = xmlDoc.CreateAttribute("CustomerId");
            // DBValue gives the raw id of the IdentityField and leaves out the display names.
            attrib.Value = ReadProperty(CustomerIdProperty).DBValue.ToString();
            node.Attributes.Append(attrib);
            attrib = xmlDoc.CreateAttribute("EngagementFixedFeeId");
            // Guid.ToString() uses the default hyphenated 36-character format.
            attrib.Value = ReadProperty(EngagementFixedFeeIdProperty).ToString();
            node.Attributes.Append(attrib);
            attrib = xmlDoc.CreateAttribute("SplitEngagementId");
            attrib.Value = ReadProperty(SplitEngagementIdProperty).ToString();
            node.Attributes.Append(attrib);
            // Delete rows carry only CustomerId, EngagementFixedFeeId and SplitEngagementId. All
            // other values are written only for inserts and updates.
            if (IsDeleted == false)
            {
                attrib = xmlDoc.CreateAttribute("MainContactId");
                attrib.Value = ReadProperty(MainContactIdProperty).DBValue.ToString();
                node.Attributes.Append(attrib);
                attrib = xmlDoc.CreateAttribute("Percentage");
                // The invariant format always uses '.' as the decimal separator, so 12.5 never
                // comes out as "12,5" under another culture.
                attrib.Value = ReadProperty(PercentageProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo);
                node.Attributes.Append(attrib);
                attrib = xmlDoc.CreateAttribute("Amount");
                attrib.Value = ReadProperty(AmountProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo);
                node.Attributes.Append(attrib);
                attrib = xmlDoc.CreateAttribute("SplitByAmount");
                // The boolean is written as "1" or "0" rather than "True" or "False".
                attrib.Value = ReadProperty(SplitByAmountProperty) ? "1" : "0";
                node.Attributes.Append(attrib);
                attrib = xmlDoc.CreateAttribute("CreatedBy");
                attrib.Value = ReadProperty(CreatedByProperty).DBValue.ToString();
                node.Attributes.Append(attrib);
                attrib = xmlDoc.CreateAttribute("UpdatedBy");
                // A null UpdatedBy becomes an empty attribute, so the attribute is always present
                // on non-deleted rows.
                attrib.Value = ReadProperty(UpdatedByProperty) != null ? ReadProperty(UpdatedByProperty).DBValue.ToString() : "";
                node.Attributes.Append(attrib);
            }

            // Without a group node, the element goes under the document root, so xmlDoc must
            // already have a DocumentElement.
            if (groupNode != null)
            {
                groupNode.AppendChild(node);
            }
            else
            {
                xmlDoc.DocumentElement.AppendChild(node);
            }
            // The caller gets the new element back so that child collections can be serialized
            // beneath it.
            return node;
        }
        #endregion
    }
}
