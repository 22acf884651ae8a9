using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Csla;
using Csla.Core;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.BusinessServices.Shared;
using Albezo.BusinessServices.TeamFolder;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;

namespace Albezo.BusinessServices.Product
{
/// <summary>
/// ProductEntity (editable root object).<br />
/// This is dependant on the ProductTeam collection and the Service Level Agreement list.
/// </summary>
[Serializable()]
public class ProductEntity : CPBusinessBase<ProductEntity>, IMetadata
{
    #region " Business Properties and Methods "

    public static readonly PropertyInfo<System.Guid> ProductIdProperty = RegisterProperty<System.Guid>(p => p.ProductId);
    /// <summary>
    /// Gets the Product record id.
    /// </summary>
    /// <value>A <see cref="System.Guid" />representing the Product record id.</value>
    public System.Guid ProductId
    {
        get { return GetProperty(ProductIdProperty); }
        set { SetProperty(ProductIdProperty, value); }
    }

    public static readonly PropertyInfo<string> ProductNameProperty = RegisterProperty<string>(p => p.ProductName);
    /// <summary>
    /// Gets or sets the Product Name.
    /// </summary>
    /// <value>A <see cref="System.String" />representing the Product Name.</value>
    public string ProductName
    {
        get { return GetProperty(ProductNameProperty); }
        set { SetProperty(ProductNameProperty, value); }
    }

    public static readonly PropertyInfo<string> ProductDescriptionProperty = RegisterProperty<string>(p => p.ProductDescription);
    /// <summary>
    /// Gets or sets the Product Description.
    /// </summary>
    /// <value>A <see cref="System.String" />representing the Product Description.</value>
    public string ProductDescription
    {
        get { return GetProperty(ProductDescriptionProperty); }
        set { SetProperty(ProductDescriptionProperty, value); }
    }

    public static readonly PropertyInfo<string> ProductDetailDescriptionProperty = RegisterProperty<string>(p => p.ProductDetailDescription);
    /// <summary>
    /// Gets or sets the Product Detail Description.
    /// </summary>
    /// <value>A <see cref="System.String" />representing the Product Detail Description.</value>
    public string ProductDetailDescription
    {
        get { return GetProperty(ProductDetailDescriptionProperty); }
        set { SetProperty(ProductDetailDescriptionProperty, value); }
    }

    public static readonly PropertyInfo<IdentityField<System.Guid>> ProductStatusProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.ProductStatus);
    /// <summary>
    /// Gets or sets the Product Status.
    /// </summary>
    /// <value>A <see cref="System.Guid" />representing the Product Status.</value>
    public IdentityField<System.Guid> ProductStatus
    {
        get { return GetProperty(ProductStatusProperty); }
        set { SetProperty(ProductStatusProperty, value); }
    }

    public static readonly PropertyInfo<string> ProductNumberProperty = RegisterProperty<string>(p => p.ProductNumber);
    /// <summary>
    /// Gets or sets the Product Number.
    /// </summary>
    /// <value>A <see cref="System.String" />representing the Product Number.</value>
    public string ProductNumber
    {
        get { return GetProperty(ProductNumberProperty); }
        set { SetProperty(ProductNumberProperty, value); }
    }

    public static readonly PropertyInfo<SmartDate> ProductOpenDateProperty = RegisterProperty<SmartDate>(p => p.ProductOpenDate);
    /// <summary>
    /// Gets or sets the Product Open Date.
    /// </summary>
    /// <value>A <see cref="System.DateTime" /> representing the Product Open Date.</value>
    public SmartDate ProductOpenDate
    {
        get { return GetProperty(ProductOpenDateProperty); }
        set { SetProperty(ProductOpenDateProperty, value); }
    }

    public static readonly PropertyInfo<SmartDate> ProductCloseDateProperty = RegisterProperty<SmartDate>(p => p.ProductCloseDate);
    /// <summary>
    /// Gets or sets the Product Close Date.
    /// </summary>
    /// <value>A <see cref="System.DateTime" />representing the Product Close Date.</value>
    public SmartDate ProductCloseDate
    {
        get { return GetProperty(ProductCloseDateProperty); }
        set { SetProperty(ProductCloseDateProperty, value); }
    }

    public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> ProductManagerProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(p => p.ProductManager);
    /// <summary>
    /// Gets or sets the Product Manager.
    /// </summary>
    /// <value>A <see cref="System.Guid" />representing the Product Manager.</value>
    public IdentityField<System.Nullable<System.Guid>> ProductManager
    {
        get { return GetProperty(ProductManagerProperty); }
        set { SetProperty(ProductManagerProperty, value); }
    }

    public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> ProductDevelopersProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(p => p.ProductDevelopers);
    /// <summary>
    /// Gets or sets the Product Developers.
    /// </summary>
    /// <value>A <see cref="System.Guid" />representing one of the Product Developers.</value>
    public IdentityField<System.Nullable<System.Guid>> ProductDevelopers
    {
        get { return GetProperty(ProductDevelopersProperty); }
        set { SetProperty(ProductDevelopersProperty, value); }
    }

    public static readonly PropertyInfo<decimal> ProductUnitCostProperty = RegisterProperty<decimal>(p => p.ProductUnitCost);
    /// <summary>
    /// Gets or sets the Product Unit Cost.
    /// </summary>
    /// <value>A <see cref="System.Decimal" />representing the Product Unit Cost.</value>
    public decimal ProductUnitCost
    {
        get { return GetProperty(ProductUnitCostProperty); }
        set { SetProperty(ProductUnitCostProperty, value); }
    }

    public static readonly PropertyInfo<Boolean> ProductFixedUnitCostProperty = RegisterProperty<Boolean>(p => p.ProductFixedUnitCost);
    /// <summary>
    /// Gets or sets the Product Fixed Unit Cost flag.
    /// </summary>
    /// <value>A <see cref="System.Boolean" />representing the Product Fixed Unit Cost flag.</value>
    public bool ProductFixedUnitCost
    {
        get { return GetProperty(ProductFixedUnitCostProperty); }
        set { SetProperty(ProductFixedUnitCostProperty, value); }
    }

