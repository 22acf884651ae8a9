/*
 * Holds one product line of an engagement as a CSLA business object: it loads the line from a data
 * reader row, validates it, and saves or deletes it through stored procedures. Factory methods
 * pass criteria to the CSLA data portal. Every create and fetch path first gives the object empty
 * milestone and split bill override lists, then loads its keys or columns, then runs all rules.
 * Rules come from two places: the metadata and page-content messages fetched when the type's rules
 * are added, and two nested rule classes that check money limits, negative combinations and split
 * billing totals. On insert and update, the child lists receive one shared XML document, which is
 * then sent to the same stored procedure call as the row. Static helpers, used without an
 * instance, run existence queries on the engagement product table and call a milestone stored
 * procedure.
 */
using System;
using System.Linq;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla.Data;
using System.Data.SqlClient;
using System.Xml;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Engagement
{
    [Serializable()]
    public class ProductEntity : CPBusinessBase<ProductEntity>, Albezo.CommonServices.BO.IMetadata
    {
        #region "Properties"

        /// <summary>
        /// Creates a new metadata cache object on every read and looks up the same entity key that
        /// AddBusinessRules passes to the loader command. The result is whatever that cache returns
        /// for the key; this object does not keep it.
        /// </summary>
        public Albezo.CommonServices.MetaDataV2.MetaDataEntityList MetaData
        {
            get
            {
                Albezo.CommonServices.MetaDataV2.MetadataCache mdc = new Albezo.CommonServices.MetaDataV2.MetadataCache();
                return mdc.Get("EngagementProductEntity");
            }
        }


        public Guid CustomerId
        {
            get
            {
                return this.GetProperty(CustomerIdProperty);
            }
            set
            {
                this.SetProperty(CustomerIdProperty, value);
            }
        }

        /// <summary>
        /// The owning engagement's key. It is loaded from the criteria or the row and sent
        /// unchanged on insert and update. The static Has... queries filter on the same column.
        /// </summary>
        public Guid EngagementId
        {
            get
            {
                return this.GetProperty(EngagementIdProperty);
            }
            set
            {
                this.SetProperty(EngagementIdProperty, value);
            }
        }

        public Guid EngagementProductId
        {
            get
            {
                return this.GetProperty(EngagementProductIdProperty);
            }
            set
            {
                this.SetProperty(EngagementProductIdProperty, value);
            }
        }



        /// <summary>
        /// The chosen product, held as an id plus a display name from the ProductId and ProductName
        /// columns. The GuidRequiredRule added in AddRules breaks while it holds no GUID. The save
        /// methods send its DBValue, not the field object.
        /// </summary>
        public IdentityField<Guid> ProductId
        {
            get
            {
                return GetProperty(ProductIdProperty);
            }
            set
            {
                SetProperty(ProductIdProperty, value);
            }
        }

        public string Comments
        {
            get
            {
                return GetProperty(CommentsProperty);
            }
            set
            {
                SetProperty(CommentsProperty, value);
            }
        }

        /// <summary>
        /// A SmartDate, so it can be empty. The save methods send its DBValue, which for an empty
        /// SmartDate is a database null rather than a minimum date.
        /// </summary>
        public SmartDate ProductDate
        {
            get
            {
                return GetProperty(ProductDateProperty);
            }
            set
            {
                SetProperty(ProductDateProperty, value);
            }
        }

        public decimal? StandardPrice
        {
            get
            {
                return GetProperty(StandardPriceProperty);
            }
            set
            {
                SetProperty(StandardPriceProperty, value);
            }
        }

        public bool FixedCost
        {
            get
            {
                return GetProperty(FixedCostProperty);
            }
            set
            {
                SetProperty(FixedCostProperty, value);
            }
        }

        /// <summary>
        /// Nullable quantity. It is range-checked in AddRules, and both nested rules multiply it by
        /// NegotiatedPrice. A change here also rechecks the other two money fields through
        /// PropertyHasChanged.
        /// </summary>
        public decimal? Quantity
        {
            get
            {
                return GetProperty(QuantityProperty);
            }
            set
            {
                SetProperty(QuantityProperty, value);
            }
        }

        public decimal? NegotiatedPrice
        {
            get
            {
                return GetProperty(NegotiatedPriceProperty);
            }
            set
            {
                SetProperty(NegotiatedPriceProperty, value);
            }
        }

        public bool EngagementFixed
        {
            get
            {
                return GetProperty(EngagementFixedProperty);
            }
            set
            {
                SetProperty(EngagementFixedProperty, value);
            }
        }

        /// <summary>
        /// When this is true, any pending edit to SplitBillOverrides breaks the split bill rule.
        /// HasInvoicedProducts looks for rows where this column is 1.
        /// </summary>
        public bool Billed
        {
            get
            {
                return GetProperty(BilledProperty);
            }
            set
            {
                SetProperty(BilledProperty, value);
            }
        }

        /// <summary>
        /// Only loaded from the row. Neither Child_Insert nor Child_Update sends a parameter for
        /// it.
        /// </summary>
        public SmartDate CreatedOn
        {
            get
            {
                return GetProperty(CreatedOnProperty);
            }
            set
            {
                SetProperty(CreatedOnProperty, value);
            }
        }

        /// <summary>
        /// Child_Insert overwrites this with the logged-in user's id before building its
        /// parameters, so any value set earlier is replaced on insert. On fetch it holds the id
        /// plus two name columns.
        /// </summary>
        public IdentityField<Guid> CreatedBy
        {
            get
            {
                return GetProperty(CreatedByProperty);
            }
            set
            {
                SetProperty(CreatedByProperty, value);
            }
        }

        public SmartDate UpdatedOn
        {
            get
            {
                return GetProperty(UpdatedOnProperty);
            }
            set
            {
                SetProperty(UpdatedOnProperty, value);
            }
        }

        /// <summary>
        /// Nullable identity. Child_Update and Child_Delete set it to the logged-in user before
        /// calling their stored procedure, and both send its DBValue.
        /// </summary>
        public IdentityField<Guid?> UpdatedBy
        {
            get
            {
                return GetProperty(UpdatedByProperty);
            }
            set
            {
                SetProperty(UpdatedByProperty, value);
            }
        }

        /// <summary>
        /// Row flag sent on insert and update. Each static Has... query ignores rows where it is
        /// set.
        /// </summary>
        public bool Deleted
        {
            get
            {
                return GetProperty(DeletedProperty);
            }
            set
            {
                SetProperty(DeletedProperty, value);
            }
        }

        /// <summary>
        /// Nullable key with a description. If the field object itself is null, insert sends a null
        /// parameter and update sends 0. HasRevProducts treats both null and 0 as no revenue
        /// method.
        /// </summary>
        public IdentityField<int?> RevenueMethod
        {
            get
            {
                return GetProperty(RevenueMethodProperty);
            }
            set
            {
                SetProperty(RevenueMethodProperty, value);
            }
        }

        public decimal? TotalRevenue
        {
            get
            {
                return GetProperty(TotalRevenueProperty);
            }
            set
            {
                SetProperty(TotalRevenueProperty, value);
            }
        }

        public decimal? Ppc
        {
            get
            {
                return GetProperty(PpcProperty);
            }
            set
            {
                SetProperty(PpcProperty, value);
            }
        }

        public decimal? RevTent
        {
            get
            {
                return GetProperty(RevTentProperty);
            }
            set
            {
                SetProperty(RevTentProperty, value);
            }
        }

        public decimal? RevPrev
        {
            get
            {
                return GetProperty(RevPrevProperty);
            }
            set
            {
                SetProperty(RevPrevProperty, value);
            }
        }

        public SmartDate RevPrevDate
        {
            get
            {
                return GetProperty(RevPrevDateProperty);
            }
            set
            {
                SetProperty(RevPrevDateProperty, value);
            }
        }

        /// <summary>
        /// HasRecognizedProducts finds rows where this column is not null. Fetch and both saves
        /// pass the nullable decimal through unchanged.
        /// </summary>
        public decimal? RevRec
        {
            get
            {
                return GetProperty(RevRecProperty);
            }
            set
            {
                SetProperty(RevRecProperty, value);
            }
        }

        public SmartDate RevRecDate
        {
            get
            {
                return GetProperty(RevRecDateProperty);
            }
            set
            {
                SetProperty(RevRecDateProperty, value);
            }
        }

        public IdentityField<Guid> DrGL
        {
            get
            {
                return GetProperty(DrGLProperty);
            }
            set
            {
                SetProperty(DrGLProperty, value);
            }
        }

        public IdentityField<Guid> CrGL
        {
            get
            {
                return GetProperty(CrGLProperty);
            }
            set
            {
                SetProperty(CrGLProperty, value);
            }
        }

        public decimal? RevAdj
        {
            get
            {
                return GetProperty(RevAdjProperty);
            }
            set
            {
                SetProperty(RevAdjProperty, value);
            }
        }

        public bool RRUpdate
        {
            get
            {
                return GetProperty(RRUpdateProperty);
            }
            set
            {
                SetProperty(RRUpdateProperty, value);
            }
        }

        /// <summary>
        /// Non-nullable, read with GetDecimal. It has its own range rule in AddRules, and
        /// ValidateNegativeValueRule checks it together with Quantity.
        /// </summary>
        public decimal ProductNegotiatedCost
        {
            get
            {
                return GetProperty(ProductNegotiatedCostProperty);
            }
            set
            {
                SetProperty(ProductNegotiatedCostProperty, value);
            }
        }

        public IdentityField<Guid?> ProjectId
        {
            get
            {
                return GetProperty(ProjectIdProperty);
            }
            set
            {
                SetProperty(ProjectIdProperty, value);
            }
        }

        public IdentityField<Guid> ShipToWorkLocationGroupId
        {
            get
            {
                return GetProperty(ShipToWorkLocationGroupIdProperty);
            }
            set
            {
                SetProperty(ShipToWorkLocationGroupIdProperty, value);
            }
        }

        public IdentityField<Guid> ShipToWorkLocationId
        {
            get
            {
                return GetProperty(ShipToWorkLocationIdProperty);
            }
            set
            {
                SetProperty(ShipToWorkLocationIdProperty, value);
            }
        }

        public decimal SplitBillPercent
        {
            get
            {
                return GetProperty(SplitBillPercentProperty);
            }
            set
            {
                SetProperty(SplitBillPercentProperty, value);
            }
        }

        public decimal InvoicedQuantity
        {
            get
            {
                return GetProperty(InvoicedQuantityProperty);
            }
            set
            {
                SetProperty(InvoicedQuantityProperty, value);
            }
        }

        public bool Capital
        {
            get
            {
                return GetProperty(CapitalProperty);
            }
            set
            {
                SetProperty(CapitalProperty, value);
            }
        }

        /// <summary>
        /// When set, having any split bill override at all breaks the split bill rule, and the
        /// totals checks are skipped.
        /// </summary>
        public bool DoNotInvoice
        {
            get
            {
                return GetProperty(DoNotInvoiceProperty);
            }
            set
            {
                SetProperty(DoNotInvoiceProperty, value);
            }
        }

        public IdentityField<Guid> ParentEngagementProductId
        {
            get
            {
                return GetProperty(ParentEngagementProductIdProperty);
            }
            set
            {
                SetProperty(ParentEngagementProductIdProperty, value);
            }
        }

        /// <summary>
        /// Read-only. It is loaded from the ParentDate column and sent by neither save method.
        /// </summary>
        public SmartDate ParentProductDate
        {
            get
            {
                return GetProperty(ParentProductDateProperty);
            }
        }

        public IdentityField<Guid> ResourceId
        {
            get
            {
                return GetProperty(ResourceIdProperty);
            }
            set
            {
                SetProperty(ResourceIdProperty, value);
            }
        }

        public bool? RTReRun
        {
            get
            {
                return GetProperty(RTReRunProperty);
            }
            set
            {
                SetProperty(RTReRunProperty, value);
            }
        }

        /// <summary>
        /// Read-only figure loaded from the ProductUnitCost column. No save method writes it back.
        /// </summary>
        public decimal? ProductUnitCost
        {
            get
            {
                return GetProperty(ProductUnitCostProperty);
            }
        }

        /// <summary>
        /// Read-only text loaded from the ProductCurrency column; it has no setter and no save
        /// parameter.
        /// </summary>
        public string ProductCurrency
        {
            get
            {
                return GetProperty(ProductCurrencyProperty);
            }
        }

        // EngagementProduct Task Link Properties
        public bool AllowTaskLink
        {
            get { return GetProperty(AllowTaskLinkProperty); }
            set { SetProperty(AllowTaskLinkProperty, value); }
        }
        /// <summary>
        /// Read-only and loaded only from the row. AllowTaskLink is sent on save, but this flag is
        /// not.
        /// </summary>
        public bool IsLinkedToTask
        {
            get { return GetProperty(IsLinkedToTaskProperty); }
        }
        /// <summary>
        /// A code field: a string key plus a description. Its DBValue is sent as a String
        /// parameter, unlike the GUID identity fields around it.
        /// </summary>
        public IdentityField<string> BillableStatus
        {
            get { return GetProperty(BillableStatusProperty); }
            set { SetProperty(BillableStatusProperty, value); }
        }
        /// <summary>
        /// Backed by the lower-case invoiceGLAIdProperty field. It holds a nullable id plus a name
        /// from the InvoiceGLAId and InvoiceGLA columns.
        /// </summary>
        public IdentityField<Guid?> InvoiceGLAId
        {
            get { return GetProperty(invoiceGLAIdProperty); }
            set { SetProperty(invoiceGLAIdProperty, value); }
        }

        /// <summary>
        /// Gets and sets the Milestones.
        /// </summary>
        /// <value>The Milestones.</value>
        public ProductMilestoneEntityList Milestones
        {
            get
            {
                // InitializeLists loads an empty list before create or fetch finishes, so the
                // getter does not return null on those paths. FieldManager.UpdateChildren reaches
                // this list during both save methods.
                return GetProperty(MilestonesProperty);
            }
            set
            {
                SetProperty(MilestonesProperty, value);
            }
        }

        /// <summary>
        /// Gets and sets the Split Bill Overrides.
        /// </summary>
        /// <value>The Split Bill Overrides.</value>
        public ProductSplitBillOverrideEntityList SplitBillOverrides
        {
            // ValidateSplitBillingOverrideRule reads this list's dirty flag, count and items
            // directly, so it relies on InitializeLists having set it.
            get { return GetProperty(SplitBillOverridesProperty); }
            set { SetProperty(SplitBillOverridesProperty, value); }
        }

        #endregion


        #region "Business Rules"


        /// <summary>
        /// CSLA calls this once per type, and rules added here apply to every instance. Base rules
        /// go in first. Then the loader command fetches the messages for the listed codes and the
        /// entity's metadata, and AddRules registers rules from both.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();


            //Metadata support
            Csla.Core.MobileList<string> codes = new Csla.Core.MobileList<string>();
            // Codes whose page content the loader returns. AddRules later looks up messages by
            // code from that result, so any message it reads needs its code in this list.
            codes.Add("99999");  //AddBusinessRule 
            codes.Add("99998");  //UpdateBusinessRule

            codes.Add("98868"); //Product is Required
            codes.Add("73217"); //Quantity Must be Between + or -9,999,999.9999
            codes.Add("90199"); //Negotiated Cost must be Between + or -9,999,999.9999


            // The entity name here matches the key the MetaData property uses. The command's
            // PageContent and MetaData may be null, and AddRules checks each one separately.
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(codes, "EngagementProductEntity");
            AddRules(cmd.PageContent, cmd.MetaData);

        }


        /// <summary>
        /// Registers the metadata rules when metadata is present. Then, only when page content came
        /// back, it adds the required rule, the two range rules and both custom rules. With null
        /// page content, only the metadata rules exist and no money or split bill checks run.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            if ((metaData != null))
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager, Albezo.CommonServices.BO.CPMetadataMode.UI);
            }

            // Looks up the product caption. The original casing fills the required-field message;
            // the lower-cased copy goes to both custom rules for their own messages.
            Albezo.CommonServices.Shared.CommandObjects.GetDescriptionCommand cmd = Albezo.CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetCaptionDescription(
					"SingularTitle",//Global	
					"Product");

            string productCaption = cmd.Description.ToLower();

            if ((pc != null))
            {
                // ProductId must hold a GUID. The caption fills the placeholder in message 98868,
                // and the remaining arguments are passed through to the rule unchanged.
                BusinessRules.AddRule(new GuidRequiredRule(ProductIdProperty, pc.GetPageContentValue("98868", new string[] { cmd.Description }), "60055", -9));
                // Quantity range check. 10,000,000 is above the upper bound of 9,999,999.99 and
                // breaks the rule; -9,999,999.99 is still accepted.
                BusinessRules.AddRule(new ValidateDecimalValueRule(QuantityProperty, pc.GetPageContentValue("73217"), "98258", -9999999.99M, 9999999.99M, -9));
                // ProductNegotiatedCost gets a much wider range than Quantity: up to twelve
                // integer digits and four decimals either side of zero.
                BusinessRules.AddRule(new ValidateDecimalValueRule(ProductNegotiatedCostProperty, pc.GetPageContentValue("90199"), "98258", -999999999999.9999M, 999999999999.9999M, -9));

                //Custom Rules
                BusinessRules.AddRule(new ValidateNegativeValueRule(productCaption));

                // split bill
                BusinessRules.AddRule(new ValidateSplitBillingOverrideRule(null, productCaption, -1));
            }
        }

        /// <summary>
        /// Base handling runs first. A change to any of the three money fields then rechecks the
        /// property rules of all three, so their broken states are re-evaluated together. Other
        /// property names fall through with no extra checks.
        /// </summary>
        protected override void PropertyHasChanged(Csla.Core.IPropertyInfo property)
        {
            base.PropertyHasChanged(property);
            switch (property.Name)
            {
                case "Quantity":
                case "NegotiatedPrice":
                case "ProductNegotiatedCost":
                    BusinessRules.CheckRules(QuantityProperty);
                    BusinessRules.CheckRules(NegotiatedPriceProperty);
                    BusinessRules.CheckRules(ProductNegotiatedCostProperty);
                    break;
            }
        }
        #endregion


        #region "Constructors"

        /// <summary>
        /// The data portal creates instances through this public parameterless constructor before
        /// calling the create or fetch methods below.
        /// </summary>
        public ProductEntity()
        {
            // use BO editing level instead of BindingList editing level
            DisableIEditableObject = true;
        }


        #endregion


        #region "Factory Methods"

        /// <summary>
        /// Generates the new row's key here, so the object has its EngagementProductId before it is
        /// ever saved. The create method loads it as given.
        /// </summary>
        public static ProductEntity NewProduct(Guid customerId, Guid engagementId)
        {
            var criteria = new CriteriaNewProduct(customerId, engagementId, Guid.NewGuid());
            return DataPortal.Create<ProductEntity>(criteria);
        }

        /// <summary>
        /// Same as the overload above, but the caller chooses the key. DataPortal_Create loads it
        /// unchanged.
        /// </summary>
        public static ProductEntity NewProduct(Guid customerId, Guid engagementId, Guid newEngagementProductId)
        {
            var criteria = new CriteriaNewProduct(customerId, engagementId, newEngagementProductId);
            return DataPortal.Create<ProductEntity>(criteria);
        }

        /// <summary>
        /// Fetches a single product by its EngagementProductId through the data portal's Fetch
        /// path, using a single-value criteria.
        /// </summary>
        public static ProductEntity GetProduct(Guid id)
        {
            return DataPortal.Fetch<ProductEntity>(new SingleCriteria<ProductEntity, Guid>(id));
        }

        /// <summary>
        /// Used by a containing list in this assembly. It hands the reader's current row to
        /// Child_Fetch, so the caller must already have advanced the reader to that row.
        /// </summary>
        internal static ProductEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductEntity>(reader);
        }

        /// <summary>
        /// Deletes by key through the data portal without loading the object first.
        /// </summary>
        public static void DeleteProduct(Guid id)
        {
            DataPortal.Delete<ProductEntity>(new SingleCriteria<ProductEntity, Guid>(id));
        }


        #endregion


        #region "Data Access"

        /// <summary>
        /// Loads an empty instance of each child list. Create and fetch call this before the rules
        /// run, because the split bill rule and the save methods read these lists without a null
        /// check.
        /// </summary>
        protected void InitializeLists()
        {
            LoadProperty(MilestonesProperty, ProductMilestoneEntityList.NewList());
            LoadProperty(SplitBillOverridesProperty, ProductSplitBillOverrideEntityList.NewList());
        }

        /// <summary>
        /// RunLocal keeps creation on the calling side of the data portal. The steps match
        /// DataPortal_Create: identity fields, empty lists, the three keys from the criteria, then
        /// a full rules pass. That pass means a new object already lists broken rules, such as an
        /// unset ProductId.
        /// </summary>
        [RunLocal()]
        protected void Child_Create(CriteriaNewProduct criteria)
        {
            base.InitializeIdentityFields();
            InitializeLists();
            LoadProperty(CustomerIdProperty, criteria.CustomerId);
            LoadProperty(EngagementIdProperty, criteria.EngagementId);
            LoadProperty(EngagementProductIdProperty, criteria.EngagementProductId);
            base.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Reached from NewProduct through DataPortal.Create. It runs the same steps as
        /// Child_Create, so the object starts in the same state whether it is created as a root or
        /// as a child.
        /// </summary>
        [RunLocal()]
        protected void DataPortal_Create(CriteriaNewProduct criteria)
        {
            base.InitializeIdentityFields();
            InitializeLists();
            LoadProperty(CustomerIdProperty, criteria.CustomerId);
            LoadProperty(EngagementIdProperty, criteria.EngagementId);
            LoadProperty(EngagementProductIdProperty, criteria.EngagementProductId);
            base.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Identity fields and lists are reset before the row is copied in, so every field has a
        /// value. Rules are checked last so they see the loaded values rather than the defaults.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            this.Fetch(reader);
            base.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Copies one reader row into the fields with LoadProperty, which sets values without
        /// running rules or raising change notifications. Identity fields read an id column plus
        /// one or two name columns. Some properties read a column with a different name, such as
        /// StandardPrice from StandardCost and NegotiatedPrice from NegotiatedCost.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {


            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty(EngagementIdProperty, reader.GetGuid("EngagementId"));
            LoadProperty(EngagementProductIdProperty, reader.GetGuid("EngagementProductId"));
            LoadProperty(ProductIdProperty, reader.GetIdentityField("ProductId", "ProductName"));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(ProductDateProperty, reader.GetSmartDate("ProductDate"));
            LoadProperty(StandardPriceProperty, reader.GetNullableDecimal("StandardCost"));
            LoadProperty(FixedCostProperty, reader.GetBoolean("FixedCost"));
            LoadProperty(QuantityProperty, reader.GetNullableDecimal("Quantity"));
            LoadProperty(NegotiatedPriceProperty, reader.GetNullableDecimal("NegotiatedCost"));
            LoadProperty(EngagementFixedProperty, reader.GetBoolean("EngagementFixed"));
            LoadProperty(BilledProperty, reader.GetBoolean("Billed"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
            LoadProperty(RevenueMethodProperty, reader.GetNullableKeyField("RevenueMethod", "RevenueMethodDescription"));
            LoadProperty(TotalRevenueProperty, reader.GetNullableDecimal("TotalRevenue"));
            LoadProperty(PpcProperty, reader.GetNullableDecimal("PPC"));
            LoadProperty(RevTentProperty, reader.GetNullableDecimal("RevTent"));
            LoadProperty(RevPrevProperty, reader.GetNullableDecimal("RevPrev"));
            LoadProperty(RevPrevDateProperty, reader.GetSmartDate("RevPrevDate"));
            LoadProperty(RevRecProperty, reader.GetNullableDecimal("RevRec"));
            LoadProperty(RevRecDateProperty, reader.GetSmartDate("RevRecDate"));
            LoadProperty(DrGLProperty, reader.GetIdentityField("DrGL", "DrGLDescription"));
            LoadProperty(CrGLProperty, reader.GetIdentityField("CrGL", "CrGLDescription"));
            LoadProperty(RevAdjProperty, reader.GetNullableDecimal("RevAdj"));
            LoadProperty(RRUpdateProperty, reader.GetBoolean("RRUpdate"));

            LoadProperty(ProductNegotiatedCostProperty, reader.GetDecimal("ProductNegotiatedCost"));
            LoadProperty(ProjectIdProperty, reader.GetNullableIdentityField("ProjectId", "ProjectName", "ProjectAlterName"));
            LoadProperty(ShipToWorkLocationGroupIdProperty, reader.GetIdentityField("ShipToWorkLocationGroupId", "WorkLocationGroup"));
            LoadProperty(ShipToWorkLocationIdProperty, reader.GetIdentityField("ShipToWorkLocationId", "WorkLocation"));
            LoadProperty(SplitBillPercentProperty, reader.GetDecimal("SplitBillPercent"));
            LoadProperty(InvoicedQuantityProperty, reader.GetDecimal("InvoicedQuantity"));
            LoadProperty(CapitalProperty, reader.GetBoolean("Capital"));
            LoadProperty(DoNotInvoiceProperty, reader.GetBoolean("DoNotInvoice"));
            LoadProperty(ParentEngagementProductIdProperty, reader.GetIdentityField("ParentEngagementProductId", "ParentProductName", "ParentDescription"));
            // The source column is ParentDate. This is the only place the read-only
            // ParentProductDate gets a value.
            LoadProperty(ParentProductDateProperty, reader.GetSmartDate("ParentDate"));
            LoadProperty(ProductUnitCostProperty, reader.GetNullableDecimal("ProductUnitCost"));
            LoadProperty(ProductCurrencyProperty, reader.GetString("ProductCurrency"));
            LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "resourcename", "resourcealternatename"));
            LoadProperty(RTReRunProperty, reader.GetNullableBoolean("RTReRun"));

            // EngagementProduct Task Link Properties
            LoadProperty(AllowTaskLinkProperty, reader.GetBoolean("AllowTaskLink"));
            LoadProperty(IsLinkedToTaskProperty, reader.GetBoolean("IsLinkedToTask"));
            // BillableStatus is read as a code field, a string key with a description, not as a
            // GUID identity field.
            LoadProperty(BillableStatusProperty, reader.GetCodeField("BillableStatus", "BillableStatusDescription"));
            LoadProperty(invoiceGLAIdProperty, reader.GetNullableIdentityField("InvoiceGLAId", "InvoiceGLA"));
        }



        /// <summary>
        /// Sets CreatedBy to the logged-in user, opens its own connection, and calls the insert
        /// procedure once with every saved column plus an XML document of the child lists' changes.
        /// The GlobalContext entry must convert to a GUID string; otherwise the Guid conversion
        /// throws before any database work.
        /// </summary>
        protected void Child_Insert()
        {
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            SqlDatabase dbMngr = CPUtilities.CreateDatabase();


            // The command is bound to this explicitly opened connection, and the using block
            // disposes the connection even when the procedure throws.
            using (SqlConnection connection = (SqlConnection)dbMngr.CreateConnection())
            {
                connection.Open();
                try
                {
                    using (var command = CPUtilities.GetStoredProcCommand(dbMngr, "daEngagementProduct_Insert"))
                    {
                        command.Connection = connection;

                        dbMngr.AddInParameter(command, "@CustomerId", System.Data.DbType.Guid, this.ReadProperty(CustomerIdProperty));
                        dbMngr.AddInParameter(command, "@EngagementId", System.Data.DbType.Guid, this.ReadProperty(EngagementIdProperty));
                        dbMngr.AddInParameter(command, "@EngagementProductId", System.Data.DbType.Guid, this.ReadProperty(EngagementProductIdProperty));

                        // SmartDate fields such as ProductDate go through DBValue, which turns an
                        // empty date into a database null. Nullable decimals and booleans are
                        // passed as they are.
                        dbMngr.AddInParameter(command, "@ProductId", System.Data.DbType.Guid, this.ReadProperty(ProductIdProperty).DBValue);
                        dbMngr.AddInParameter(command, "@Comments", System.Data.DbType.String, this.ReadProperty(CommentsProperty));
                        dbMngr.AddInParameter(command, "@ProductDate", System.Data.DbType.DateTime, this.ReadProperty(ProductDateProperty).DBValue);
                        dbMngr.AddInParameter(command, "@StandardCost", System.Data.DbType.Decimal, this.ReadProperty(StandardPriceProperty));
                        dbMngr.AddInParameter(command, "@FixedCost", System.Data.DbType.Boolean, this.ReadProperty(FixedCostProperty));
                        dbMngr.AddInParameter(command, "@Quantity", System.Data.DbType.Decimal, this.ReadProperty(QuantityProperty));
                        dbMngr.AddInParameter(command, "@NegotiatedCost", System.Data.DbType.Decimal, this.ReadProperty(NegotiatedPriceProperty));
                        dbMngr.AddInParameter(command, "@Billed", System.Data.DbType.Boolean, this.ReadProperty(BilledProperty));
                        dbMngr.AddInParameter(command, "@CreatedBy", System.Data.DbType.Guid, this.ReadProperty(CreatedByProperty).DBValue);
                        dbMngr.AddInParameter(command, "@Deleted", System.Data.DbType.Boolean, this.ReadProperty(DeletedProperty));
                        // A null field object has no DBValue to read, so a null parameter is sent.
                        // Child_Update sends 0 in the same case.
                        if (this.ReadProperty(RevenueMethodProperty) == null)
                        {
                            dbMngr.AddInParameter(command, "@RevenueMethod", System.Data.DbType.Int32, null);
                        }
                        else
                        {
                            dbMngr.AddInParameter(command, "@RevenueMethod", System.Data.DbType.Int32, this.ReadProperty(RevenueMethodProperty).DBValue);
                        }
                        // TotalRevenue is typed Currency on both save paths; the other money
                        // fields are typed Decimal.
                        dbMngr.AddInParameter(command, "@TotalRevenue", System.Data.DbType.Currency, this.ReadProperty(TotalRevenueProperty));
                        dbMngr.AddInParameter(command, "@Ppc", System.Data.DbType.Decimal, this.ReadProperty(PpcProperty));
                        dbMngr.AddInParameter(command, "@RevTent", System.Data.DbType.Decimal, this.ReadProperty(RevTentProperty));
                        dbMngr.AddInParameter(command, "@RevPrev", System.Data.DbType.Decimal, this.ReadProperty(RevPrevProperty));
                        dbMngr.AddInParameter(command, "@RevPrevDate", System.Data.DbType.DateTime, this.ReadProperty(RevPrevDateProperty).DBValue);
                        dbMngr.AddInParameter(command, "@RevRec", System.Data.DbType.Decimal, this.ReadProperty(RevRecProperty));
                        dbMngr.AddInParameter(command, "@RevRecDate", System.Data.DbType.DateTime, this.ReadProperty(RevRecDateProperty).DBValue);
                        dbMngr.AddInParameter(command, "@DrGL", System.Data.DbType.Guid, this.ReadProperty(DrGLProperty).DBValue);
                        dbMngr.AddInParameter(command, "@CrGL", System.Data.DbType.Guid, this.ReadProperty(CrGLProperty).DBValue);
                        dbMngr.AddInParameter(command, "@RevAdj", System.Data.DbType.Decimal, this.ReadProperty(RevAdjProperty));
                        dbMngr.AddInParameter(command, "@RRUpdate", System.Data.DbType.Boolean, this.ReadProperty(RRUpdateProperty));

                        dbMngr.AddInParameter(command, "@ProductNegotiatedCost", System.Data.DbType.Decimal, this.ReadProperty(ProductNegotiatedCostProperty));

                        // Same null guard as RevenueMethod, but here the null case sends a null
                        // parameter on both insert and update.
                        if (this.ReadProperty(ProjectIdProperty) == null)
                            dbMngr.AddInParameter(command, "@ProjectId", System.Data.DbType.Guid, null);
                        else
                            dbMngr.AddInParameter(command, "@ProjectId", System.Data.DbType.Guid, this.ReadProperty(ProjectIdProperty).DBValue);
                        dbMngr.AddInParameter(command, "@ShipToWorkLocationGroupId", System.Data.DbType.Guid, this.ReadProperty(ShipToWorkLocationGroupIdProperty).DBValue);
                        dbMngr.AddInParameter(command, "@ShipToWorkLocationId", System.Data.DbType.Guid, this.ReadProperty(ShipToWorkLocationIdProperty).DBValue);
                        dbMngr.AddInParameter(command, "@SplitBillPercent", System.Data.DbType.Decimal, this.ReadProperty(SplitBillPercentProperty));
                        dbMngr.AddInParameter(command, "@InvoicedQuantity", System.Data.DbType.Decimal, this.ReadProperty(InvoicedQuantityProperty));
                        dbMngr.AddInParameter(command, "@Capital", System.Data.DbType.Boolean, this.ReadProperty(CapitalProperty));
                        dbMngr.AddInParameter(command, "@DoNotInvoice", System.Data.DbType.Boolean, this.ReadProperty(DoNotInvoiceProperty));
                        dbMngr.AddInParameter(command, "@ParentEngagementProductId", System.Data.DbType.Guid, this.ReadProperty(ParentEngagementProductIdProperty).DBValue);
                        dbMngr.AddInParameter(command, "@ResourceId", System.Data.DbType.Guid, this.ReadProperty(ResourceIdProperty).DBValue);
                        dbMngr.AddInParameter(command, "@RTReRun", System.Data.DbType.Boolean, this.ReadProperty(RTReRunProperty));

                        // EngagementProduct Task Link Properties
                        dbMngr.AddInParameter(command, "@AllowTaskLink", System.Data.DbType.Boolean, this.ReadProperty(AllowTaskLinkProperty));
                        dbMngr.AddInParameter(command, "@BillableStatus", System.Data.DbType.String, this.ReadProperty(BillableStatusProperty).DBValue);
                        dbMngr.AddInParameter(command, "@InvoiceGLAId", System.Data.DbType.Guid, this.ReadProperty(invoiceGLAIdProperty).DBValue);

                        // Starts with an empty root element. UpdateChildren passes this document
                        // and a null to the child update methods, so the child lists work against
                        // it. That call must come before the document is wrapped below, or the
                        // procedure receives only the bare root.
                        XmlDocument productDoc = new XmlDocument();
                        productDoc.LoadXml("<root/>");

                        //Child Objects

                        //Update Fields for each child object
                        FieldManager.UpdateChildren(new object[] { productDoc, null });


                        // The finished document is read through an XmlNodeReader into a SqlXml
                        // value and sent as one Xml parameter alongside the row columns.
                        using (XmlNodeReader nodeReader = new XmlNodeReader(productDoc))
                        {
                            dbMngr.AddInParameter(command, "@XmlChildObjects", System.Data.DbType.Xml, new System.Data.SqlTypes.SqlXml(nodeReader));
                        }

                        // The row and the child data go in one procedure call. The catch block
                        // rethrows, so any failure reaches the caller unchanged.
                        command.ExecuteNonQuery();
                    }
                }
                catch (Exception)
                {
                    throw;
                }
                connection.Close();
            }
        }

        protected void Child_Update()
        {
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid?(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()))));
            SqlDatabase dbMngr = CPUtilities.CreateDatabase();

            using (SqlConnection connection = (SqlConnection)dbMngr.CreateConnection())
            {
                connection.Open();
                try
                {
                    using (var command = CPUtilities.GetStoredProcCommand(dbMngr, "daEngagementProduct_Update"))
                    {
                        command.Connection = connection;

                        dbMngr.AddInParameter(command, "@CustomerId", System.Data.DbType.Guid, this.ReadProperty(CustomerIdProperty));
                        dbMngr.AddInParameter(command, "@EngagementId", System.Data.DbType.Guid, this.ReadProperty(EngagementIdProperty));
                        dbMngr.AddInParameter(command, "@EngagementProductId", System.Data.DbType.Guid, this.ReadProperty(EngagementProductIdProperty));

                        dbMngr.AddInParameter(command, "@ProductId", System.Data.DbType.Guid, this.ReadProperty(ProductIdProperty).DBValue);
                        dbMngr.AddInParameter(command, "@Comments", System.Data.DbType.String, this.ReadProperty(CommentsProperty));
                        dbMngr.AddInParameter(command, "@ProductDate", System.Data.DbType.DateTime, this.ReadProperty(ProductDateProperty).DBValue);
                        dbMngr.AddInParameter(command, "@StandardCost", System.Data.DbType.Decimal, this.ReadProperty(StandardPriceProperty));
                        dbMngr.AddInParameter(command, "@FixedCost", System.Data.DbType.Boolean, this.ReadProperty(FixedCostProperty));
                        dbMngr.AddInParameter(command, "@Quantity", System.Data.DbType.Decimal, this.ReadProperty(QuantityProperty));
                        dbMngr.AddInParameter(command, "@NegotiatedCost", System.Data.DbType.Decimal, this.ReadProperty(NegotiatedPriceProperty));
                        dbMngr.AddInParameter(command, "@Billed", System.Data.DbType.Boolean, this.ReadProperty(BilledProperty));
                        dbMngr.AddInParameter(command, "@UpdatedBy", System.Data.DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
                        dbMngr.AddInParameter(command, "@Deleted", System.Data.DbType.Boolean, this.ReadProperty(DeletedProperty));
                        if (this.ReadProperty(RevenueMethodProperty) == null)
                        {
                            // With no revenue method, the update sends 0 rather than the null used
                            // on insert. HasRevProducts excludes both values.
                            dbMngr.AddInParameter(command, "@RevenueMethod", System.Data.DbType.Int32, 0);
                        }
                        else
                        {
                            dbMngr.AddInParameter(command, "@RevenueMethod", System.Data.DbType.Int32, this.ReadProperty(RevenueMethodProperty).DBValue);
                        }
                        dbMngr.AddInParameter(command, "@TotalRevenue", System.Data.DbType.Currency, this.ReadProperty(TotalRevenueProperty));
                        dbMngr.AddInParameter(command, "@Ppc", System.Data.DbType.Decimal, this.ReadProperty(PpcProperty));
                        dbMngr.AddInParameter(command, "@RevTent", System.Data.DbType.Decimal, this.ReadProperty(RevTentProperty));
                        dbMngr.AddInParameter(command, "@RevPrev", System.Data.DbType.Decimal, this.ReadProperty(RevPrevProperty));
                        dbMngr.AddInParameter(command, "@RevPrevDate", System.Data.DbType.DateTime, this.ReadProperty(RevPrevDateProperty).DBValue);
                        dbMngr.AddInParameter(command, "@RevRec", System.Data.DbType.Decimal, this.ReadProperty(RevRecProperty));
                        dbMngr.AddInParameter(command, "@RevRecDate", System.Data.DbType.DateTime, this.ReadProperty(RevRecDateProperty).DBValue);
                        dbMngr.AddInParameter(command, "@DrGL", System.Data.DbType.Guid, this.ReadProperty(DrGLProperty).DBValue);
                        dbMngr.AddInParameter(command, "@CrGL", System.Data.DbType.Guid, this.ReadProperty(CrGLProperty).DBValue);
                        dbMngr.AddInParameter(command, "@RevAdj", System.Data.DbType.Decimal, this.ReadProperty(RevAdjProperty));
                        dbMngr.AddInParameter(command, "@RRUpdate", System.Data.DbType.Boolean, this.ReadProperty(RRUpdateProperty));

                        dbMngr.AddInParameter(command, "@ProductNegotiatedCost", System.Data.DbType.Decimal, this.ReadProperty(ProductNegotiatedCostProperty));

                        if (this.ReadProperty(ProjectIdProperty) == null)
                            dbMngr.AddInParameter(command, "@ProjectId", System.Data.DbType.Guid, null);
                        else
                            dbMngr.AddInParameter(command, "@ProjectId", System.Data.DbType.Guid, this.ReadProperty(ProjectIdProperty).DBValue);
                        dbMngr.AddInParameter(command, "@ShipToWorkLocationGroupId", System.Data.DbType.Guid, this.ReadProperty(ShipToWorkLocationGroupIdProperty).DBValue);
                        dbMngr.AddInParameter(command, "@ShipToWorkLocationId", System.Data.DbType.Guid, this.ReadProperty(ShipToWorkLocationIdProperty).DBValue);
                        dbMngr.AddInParameter(command, "@SplitBillPercent", System.Data.DbType.Decimal, this.ReadProperty(SplitBillPercentProperty));
                        dbMngr.AddInParameter(command, "@InvoicedQuantity", System.Data.DbType.Decimal, this.ReadProperty(InvoicedQuantityProperty));
                        dbMngr.AddInParameter(command, "@Capital", System.Data.DbType.Boolean, this.ReadProperty(CapitalProperty));
                        dbMngr.AddInParameter(command, "@DoNotInvoice", System.Data.DbType.Boolean, this.ReadProperty(DoNotInvoiceProperty));
                        dbMngr.AddInParameter(command, "@ParentEngagementProductId", System.Data.DbType.Guid, this.ReadProperty(ParentEngagementProductIdProperty).DBValue);
                        dbMngr.AddInParameter(command, "@ResourceId", System.Data.DbType.Guid, this.ReadProperty(ResourceIdProperty).DBValue);
                        dbMngr.AddInParameter(command, "@RTReRun", System.Data.DbType.Boolean, this.ReadProperty(RTReRunProperty));

                        // EngagementProduct Task Link Properties
                        dbMngr.AddInParameter(command, "@AllowTaskLink", System.Data.DbType.Boolean, this.ReadProperty(AllowTaskLinkProperty));
                        dbMngr.AddInParameter(command, "@BillableStatus", System.Data.DbType.String, this.ReadProperty(BillableStatusProperty).DBValue);
                        dbMngr.AddInParameter(command, "@InvoiceGLAId", System.Data.DbType.Guid, this.ReadProperty(invoiceGLAIdProperty).DBValue);

                        // Same child-document step as on insert: an empty root, UpdateChildren,
                        // then wrapping the document as an Xml parameter.
                        XmlDocument productDoc = new XmlDocument();
                        productDoc.LoadXml("<root/>");

                        //Child Objects

                        //Update Fields for each child object
                        FieldManager.UpdateChildren(new object[] { productDoc, null });

                        using (XmlNodeReader nodeReader = new XmlNodeReader(productDoc))
                        {
                            dbMngr.AddInParameter(command, "@XmlChildObjects", System.Data.DbType.Xml, new System.Data.SqlTypes.SqlXml(nodeReader));
                        }

                        command.ExecuteNonQuery();
                    }
                }
                catch (Exception)
                {
                    throw;
                }
                connection.Close();
            }
        }

        /// <summary>
        /// Deletes this object's own row by wrapping its EngagementProductId in the criteria that
        /// Child_Delete expects.
        /// </summary>
        protected void Child_DeleteSelf()
        {
            Child_Delete(new SingleCriteria<ProductEntity, Guid>(ReadProperty(EngagementProductIdProperty)));
        }

        /// <summary>
        /// Sets UpdatedBy to the logged-in user and sends only that value and the key from the
        /// criteria to the delete procedure. The object's other fields and child lists take no part
        /// in the delete.
        /// </summary>
        protected void Child_Delete(SingleCriteria<ProductEntity, Guid> criteria)
        {
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid?(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()))));
            SqlDatabase dbMngr = CPUtilities.CreateDatabase();

            using (SqlConnection connection = (SqlConnection)dbMngr.CreateConnection())
            {
                connection.Open();
                using (var command = CPUtilities.GetStoredProcCommand(dbMngr, "daEngagementProduct_Delete"))
                {
                    command.Connection = connection;
                    dbMngr.AddInParameter(command, "@EngagementProductId", System.Data.DbType.Guid, criteria.Value);
                    dbMngr.AddInParameter(command, "@updatedBy", System.Data.DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
                    command.ExecuteNonQuery();
                }
                connection.Close();
            }
        }

        public static void MilestoneAutoAdd(Guid EngagementProductID, Guid FixedFeeID, string Name, bool Frequency, int Number, int RevenueMethod, DateTime StartDate, decimal BillingAmount, Guid DrGL, Guid CrGL)
        {
            Guid PersonnelId = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());

            SqlDatabase dbMngr = CPUtilities.CreateDatabase();

            using (SqlConnection connection = (SqlConnection)dbMngr.CreateConnection())
            {
                connection.Open();
                using (var command = CPUtilities.GetStoredProcCommand(dbMngr, "EngagementMileStoneAutoAdd"))
                {
                    command.Connection = connection;
                    dbMngr.AddInParameter(command, "@EngagementProductID", System.Data.DbType.Guid, EngagementProductID);
                    dbMngr.AddInParameter(command, "@FixedFeeID", System.Data.DbType.Guid, FixedFeeID);
                    dbMngr.AddInParameter(command, "@Name", System.Data.DbType.String, Name);
                    dbMngr.AddInParameter(command, "@Frequency", System.Data.DbType.Boolean, Frequency);
                    dbMngr.AddInParameter(command, "@Number", System.Data.DbType.Int32, Number);
                    dbMngr.AddInParameter(command, "@RevenueMethod", System.Data.DbType.Int32, RevenueMethod);
                    dbMngr.AddInParameter(command, "@StartDate", System.Data.DbType.DateTime, StartDate);
                    dbMngr.AddInParameter(command, "@BillingAmount", System.Data.DbType.Decimal, BillingAmount);
                    dbMngr.AddInParameter(command, "@DrGL", System.Data.DbType.Guid, DrGL);
                    dbMngr.AddInParameter(command, "@CrGL", System.Data.DbType.Guid, CrGL);
                    dbMngr.AddInParameter(command, "@CreatedBy", System.Data.DbType.Guid, PersonnelId);
                    command.ExecuteNonQuery();
                }
                connection.Close();
            }
        }


        /// <summary>
        /// Returns true when at least one engagement product row for the engagement is not deleted.
        /// The id arrives as a string and is parsed here, so a null or non-GUID value throws before
        /// the query runs. TOP 1 stops at the first match. NOLOCK reads without waiting on locks,
        /// so uncommitted rows can count.
        /// </summary>
        public static bool HasEngagementProducts(string sEngagementId)
        {
            bool hasProduct = false;

            SqlDatabase dbMgr = CPUtilities.CreateDatabase();

            System.Text.StringBuilder sb = new System.Text.StringBuilder();

            sb.Append("SELECT TOP 1 EngagementID FROM EngagementProduct  WITH (NOLOCK) WHERE  EngagementID = @engagementId AND Deleted = 0");

            using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(dbMgr, sb.ToString()))
            {
                    dbMgr.AddInParameter(command, "@engagementId", System.Data.DbType.Guid, new Guid(sEngagementId));
                // The reader is disposed with the using block. A true result from Read means a
                // matching row exists, and false returns the initial false.
                using (CPSafeDataReader dr = new CPSafeDataReader(dbMgr.ExecuteReader(command)))
                {
                    if (dr.Read()) hasProduct = true;
                    return hasProduct;
                }
            }
        }

        /// <summary>
        /// Same existence check as HasEngagementProducts, limited to rows whose RevRec column is
        /// not null.
        /// </summary>
        public static bool HasRecognizedProducts(string sEngagementId)
        {
            bool hasProduct = false;

            SqlDatabase dbMgr = CPUtilities.CreateDatabase();

            System.Text.StringBuilder sb = new System.Text.StringBuilder();

            sb.Append("SELECT TOP 1 EngagementID FROM EngagementProduct  WITH (NOLOCK) WHERE  EngagementID = @engagementId AND Deleted = 0 AND RevRec IS NOT NULL");

            using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(dbMgr, sb.ToString()))
            {                
                    dbMgr.AddInParameter(command, "@engagementId", System.Data.DbType.Guid, new Guid(sEngagementId));
                using (CPSafeDataReader dr = new CPSafeDataReader(dbMgr.ExecuteReader(command)))
                {
                    if (dr.Read()) hasProduct = true;
                    return hasProduct;
                }
            }
        }

        /// <summary>
        /// Same existence check, limited to rows where Billed is 1.
        /// </summary>
        public static bool HasInvoicedProducts(string sEngagementId)
        {
            bool hasProduct = false;

            SqlDatabase dbMgr = CPUtilities.CreateDatabase();

            System.Text.StringBuilder sb = new System.Text.StringBuilder();

            sb.Append("SELECT TOP 1 EngagementID FROM EngagementProduct  WITH (NOLOCK) WHERE  EngagementID = @engagementId AND Deleted = 0 AND Billed = 1");

            using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(dbMgr, sb.ToString()))
            {                
                    dbMgr.AddInParameter(command, "@engagementId", System.Data.DbType.Guid, new Guid(sEngagementId));
                using (CPSafeDataReader dr = new CPSafeDataReader(dbMgr.ExecuteReader(command)))
                {
                    if (dr.Read()) hasProduct = true;
                    return hasProduct;
                }
            }
        }

        /// <summary>
        /// Same existence check, limited to rows with a revenue method that is neither null nor 0.
        /// The 0 case matches what Child_Update stores when no method is set.
        /// </summary>
        public static bool HasRevProducts(string sEngagementId)
        {
            bool hasProduct = false;

            SqlDatabase dbMgr = CPUtilities.CreateDatabase();

            System.Text.StringBuilder sb = new System.Text.StringBuilder();

            sb.Append("SELECT TOP 1 EngagementID FROM EngagementProduct  WITH (NOLOCK) WHERE EngagementID = @engagementId AND Deleted = 0 AND RevenueMethod <> '0' AND RevenueMethod IS NOT NULL");

            using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(dbMgr, sb.ToString()))
            {
                dbMgr.AddInParameter(command, "@engagementId", System.Data.DbType.Guid, new Guid(sEngagementId));
                using (CPSafeDataReader dr = new CPSafeDataReader(dbMgr.ExecuteReader(command)))
                {
                    if (dr.Read()) hasProduct = true;
                    return hasProduct;
                }
            }
        }

        #endregion

        #region CPBusinessRules
        /// <summary>
        /// Object-level rule, with no primary property, that checks money limits and negative
        /// combinations across Quantity, NegotiatedPrice and ProductNegotiatedCost. Each failing
        /// check adds its own error result, so one run can report several.
        /// </summary>
        private class ValidateNegativeValueRule : CPBusinessRule
        {

            public string ProductCaption { get; private set; }

            /// <summary>
            /// Gives the base rule a null property, an empty string, the caption and -9. The
            /// caption is also kept for the message placeholder in the last check.
            /// </summary>
            public ValidateNegativeValueRule(string productCaption) : base(null, string.Empty, productCaption, -9)
            {
                this.ProductCaption = productCaption;
            }

            override protected void Execute(Csla.Rules.IRuleContext context)
            {
                ProductEntity product = (ProductEntity)context.Target;
                // Upper limit on NegotiatedPrice alone. A null price skips this check, and no
                // lower limit is tested here.
                if (product.NegotiatedPrice != null && product.NegotiatedPrice > 999999999999.9999M)
                {
                    PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings(new string[] { "98129" });
                    string errorMessage = pageContentNameValueList.GetPageContentValue(pageContentNameValueList.GetPageContentValue("98129"), "999999999999.9999");
                    context.AddErrorResult(errorMessage);
                }

                if (product.Quantity != null && product.NegotiatedPrice != null)
                {
                    // Breaks when both are negative, for example Quantity -2 with price -5. A
                    // single negative side, such as -2 with 5, passes.
                    if (product.Quantity < 0 && product.NegotiatedPrice < 0)
                    {
                        string errorMessage = PageContentNameValueList.GetStrings(new string[] { "92319" })
                            .GetPageContentValue("92319");
                        context.AddErrorResult(errorMessage);
                    }
                    // Extended-amount limit. Quantity 1,000,000 times price 1,000,000 is
                    // 1,000,000,000,000, which is above 999,999,999,999.99, so an error is added.
                    // A large negative product is not limited here.
                    if ((product.Quantity * product.NegotiatedPrice) > 999999999999.99M)
                    {
                        PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings(new string[] { "98130" });
                        string errorMessage = pageContentNameValueList.GetPageContentValue(pageContentNameValueList.GetPageContentValue("98130"), "999999999999.99");
                        context.AddErrorResult(errorMessage);
                    }
                }

                //if negative vlue lets tell them
                if (product.Quantity != null && product.ProductNegotiatedCost != null)
                {
                    // The same both-negative test against ProductNegotiatedCost, with the product
                    // caption placed in the message.
                    if (product.Quantity < 0 && product.ProductNegotiatedCost<0)
                        {
                            string errorMessage = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings(new string[] { "99160" })
                                          .GetPageContentValue("99160", ProductCaption);
                            context.AddErrorResult(errorMessage);
                        }

                }


            }
        }


        /*
         * validates the split billing override data. For enhancement 47223 - Billing split dynamic ui
         */
        private class ValidateSplitBillingOverrideRule : CPBusinessRule
        {
            public string ProductCaption { get; private set; }
            public ValidateSplitBillingOverrideRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
                this.ProductCaption = fieldCaption;
            }

            /// <summary>
            /// Adds nothing unless ExternalClient is true and the product is dirty and not deleted.
            /// The branches build a single message string, possibly from several parts, which
            /// becomes one error at the end.
            /// </summary>
            override protected void Execute(Csla.Rules.IRuleContext context)
            {
                ProductEntity product = (ProductEntity)context.Target;

                // Enforce split bill validations only when edited and saved from Product form
                if (product.ExternalClient && product.IsDirty && !product.IsDeleted)
                {
                    String errMessage = string.Empty;

                    // Ensure flat split bill overrides are not present when the product has invoice lines
                    // Select case applicable only when enhancement is switched off
                    if (product.Billed && product.SplitBillOverrides.IsDirty)
                    {
                        // A billed product with pending override edits gets this message alone,
                        // and the count and totals checks below are skipped.
                        errMessage = PageContentNameValueList.GetStrings(new string[] { "56397" }).GetPageContentValue("56397", ProductCaption);
                    }
                    else if ((product.SplitBillOverrides.Count() > 0))
                    {
                        // Only one split bill overrides allowed if DoNotInvoice - TRUE, else fail
                        if (product.DoNotInvoice)
                        {
                            // With DoNotInvoice set, any override count above zero produces this
                            // message, and the totals checks are skipped.
                            errMessage = PageContentNameValueList.GetStrings(new string[] { "56398" }).GetPageContentValue("56398", ProductCaption);
                        }
                        else
                        {
                            // split bill enabled
                            PageContentNameValueList pageContent = PageContentNameValueList.GetStrings(new string[] { "56399", "56400", "56401" });
                            // The first override's SplitByAmount flag sets the mode for the whole
                            // list. First cannot fail here because the count was checked above.
                            bool isSplitByAmount = product.SplitBillOverrides.First().SplitByAmount;

                            // Ensure at least one Split Bill Override line item has data.
                            foreach (ProductSplitBillOverrideEntity item in product.SplitBillOverrides)
                            {
                                var value = isSplitByAmount ? item.Percentage : item.Amount;

                                if (value > 0)
                                {
                                    errMessage = pageContent.GetPageContentValue("56399", ProductCaption) + " ";
                                    break;
                                }
                            }

                            // In amount mode the summed amounts are compared with the extended
                            // cost. Otherwise the percentages must sum to exactly 100, so three
                            // lines of 33.33 (99.99) fail. Each part ends with a space so several
                            // can be joined in one message.
                            if (isSplitByAmount)
                            {
                                // if split by amount, Sum of the split bill amounts should match with the total engagement product cost
                                decimal totalSplitAmount = product.SplitBillOverrides.Sum(t => Convert.ToDecimal(t.Amount));
                                // Rounds to two places with the default banker's rounding. For
                                // example, 3 × 33.335 = 100.005 rounds to 100.00, so amounts of 50
                                // and 50 match. A null Quantity or price makes the target 0.
                                if (((totalSplitAmount) != Math.Round(Convert.ToDecimal(product.Quantity * product.NegotiatedPrice), 2)))
                                {
                                    errMessage += pageContent.GetPageContentValue("56400", ProductCaption) + " ";
                                }
                            }
                            else if (product.SplitBillOverrides.Sum(t => Convert.ToDecimal(t.Percentage)) != 100)
                            {
                                // if split by percentage, Sum of the split bill percentages should be 100 Percent
                                errMessage += pageContent.GetPageContentValue("56401");
                            }
                        }
                    }

                    // Only a non-empty message becomes an error result, so passing every check
                    // leaves the rule without a result.
                    if (errMessage != string.Empty)
                    {
                        context.AddErrorResult(errMessage);
                    }
                }
            }
        }
        #endregion
        #region CriteriaObject
        /// <summary>
        /// Carries the customer, engagement and new row key from NewProduct to the create methods.
        /// It is serializable and holds its values in registered properties; the internal accessors
        /// limit construction to this assembly.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaNewProduct : CPCriteriaBase<CriteriaNewProduct>
        {
            public static readonly PropertyInfo<Guid> EngagementProductIdProperty = RegisterProperty<Guid>(c => c.EngagementProductId);
            internal Guid EngagementProductId
            {
                get
                {
                    return ReadProperty(EngagementProductIdProperty);
                }
                set
                {
                    LoadProperty(EngagementProductIdProperty, value);
                }
            }

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get
                {
                    return ReadProperty(EngagementIdProperty);
                }
                set
                {
                    LoadProperty(EngagementIdProperty, value);
                }
            }

            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get
                {
                    return ReadProperty(CustomerIdProperty);
                }
                set
                {
                    LoadProperty(CustomerIdProperty, value);
                }
            }
            internal CriteriaNewProduct() : base() { }
            /// <summary>
            /// Sets all three keys through the internal setters, which store the values with
            /// LoadProperty.
            /// </summary>
            internal CriteriaNewProduct(Guid customerId, Guid engagementId, Guid newEngagementProductId)
                : base()
            {
                this.CustomerId = customerId;
                this.EngagementId = engagementId;
                this.EngagementProductId = newEngagementProductId;
            }
        }
        #endregion

        #region "Property Definitions"

        /// <summary>
        /// Gets and sets the CustomerId.
        /// </summary>
        /// <value>The CustomerId.</value>
        public static readonly Csla.PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);

        /// <summary>
        /// Gets and sets the EngagementId.
        /// </summary>
        /// <value>The EngagementId.</value>
        public static readonly Csla.PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(p => p.EngagementId);

        /// <summary>
        /// Gets and sets the EngagementProductId.
        /// </summary>
        /// <value>The EngagementProductId.</value>
        public static readonly Csla.PropertyInfo<Guid> EngagementProductIdProperty = RegisterProperty<Guid>(p => p.EngagementProductId);

        /// <summary>
        /// Gets and sets the ProductId.
        /// </summary>
        /// <value>The ProductId.</value>
        public static readonly Csla.PropertyInfo<IdentityField<Guid>> ProductIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ProductId);

        /// <summary>
        /// Gets and sets the Comments.
        /// </summary>
        /// <value>The Comments.</value>
        public static readonly Csla.PropertyInfo<string> CommentsProperty = RegisterProperty<string>(p => p.Comments);

        /// <summary>
        /// Gets and sets the ProductDate.
        /// </summary>
        /// <value>The ProductDate.</value>
        public static readonly Csla.PropertyInfo<SmartDate> ProductDateProperty = RegisterProperty<SmartDate>(p => p.ProductDate);

        /// <summary>
        /// Gets and sets the StandardPrice.
        /// </summary>
        /// <value>The StandardPrice.</value>
        public static readonly Csla.PropertyInfo<decimal?> StandardPriceProperty = RegisterProperty<decimal?>(p => p.StandardPrice);

        /// <summary>
        /// Gets and sets the FixedCost.
        /// </summary>
        /// <value>The FixedCost.</value>
        public static readonly Csla.PropertyInfo<bool> FixedCostProperty = RegisterProperty<bool>(p => p.FixedCost);

        /// <summary>
        /// Gets and sets the Quantity.
        /// </summary>
        /// <value>The Quantity.</value>
        public static readonly Csla.PropertyInfo<decimal?> QuantityProperty = RegisterProperty<decimal?>(p => p.Quantity);

        /// <summary>
        /// Gets and sets the NegotiatedPrice.
        /// </summary>
        /// <value>The NegotiatedPrice.</value>
        public static readonly Csla.PropertyInfo<decimal?> NegotiatedPriceProperty = RegisterProperty<decimal?>(p => p.NegotiatedPrice);

        /// <summary>
        /// Gets and sets the EngagementFixed.
        /// </summary>
        /// <value>The EngagementFixed.</value>
        public static readonly Csla.PropertyInfo<bool> EngagementFixedProperty = RegisterProperty<bool>(p => p.EngagementFixed);

        /// <summary>
        /// Gets and sets the Billed.
        /// </summary>
        /// <value>The Billed.</value>
        public static readonly Csla.PropertyInfo<bool> BilledProperty = RegisterProperty<bool>(p => p.Billed);

        /// <summary>
        /// Gets and sets the CreatedOn.
        /// </summary>
        /// <value>The CreatedOn.</value>
        public static readonly Csla.PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);

        /// <summary>
        /// Gets and sets the CreatedBy.
        /// </summary>
        /// <value>The CreatedBy.</value>
        public static readonly Csla.PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);

        /// <summary>
        /// Gets and sets the UpdatedOn.
        /// </summary>
        /// <value>The UpdatedOn.</value>
        public static readonly Csla.PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);

        /// <summary>
        /// Gets and sets the UpdatedBy.
        /// </summary>
        /// <value>The UpdatedBy.</value>
        public static readonly Csla.PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);

        /// <summary>
        /// Gets and sets the Deleted.
        /// </summary>
        /// <value>The Deleted.</value>
        public static readonly Csla.PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);

        /// <summary>
        /// Gets and sets the RevenueMethod.
        /// </summary>
        /// <value>The RevenueMethod.</value>
        public static readonly Csla.PropertyInfo<IdentityField<int?>> RevenueMethodProperty = RegisterProperty<IdentityField<int?>>(p => p.RevenueMethod);

        /// <summary>
        /// Gets and sets the TotalRevenue.
        /// </summary>
        /// <value>The TotalRevenue.</value>
        public static readonly Csla.PropertyInfo<decimal?> TotalRevenueProperty = RegisterProperty<decimal?>(p => p.TotalRevenue);

        /// <summary>
        /// Gets and sets the Ppc.
        /// </summary>
        /// <value>The Ppc.</value>
        public static readonly Csla.PropertyInfo<decimal?> PpcProperty = RegisterProperty<decimal?>(p => p.Ppc);

        /// <summary>
        /// Gets and sets the RevTent.
        /// </summary>
        /// <value>The RevTent.</value>
        public static readonly Csla.PropertyInfo<decimal?> RevTentProperty = RegisterProperty<decimal?>(p => p.RevTent);

        /// <summary>
        /// Gets and sets the RevPrev.
        /// </summary>
        /// <value>The RevPrev.</value>
        public static readonly Csla.PropertyInfo<decimal?> RevPrevProperty = RegisterProperty<decimal?>(p => p.RevPrev);

        /// <summary>
        /// Gets and sets the RevPrevDate.
        /// </summary>
        /// <value>The RevPrevDate.</value>
        public static readonly Csla.PropertyInfo<SmartDate> RevPrevDateProperty = RegisterProperty<SmartDate>(p => p.RevPrevDate);

        /// <summary>
        /// Gets and sets the RevRec.
        /// </summary>
        /// <value>The RevRec.</value>
        public static readonly Csla.PropertyInfo<decimal?> RevRecProperty = RegisterProperty<decimal?>(p => p.RevRec);

        /// <summary>
        /// Gets and sets the RevRecDate.
        /// </summary>
        /// <value>The RevRecDate.</value>
        public static readonly Csla.PropertyInfo<SmartDate> RevRecDateProperty = RegisterProperty<SmartDate>(p => p.RevRecDate);

        /// <summary>
        /// Gets and sets the DrGL.
        /// </summary>
        /// <value>The DrGL.</value>
        public static readonly Csla.PropertyInfo<IdentityField<Guid>> DrGLProperty = RegisterProperty<IdentityField<Guid>>(p => p.DrGL);

        /// <summary>
        /// Gets and sets the CrGL.
        /// </summary>
        /// <value>The CrGL.</value>
        public static readonly Csla.PropertyInfo<IdentityField<Guid>> CrGLProperty = RegisterProperty<IdentityField<Guid>>(p => p.CrGL);

        /// <summary>
        /// Gets and sets the RevAdj.
        /// </summary>
        /// <value>The RevAdj.</value>
        public static readonly Csla.PropertyInfo<decimal?> RevAdjProperty = RegisterProperty<decimal?>(p => p.RevAdj);

        /// <summary>
        /// Gets and sets the RRUpdate.
        /// </summary>
        /// <value>The RRUpdate.</value>
        public static readonly Csla.PropertyInfo<bool> RRUpdateProperty = RegisterProperty<bool>(p => p.RRUpdate);

        /// <summary>
        /// Gets and sets the ProductNegotiatedCost.
        /// </summary>
        /// <value>The ProductNegotiatedCost.</value>
        public static readonly Csla.PropertyInfo<decimal> ProductNegotiatedCostProperty = RegisterProperty<decimal>(p => p.ProductNegotiatedCost);

        /// <summary>
        /// Gets and sets the ProjectId.
        /// </summary>
        /// <value>The ProjectId.</value>
        public static readonly Csla.PropertyInfo<IdentityField<Guid?>> ProjectIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ProjectId);

        /// <summary>
        /// Gets and sets the ShipToWorkLocationGroupId.
        /// </summary>
        /// <value>The ShipToWorkLocationGroupId.</value>
        public static readonly Csla.PropertyInfo<IdentityField<Guid>> ShipToWorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ShipToWorkLocationGroupId);

        /// <summary>
        /// Gets and sets the ShipToWorkLocationId.
        /// </summary>
        /// <value>The ShipToWorkLocationId.</value>
        public static readonly Csla.PropertyInfo<IdentityField<Guid>> ShipToWorkLocationIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ShipToWorkLocationId);

        /// <summary>
        /// Gets and sets the SplitBillPercent.
        /// </summary>
        /// <value>The SplitBillPercent.</value>
        public static readonly Csla.PropertyInfo<decimal> SplitBillPercentProperty = RegisterProperty<decimal>(p => p.SplitBillPercent);

        /// <summary>
        /// Gets and sets the InvoicedQuantity.
        /// </summary>
        /// <value>The InvoicedQuantity.</value>
        public static readonly Csla.PropertyInfo<decimal> InvoicedQuantityProperty = RegisterProperty<decimal>(p => p.InvoicedQuantity);

        /// <summary>
        /// Gets and sets the Capital.
        /// </summary>
        /// <value>The Capital.</value>
        public static readonly Csla.PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(p => p.Capital);

        /// <summary>
        /// Gets and sets the DoNotInvoice.
        /// </summary>
        /// <value>The DoNotInvoice.</value>
        public static readonly Csla.PropertyInfo<bool> DoNotInvoiceProperty = RegisterProperty<bool>(p => p.DoNotInvoice);

        /// <summary>
        /// Gets and sets the ParentEngagementProductId.
        /// </summary>
        /// <value>The ParentEngagementProductId.</value>
        public static readonly Csla.PropertyInfo<IdentityField<Guid>> ParentEngagementProductIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ParentEngagementProductId);

        /// <summary>
        /// Gets and sets the ParentProductDate.
        /// </summary>
        /// <value>The ParentProductDate.</value>
        public static readonly Csla.PropertyInfo<SmartDate> ParentProductDateProperty = RegisterProperty<SmartDate>(p => p.ParentProductDate);

        /// <summary>
        /// Gets and sets the ResourceId.
        /// </summary>
        /// <value>The ResourceId.</value>
        public static readonly Csla.PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.ResourceId);

        /// <summary>
        /// Gets the ProductUnitCost.
        /// </summary>
        /// <value>The ProductUnitCost.</value>
        public static readonly Csla.PropertyInfo<Decimal?> ProductUnitCostProperty = RegisterProperty<Decimal?>(c => c.ProductUnitCost);

        /// <summary>
        /// Backs the read-only ProductCurrency. Only Fetch loads it, and neither save method sends
        /// it.
        /// </summary>
        public static readonly Csla.PropertyInfo<string> ProductCurrencyProperty = RegisterProperty<string>(c => c.ProductCurrency);

        public static readonly Csla.PropertyInfo<bool?> RTReRunProperty = RegisterProperty<bool?>(c => c.RTReRun);

        #region EngagementProduct Link Properties

        public static readonly Csla.PropertyInfo<bool> AllowTaskLinkProperty = RegisterProperty<bool>(c => c.AllowTaskLink);
        /// <summary>
        /// Loaded only by Fetch; the matching public property has no setter and no save parameter.
        /// </summary>
        public static readonly Csla.PropertyInfo<bool> IsLinkedToTaskProperty = RegisterProperty<bool>(c => c.IsLinkedToTask);
        /// <summary>
        /// Holds a string code with a description, loaded through GetCodeField and sent through its
        /// DBValue.
        /// </summary>
        public static readonly Csla.PropertyInfo<IdentityField<string>> BillableStatusProperty = RegisterProperty<IdentityField<string>>(c => c.BillableStatus);
        /// <summary>
        /// The field name starts in lower case but registers the InvoiceGLAId property. The
        /// accessors and the save methods refer to the field by this name.
        /// </summary>
        public static readonly Csla.PropertyInfo<IdentityField<Guid?>> invoiceGLAIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.InvoiceGLAId);

        #endregion

        /// <summary>
        /// Gets and sets the Milestones.
        /// </summary>
        /// <value>The Milestones.</value>
        public static readonly PropertyInfo<ProductMilestoneEntityList> MilestonesProperty = RegisterProperty<ProductMilestoneEntityList>(c => c.Milestones);

        /// <summary>
        /// Gets and sets the Split Bill Overrides.
        /// </summary>
        /// <value>The Split Bill Overrides.</value>
        public static readonly PropertyInfo<ProductSplitBillOverrideEntityList> SplitBillOverridesProperty = RegisterProperty<ProductSplitBillOverrideEntityList>(c => c.SplitBillOverrides);

        #endregion
    }
}
