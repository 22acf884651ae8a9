/*
 * Represents one product category as a CSLA editable business object that loads, validates and
 * saves itself against the ProductCategory table. Static factory methods call the CSLA DataPortal,
 * which picks the DataPortal_Create, DataPortal_Fetch, DataPortal_Insert, DataPortal_Update or
 * DataPortal_Delete overload by operation and criteria type. Every create and fetch path ends with
 * BusinessRules.CheckRules, so broken rules show at once. Validation comes from AddBusinessRules,
 * which loads metadata and page content through a loader command, and from a nested rule that
 * checks the three code and three text fields against title definitions loaded into the object.
 * Insert and update run one SQL statement plus the child updates in one transaction, while delete
 * only flags the row, and every write stamps the user read from the LoggedInUser entry of the CSLA
 * global context.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Csla;
using Csla.Core;
using Csla.Data;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla.Rules;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Data.SqlClient;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.Product
{
    /// <summary>      
    /// Product category   
    /// </summary>      
    [Serializable]
    public class ProductCategoryEntity : CPBusinessBase<ProductCategoryEntity>, IMetadata
    {
        #region Properties

        /// <summary>
        /// Gets or sets the Product Category Id.
        /// </summary>
        /// <value>The Product Category Id.</value>
        public System.Guid ProductCategoryId
        {
            get
            {
                return GetProperty(ProductCategoryIdProperty);
            }
            set
            {
                SetProperty(ProductCategoryIdProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the Product Category Name.
        /// </summary>
        /// <value>The Product Category Name.</value>
        public string ProductCategoryName
        {
            get
            {
                return GetProperty(ProductCategoryNameProperty);
            }
            set
            {
                SetProperty(ProductCategoryNameProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the Product Category Description.
        /// </summary>
        /// <value>The Product Category Description.</value>
        public string ProductCategoryDescription
        {
            get
            {
                return GetProperty(ProductCategoryDescriptionProperty);
            }
            set
            {
                SetProperty(ProductCategoryDescriptionProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the Product Category Manager.
        /// </summary>
        /// <value>The Product Category Manager.</value>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> ProductCategoryManager
        {
            // Identity field holding a nullable Guid; fetch fills it from the id, name and
            // alternate name columns, and insert and update write only its Id.
            get
            {
                return GetProperty(ProductCategoryManagerProperty);
            }
            set
            {
                SetProperty(ProductCategoryManagerProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the Product Category Text1.
        /// </summary>
        /// <value>The Product Category Text1.</value>
        public string ProductCategoryText1
        {
            // Checked by ValueRequiredRule against title definition 3: required when that title is
            // mandatory, and limited to 255 characters.
            get
            {
                return GetProperty(ProductCategoryText1Property);
            }
            set
            {
                SetProperty(ProductCategoryText1Property, value);
            }
        }

        /// <summary>
        /// Gets or sets the Product Category Text2.
        /// </summary>
        /// <value>The Product Category Text2.</value>
        public string ProductCategoryText2
        {
            // Checked by ValueRequiredRule against title definition 4, with the same required and
            // 255-character checks as Text1.
            get
            {
                return GetProperty(ProductCategoryText2Property);
            }
            set
            {
                SetProperty(ProductCategoryText2Property, value);
            }
        }

        /// <summary>
        /// Gets or sets the Product Category Text3.
        /// </summary>
        /// <value>The Product Category Text3.</value>
        public string ProductCategoryText3
        {
            // Checked by ValueRequiredRule against title definition 5, with the same required and
            // 255-character checks as Text1.
            get
            {
                return GetProperty(ProductCategoryText3Property);
            }
            set
            {
                SetProperty(ProductCategoryText3Property, value);
            }
        }

        /// <summary>
        /// Gets or sets the Product Category Code1.
        /// </summary>
        /// <value>The Product Category Code1.</value>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> ProductCategoryCode1
        {
            // Required by ValueRequiredRule when title definition 0 is mandatory; only its Id is
            // saved, the Code1 name column is read on fetch alone.
            get
            {
                return GetProperty(ProductCategoryCode1Property);
            }
            set
            {
                SetProperty(ProductCategoryCode1Property, value);
            }
        }

        /// <summary>
        /// Gets or sets the Product Category Code2.
        /// </summary>
        /// <value>The Product Category Code2.</value>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> ProductCategoryCode2
        {
            // Required by ValueRequiredRule when title definition 1 is mandatory; only its Id is
            // saved.
            get
            {
                return GetProperty(ProductCategoryCode2Property);
            }
            set
            {
                SetProperty(ProductCategoryCode2Property, value);
            }
        }

        /// <summary>
        /// Gets or sets the Product Category Code3.
        /// </summary>
        /// <value>The Product Category Code3.</value>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> ProductCategoryCode3
        {
            // Required by ValueRequiredRule when title definition 2 is mandatory; only its Id is
            // saved.
            get
            {
                return GetProperty(ProductCategoryCode3Property);
            }
            set
            {
                SetProperty(ProductCategoryCode3Property, value);
            }
        }

        /// <summary>
        /// Gets or sets the Parent Product Category Id.
        /// </summary>
        /// <value>The Parent Product Category Id.</value>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> ParentProductCategoryId
        {
            // Empty identity (null Id) after the parameterless and id-based creates, the given
            // parent after CreateFromParentCategory, and the ParentProductCategoryId and
            // ParentProductCategoryName columns after fetch.
            get
            {
                return GetProperty(ParentProductCategoryIdProperty);
            }
            set
            {
                SetProperty(ParentProductCategoryIdProperty, value);
            }
        }

        /// <summary>
        /// Gets a value indicating whether this <see cref="ProductCategoryEntity"/> is deleted.
        /// </summary>
        /// <value><c>true</c> if deleted; otherwise, <c>false</c>.</value>
        public bool Deleted
        {
            // Loaded from the Deleted column on fetch; while it is true, ValueRequiredRule adds no
            // errors at all.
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
        /// Gets or sets the created on.
        /// </summary>
        /// <value>The created on.</value>
        public DateTime CreatedOn
        {
            // Loaded only on fetch; insert lets the database stamp CreatedOn with GetDate(), so
            // this value is never written and a newly inserted object keeps its default until it
            // is fetched again.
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
        /// Gets or sets the created by.
        /// </summary>
        /// <value>The created by.</value>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid> CreatedBy
        {
            // Non-nullable identity, set from the logged-in user only by DataPortal_Insert; update
            // and delete leave the stored creator unchanged.
            get
            {
                return GetProperty(CreatedByProperty);
            }
            set
            {
                SetProperty(CreatedByProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the updated on.
        /// </summary>
        /// <value>The updated on.</value>
        public SmartDate UpdatedOn
        {
            // A SmartDate, unlike CreatedOn, so it can hold an empty date; the database writes
            // UpdatedOn with GetDate() and never reads this property.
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
        /// Gets or sets the updated by.
        /// </summary>
        /// <value>The updated by.</value>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> UpdatedBy
        {
            // Replaced with the logged-in user by insert, update and delete before their SQL runs,
            // so any value set by a caller is overwritten.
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
        /// Gets or sets the burden rate.
        /// </summary>
        /// <value>The burden rate.</value>
        public decimal BurdenRate
        {
            // Starts at 0 on create; the rules added in AddRules bound it by 0 and 999.99.
            get
            {
                return GetProperty(BurdenRateProperty);
            }
            set
            {
                SetProperty(BurdenRateProperty, value);
            }
        }

        /// <summary>
        /// Flag used to determine if the Burden Rate should be over
        ///written or will always be calculated using the selected conditions.
        /// </summary>
        /// <value>Represents BR Override.</value>
        public bool AllowBROverride
        {
            // Saved by insert and update as AllowBROverride; no rule in this class reads it.
            get
            {
                return GetProperty(AllowBrOverrideProperty);
            }
            set
            {
                SetProperty(AllowBrOverrideProperty, value);
            }
        }

        /// <summary>
        /// Gets the Children count.
        /// </summary>
        /// <value>The Children count.</value>
        public int HasChildren
        {
            // Read-only count taken from the Children column of the fetch; objects made by the
            // create paths keep the default 0.
            get
            {
                return GetProperty(ChildrenProperty);
            }
        }

        /// <summary>
        /// Gets the products information.
        /// </summary>
        /// <value>The products information.</value>
        public ProductList ProductsInformation
        {
            // An empty ProductList after create; after fetch, the products read from the second
            // result set of the fetch procedure.
            get
            {
                return GetProperty(ProductsInformationProperty);
            }
        }

        /// <summary>
        /// Builds a new MetadataCache on each read and asks it for the entry keyed
        /// ProductCategoryEntity; the result is not stored in a managed field.
        /// </summary>
        public MetaDataEntityList MetaData
        {
            get { return new MetadataCache().Get("ProductCategoryEntity"); }
        }

        /// <summary>
        /// Title definitions loaded for the ProductCategory entity; ValueRequiredRule reads
        /// positions 0 to 2 for Code1 to Code3 and 3 to 5 for Text1 to Text3, using each one's
        /// Mandatory flag and Caption.
        /// </summary>
        public TitleDefinitionEntityList TitleDefinition
        {
            get { return GetProperty(TitleDefinitionProperty); }
        }

        #endregion

        #region Property Registrations

        /// <summary>
        /// Each registration ties a public property to a CSLA managed field; SetProperty in the
        /// setters runs rules and marks the object dirty, while LoadProperty and ReadProperty in
        /// the data access code read and write the field without either.
        /// </summary>
        public static readonly PropertyInfo<Guid> ProductCategoryIdProperty = RegisterProperty<Guid>(p => p.ProductCategoryId);
        public static readonly PropertyInfo<string> ProductCategoryNameProperty = RegisterProperty<string>(p => p.ProductCategoryName);
        public static readonly PropertyInfo<string> ProductCategoryDescriptionProperty = RegisterProperty<string>(p => p.ProductCategoryDescription);
        public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>> ProductCategoryManagerProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>(p => p.ProductCategoryManager);
        public static readonly PropertyInfo<string> ProductCategoryText1Property = RegisterProperty<string>(p => p.ProductCategoryText1);
        public static readonly PropertyInfo<string> ProductCategoryText2Property = RegisterProperty<string>(p => p.ProductCategoryText2);
        public static readonly PropertyInfo<string> ProductCategoryText3Property = RegisterProperty<string>(p => p.ProductCategoryText3);
        public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>> ProductCategoryCode1Property = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>(p => p.ProductCategoryCode1);
        public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>> ProductCategoryCode2Property = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>(p => p.ProductCategoryCode2);
        public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>> ProductCategoryCode3Property = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>(p => p.ProductCategoryCode3);
        public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>> ParentProductCategoryIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>(p => p.ParentProductCategoryId);
        public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);
        public static readonly PropertyInfo<DateTime> CreatedOnProperty = RegisterProperty<DateTime>(p => p.CreatedOn);
        public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>> CreatedByProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>>(p => p.CreatedBy);
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>(p => p.UpdatedBy);
        public static readonly PropertyInfo<decimal> BurdenRateProperty = RegisterProperty<decimal>(p => p.BurdenRate);
        public static readonly PropertyInfo<bool> AllowBrOverrideProperty = RegisterProperty<bool>(p => p.AllowBROverride);
        /// <summary>
        /// Registered against HasChildren, which has no setter, so only LoadProperty in the fetch
        /// gives it a value.
        /// </summary>
        public static readonly PropertyInfo<int> ChildrenProperty = RegisterProperty<int>(p => p.HasChildren);
        public static readonly PropertyInfo<ProductList> ProductsInformationProperty = RegisterProperty<ProductList>(p => p.ProductsInformation);
        public static readonly PropertyInfo<TitleDefinitionEntityList> TitleDefinitionProperty = RegisterProperty<TitleDefinitionEntityList>(p => p.TitleDefinition);

        #endregion

        #region Business Rules

        /// <summary>
        /// Adds the business rules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Base rules are added first, then the rules built from loaded metadata and page
            // content.
            base.AddBusinessRules();

            // These three page content keys are requested up front; 42523 is used by the burden
            // rate rules in AddRules, and 64002 and 95718 by ValueRequiredRule, which fetches its
            // own strings again.
            MobileList<string> values = new MobileList<string>();
            values.Add("64002");
            values.Add("42523");
            values.Add("95718");

            // One Execute call returns the page content for the keys, the metadata for
            // ProductCategoryEntity and a description string; all three go straight into AddRules.
            var aLoader = ProductCategoryBusinessRulesLoaderCommand.Execute(values, "ProductCategoryEntity");
            AddRules(aLoader.PageContent, aLoader.MetaData, aLoader.ProductCategoryDescription);
        }

        /// <summary>
        /// Adds metadata rules and the fixed rules; either part is skipped when its input is null.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData, string productCategoryDescription)
        {
            // A null metadata list only skips the metadata rules and does not stop the fixed rules
            // below.
            if (metaData != null)
                metaData.AddMetaDataRules(BusinessRules, FieldManager);

            // Every fixed rule depends on page content being loaded; when pc is null, none of them
            // is added, including the name and burden rate checks. Example: with pc loaded, a
            // BurdenRate of 1000 is above the 999.99 maximum and -0.01 is below the 0 minimum, so
            // each breaks one rule.
            if (pc != null)
            {
                // The name rules use the description string from the loader as their text and cap
                // the name at 255 characters.
                BusinessRules.AddRule(new StringRequiredRule(ProductCategoryNameProperty, productCategoryDescription));
                BusinessRules.AddRule(new StringMaxLengthRule(ProductCategoryNameProperty, productCategoryDescription, 255));
                // Both burden rate rules take the page content value for key 42523 as their text.
                BusinessRules.AddRule(new MaxValueRule<decimal>(BurdenRateProperty, pc.GetPageContentValue("42523"), (decimal)999.99));
                BusinessRules.AddRule(new MinValueRule<decimal>(BurdenRateProperty, pc.GetPageContentValue("42523"), (decimal)0));
                // One ValueRequiredRule per code and text field; each instance checks only the
                // property it is built for, chosen by name in Execute.
                BusinessRules.AddRule(new ValueRequiredRule(ProductCategoryCode1Property));
                BusinessRules.AddRule(new ValueRequiredRule(ProductCategoryCode2Property));
                BusinessRules.AddRule(new ValueRequiredRule(ProductCategoryCode3Property));
                BusinessRules.AddRule(new ValueRequiredRule(ProductCategoryText1Property));
                BusinessRules.AddRule(new ValueRequiredRule(ProductCategoryText2Property));
                BusinessRules.AddRule(new ValueRequiredRule(ProductCategoryText3Property));
            }
        }

        /// <summary>
        /// Rule checking that a value is entered if mandatory in meta data.
        /// </summary>
        private class ValueRequiredRule : CPBusinessRule
        {
            /// <summary>
            /// Passes empty strings to the base and lists the primary property as the only input,
            /// so Execute can read its value from InputPropertyValues.
            /// </summary>
            public ValueRequiredRule(IPropertyInfo primaryProperty)
                : base(primaryProperty, string.Empty, string.Empty, ErrorSeverity.Error)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                // The cast means this rule can only be attached to a ProductCategoryEntity.
                var target = (ProductCategoryEntity)context.Target;
                var v = (context.InputPropertyValues[PrimaryProperty]);

                // Do nothing when the item is marked for deletion.
                if (!target.Deleted)
                {
                    // The primary property's name selects the branch; Code1, Code2 and Code3 use
                    // title definitions 0, 1 and 2.
                    if (PrimaryProperty.Name == "ProductCategoryCode1")
                    {
                        // Error when the input value is null, or when the identity is empty and
                        // title definition 0 is mandatory; an empty code under a non-mandatory
                        // title passes.
                        if (v == null || (target.ProductCategoryCode1.IsEmpty && target.TitleDefinition.ElementAt(0).Mandatory))
                        {
                            // The page content for key 64002 is fetched, then GetPageContentValue
                            // is called again with that text and the title's caption to build the
                            // message attached to the field.
                            var pc = PageContentNameValueList.GetStrings(new[] { "64002" });
                            var errorText = pc.GetPageContentValue(pc.GetPageContentValue("64002"), target.TitleDefinition.ElementAt(0).Caption);
                            context.AddErrorResult(PrimaryProperty, errorText);
                        }
                    }
                    // Same check as Code1, against title definition 1.
                    if (PrimaryProperty.Name == "ProductCategoryCode2")
                    {
                        if (v == null || (target.ProductCategoryCode2.IsEmpty && target.TitleDefinition.ElementAt(1).Mandatory))
                        {
                            var pc = PageContentNameValueList.GetStrings(new[] { "64002" });
                            var errorText = pc.GetPageContentValue(pc.GetPageContentValue("64002"), target.TitleDefinition.ElementAt(1).Caption);
                            context.AddErrorResult(PrimaryProperty, errorText);
                        }
                    }
                    // Same check as Code1, against title definition 2.
                    if (PrimaryProperty.Name == "ProductCategoryCode3")
                    {
                        if (v == null || (target.ProductCategoryCode3.IsEmpty && target.TitleDefinition.ElementAt(2).Mandatory))
                        {
                            var pc = PageContentNameValueList.GetStrings(new[] { "64002" });
                            var errorText = pc.GetPageContentValue(pc.GetPageContentValue("64002"), target.TitleDefinition.ElementAt(2).Caption);
                            context.AddErrorResult(PrimaryProperty, errorText);
                        }

                    }
                    // Text fields use title definitions 3, 4 and 5 and run two checks in turn:
                    // required first, then length. Example: with title 3 not mandatory, an empty
                    // Text1 passes, one of 255 characters passes, and one of 300 characters fails
                    // the second check.
                    if (PrimaryProperty.Name == "ProductCategoryText1")
                    {
                        // A null value short-circuits before Length is read, so a null string
                        // reports the required message even when the title is not mandatory.
                        if (v == null || (target.ProductCategoryText1.Length == 0 && target.TitleDefinition.ElementAt(3).Mandatory))
                        {
                            var pc = PageContentNameValueList.GetStrings(new[] { "64002" });
                            var errorText = pc.GetPageContentValue(pc.GetPageContentValue("64002"), target.TitleDefinition.ElementAt(3).Caption);
                            context.AddErrorResult(PrimaryProperty, errorText);
                        }
                        else if (v == null || target.ProductCategoryText1.Length > 255)
                        {
                            // Reached only when the required check passed; the length message
                            // comes from key 95718 with the caption and "255" as arguments, so
                            // each field gets at most one error.
                            var pc = PageContentNameValueList.GetStrings(new[] { "95718" });
                            var errorText = pc.GetPageContentValue("95718", target.TitleDefinition.ElementAt(3).Caption, "255");
                            context.AddErrorResult(PrimaryProperty, errorText);
                        }
                    }
                    // Same two checks as Text1, against title definition 4.
                    if (PrimaryProperty.Name == "ProductCategoryText2")
                    {
                        if (v == null || (target.ProductCategoryText2.Length == 0 && target.TitleDefinition.ElementAt(4).Mandatory))
                        {
                            var pc = PageContentNameValueList.GetStrings(new[] { "64002" });
                            var errorText = pc.GetPageContentValue(pc.GetPageContentValue("64002"), target.TitleDefinition.ElementAt(4).Caption);
                            context.AddErrorResult(PrimaryProperty, errorText);
                        }
                        else if (v == null || target.ProductCategoryText2.Length > 255)
                        {
                            var pc = PageContentNameValueList.GetStrings(new[] { "95718" });
                            var errorText = pc.GetPageContentValue("95718", target.TitleDefinition.ElementAt(4).Caption, "255");
                            context.AddErrorResult(PrimaryProperty, errorText);
                        }
                    }
                    // Same two checks against title definition 5; here a return after the required
                    // error takes the place of else-if, with the same result of at most one error.
                    if (PrimaryProperty.Name == "ProductCategoryText3")
                    {
                        if (v == null || (target.ProductCategoryText3.Length == 0 && target.TitleDefinition.ElementAt(5).Mandatory))
                        {
                            var pc = PageContentNameValueList.GetStrings(new[] { "64002" });
                            var errorText = pc.GetPageContentValue(pc.GetPageContentValue("64002"), target.TitleDefinition.ElementAt(5).Caption);
                            context.AddErrorResult(PrimaryProperty, errorText);
                            return;
                        }
                        if (v == null || target.ProductCategoryText3.Length > 255)
                        {
                            var pc = PageContentNameValueList.GetStrings(new[] { "95718" });
                            var errorText = pc.GetPageContentValue("95718", target.TitleDefinition.ElementAt(5).Caption, "255");
                            context.AddErrorResult(PrimaryProperty, errorText);
                        }
                    }
                }
            }
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Constructor
        /// </summary>
        public ProductCategoryEntity()
        {
            // Turns off CSLA's IEditableObject handling, so BeginEdit, CancelEdit and EndEdit
            // calls from data binding have no effect on this object.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Creates a new <see cref="ProductCategoryEntity"/> instance.
        /// </summary>
        public static ProductCategoryEntity NewProductCategory()
        {
            // Runs the parameterless DataPortal_Create: a new Guid id and no parent.
            return DataPortal.Create<ProductCategoryEntity>();
        }

        /// <summary>
        /// Creates a new <see cref="ProductCategoryEntity"/> instance with a given id.
        /// </summary>
        public static ProductCategoryEntity NewProductCategory(System.Guid newProductCategoryId)
        {
            // The CriteriaCreateProductCategory type selects the create overload that keeps the
            // supplied id instead of a generated one.
            return DataPortal.Create<ProductCategoryEntity>(new CriteriaCreateProductCategory(newProductCategoryId));
        }

        /// <summary>
        /// Creates a new <see cref="ProductCategoryEntity"/> instance under a given parent category.
        /// </summary>
        public static ProductCategoryEntity CreateFromParentCategory(System.Guid parentCategoryId)
        {
            // A SingleCriteria of Guid carries the parent id here, while the same criteria type
            // carries the category's own id in GetProductCategory and DeleteProductCategory; the
            // data portal tells them apart by operation.
            return DataPortal.Create<ProductCategoryEntity>(new SingleCriteria<ProductCategoryEntity, System.Guid>(parentCategoryId));
        }

        /// <summary>
        /// Gets the <see cref="ProductCategoryEntity"/> by the specified Product Category id.
        /// </summary>
        /// <param name="id">The Product Category id.</param>
        /// <returns>The ProductCategory information</returns>
        public static ProductCategoryEntity GetProductCategory(System.Guid id)
        {
            // DataPortal_Fetch throws RecordNotFoundException when the procedure returns no
            // category row; the caller receives it through the data portal.
            return DataPortal.Fetch<ProductCategoryEntity>(new SingleCriteria<ProductCategoryEntity, System.Guid>(id));
        }

        /// <summary>
        /// Deletes the product category by the specified id.
        /// </summary>
        /// <param name="id">The id.</param>
        public static void DeleteProductCategory(System.Guid id)
        {
            // Soft delete: the row stays in the table with Deleted set to 1.
            DataPortal.Delete<ProductCategoryEntity>(new SingleCriteria<ProductCategoryEntity, System.Guid>(id));
        }
        #endregion

        #region Data Access

        /// <summary>
        /// Initializes the reference type properties.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            // Identity fields first, then a fresh Guid id and a 0 burden rate, then the lists;
            // callers set the parent afterwards, and the id-based create overwrites the Guid.
            base.InitializeIdentityFields();
            LoadProperty(ProductCategoryIdProperty, Guid.NewGuid());
            LoadProperty(BurdenRateProperty, (decimal)0.0);
            InitializeLists();
        }

        protected void InitializeLists()
        {
            // TitleDefinition must be in place before CheckRules runs, because ValueRequiredRule
            // indexes into it; ProductsInformation starts as an empty list.
            LoadProperty(TitleDefinitionProperty, TitleDefinitionEntityList.GetDataByEntity("ProductCategory", null));
            LoadProperty(ProductsInformationProperty, ProductList.NewList());
        }

        /// <summary>
        /// Creates this instance.
        /// </summary>
        [RunLocal]
        protected override void DataPortal_Create()
        {
            // RunLocal keeps this create on the calling side of the data portal; the parent is
            // then set to an empty identity with a null Id.
            InitializeReferenceTypeProperties();
            LoadProperty(ParentProductCategoryIdProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>(null));
            // Rules run on the new object, so required fields show as broken before any edit.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Creates a new product category under the given parent category.
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        protected void DataPortal_Create(SingleCriteria<ProductCategoryEntity, System.Guid> criteria)
        {
            // Same setup as the parameterless create, except that the parent comes from the
            // criteria.
            InitializeReferenceTypeProperties();
            // criteria.Value is the parent category id here, not this category's id.
            LoadProperty(ParentProductCategoryIdProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>(criteria.Value));
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Creates a new product category with a given id.
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        protected void DataPortal_Create(CriteriaCreateProductCategory criteria)
        {
            // Same setup, then the generated id is replaced by the caller's.
            InitializeReferenceTypeProperties();
            // Overwrites the Guid generated in InitializeReferenceTypeProperties with the id from
            // the criteria.
            LoadProperty(ProductCategoryIdProperty, criteria.ProductCategoryId);
            LoadProperty(ParentProductCategoryIdProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>(null));
            // Rules run after the id and parent are loaded.
            BusinessRules.CheckRules();

        }

        /// <summary>
        /// Retrieves the requested record.
        /// </summary>
        /// <param name="criteria">
        /// Parameters represents the information
        /// about the object that needs to be retrieved,
        /// e.g. the primary key.
        /// </param>
        /// <remarks>
        /// This method gets called when the UI wants to
        /// get the information for a product category
        /// </remarks>
        protected void DataPortal_Fetch(SingleCriteria<ProductCategoryEntity, System.Guid> criteria)
        {
            // Identity fields and lists are set up first so the object is complete even though the
            // fetched values replace most of them.
            InitializeIdentityFields();
            InitializeLists();

            Database db = CPUtilities.CreateDatabase();

            // The procedure returns the category row in the first result set and its products in
            // the second; the reader is read in that order.
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daProductCategoryEdit_GetPK"))
            {
                // criteria.Value is the category's own id for fetch.
                db.AddInParameter(command, "@ProductCategoryId", DbType.Guid, criteria.Value);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    // Deleted is set true before reading; a found row replaces it with the stored
                    // flag and a missing row throws, so a fetched object never keeps this value.
                    LoadProperty(DeletedProperty, true);
                    if (dr.Read())
                    {
                        LoadProperty(ProductCategoryIdProperty, dr.GetGuid("ProductCategoryId"));
                        LoadProperty(ProductCategoryNameProperty, dr.GetString("ProductCategoryName"));
                        LoadProperty(ProductCategoryDescriptionProperty, dr.GetString("ProductCategoryDescription"));
                        // Identity fields combine an id column with name columns; the nullable
                        // form allows a null id, for example a category without manager or parent.
                        LoadProperty(ProductCategoryManagerProperty, dr.GetNullableIdentityField("ProductCategoryManager", "ProductCategoryManagerName", "ProductCategoryManagerAltName"));
                        LoadProperty(ParentProductCategoryIdProperty, dr.GetNullableIdentityField("ParentProductCategoryId", "ParentProductCategoryName"));
                        LoadProperty(BurdenRateProperty, dr.GetDecimal("BurdenRate"));
                        LoadProperty(AllowBrOverrideProperty, dr.GetBoolean("AllowBROverride"));
                        LoadProperty(ProductCategoryText1Property, dr.GetString("ProductCategoryText1"));
                        LoadProperty(ProductCategoryText2Property, dr.GetString("ProductCategoryText2"));
                        LoadProperty(ProductCategoryText3Property, dr.GetString("ProductCategoryText3"));
                        LoadProperty(ProductCategoryCode1Property, dr.GetNullableIdentityField("ProductCategoryCode1", "Code1"));
                        LoadProperty(ProductCategoryCode2Property, dr.GetNullableIdentityField("ProductCategoryCode2", "Code2"));
                        LoadProperty(ProductCategoryCode3Property, dr.GetNullableIdentityField("ProductCategoryCode3", "Code3"));
                        // If the procedure returns a row already flagged as deleted, Deleted
                        // becomes true and ValueRequiredRule adds no errors for it.
                        LoadProperty(DeletedProperty, dr.GetBoolean("Deleted"));
                        LoadProperty(CreatedOnProperty, dr.GetDateTime("CreatedOn"));
                        LoadProperty(CreatedByProperty, dr.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAltName"));
                        LoadProperty(UpdatedOnProperty, dr.GetSmartDate("UpdatedOn"));
                        LoadProperty(UpdatedByProperty, dr.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAltName"));
                        LoadProperty(ChildrenProperty, dr.GetInt32("Children"));
                    }
                    else
                        throw new Albezo.CommonServices.BO.RecordNotFoundException();

                    // Moves the same reader to the second result set, from which
                    // ProductList.GetProductList reads the products.
                    dr.NextResult();
                    LoadProperty(ProductsInformationProperty, ProductList.GetProductList(dr));
                    LoadProperty(TitleDefinitionProperty, TitleDefinitionEntityList.GetDataByEntity("ProductCategory", null));
                }
            }
            // Rules run on the loaded values with TitleDefinition in place.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Inserts the new product category.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            // LoggedInUser in GlobalContext must hold a Guid string; Guid.Parse throws on anything
            // else and a missing entry fails on ToString, so the insert stops before any
            // connection is opened.
            LoadProperty(CreatedByProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>(Guid.Parse(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>(Guid.Parse(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            Database db = CPUtilities.CreateDatabase();

            // The column list and the VALUES list must stay in the same order; CreatedOn and
            // UpdatedOn take GetDate() on the server rather than values from the object.
            System.Text.StringBuilder hsql = new System.Text.StringBuilder(1024);
            hsql.Append("INSERT INTO ProductCategory ");
            hsql.Append("           (ProductCategoryId, ");
            hsql.Append("            ProductCategoryName, ");
            hsql.Append("            ProductCategoryDescription, ");
            hsql.Append("            ProductCategoryManager, ");
            hsql.Append("            ProductCategoryText1, ");
            hsql.Append("            ProductCategoryText2, ");
            hsql.Append("            ProductCategoryText3, ");
            hsql.Append("            ProductCategoryCode1, ");
            hsql.Append("            ProductCategoryCode2, ");
            hsql.Append("            ProductCategoryCode3, ");
            hsql.Append("            ParentProductCategoryId, ");
            hsql.Append("            CreatedOn, ");
            hsql.Append("            CreatedBy, ");
            hsql.Append("            UpdatedOn, ");
            hsql.Append("            UpdatedBy, ");
            hsql.Append("            BurdenRate, ");
            hsql.Append("            AllowBROverride) ");

            hsql.Append("VALUES     (@ProductCategoryId,@ProductCategoryName,@ProductCategoryDescription,@ProductCategoryManager, ");
            hsql.Append("            @ProductCategoryText1,@ProductCategoryText2,@ProductCategoryText3, ");
            hsql.Append("            @ProductCategoryCode1,@ProductCategoryCode2,@ProductCategoryCode3, ");
            hsql.Append("            @ParentProductCategoryId,GetDate(),@CreatedBy,GetDate(),@UpdatedBy,@BurdenRate,@AllowBROverride)");

            // The connection is cast to SqlConnection, so the configured database must be SQL
            // Server.
            using (SqlConnection cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();
                // One transaction covers the insert and the child updates; any exception rolls
                // both back and is rethrown to the caller.
                DbTransaction transaction = cn.BeginTransaction();
                try
                {
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(db, hsql.ToString()))
                    {
                        // The command from CPUtilities is bound to this connection and transaction
                        // so that it runs inside them.
                        command.Connection = cn;
                        command.Transaction = transaction;

                        db.AddInParameter(command, "@ProductCategoryId", DbType.Guid, ReadProperty(ProductCategoryIdProperty));
                        db.AddInParameter(command, "@ProductCategoryName", DbType.String, ReadProperty(ProductCategoryNameProperty));
                        db.AddInParameter(command, "@ProductCategoryDescription", DbType.String, ReadProperty(ProductCategoryDescriptionProperty));
                        // Identity fields save only their Id; the names read on fetch are not
                        // written back.
                        db.AddInParameter(command, "@ProductCategoryManager", DbType.Guid, ReadProperty(ProductCategoryManagerProperty).Id);
                        db.AddInParameter(command, "@ProductCategoryText1", DbType.String, ReadProperty(ProductCategoryText1Property));
                        db.AddInParameter(command, "@ProductCategoryText2", DbType.String, ReadProperty(ProductCategoryText2Property));
                        db.AddInParameter(command, "@ProductCategoryText3", DbType.String, ReadProperty(ProductCategoryText3Property));
                        db.AddInParameter(command, "@ProductCategoryCode1", DbType.Guid, ReadProperty(ProductCategoryCode1Property).Id);
                        db.AddInParameter(command, "@ProductCategoryCode2", DbType.Guid, ReadProperty(ProductCategoryCode2Property).Id);
                        db.AddInParameter(command, "@ProductCategoryCode3", DbType.Guid, ReadProperty(ProductCategoryCode3Property).Id);
                        db.AddInParameter(command, "@ParentProductCategoryId", DbType.Guid, ReadProperty(ParentProductCategoryIdProperty).Id);
                        db.AddInParameter(command, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                        db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                        db.AddInParameter(command, "@BurdenRate", DbType.Decimal, ReadProperty(BurdenRateProperty));
                        db.AddInParameter(command, "@AllowBROverride", DbType.Boolean, ReadProperty(AllowBrOverrideProperty));
                        command.ExecuteNonQuery();
                    }
                    // Children are saved with the same transaction after the row exists, and the
                    // commit happens only when both steps succeed.
                    FieldManager.UpdateChildren(transaction);
                    transaction.Commit();
                }
                catch (Exception)
                {
                    transaction.Rollback();
                    throw;
                }
                cn.Close();
            }
        }

        /// <summary>
        /// Updates in the database all changes made to the <see cref="ProductCategoryEntity"/> object.
        /// </summary>
        protected override void DataPortal_Update()
        {
            // Only UpdatedBy is restamped; CreatedBy and CreatedOn are left out of the UPDATE and
            // stay as stored.
            LoadProperty(UpdatedByProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>(Guid.Parse(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            Database db = CPUtilities.CreateDatabase();

            System.Text.StringBuilder hsql = new System.Text.StringBuilder(512);
            hsql.Append("UPDATE ProductCategory ");
            hsql.Append("SET ProductCategoryName = @ProductCategoryName, ");
            hsql.Append("    ProductCategoryDescription = @ProductCategoryDescription, ");
            hsql.Append("    ProductCategoryManager = @ProductCategoryManager, ");
            hsql.Append("    ProductCategoryText1 = @ProductCategoryText1, ");
            hsql.Append("    ProductCategoryText2 = @ProductCategoryText2, ");
            hsql.Append("    ProductCategoryText3 = @ProductCategoryText3, ");
            hsql.Append("    ProductCategoryCode1 = @ProductCategoryCode1, ");
            hsql.Append("    ProductCategoryCode2 = @ProductCategoryCode2, ");
            hsql.Append("    ProductCategoryCode3 = @ProductCategoryCode3, ");
            hsql.Append("    ParentProductCategoryId = @ParentProductCategoryId, ");
            hsql.Append("    BurdenRate = @BurdenRate, ");
            hsql.Append("    AllowBROverride = @AllowBROverride, ");
            hsql.Append("    UpdatedOn = GetDate(), ");
            hsql.Append("    UpdatedBy = @UpdatedBy  ");
            // Matches by ProductCategoryId; the affected row count is not checked, so an id
            // missing from the table updates nothing and raises no error.
            hsql.Append("WHERE ProductCategoryId = @ProductCategoryId ");

            using (SqlConnection cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();
                // As in insert, the update and the child updates share one transaction that is
                // rolled back and rethrown on any exception.
                DbTransaction transaction = cn.BeginTransaction();
                try
                {
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(db, hsql.ToString()))
                    {
                        command.Connection = cn;
                        command.Transaction = transaction;

                        db.AddInParameter(command, "@ProductCategoryName", DbType.String, ReadProperty(ProductCategoryNameProperty));
                        db.AddInParameter(command, "@ProductCategoryDescription", DbType.String, ReadProperty(ProductCategoryDescriptionProperty));
                        db.AddInParameter(command, "@ProductCategoryManager", DbType.Guid, ReadProperty(ProductCategoryManagerProperty).Id);
                        db.AddInParameter(command, "@ProductCategoryText1", DbType.String, ReadProperty(ProductCategoryText1Property));
                        db.AddInParameter(command, "@ProductCategoryText2", DbType.String, ReadProperty(ProductCategoryText2Property));
                        db.AddInParameter(command, "@ProductCategoryText3", DbType.String, ReadProperty(ProductCategoryText3Property));
                        db.AddInParameter(command, "@ProductCategoryCode1", DbType.Guid, ReadProperty(ProductCategoryCode1Property).Id);
                        db.AddInParameter(command, "@ProductCategoryCode2", DbType.Guid, ReadProperty(ProductCategoryCode2Property).Id);
                        db.AddInParameter(command, "@ProductCategoryCode3", DbType.Guid, ReadProperty(ProductCategoryCode3Property).Id);
                        db.AddInParameter(command, "@ParentProductCategoryId", DbType.Guid, ReadProperty(ParentProductCategoryIdProperty).Id);
                        db.AddInParameter(command, "@BurdenRate", DbType.Decimal, ReadProperty(BurdenRateProperty));
                        db.AddInParameter(command, "@AllowBROverride", DbType.Boolean, ReadProperty(AllowBrOverrideProperty));
                        db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                        // Parameters bind by name, so the key being added last does not matter to
                        // the statement.
                        db.AddInParameter(command, "@ProductCategoryId", DbType.Guid, ReadProperty(ProductCategoryIdProperty));
                        command.ExecuteNonQuery();
                    }
                    // Child changes are saved inside the same transaction before the commit.
                    FieldManager.UpdateChildren(transaction);
                    transaction.Commit();
                }
                catch (Exception)
                {
                    transaction.Rollback();
                    throw;
                }
                cn.Close();
            }
        }

        /// <summary>
        /// Serializable criteria carrying the id for NewProductCategory(Guid); its type alone
        /// routes the data portal to the matching DataPortal_Create overload.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateProductCategory : CPCriteriaBase<CriteriaCreateProductCategory>
        {
            internal Guid ProductCategoryId
            {
                get
                {
                    return ReadProperty(ProductCategoryIdProperty);
                }
                set
                {
                    LoadProperty(ProductCategoryIdProperty, value);
                }
            }

            /// <summary>
            /// Registered on the criteria class, separate from the entity's property of the same
            /// name.
            /// </summary>
            public static readonly PropertyInfo<Guid> ProductCategoryIdProperty = RegisterProperty<Guid>(c => c.ProductCategoryId);

            internal CriteriaCreateProductCategory()
            { }

            internal CriteriaCreateProductCategory(System.Guid productCategoryIdGuid)
            {
                ProductCategoryId = productCategoryIdGuid;
            }
        }

        /// <summary>
        ///  Deletes the product category from the database.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            // Calls the criteria-based delete with this object's own id, so deleting a loaded
            // object and calling DeleteProductCategory run the same UPDATE.
            DataPortal_Delete(new SingleCriteria<ProductCategoryEntity, System.Guid>(ProductCategoryId));
        }

        /// <summary>
        /// Marks the Product Category Object as deleted, and updates it in the database.
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<ProductCategoryEntity, System.Guid> criteria)
        {
            // Pass the UpdatedBy into the object.
            LoadProperty(UpdatedByProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>(Guid.Parse(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // The same LoggedInUser rule applies as in insert: a missing or non-Guid entry throws
            // before this point.
            Database db = CPUtilities.CreateDatabase();

            System.Text.StringBuilder deleteCommand = new System.Text.StringBuilder(256);
            deleteCommand.Append("UPDATE ProductCategory ");
            // Soft delete: only Deleted, UpdatedOn and UpdatedBy change; the row stays. Unlike
            // insert and update, this runs without a transaction and does not update children.
            deleteCommand.Append("SET Deleted = 1, UpdatedOn = GetDate(), UpdatedBy = @UpdatedBy  WHERE ProductCategoryId = @ProductCategoryId ");

            using (SqlConnection cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();

                // Use the connection to create a SqlCommand object.
                using (DbCommand command = CPUtilities.GetSqlStringCommand(db, deleteCommand.ToString()))
                {
                    command.Connection = cn;
                    db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                    // criteria.Value is the category's own id here; an id with no row changes
                    // nothing and raises no error.
                    db.AddInParameter(command, "@ProductCategoryId", DbType.Guid, criteria.Value);
                    command.ExecuteNonQuery();
                }
                cn.Close();
            }
        }


        #endregion
    }
}