    public static readonly PropertyInfo<IdentityField<string>> ProductCurrencyProperty = RegisterProperty<IdentityField<string>>(p => p.ProductCurrency);
    /// <summary>
    /// Gets or sets the Product Currency.
    /// </summary>
    /// <value>A <see cref="System.String" />representing the Product Currency.</value>
    public IdentityField<string> ProductCurrency
    {
        get { return GetProperty(ProductCurrencyProperty); }
        set { SetProperty(ProductCurrencyProperty, value); }
    }

    public static readonly PropertyInfo<Boolean> ConvertOnCurrChgProperty = RegisterProperty<Boolean>(p => p.ConvertOnCurrChg);

    /// <summary>
    /// Gets or sets the currency convert on change flag.
    /// </summary>
    /// <value>A <see cref="System.Boolean" />representing the currency convert on change flag.</value>
    public bool ConvertOnCurrChg
    {
        get { return GetProperty(ConvertOnCurrChgProperty); }
        set { SetProperty(ConvertOnCurrChgProperty, value); }
    }

    public static readonly PropertyInfo<System.DateTime> CreatedOnProperty = RegisterProperty<System.DateTime>(p => p.CreatedOn);
    /// <summary>
    /// Gets the date the record was created on.
    /// </summary>
    /// <value>A <see cref="System.DateTime" />representing the date the record was created on.</value>
    public System.DateTime CreatedOn
    {
        get { return GetProperty(CreatedOnProperty); }
        set { SetProperty(CreatedOnProperty, value); }
    }

