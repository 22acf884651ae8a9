using System;
using System.Xml.Linq;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Csla;
using Csla.Data;
using System.Linq.Expressions;

namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// This is class AdditionalItemsEntity with CSLA Framework Integration.
    /// </summary>
    [Serializable]
    public class AdditionalItemsEntity : CommonServices.BO.CPBusinessBase<AdditionalItemsEntity>
    {
        /// <summary>
        /// Can be created by method
        /// </summary>
        public static readonly PropertyInfo<Guid> AdditionalItemsIdProperty = RegisterProperty<Guid>(p => p.AdditionalItemsId);
        /// <summary>
        /// Gets or sets AdditionalItemsId.
        /// </summary>
        /// <value>
        /// The AdditionalItemsId.
        /// </value>
        public Guid AdditionalItemsId
        {
            get { return GetProperty(AdditionalItemsIdProperty); }
            set { SetProperty(AdditionalItemsIdProperty, value); }
        }

        /// <summary>
        /// Can be created by method
        /// </summary>
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
        /// <summary>
        /// Gets or sets Description.
        /// </summary>
        /// <value>
        /// The Description.
        /// </value>
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        /// <summary>
        /// Can be created by method
        /// </summary>
        public static readonly PropertyInfo<decimal> AmountProperty = RegisterProperty<decimal>(p => p.Amount);
        /// <summary>
        /// Gets or sets Amount.
        /// </summary>
        /// <value>
        /// The Amount.
        /// </value>
        public decimal Amount
        {
            get { return GetProperty(AmountProperty); }
            set { SetProperty(AmountProperty, value); }
        }

        /// <summary>
        /// Can be created by method
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> TaxScheduleIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.TaxScheduleId);
        /// <summary>
        /// Gets or sets TaxScheduleId.
        /// </summary>
        /// <value>
        /// The TaxScheduleId.
        /// </value>
        public IdentityField<Guid> TaxScheduleId
        {
            get { return GetProperty(TaxScheduleIdProperty); }
            set { SetProperty(TaxScheduleIdProperty, value); }
        }


        /// <summary>
        /// Can be created by method
        /// </summary>
        public static readonly PropertyInfo<decimal> TaxAmountProperty = RegisterProperty<decimal>(p => p.TaxAmount);
        /// <summary>
        /// Gets or sets TaxAmount.
        /// </summary>
        /// <value>
        /// The TaxAmount.
        /// </value>
        public decimal TaxAmount
        {
            get { return GetProperty(TaxAmountProperty); }
            set { SetProperty(TaxAmountProperty, value); }
        }


        /// <summary>
        /// Can be created by method
        /// </summary>
        public static readonly PropertyInfo<decimal> PercentageProperty = RegisterProperty<decimal>(c => c.Percentage);
        /// <summary>
        /// Gets or sets Percentage.
        /// </summary>
        /// <value>
        /// The Percentage.
        /// </value>
        public decimal Percentage
        {
            get { return GetProperty(PercentageProperty); }
            set { SetProperty(PercentageProperty, value); }
        }

        /// <summary>
        /// Can be created by method
        /// </summary>
        public static readonly PropertyInfo<int> EffectiveDateIntProperty = RegisterProperty<int>(c => c.EffectiveDateInt);
        /// <summary>
        /// Gets or sets EffectiveDateInt.
        /// </summary>
        /// <value>
        /// The Int representation of Num_EffectiveDate. Yyyymmdd.
        /// </value>
        public int EffectiveDateInt
        {
            get { return GetProperty(EffectiveDateIntProperty); }
            set { SetProperty(EffectiveDateIntProperty, value); }
        }


        /// <summary>
        /// This is the place you would programmatically define business rules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // Rules load the page-content and field-length metadata, which supply the localized
            // messages used by AddRules.
            var businessRulesLoaderCommand = BusinessRulesLoaderCommand.Execute(new Csla.Core.MobileList<string> { Constants.BusinessRules.PropertyContext, Constants.BusinessRules.FieldLength });

            // Additional Items Business Rules
            AddRules(businessRulesLoaderCommand.PageContent, businessRulesLoaderCommand.MetaData);
         }

        /// <summary>
        /// No rules are added when page content is missing, so validation then relies on base rules
        /// alone.
        /// </summary>
        private void AddRules(CommonServices.BO.Globalization.PageContentNameValueList pc, CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            if (pc != null)
            {
                // Additional Items Id
                BusinessRules.AddRule(new GuidRequiredRule(AdditionalItemsIdProperty,pc.GetPageContentValue("X-AdditionalItemsId"), "60055", -9));

                // Description
                BusinessRules.AddRule(new StringMaxLengthRule(DescriptionProperty, pc.GetPageContentValue("X-Description"), "62503", 255));

                // Amount
                BusinessRules.AddRule(new ValidateDecimalValueRule(AmountProperty, "97868", -99999999999999.99m, 99999999999999.99m, (int)ProfileAttributes.Attributes.CurrencyDefaultDecimalPlace));
            }
        }

        /// <summary>
        /// Creates the default object.
        /// </summary>
        public AdditionalItemsEntity()
        {
            // Edits through data binding do not begin or cancel CSLA undo levels on this child.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Fetches an item from the provided data reader.
        /// </summary>
        internal static AdditionalItemsEntity GetItem(CommonServices.BO.Data.CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<AdditionalItemsEntity>(reader);
        }


        /// <summary>
        /// Initializes the Lists and collections.
        /// </summary>
        protected void InitializeLists()
        {
        }

        /// <summary>
        /// Called when [create].
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        protected void Child_Create(SingleCriteria<AdditionalItemsEntity, InvoiceEntity> criteria)
        {
            // Order matters: identity fields and lists exist before the id is loaded and the rules
            // are checked.
            InitializeIdentityFields();
            InitializeLists();

            // LoadProperty sets the new id without marking the object dirty or running rules;
            // CheckRules then runs them once.
            LoadProperty(AdditionalItemsIdProperty, Guid.NewGuid());

            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fetches the specified reader.
        /// </summary>
        /// <param name="reader">The reader.</param>
        protected void Child_Fetch(CommonServices.BO.Data.CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            this.InitializeLists();

            // Values are loaded first and CheckRules then runs once, so a fetched row with invalid
            // data shows as broken at once.
            Fetch(reader);

            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fetches the specified reader.
        /// </summary>
        /// <param name="reader">The reader.</param>
        protected void Fetch(CommonServices.BO.Data.CPSafeDataReader reader)
        {
            LoadProperty(AdditionalItemsIdProperty, reader.GetGuid("AdditionalItemsId"));
            LoadProperty(AmountProperty, reader.GetDecimal("Amount"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            // The tax schedule is read as an id and name pair into one identity field.
            LoadProperty(TaxScheduleIdProperty, reader.GetIdentityField("TaxScheduleId", "TaxScheduleName"));
            LoadProperty(TaxAmountProperty, reader.GetDecimal("TaxAmount"));
            LoadProperty(PercentageProperty, reader.GetDecimal("Percentage"));
            // The effective date is an integer in yyyymmdd form, for example 20240131.
            LoadProperty(EffectiveDateIntProperty, reader.GetInt32("EffectiveDateInt"));
        }

        /// <summary>
        /// Inserts AdditionalItemsEntity.
        /// </summary>
        /// <param name="xmlDoc">The XML doc.</param>
        /// <param name="groupNode">The group node.</param>
        protected void Child_Insert(XElement xmlDoc, XElement groupNode)
        {
            // Insert adds no rows itself; it appends an XML node that a parent save later sends
            // on.
            groupNode = SerializeItem(xmlDoc, groupNode);

            // Children are written under this item's node, which is passed on as their group node.
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        /// <summary>
        /// Updates the AdditionalItemsEntity.
        /// </summary>
        /// <param name="xmlDoc">The XML doc.</param>
        /// <param name="groupNode">The group node.</param>
        protected void Child_Update(XElement xmlDoc, XElement groupNode)
        {
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        /// <summary>
        /// Deletion is also expressed as an XML node, with DBAction set to Delete.
        /// </summary>
        protected void Child_DeleteSelf(XElement xmlDoc, XElement groupNode)
        {
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }


        /// <summary>
        /// Serializes the item.
        /// </summary>
        /// <param name="xmlDoc">The XML doc.</param>
        /// <param name="groupNode">The group node.</param>
        private XElement SerializeItem(XElement xmlDoc, XElement groupNode)
        {
            XElement newNode;

            // Percentage and EffectiveDateInt are not written, so they are not persisted through
            // this XML.
            if (!IsDeleted)
            {
                newNode =
                    new XElement("AdditionalItemsEntity",
                                 new XAttribute("DBAction", (IsNew) ? "Insert" : "Update"),
                                 new XAttribute("AddItemId", ReadProperty(AdditionalItemsIdProperty).ToString()),
                                 new XAttribute("Description", ReadProperty(DescriptionProperty).ToString()),
                                 new XAttribute("Amount", ReadProperty(AmountProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                                 new XAttribute("TaxScheduleId", ReadProperty(TaxScheduleIdProperty).DBValue.ToString()),
                                 new XAttribute("TaxAmount", ReadProperty(TaxAmountProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
                                    );
            }
            else
            {
                // Delete
                newNode = new XElement("AdditionalItemsEntity",
                                       new XAttribute("DBAction", "Delete"),
                                        new XAttribute("AddItemId", ReadProperty(AdditionalItemsIdProperty).ToString())
                                        );
            }

            // Without a group node the item is added straight under the document root.
            if (groupNode != null)
            {
                groupNode.Add(newNode);
            }
            else
            {
                xmlDoc.Add(newNode);
            }

            return newNode;
        }

        /// <summary>
        /// Forces the dirty.
        /// </summary>
        internal void ForceDirty()
        {
            // Marks the object dirty so it is serialized on the next save even when no property
            // changed.
            MarkDirty(true);
        }
    }
}