    public static readonly PropertyInfo<IdentityField<System.Guid>> CreatedByProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CreatedBy);
    /// <summary>
    /// Gets the id of the person who created this record.
    /// </summary>
    /// <value>A <see cref="System.Guid" />representing the id of the person who created this record.</value>
    public IdentityField<System.Guid> CreatedBy
    {
        get { return GetProperty(CreatedByProperty); }
        set { SetProperty(CreatedByProperty, value); }
    }

    public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
    /// <summary>
    /// Gets the last date the record was updated on.
    /// </summary>
    /// <value>A <see cref="System.DateTime" />representing the last date the record was updated on.</value>
    public SmartDate UpdatedOn
    {
        get { return GetProperty(UpdatedOnProperty); }
        set { SetProperty(UpdatedOnProperty, value); }
    }

    public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> UpdatedByProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(p => p.UpdatedBy);
    /// <summary>
    /// Gets the id of the person who last updated this record.
    /// </summary>
    /// <value>A <see cref="System.Guid" />representing the id of the person who last updated this record.</value>
    public IdentityField<System.Nullable<System.Guid>> UpdatedBy
    {
        get { return GetProperty(UpdatedByProperty); }
        set { SetProperty(UpdatedByProperty, value); }
    }

    public static readonly PropertyInfo<Boolean> DeletedProperty = RegisterProperty<Boolean>(p => p.Deleted);
    /// <summary>
    /// Gets the Product delete flag.
    /// </summary>
    /// <value>A <see cref="System.Boolean" />representing the Product delete flag.</value>
    public bool Deleted
    {
        get { return GetProperty(DeletedProperty); }
        set { SetProperty(DeletedProperty, value); }
    }

    public static readonly PropertyInfo<Boolean> ShowOnOppProperty = RegisterProperty<Boolean>(p => p.ShowOnOpp);
    /// <summary>
    /// Gets or sets whether the Product is available for use on Opportunities.
    /// </summary>
    /// <value>A <see cref="System.Boolean" />representing whether the Product is available for use on Opportunities.</value>
    public bool ShowOnOpp
    {
        get { return GetProperty(ShowOnOppProperty); }
        set { SetProperty(ShowOnOppProperty, value); }
    }

    public static readonly PropertyInfo<Boolean> ShowOnEngProperty = RegisterProperty<Boolean>(p => p.ShowOnEng);
    /// <summary>
    /// Gets or sets whether the Product is available for use on Engagements.
    /// </summary>
    /// <value>A <see cref="System.Boolean" />representing whether the Product is available for use on Engagements.</value>
    public bool ShowOnEng
    {
        get { return GetProperty(ShowOnEngProperty); }
        set { SetProperty(ShowOnEngProperty, value); }
    }

    public static readonly PropertyInfo<Boolean> ShowOnReqProperty = RegisterProperty<Boolean>(p => p.ShowOnReq);
    /// <summary>
    /// Gets or sets whether the Product is available for use on Requests.
    /// </summary>
    /// <value>A <see cref="System.Boolean" />representing whether the Product is available for use on Requests.</value>
    public bool ShowOnReq
    {
        get { return GetProperty(ShowOnReqProperty); }
        set { SetProperty(ShowOnReqProperty, value); }
    }

    public static readonly PropertyInfo<Boolean> AvailToGuestProperty = RegisterProperty<Boolean>(p => p.AvailToGuest);
    /// <summary>
    /// Gets or sets whether the Product is available to guests.
    /// </summary>
    /// <value>A <see cref="System.Boolean" />representing whether the Product is available to guests.</value>
    public bool AvailToGuest
    {
        get { return GetProperty(AvailToGuestProperty); }
        set { SetProperty(AvailToGuestProperty, value); }
    }

    public static readonly PropertyInfo<IdentityField<System.Guid>> ProductCategoryIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.ProductCategoryId);
    /// <summary>
    /// Gets or sets the Category Id.
    /// </summary>
    /// <value>A <see cref="System.Guid" />representing the Category Id.</value>
    public IdentityField<System.Guid> ProductCategoryId
    {
        get { return GetProperty(ProductCategoryIdProperty); }
        set { SetProperty(ProductCategoryIdProperty, value); }
    }

    public static readonly PropertyInfo<System.Guid> DR_RevRec_GLProperty = RegisterProperty<System.Guid>(p => p.DR_RevRec_GL);
    /// <summary>
    /// Gets the Dr RevRec GL Key.
    /// </summary>
    /// <value>A <see cref="System.Guid" />representing the Dr RevRec GL Key.</value>
    public System.Guid DR_RevRec_GL
    {
        // Read-only: set only from the database on fetch and never written back by insert or
        // update.
        get { return GetProperty(DR_RevRec_GLProperty); }
    }

    public static readonly PropertyInfo<System.Guid> CR_RevRec_GLProperty = RegisterProperty<System.Guid>(p => p.CR_RevRec_GL);
    /// <summary>
    /// Gets the Cr RevRec GL Key.
    /// </summary>
    /// <value>A <see cref="System.Guid" />representing the Cr RevRec GL Key.</value>
    public System.Guid CR_RevRec_GL
    {
        get { return GetProperty(CR_RevRec_GLProperty); }
    }

    public static readonly PropertyInfo<System.Guid> WorkgroupIdProperty = RegisterProperty<System.Guid>(p => p.WorkgroupId);
    /// <summary>
    /// Gets the Workgroup of the Product.
    /// </summary>
    /// <value>A <see cref="System.Guid" />representing the Workgroup of the Product.</value>
    public System.Guid WorkgroupId
    {
        // Read-only: set only on fetch and never sent in insert or update.
        get { return GetProperty(WorkgroupIdProperty); }
    }

    public static readonly PropertyInfo<KnowledgeManagementAttachmentList> AttachmentsProperty = RegisterProperty<KnowledgeManagementAttachmentList>(p => p.ProductAttachments);
    public KnowledgeManagementAttachmentList ProductAttachments
    {
        get
        {
            // Attachments are loaded on first read only, keyed by the "Product" entity name and
            // this product's id; a new product gets whatever list that lookup returns for its id.
            if (!FieldManager.FieldExists(AttachmentsProperty))
            {
                Guid id = base.ReadProperty<Guid>(ProductIdProperty);
                LoadProperty(AttachmentsProperty, KnowledgeManagementAttachmentList.GetKnowledgeManagementAttachments("Product", id));
                // Raises change notice because the field was filled outside SetProperty, which
                // does not notify.
                OnPropertyChanged(AttachmentsProperty);
            }
            return GetProperty(AttachmentsProperty);
        }
    }

    public static readonly PropertyInfo<ProductTeamEntityList> ProductTeamProperty = RegisterProperty<ProductTeamEntityList>(p => p.ProductTeam);
    /// <summary>
    /// Gets or sets the product team entity list.
    /// </summary>
    /// <value>A <see cref="ProductTeamEntityList" />product team entity list.</value>
    public ProductTeamEntityList ProductTeam
    {
        get { return GetProperty(ProductTeamProperty); }
        set { SetProperty(ProductTeamProperty, value); }
    }

    public static readonly PropertyInfo<ProductSLAList> ProductSLAInfoProperty = RegisterProperty<ProductSLAList>(p => p.ProductSLA);
    /// <summary>
    /// Gets the product Service Level Agreement list.
    /// </summary>
    /// <value>A <see cref="ProductSLAList" />product Service Level Agreement list.</value>
    public ProductSLAList ProductSLA
    {
        get
        {
            // The service level agreement list is loaded on first read only and then cached in the
            // field manager for the life of this object.
            if (!FieldManager.FieldExists(ProductSLAInfoProperty))
            {
                Guid pId = base.ReadProperty(ProductIdProperty);
                LoadProperty(ProductSLAInfoProperty, ProductSLAList.GetProductSLAList(pId));
                OnPropertyChanged(ProductSLAInfoProperty);
            }
            return GetProperty(ProductSLAInfoProperty);
        }
    }

    public static readonly PropertyInfo<ProductCurrencyEntityList> ProductCurrenciesProperty = RegisterProperty<ProductCurrencyEntityList>(p => p.ProductCurrencies);
    /// <summary>
    /// Gets or sets the product currency entity list.
    /// </summary>
    /// <value>A <see cref="ProductCurrencyEntityList" />product currency entity list.</value>
    public ProductCurrencyEntityList ProductCurrencies
    {
        get
        {
            return GetProperty(ProductCurrenciesProperty);
        }
        set
        {
            SetProperty(ProductCurrenciesProperty, value);
        }
    }

    public MetaDataEntityList MetaData
    {
        // A new cache lookup is made on every read, so callers should keep the result instead of
        // reading this property in a loop.
        get
        {
            // Always get the latest data.
            return new MetadataCache().Get("ProductEntity");
        }
    }

    public static readonly PropertyInfo<TeamFolderEntityList> TeamFoldersProperty = RegisterProperty<TeamFolderEntityList>(p => p.TeamFolders);
    public TeamFolderEntityList TeamFolders
    {
        get
        {
            // Team folders are loaded on first read only, keyed by the "PRD" entity code and this
            // product's id.
            if (!FieldManager.FieldExists(TeamFoldersProperty))
            {
                Guid productId = base.ReadProperty(ProductIdProperty);
                LoadProperty(TeamFoldersProperty,
                             TeamFolderEntityList.GetTeamFoldersByEntity("PRD", productId));
                OnPropertyChanged(TeamFoldersProperty);
            }
            return GetProperty(TeamFoldersProperty);
        }
    }
    #endregion

    #region " Validation Rules "

    /// <summary>
    /// Adds the business rules.
    /// </summary>
    protected override void AddBusinessRules()
    {
        base.AddBusinessRules();

        // These ids are looked up as page content: "91630" and "63179" label the currency and cost
        // rules, "97664" and "98771" are the messages of the two custom rules.
        MobileList<string> pageContentIds = new MobileList<string>();

        pageContentIds.Add("63179");
        pageContentIds.Add("91630");
        pageContentIds.Add("97664");
        pageContentIds.Add("98771");

        BusinessRulesLoaderCommand loaderCommand;
        // Page content and metadata are loaded together, so both the labels and the
        // metadata-driven rules come from one call.
        loaderCommand = BusinessRulesLoaderCommand.Execute(pageContentIds, "ProductEntity");
        AddRules(loaderCommand.PageContent, loaderCommand.MetaData);
    }

    private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
    {
        // With no metadata, the metadata-driven rules are not added and the others still are.
        if (metaData != null)
        {
            metaData.AddMetaDataRules(BusinessRules, FieldManager);
        }

        // All rules below depend on page content; when it is null none of them, including the
        // currency and date checks, is registered.
        if (pc != null)
        {
            // A currency code holds at most three characters.
            BusinessRules.AddRule(new StringMaxLengthRule(ProductCurrencyProperty, pc.GetPageContentValue("91630"), 3));

            string strParameterLabel = pc.GetPageContentValue("63179");
            // Cost must lie within plus or minus one trillion, both bounds inclusive, for example
            // 999999999999.99 passes and 1000000000001 fails.
            BusinessRules.AddRule(new MaxValueRule<decimal>(ProductUnitCostProperty, strParameterLabel,
                1000000000000M));
            BusinessRules.AddRule(new MinValueRule<decimal>(ProductUnitCostProperty, strParameterLabel,
                -1000000000000M));

            BusinessRules.AddRule(new ValidateCostCurrencyRule());
            BusinessRules.AddRule(new ValidateDatesRule());
        }
    }

    /// <summary>
    /// Object-level rule: a nonzero cost, positive or negative, needs a currency; a zero cost needs
    /// none.
    /// </summary>
    private class ValidateCostCurrencyRule : CPBusinessRule
    {
        public ValidateCostCurrencyRule() : base(null, string.Empty, string.Empty, -9)
        {
        }

        protected override void Execute(Csla.Rules.IRuleContext context)
        {
            ProductEntity p = (ProductEntity)context.Target;
            if (p.ProductUnitCost != 0)
            {
                // Both null and empty currency ids count as missing.
                if (string.IsNullOrEmpty(p.ProductCurrency.Id))
                {
                    string strLabel = PageContentNameValueList.GetStrings(new string[] { "97664" }).GetPageContentValue("97664");
                    context.AddErrorResult(strLabel);
                }
            }
        }
    }

    /// <summary>
    /// Object-level rule: when both dates are set, the open date may not be after the close date;
    /// equal dates pass, and a missing date skips the check.
    /// </summary>
    private class ValidateDatesRule : CPBusinessRule
    {
        public ValidateDatesRule() : base(null, string.Empty, string.Empty, -9)
        {
        }

        protected override void Execute(Csla.Rules.IRuleContext context)
        {
            ProductEntity p = (ProductEntity)context.Target;
            if (!p.ProductOpenDate.IsEmpty)
            {
                if (!p.ProductCloseDate.IsEmpty)
                {
                    if (p.ProductOpenDate > p.ProductCloseDate)
                    {
                        string strLabel = PageContentNameValueList.GetStrings(new string[] { "98771" }).GetPageContentValue("98771");
                        context.AddErrorResult(strLabel);
                    }
                }
            }
        }
    }
    #endregion " Validation Rules "

    #region " Factory Methods "

    /// <summary>
    /// Initializes a new instance of the <see cref="ProductEntity"/> class.
    /// </summary>
    public ProductEntity()
    {
        // IEditableObject is turned off so data binding does not begin and cancel edits on this
        // object on its own.
        DisableIEditableObject = true;
    }

    /// <summary>
    /// Factory method. Creates a new <see cref="ProductEntity" /> object.
    /// </summary>
    /// <returns>A reference to the created <see cref="ProductEntity" />.</returns>
    public static ProductEntity NewProduct()
    {
        // A fresh Guid is made here, so the product id is fixed on the client before the first
        // save.
        return DataPortal.Create<ProductEntity>(new SingleCriteria<ProductEntity, Guid>(Guid.NewGuid()));
    }

    /// <summary>
    /// Factory method. Creates a new <see cref="ProductEntity" /> object.
    /// </summary>
    /// <returns>A reference to the created <see cref="ProductEntity" />.</returns>
    public static ProductEntity NewProduct(Guid newProductId)
    {
        return DataPortal.Create<ProductEntity>(new SingleCriteria<ProductEntity, Guid>(newProductId));
    }

    /// <summary>
    /// Factory method. Creates a new <see cref="ProductEntity" /> object.
    /// </summary>
    /// <returns>A reference to the created <see cref="ProductEntity" />.</returns>
    public static ProductEntity CreateFromProductCategory(Guid newProductId, Guid categoryId)
    {
        return DataPortal.Create<ProductEntity>(new CriteriaCreateFromProductCategory(newProductId, categoryId));
    }

    /// <summary>
    /// Factory method. Loads a <see cref="ProductEntity" /> object based on given parameters.
    /// </summary>
    /// <param name="id">A <see cref="System.Guid" /> containing the Product's id which may be stored in the session.</param>
    /// <returns>A reference to the fetched <see cref="ProductEntity" />.</returns>
    public static ProductEntity GetProduct(Guid id)
    {
        return DataPortal.Fetch<ProductEntity>(new SingleCriteria<ProductEntity, Guid>(id));
    }

    /// <summary>
    /// Factory method. Loads a <see cref="ProductEntity" /> object based on given parameters.
    /// </summary>
    /// <param name="productName">A <see cref="string" /> containing the Product name.</param>
    /// <returns>A reference to the fetched <see cref="ProductEntity" />.</returns>
    public static ProductEntity GetProductByName(string productName)
    {
        return DataPortal.Fetch<ProductEntity>(new SingleCriteria<ProductEntity, String>(productName));
    }

    /// <summary>
    /// Factory method. Deletes a <see cref="ProductEntity" /> object, based on given parameters.
    /// </summary>
    /// <param name="id">A <see cref="System.Guid" /> containing the value of the id of the Product to delete.</param>
    public static void DeleteProduct(Guid id)
    {
        DataPortal.Delete<ProductEntity>(new SingleCriteria<ProductEntity, Guid>(id));
    }

    /// <summary>
    /// Loads default values for the <see cref="ProductEntity" /> object's properties.
    /// </summary>
    protected void InitializeReferenceTypeProperties()
    {
        // Identity fields are initialised first so the lists and defaults below are loaded onto an
        // object whose identity properties are not null.
        base.InitializeIdentityFields();

        // Cost starts at zero, which keeps ValidateCostCurrencyRule from demanding a currency on a
        // new product.
        LoadProperty(ProductUnitCostProperty, 0.00M);

        // Empty SmartDates mean "no date"; they are written to the database through DBValue and
        // skipped by ValidateDatesRule.
        LoadProperty(ProductOpenDateProperty, new SmartDate());
        LoadProperty(ProductCloseDateProperty, new SmartDate());

        // Create the corrresponding ProductTeamEntityList.
        LoadProperty(ProductTeamProperty, ProductTeamEntityList.NewProductTeamList());

        // Create the corrresponding ProductCurrencyEntityList.
        LoadProperty(ProductCurrenciesProperty, ProductCurrencyEntityList.NewProductCurrencyList());
    }

    /// <summary>
    /// Same as <see cref="NewProduct()" /> but executes locally.
    /// </summary>
    [RunLocal()]
    protected void DataPortal_Create(SingleCriteria<ProductEntity, Guid> criteria)
    {
        InitializeReferenceTypeProperties();
        // Primary Key Value
        LoadProperty(ProductIdProperty, criteria.Value);
        // Rules run once at creation so a new product shows its broken rules before any edit.
        BusinessRules.CheckRules();
    }

    protected void DataPortal_Create(CriteriaCreateFromProductCategory criteria)
    {
        InitializeReferenceTypeProperties();
        // Primary Key Value
        LoadProperty(ProductIdProperty, criteria.NewProductId);
        LoadProperty(ProductCategoryIdProperty, new IdentityField<Guid>(criteria.CategoryId));
        // The category comes from the criteria as a bare id without a display name; rules run
        // afterwards so the new object reports its state at once.
        BusinessRules.CheckRules();
    }

    /// <summary>
    /// Same as <see cref="GetProduct(Guid)" /> but gets the data from the database and executes locally.
    /// </summary>
    /// <param name="criteria">A <see cref="System.Guid" /> containing the Product id to look up.</param>
    protected void DataPortal_Fetch(SingleCriteria<ProductEntity, Guid> criteria)
    {
        SqlDatabase database = CPUtilities.CreateDatabase();
        using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(database, "daProductEdit_GetPK"))
        {
            database.AddInParameter(dbCommand, "@ProductId", DbType.Guid, criteria.Value);

            // Parameters for data and language sensitive CSLA ApplicationContext variables.
            database.AddInParameter(dbCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            database.AddInParameter(dbCommand, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());

            using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
            {
                if (dr.Read())
                {
                    LoadProperty(ProductIdProperty, dr.GetGuid("ProductId"));
                    LoadProperty(ProductNameProperty, dr.GetString("ProductName"));
                    LoadProperty(ProductDescriptionProperty, dr.GetString("ProductDescription"));
                    LoadProperty(ProductDetailDescriptionProperty, dr.GetString("ProductDetailDescription"));
                    LoadProperty(ProductCategoryIdProperty, dr.GetIdentityField("ProductCategoryId", "ProductCategoryName"));
                    LoadProperty(ProductStatusProperty, dr.GetIdentityField("ProductStatus", "ProductStatusDescription"));
                    LoadProperty(ProductNumberProperty, dr.GetString("ProductNumber"));
                    LoadProperty(ProductOpenDateProperty, dr.GetSmartDate("ProductOpenDate"));
                    LoadProperty(ProductCloseDateProperty, dr.GetSmartDate("ProductCloseDate"));
                    LoadProperty(ProductManagerProperty, dr.GetNullableIdentityField("ProductManager", "ProductManagerName", "ProductManagerAltName"));
                    LoadProperty(ProductDevelopersProperty, dr.GetNullableIdentityField("ProductDevelopers", "ProductDevelopersName", "ProductDevelopersAltName"));
                    // The cost may be null in the database; the property type is a non-null
                    // decimal, so how null loads depends on GetNullableDecimal.
                    LoadProperty(ProductUnitCostProperty, dr.GetNullableDecimal("ProductUnitCost"));
                    LoadProperty(ProductFixedUnitCostProperty, dr.GetBoolean("ProductFixedUnitCost"));
                    LoadProperty(ProductCurrencyProperty, dr.GetCodeField("ProductCurrency", "ProductCurrencyDescription"));
                    // ConvertOnCurrChg and Deleted are loaded here but are not written by insert
                    // or update; Deleted changes only through the soft delete.
                    LoadProperty(ConvertOnCurrChgProperty, dr.GetBoolean("ConvertOnCurrChg"));
                    LoadProperty(DeletedProperty, dr.GetBoolean("Deleted"));
                    LoadProperty(ShowOnOppProperty, dr.GetBoolean("ShowOnOpp"));
                    LoadProperty(ShowOnEngProperty, dr.GetBoolean("ShowOnEng"));
                    LoadProperty(ShowOnReqProperty, dr.GetBoolean("ShowOnReq"));
                    LoadProperty(AvailToGuestProperty, dr.GetBoolean("AvailToGuest"));

                    LoadProperty(DR_RevRec_GLProperty, dr.GetGuid("DR_RevRec_GL"));
                    LoadProperty(CR_RevRec_GLProperty, dr.GetGuid("CR_RevRec_GL"));
                    LoadProperty(WorkgroupIdProperty, dr.GetGuid("WorkgroupId"));
                }
                else
                {
                    // An unknown id or a product the procedure filters out throws here, before any
                    // child list or audit row is read.
                    throw new RecordNotFoundException();
                }

                // The stored procedure returns result sets in a fixed order: product row, team,
                // audit row, currencies. Each NextResult advances one set, so reordering these
                // reads or adding a set to the procedure shifts every later load onto the wrong
                // data.
                dr.NextResult();
                LoadProperty(ProductTeamProperty, ProductTeamEntityList.GetProductTeamEntityList(dr));

                // Retrieve the creation and modification record.
                dr.NextResult();
                // The audit row is optional; when it is absent, the created and updated fields
                // keep their defaults and no error is raised.
                if (dr.Read())
                {
                    /* Created By */
                    LoadProperty(CreatedOnProperty, dr.GetDateTime("CreatedOn"));
                    LoadProperty(CreatedByProperty, dr.GetIdentityField("CreatedBy", "cname", "caname"));
                    /* Updated By */
                    LoadProperty(UpdatedOnProperty, dr.GetSmartDate("UpdatedOn"));
                    LoadProperty(UpdatedByProperty, dr.GetNullableIdentityField("UpdatedBy", "uname", "uaname"));
                }

                // Retrieve the currencies record.
                dr.NextResult();
                LoadProperty(ProductCurrenciesProperty, ProductCurrencyEntityList.GetProductCurrencyEntityList(dr));
            }
        }

        // Rules run after every field and child list is loaded so cross-field rules such as the
        // cost and date checks see the full state.
        BusinessRules.CheckRules();
    }

    /// <summary>
    /// Same as <see cref="GetProductByName" /> but gets the data from the database and executes locally.
    /// </summary>
    /// <param name="criteria">A <see cref="System.String" /> containing the Product name to look up.</param>
    protected void DataPortal_Fetch(SingleCriteria<ProductEntity, String> criteria)
    {
        SqlDatabase database = CPUtilities.CreateDatabase();
        using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database,
                        "SELECT ProductId FROM Product WITH (NOLOCK)  WHERE ProductName=@ProductName"))
        {
            database.AddInParameter(dbCommand, "@ProductName", DbType.String, criteria.Value);

            using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
            {
                if (dr.Read())
                {
                    Guid productId = dr.GetGuid("ProductId");
                    // A second row means the name is not unique; only exactly one match continues
                    // to the full fetch by id, so a duplicate name throws MaxRecordsException
                    // rather than picking one.
                    if (!dr.Read())
                    {
                        // Reuses the id-based fetch while this reader is still open, so the full
                        // load runs on its own command and connection; it also runs the business
                        // rule check, which this overload does not repeat.
                        DataPortal_Fetch(new SingleCriteria<ProductEntity, Guid>(productId));
                    }
                    else
                    {
                        throw new MaxRecordsException();
                    }
                }
                else
                {
                    throw new RecordNotFoundException();
                }
            }
        }
    }

    /// <summary>
    /// Same as <see cref="ProductEntity.Save" /> except executes locally.
    /// </summary>
    protected override void DataPortal_Insert()
    {
        // Both creator and updater are the logged-in user on insert; GlobalContext must hold a
        // parseable Guid under "LoggedInUser" or the Guid constructor throws before any SQL runs.
        LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
        LoadProperty(UpdatedByProperty, new IdentityField<Nullable<Guid>>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

        SqlDatabase database = CPUtilities.CreateDatabase();

        // Create the Insert command.
        StringBuilder insertSql = new StringBuilder(1024);
        insertSql.Append("INSERT INTO Product ");
        insertSql.Append("           (ProductId, ");
        insertSql.Append("            ProductCategoryId, ");
        insertSql.Append("            ProductName, ");
        insertSql.Append("            ProductDescription, ");
        insertSql.Append("            ProductStatus, ");
        insertSql.Append("            ProductNumber, ");
        insertSql.Append("            ProductOpenDate, ");
        insertSql.Append("            ProductCloseDate, ");
        insertSql.Append("            ProductManager, ");
        insertSql.Append("            ProductDevelopers, ");
        insertSql.Append("            ProductUnitCost, ");
        insertSql.Append("            ProductFixedUnitCost, ");
        insertSql.Append("            ProductCurrency, ");
        insertSql.Append("            ShowOnOpp, ");
        insertSql.Append("            ShowOnEng, ");
        insertSql.Append("            ShowOnReq, ");
        insertSql.Append("            AvailToGuest, ");
        insertSql.Append("            CreatedOn, ");
        insertSql.Append("            CreatedBy, ");
        insertSql.Append("            UpdatedOn, ");
        insertSql.Append("            UpdatedBy) ");
        insertSql.Append("VALUES     (@ProductId,@ProductCategoryId,@ProductName,@ProductDescription,@ProductStatus, ");
        insertSql.Append("            @ProductNumber,@ProductOpenDate,@ProductCloseDate,@ProductManager,@ProductDevelopers, ");
        insertSql.Append("            @ProductUnitCost,@ProductFixedUnitCost,@ProductCurrency,@ShowOnOpp,@ShowOnEng,@ShowOnReq, ");
        // GetDate() sets both timestamps on the server, so CreatedOn and UpdatedOn in this object
        // are not refreshed by the insert.
        insertSql.Append("            @AvailToGuest,GetDate(),@CreatedBy,GetDate(),@UpdatedBy)");

        using (SqlConnection cn = (SqlConnection)database.CreateConnection())
        {
            cn.Open();
            DbTransaction transaction = cn.BeginTransaction();
            try
            {
                using (DbCommand c = CPUtilities.GetSqlStringCommand(database, insertSql.ToString()))
                {
                    c.Connection = cn;
                    c.Transaction = transaction;

                    database.AddInParameter(c, "@ProductId", DbType.Guid, ReadProperty(ProductIdProperty));
                    database.AddInParameter(c, "@ProductCategoryId", DbType.Guid, ReadProperty(ProductCategoryIdProperty).Id);
                    database.AddInParameter(c, "@ProductName", DbType.String, ReadProperty(ProductNameProperty));
                    database.AddInParameter(c, "@ProductDescription", DbType.String, ReadProperty(ProductDescriptionProperty));

                    database.AddInParameter(c, "@ProductStatus", DbType.Guid, ReadProperty(ProductStatusProperty).Id);
                    database.AddInParameter(c, "@ProductNumber", DbType.String, ReadProperty(ProductNumberProperty));
                    database.AddInParameter(c, "@ProductOpenDate", DbType.DateTime, ProductOpenDate.DBValue);
                    database.AddInParameter(c, "@ProductCloseDate", DbType.DateTime, ProductCloseDate.DBValue);
                    database.AddInParameter(c, "@ProductManager", DbType.Guid, ReadProperty(ProductManagerProperty).Id);
                    database.AddInParameter(c, "@ProductDevelopers", DbType.Guid, ReadProperty(ProductDevelopersProperty).Id);

                    database.AddInParameter(c, "@ProductUnitCost", DbType.Decimal, ReadProperty(ProductUnitCostProperty));
                    // The boolean flag is sent with a decimal parameter type, so it reaches the
                    // column as 0 or 1.
                    database.AddInParameter(c, "@ProductFixedUnitCost", DbType.Decimal, ReadProperty(ProductFixedUnitCostProperty));
                    // An empty currency code is sent as null so the column holds no currency
                    // rather than an empty string.
                    database.AddInParameter(c, "@ProductCurrency", DbType.String, ReadProperty(ProductCurrencyProperty).Id == string.Empty ? null : ReadProperty(ProductCurrencyProperty).Id);

                    database.AddInParameter(c, "@ShowOnOpp", DbType.Boolean, ReadProperty(ShowOnOppProperty));
                    database.AddInParameter(c, "@ShowOnEng", DbType.Boolean, ReadProperty(ShowOnEngProperty));
                    database.AddInParameter(c, "@ShowOnReq", DbType.Boolean, ReadProperty(ShowOnReqProperty));
                    database.AddInParameter(c, "@AvailToGuest", DbType.Boolean, ReadProperty(AvailToGuestProperty));
                    database.AddInParameter(c, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                    database.AddInParameter(c, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                    c.ExecuteNonQuery();
                }

                // Update the child objects within the same transaction.
                FieldManager.UpdateChildren(transaction);

                transaction.Commit();
            }
            catch (Exception)
            {
                // Rollback then rethrow keeps the original exception; the connection is disposed
                // by the using block even though Close is skipped on this path.
                transaction.Rollback();
                throw;
            }
            cn.Close();
        }
    }

    /// <summary>
    /// Same as <see cref="ProductEntity.Save" /> except executes locally.
    /// </summary>
    protected override void DataPortal_Update()
    {
        // Only the updater is restamped; CreatedBy and CreatedOn are not in the SET list so they
        // never change after insert.
        LoadProperty(UpdatedByProperty, new IdentityField<Nullable<Guid>>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

        SqlDatabase database = CPUtilities.CreateDatabase();

        // Create the Update command.
        StringBuilder updateSql = new StringBuilder(512);
        updateSql.Append("UPDATE Product ");
        updateSql.Append("SET ProductName = @ProductName, ");
        updateSql.Append("    ProductCategoryId = @ProductCategoryId, ");
        updateSql.Append("    ProductDescription = @ProductDescription, ");
        updateSql.Append("    ProductStatus = @ProductStatus, ");
        updateSql.Append("    ProductNumber = @ProductNumber, ");
        updateSql.Append("    ProductOpenDate = @ProductOpenDate, ");
        updateSql.Append("    ProductCloseDate = @ProductCloseDate, ");
        updateSql.Append("    ProductManager = @ProductManager, ");
        updateSql.Append("    ProductDevelopers = @ProductDevelopers, ");
        updateSql.Append("    ProductUnitCost = @ProductUnitCost, ");
        updateSql.Append("    ProductFixedUnitCost = @ProductFixedUnitCost, ");
        updateSql.Append("    ProductCurrency = @ProductCurrency, ");
        updateSql.Append("    ShowOnOpp = @ShowOnOpp, ");
        updateSql.Append("    ShowOnEng = @ShowOnEng, ");
        updateSql.Append("    ShowOnReq = @ShowOnReq, ");
        updateSql.Append("    AvailToGuest = @AvailToGuest, ");
        // The server clock sets UpdatedOn; the in-memory UpdatedOn still holds the value from the
        // last fetch.
        updateSql.Append("    UpdatedOn = GetDate(), ");
        updateSql.Append("    UpdatedBy = @UpdatedBy ");
        // If no row has this id, ExecuteNonQuery affects zero rows and no error is raised here.
        updateSql.Append("WHERE ProductId = @ProductId");

        using (SqlConnection cn = (SqlConnection)database.CreateConnection())
        {
            cn.Open();
            DbTransaction transaction = cn.BeginTransaction();
            try
            {
                using (DbCommand c = CPUtilities.GetSqlStringCommand(database, updateSql.ToString()))
                {
                    c.Connection = cn;
                    c.Transaction = transaction;

                    database.AddInParameter(c, "@ProductName", DbType.String, ReadProperty(ProductNameProperty));
                    database.AddInParameter(c, "@ProductCategoryId", DbType.Guid, ReadProperty(ProductCategoryIdProperty).Id);
                    database.AddInParameter(c, "@ProductDescription", DbType.String, ReadProperty(ProductDescriptionProperty));
                    database.AddInParameter(c, "@ProductStatus", DbType.Guid, ReadProperty(ProductStatusProperty).Id);
                    database.AddInParameter(c, "@ProductNumber", DbType.String, ReadProperty(ProductNumberProperty));
                    database.AddInParameter(c, "@ProductOpenDate", DbType.DateTime, ProductOpenDate.DBValue);
                    database.AddInParameter(c, "@ProductCloseDate", DbType.DateTime, ProductCloseDate.DBValue);
                    database.AddInParameter(c, "@ProductManager", DbType.Guid, ReadProperty(ProductManagerProperty).Id);
                    database.AddInParameter(c, "@ProductDevelopers", DbType.Guid, ReadProperty(ProductDevelopersProperty).Id);
                    database.AddInParameter(c, "@ProductUnitCost", DbType.Decimal, ReadProperty(ProductUnitCostProperty));
                    database.AddInParameter(c, "@ProductFixedUnitCost", DbType.Decimal, ReadProperty(ProductFixedUnitCostProperty));
                    // An empty currency code is sent as null so the column holds no currency
                    // rather than an empty string.
                    database.AddInParameter(c, "@ProductCurrency", DbType.String, ReadProperty(ProductCurrencyProperty).Id == string.Empty ? null : ReadProperty(ProductCurrencyProperty).Id);
                    database.AddInParameter(c, "@ShowOnOpp", DbType.Boolean, ReadProperty(ShowOnOppProperty));
                    database.AddInParameter(c, "@ShowOnEng", DbType.Boolean, ReadProperty(ShowOnEngProperty));
                    database.AddInParameter(c, "@ShowOnReq", DbType.Boolean, ReadProperty(ShowOnReqProperty));
                    database.AddInParameter(c, "@AvailToGuest", DbType.Boolean, ReadProperty(AvailToGuestProperty));
                    database.AddInParameter(c, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                    database.AddInParameter(c, "@ProductId", DbType.Guid, ReadProperty(ProductIdProperty));
                    c.ExecuteNonQuery();
                }

                // Update the child objects within the same transaction.
                FieldManager.UpdateChildren(transaction);

                transaction.Commit();
            }
            catch (Exception)
            {
                // Rollback then rethrow keeps the original exception for the caller; the using
                // block still disposes the connection.
                transaction.Rollback();
                throw;
            }
            cn.Close();
        }
    }

    /// <summary>
    /// Same as <see cref="ProductEntity.Delete" /> except executes locally.
    /// </summary>
    protected override void DataPortal_DeleteSelf()
    {
        DataPortal_Delete(new SingleCriteria<ProductEntity, Guid>(ProductId));
    }

    /// <summary>
    /// Same as <see cref="ProductEntity.Delete" /> except executes locally.
    /// </summary>
    /// <param name="criteria">A <see cref="System.Guid" /> containing the Product id to delete.</param>
    protected void DataPortal_Delete(SingleCriteria<ProductEntity, Guid> criteria)
    {
        // Stamps the current user before the soft delete so the UpdatedBy column records who
        // deleted the product.
        LoadProperty(UpdatedByProperty, new IdentityField<Nullable<Guid>>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
        SqlDatabase database = CPUtilities.CreateDatabase();

        StringBuilder commandSql = new StringBuilder(128);
        // Soft delete: the product row stays with Deleted set to 1, so it can still be read by
        // queries that ignore the flag.
        commandSql.Append("UPDATE Product ");
        commandSql.Append("SET Deleted = 1, UpdatedBy = @UpdatedBy, UpdatedOn = GetDate() ");
        commandSql.Append("WHERE ProductId = @ProductId ");

        // The two statements run on one connection but without a transaction, so if the second
        // fails the product stays flagged as deleted with its associations intact.
        using (SqlConnection cn = (SqlConnection)database.CreateConnection())
        {
            cn.Open();
            using (DbCommand c = CPUtilities.GetSqlStringCommand(database, commandSql.ToString()))
            {
                c.Connection = cn;
                database.AddInParameter(c, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                database.AddInParameter(c, "@ProductId", DbType.Guid, criteria.Value);
                c.ExecuteNonQuery();
                // Parameters are cleared so the same command can be reused for the second
                // statement without a duplicate @ProductId parameter.
                c.Parameters.Clear();
                commandSql.Length = 0;
                // Association rows are removed outright, unlike the product row which is only
                // flagged.
                c.CommandText = "DELETE FROM ProductAssociate WHERE ProductId=@ProductId";
                database.AddInParameter(c, "@ProductId", DbType.Guid, criteria.Value);
                c.ExecuteNonQuery();
            }
            cn.Close();
        }
    }

    #endregion " Factory Methods "

    #region " Criteria "
    
    /// <summary>
    /// Criteria for creating a new Product from a ProductCategory.
    /// </summary>
    [Serializable]
    protected internal class CriteriaCreateFromProductCategory : CPCriteriaBase<CriteriaCreateFromProductCategory>
    {
        public static readonly PropertyInfo<Guid> NewProductIdProperty = RegisterProperty<Guid>(c => c.NewProductId);
        internal Guid NewProductId
        {
            get { return ReadProperty(NewProductIdProperty); }
            set { LoadProperty(NewProductIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> CategoryIdProperty = RegisterProperty<Guid>(c => c.CategoryId);
        internal Guid CategoryId
        {
            get { return ReadProperty(CategoryIdProperty); }
            set { LoadProperty(CategoryIdProperty, value); }
        }

        internal CriteriaCreateFromProductCategory()
        { }

        internal CriteriaCreateFromProductCategory(Guid newProductId, Guid categoryId)
        {
            NewProductId = newProductId;
            CategoryId = categoryId;
        }
    }
    #endregion

    /// <summary>
    /// Updates the code and price of a Product Currency.
    /// </summary>
    /// <param name="ProductCurrencyId">A <see cref="System.String" /> containing the id of the Product Currency.</param>
    /// <param name="sCode">A <see cref="System.String" /> containing the currency code.</param>
    /// <param name="Price">A <see cref="System.Decimal" /> containing the Product's price.</param>
    public static void UpdProdPrice(string ProductCurrencyId, string sCode, decimal Price)
    {
        // Runs as a standalone statement outside any product transaction and outside CSLA change
        // tracking, so loaded ProductEntity objects do not see the new code and price.
        SqlDatabase database = CPUtilities.CreateDatabase();

        // Create the Update command.
        StringBuilder updateSql = new StringBuilder(128);
        updateSql.Append("UPDATE ProductCurrency ");
        updateSql.Append("SET  UpdatedBy=@UpdatedBy, UpdatedOn=getdate(), Code=@Code, Price=@Price ");
        updateSql.Append("WHERE ProductCurrencyId = @ProductCurrencyId");

        using (DbCommand c = CPUtilities.GetSqlStringCommand(database, updateSql.ToString()))
        {
            // ProductCurrencyId must be a Guid string; a null or badly formed value throws before
            // the database is called.
            database.AddInParameter(c, "@ProductCurrencyId", DbType.Guid, new Guid(ProductCurrencyId));
            database.AddInParameter(c, "@UpdatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            database.AddInParameter(c, "@Code", DbType.String, sCode);
            database.AddInParameter(c, "@Price", DbType.Decimal, Price);
            // If no row matches the id, zero rows are updated and no error is raised.
            database.ExecuteNonQuery(c);
        }
   }
}
}
