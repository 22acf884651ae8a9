using Albezo.BusinessServices.Engagement;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla;
using Csla.Core;
using Csla.Rules;
using Csla.Rules.CommonRules;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;

namespace Albezo.BusinessServices.Material
{
	#region MaterialEntity

	/// <summary>
	/// Auto generated business base class.
	/// </summary>
	[Serializable]
	public partial class MaterialEntity : CPBusinessBase<MaterialEntity>
	{
		#region Business Properties and Methods
		/// <summary>
		/// Maintains metadata about CustomerId property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> CustomerIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CustomerId);

		/// <summary>
		/// Gets and sets the CustomerId.
		/// </summary>
		/// <value>CustomerId</value>
		public IdentityField<Guid> CustomerId
		{
			get { return GetProperty(CustomerIdProperty); }
			set { SetProperty(CustomerIdProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about EngagementId property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> EngagementIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.EngagementId);

		/// <summary>
		/// Gets and sets the EngagementId.
		/// </summary>
		/// <value>EngagementId</value>
		public IdentityField<Guid> EngagementId
		{
			get { return GetProperty(EngagementIdProperty); }
			set { SetProperty(EngagementIdProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about ProjectId property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> ProjectIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ProjectId);

		/// <summary>
		/// Gets and sets the ProjectId.
		/// </summary>
		/// <value>ProjectId</value>
		public IdentityField<Guid> ProjectId
		{
			get { return GetProperty(ProjectIdProperty); }
			set { SetProperty(ProjectIdProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about ProductId property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> ProductIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ProductId);

		/// <summary>
		/// Gets and sets the ProductId.
		/// </summary>
		/// <value>ProductId</value>
		public IdentityField<Guid> ProductId
		{
			get { return GetProperty(ProductIdProperty); }
			set { SetProperty(ProductIdProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about MaterialId property.
		/// </summary>
		public static readonly PropertyInfo<Guid> MaterialIdProperty = RegisterProperty<Guid>(p => p.MaterialId);

		/// <summary>
		/// Gets and sets the MaterialId.
		/// </summary>
		/// <value>MaterialId</value>
		public Guid MaterialId
		{
			get { return GetProperty(MaterialIdProperty); }
			set { SetProperty(MaterialIdProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about MaterialDate property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> MaterialDateProperty = RegisterProperty<SmartDate>(p => p.MaterialDate);

		/// <summary>
		/// Gets and sets the MaterialDate.
		/// </summary>
		/// <value>MaterialDate</value>
		public SmartDate MaterialDate
		{
			get { return GetProperty(MaterialDateProperty); }
			set { SetProperty(MaterialDateProperty, value); }
		}
		public static readonly PropertyInfo<decimal> QuantityProperty = RegisterProperty<decimal>(c => c.Quantity);
		/// <summary>
		/// Gets or sets the Quantity
		/// </summary>
		public decimal Quantity
		{
			get { return GetProperty(QuantityProperty); }
			set { SetProperty(QuantityProperty, value); }
		}
		public static readonly PropertyInfo<decimal> NegotiatedCostProperty = RegisterProperty<decimal>(c => c.NegotiatedCost);
		/// <summary>
		/// Gets or sets the NegotiatedCost
		/// </summary>
		public decimal NegotiatedCost
		{
			get { return GetProperty(NegotiatedCostProperty); }
			set { SetProperty(NegotiatedCostProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about NegotiatedCur property.
		/// </summary>
		public static readonly PropertyInfo<String> NegotiatedCurProperty = RegisterProperty<String>(p => p.NegotiatedCur);

		/// <summary>
		/// Gets and sets the NegotiatedCur.
		/// </summary>
		/// <value>NegotiatedCur</value>
		public String NegotiatedCur
		{
			get { return GetProperty(NegotiatedCurProperty); }
			set { SetProperty(NegotiatedCurProperty, value); }
		}
		public static readonly PropertyInfo<decimal?> StandardCostProperty = RegisterProperty<decimal?>(c => c.StandardCost);
		/// <summary>
		/// Gets or sets the StandardCost
		/// </summary>
		public decimal? StandardCost
		{
			get { return GetProperty(StandardCostProperty); }
			set { SetProperty(StandardCostProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about StandardCur property.
		/// </summary>
		public static readonly PropertyInfo<String> StandardCurProperty = RegisterProperty<String>(p => p.StandardCur);

		/// <summary>
		/// Gets and sets the StandardCur.
		/// </summary>
		/// <value>StandardCur</value>
		public String StandardCur
		{
			get { return GetProperty(StandardCurProperty); }
			set { SetProperty(StandardCurProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about ReferenceNum property.
		/// </summary>
		public static readonly PropertyInfo<String> ReferenceNumProperty = RegisterProperty<String>(p => p.ReferenceNum);

		/// <summary>
		/// Gets and sets the ReferenceNum.
		/// </summary>
		/// <value>ReferenceNum</value>
		public String ReferenceNum
		{
			get { return GetProperty(ReferenceNumProperty); }
			set { SetProperty(ReferenceNumProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about Description property.
		/// </summary>
		public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(p => p.Description);

		/// <summary>
		/// Gets and sets the Description.
		/// </summary>
		/// <value>Description</value>
		public String Description
		{
			get { return GetProperty(DescriptionProperty); }
			set { SetProperty(DescriptionProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about Deleted property.
		/// </summary>
		public static readonly PropertyInfo<Boolean> DeletedProperty = RegisterProperty<Boolean>(p => p.Deleted);

		/// <summary>
		/// Gets and sets the Deleted.
		/// </summary>
		/// <value>Deleted</value>
		public Boolean Deleted
		{
			get { return GetProperty(DeletedProperty); }
			set { SetProperty(DeletedProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about CreatedOn property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);

		/// <summary>
		/// Gets and sets the CreatedOn.
		/// </summary>
		/// <value>CreatedOn</value>
		public SmartDate CreatedOn
		{
			get { return GetProperty(CreatedOnProperty); }
			set { SetProperty(CreatedOnProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about CreatedBy property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);

		/// <summary>
		/// Gets and sets the CreatedBy.
		/// </summary>
		/// <value>CreatedBy</value>
		public IdentityField<Guid> CreatedBy
		{
			get { return GetProperty(CreatedByProperty); }
			set { SetProperty(CreatedByProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about UpdatedOn property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);

		/// <summary>
		/// Gets and sets the UpdatedOn.
		/// </summary>
		/// <value>UpdatedOn</value>
		public SmartDate UpdatedOn
		{
			get { return GetProperty(UpdatedOnProperty); }
			set { SetProperty(UpdatedOnProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about UpdatedBy property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);

		/// <summary>
		/// Gets and sets the UpdatedBy.
		/// </summary>
		/// <value>UpdatedBy</value>
		public IdentityField<Guid?> UpdatedBy
		{
			get { return GetProperty(UpdatedByProperty); }
			set { SetProperty(UpdatedByProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about EngagementProductID property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> EngagementProductIDProperty = RegisterProperty<IdentityField<Guid>>(p => p.EngagementProductID);

		/// <summary>
		/// Gets and sets the EngagementProductID.
		/// </summary>
		/// <value>EngagementProductID</value>
		public IdentityField<Guid> EngagementProductID
		{
			get { return GetProperty(EngagementProductIDProperty); }
			set { SetProperty(EngagementProductIDProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about Capital property.
		/// </summary>
		public static readonly PropertyInfo<Boolean> CapitalProperty = RegisterProperty<Boolean>(p => p.Capital);

		/// <summary>
		/// Gets and sets the Capital.
		/// </summary>
		/// <value>Capital</value>
		public Boolean Capital
		{
			get { return GetProperty(CapitalProperty); }
			set { SetProperty(CapitalProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about Exported property.
		/// </summary>
		public static readonly PropertyInfo<Boolean> ExportedProperty = RegisterProperty<Boolean>(p => p.Exported);

		/// <summary>
		/// Gets and sets the Exported.
		/// </summary>
		/// <value>Exported</value>
		public Boolean Exported
		{
			get { return GetProperty(ExportedProperty); }
			set { SetProperty(ExportedProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about ResourceId property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);

		/// <summary>
		/// Gets and sets the ResourceId.
		/// </summary>
		/// <value>ResourceId</value>
		public IdentityField<Guid> ResourceId
		{
			get { return GetProperty(ResourceIdProperty); }
			set { SetProperty(ResourceIdProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about BudgetProductId property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid?>> BudgetProductIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.BudgetProductId);

		/// <summary>
		/// Gets and sets the BudgetProductId.
		/// </summary>
		/// <value>BudgetProductId</value>
		public IdentityField<Guid?> BudgetProductId
		{
			get { return GetProperty(BudgetProductIdProperty); }
			set { SetProperty(BudgetProductIdProperty, value); }
		}
		/// <summary>
		/// Maintains metadata about BudgetProductDate property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> BudgetProductDateProperty = RegisterProperty<SmartDate>(p => p.BudgetProductDate);

		/// <summary>
		/// Gets and sets the BudgetProductDate.
		/// </summary>
		/// <value>BudgetProductDate</value>
		public SmartDate BudgetProductDate
		{
			get { return GetProperty(BudgetProductDateProperty); }
		}

		/// <summary>
		/// Maintains metadata about BudgetProductDescription property.
		/// </summary>
		public static readonly PropertyInfo<String> BudgetProductDescriptionProperty = RegisterProperty<String>(p => p.BudgetProductDescription);

		/// <summary>
		/// Gets and sets the BudgetProductDescription.
		/// </summary>
		/// <value>BudgetProductDescription</value>
		public String BudgetProductDescription
		{
			get { return GetProperty(BudgetProductDescriptionProperty); }
		}

		/// <summary>
		/// Maintains metadata about BillingOfficeId property.
		/// </summary>
		public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(p => p.BillingOfficeId);

		/// <summary>
		/// Gets and sets the BillingOfficeId.
		/// </summary>
		/// <value>BillingOfficeId</value>
		public Guid BillingOfficeId
		{
			get { return GetProperty(BillingOfficeIdProperty); }
			set { SetProperty(BillingOfficeIdProperty, value); }
		}

		/// <summary>
		/// Maintains metadata about EngBillingCurrency property.
		/// </summary>
		public static readonly PropertyInfo<String> EngBillingCurrencyProperty = RegisterProperty<String>(p => p.EngBillingCurrency);

		/// <summary>
		/// Gets and sets the EngBillingCurrency.
		/// </summary>
		/// <value>EngBillingCurrency</value>
		public String EngBillingCurrency
		{
			get { return GetProperty(EngBillingCurrencyProperty); }
			set { SetProperty(EngBillingCurrencyProperty, value); }
		}

		/// <summary>
		/// Maintains metadata about AllowNonEngProductOnMaterial property.
		/// </summary>
		public static readonly PropertyInfo<Boolean> AllowNonEngProductOnMaterialProperty = RegisterProperty<Boolean>(p => p.AllowNonEngProductOnMaterial);
		/// <summary>
		/// Gets and sets the AllowNonEngProductOnMaterial.
		/// </summary>
		/// <value>AllowNonEngProductOnMaterial</value>
		public Boolean AllowNonEngProductOnMaterial
		{
			get { return GetProperty(AllowNonEngProductOnMaterialProperty); }
			set { SetProperty(AllowNonEngProductOnMaterialProperty, value); }
		}

		/// <summary>
		/// Maintains metadata about EngProductDate property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> EngProductDateProperty = RegisterProperty<SmartDate>(p => p.EngProductDate);

		/// <summary>
		/// Gets and sets the EngProductDate.
		/// </summary>
		/// <value>EngProductDate</value>
		public SmartDate EngProductDate
		{
			get { return GetProperty(EngProductDateProperty); }
		}

		/// <summary>
		/// Maintains metadata about EngProductDescription property.
		/// </summary>
		public static readonly PropertyInfo<String> EngProductDescriptionProperty = RegisterProperty<String>(p => p.EngProductDescription);

		/// <summary>
		/// Gets and sets the EngProductDescription.
		/// </summary>
		/// <value>EngProductDescription</value>
		public String EngProductDescription
		{
			get { return GetProperty(EngProductDescriptionProperty); }
		}

		/// <summary>
		/// <inheritdoc />
		/// </summary>
		protected override void AddBusinessRules()
		{
			base.AddBusinessRules();

			// These codes are page-content keys loaded once per type, and the rules below read
			// their text, so a rule that uses a new key needs it added here.
			var languageCodesList = new MobileList<String> { "99999", "99998", "62385", "70284", "92027", "92028", "92030", "98302", "98717", "98166", "97398", "97827", "92031", "70975", "70974", "92171" };

			var command = BusinessRulesLoaderCommand.Execute(languageCodesList);

			// AddRules skips every rule when page content comes back null, leaving only metadata
			// rules in force.
			AddRules(command.PageContent, command.MetaData);
		}

		/// <summary>
		/// Adds the business / validation rules to this object
		/// </summary>
		/// <param name="pc">The page content.</param>
		/// <param name="metaData">The client side metadata for business rules, e.g. SpecialCharactersNotAllowed</param>
		private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
		{

			if (metaData != null)
			{
				// Metadata rules come first so the fixed rules below are added after them.
				metaData.AddMetaDataRules(BusinessRules, FieldManager);
			}
			if (pc != null)
			{
				// MaterialId
				BusinessRules.AddRule(new GuidRequiredRule(MaterialIdProperty, MaterialIdProperty.Name, "60055", -9));
				// CustomerId
				var caption = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Customer");
				// Uses the configured singular caption for Customer as the field name, so the
				// message follows renamed terms.
				BusinessRules.AddRule(new GuidRequiredRule(CustomerIdProperty, caption.Description, "70284"));
				// EngagementId
				caption = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement");
				BusinessRules.AddRule(new GuidRequiredRule(EngagementIdProperty, caption.Description, "70284"));
				// ProjectId
				BusinessRules.AddRule(new GuidRequiredRule(ProjectIdProperty, String.Empty, "62385"));
				// ProductId
				caption = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Product");
				// A budget-product create fills ProductId from the row; other creates leave it for
				// the user.
				BusinessRules.AddRule(new GuidRequiredRule(ProductIdProperty, caption.Description, "92028"));
				// Material Date				
				BusinessRules.AddRule(new DateRequiredRule(MaterialDateProperty, String.Empty, "92030"));
				// Quantity
				BusinessRules.AddRule(new MaxValueRule<Decimal>(QuantityProperty, pc.GetPageContentValue("97398"), 9999999.99m));
				// NegotiatedCost
				BusinessRules.AddRule(new MaxValueRule<Decimal>(NegotiatedCostProperty, pc.GetPageContentValue("97827"), 999999999999.9999m));
				// Description
				BusinessRules.AddRule(new ValidateSpecialCharRule(DescriptionProperty, pc.GetPageContentValue("98166"), pc.GetPageContentValue("96211"), -1));
				// ReferenceNum
				BusinessRules.AddRule(new ValidateSpecialCharRule(ReferenceNumProperty, pc.GetPageContentValue("98717"), pc.GetPageContentValue("96211"), -1));
				// NegotiatedCur
				BusinessRules.AddRule(new StringRequiredRule(NegotiatedCurProperty, pc.GetPageContentValue("92031")));
				//Cut Off Date for Chargeable Material Only
				BusinessRules.AddRule(new CutOffDateRule(null, String.Empty));
				// EngProductId, this is only needed if the Enterprise configuration does not allow for non-engagement product on material
				BusinessRules.AddRule(new EngProductRequired(null));
				//Negative Quantity with Negative Cost does not make sense, as the net result should negative(credit) or positive(debit). If the client just wants a credit, they should make the cost positive instead
				BusinessRules.AddRule(new NegativeQuantityNegCost(null));
				//Cost Extended must not exceed 999,999,999,999.99
				BusinessRules.AddRule(new ExtendedCostMax(null));
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="MaterialEntity"/> class.
		/// </summary>
		/// <remarks> Do not use to create a Csla object. Use factory methods instead. </remarks>
		public MaterialEntity()
		{
			// Use factory methods and do not use direct creation.

			DisableIEditableObject = true;
		}
		#endregion

		#region Factory Methods

		/// <summary>
		/// Factory method. Creates a new <see cref="MaterialEntity"/> object, initializes it 
		/// and loads it with default values.
		/// Note in .Net attributes may be used to replace CreateNew methods in future upgrades.
		/// </summary>
		/// <returns>A reference to the created <see cref="MaterialEntity"/> object.</returns> 
		public static MaterialEntity NewMaterial()
		{
			return NewMaterial(Guid.NewGuid());
		}

		/// <summary>
		/// Factory method. Creates a new <see cref="MaterialEntity"/> object, initializes it 
		/// and loads it with default values.
		/// Note in .Net attributes may be used to replace CreateNew methods in future upgrades.
		/// </summary>
		/// <returns>A reference to the created <see cref="MaterialEntity"/> object.</returns>
		public static MaterialEntity NewMaterial(Guid newMaterialId)
		{
			return DataPortal.Create<MaterialEntity>(new SingleCriteria<MaterialEntity, Guid>(newMaterialId));
		}

		/// <summary>
		/// Factory method. Creates a new <see cref="MaterialEntity"/> object for the given project, initializes it 
		/// and loads it with default values.
		/// Note in .Net attributes may be used to replace CreateNew methods in future upgrades.
		/// </summary>
		/// <returns>A reference to the created <see cref="MaterialEntity"/> object.</returns> 
		public static MaterialEntity NewMaterialFromProject(Guid newMaterialId, Guid projectId)
		{
			return DataPortal.Create<MaterialEntity>(new CriteriaCreateFromProject(newMaterialId, projectId));
		}


		/// <summary>
		/// Factory method. Creates a new <see cref="MaterialEntity"/> object for the given budget product, initializes it 
		/// and loads it with default values.
		/// Note in .Net attributes may be used to replace CreateNew methods in future upgrades.
		/// </summary>
		/// <returns>A reference to the created <see cref="MaterialEntity"/> object.</returns>
		public static MaterialEntity NewMaterialFromBudgetProduct(Guid newMaterialId, Guid budgetId, Guid budgetProductId, Guid engId, Guid projectId)
		{
			return DataPortal.Create<MaterialEntity>(new CriteriaCreateFromBudgetProduct(newMaterialId, budgetId, budgetProductId, engId, projectId));
		}


		/// <summary>
		/// Factory method. Loads a <see cref="MaterialEntity"/> object, based on given parameters.
		/// </summary>
		/// <param name="id">The Material Id.</param>
		/// <returns>A reference to the fetched <see cref="MaterialEntity"/> object.</returns>
		public static MaterialEntity GetMaterial(Guid id)
		{
			return DataPortal.Fetch<MaterialEntity>(new SingleCriteria<MaterialEntity, Guid>(id));
		}

		/// <summary>
		/// Factory method. Loads a <see cref="MaterialEntity"/> object, based on given parameters.
		/// </summary>
		/// <param name="id">The Material Id.</param>
		/// <returns>A reference to the fetched <see cref="MaterialEntity"/> object.</returns>
		public static MaterialEntity GetMaterialFromBudget(Guid id, Guid budgetId)
		{
			return DataPortal.Fetch<MaterialEntity>(new CriteriaGetFromBudget(id, budgetId));
		}

		/// <summary>
		/// Factory method. Deletes a <see cref="MaterialEntity"/> object, based on given parameters.
		/// </summary>
		/// <param name="id">The Material Id.</param>
		public static void DeleteMaterial(Guid id)
		{
			DataPortal.Delete<MaterialEntity>(new SingleCriteria<MaterialEntity, Guid>(id));
		}

		#endregion
		#region Data Access

		#region Data Access - Create

		/// <summary>
		/// Loads default values for the <see cref="MaterialEntity"/> object.
		/// </summary>
		protected void DataPortal_Create(SingleCriteria<MaterialEntity, Guid> criteria)
		{
			// Initialized identity fields & defaults (any non-0 default values)
			InitializeIdentityFields();

			// Load the MaterialId with a new value
			LoadProperty(MaterialIdProperty, criteria.Value);
			// Default quantity of one so a new entry has a non-zero extended cost once a price is
			// entered.
			LoadProperty(QuantityProperty, 1);

			//Always Run this call to check for warnings
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Loads values for the <see cref="MaterialEntity"/> object.
		/// </summary>
		protected void DataPortal_Create(CriteriaCreateFromProject criteria)
		{
			// Initialized identity fields & defaults (any non-0 default values)
			InitializeIdentityFields();

			// Load the MaterialId with a new value
			LoadProperty(MaterialIdProperty, criteria.NewMaterialId);
			// Same default as the plain create; the budget-product create instead takes quantity
			// from the row.
			LoadProperty(QuantityProperty, 1);

			Albezo.CommonServices.BO.Data.CPSafeDataReader reader;
			var db = CPUtilities.CreateDatabase();

			using (var dc = CPUtilities.GetStoredProcCommand(db, "daMaterial_Create"))
			{
				// The logged-in user id must be a Guid string in the global context, or the Guid
				// constructor throws before the call.
				db.AddInParameter(dc, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
				db.AddInParameter(dc, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
				// Empty engagement and budget product ids tell the procedure to resolve everything
				// from the project alone.
				db.AddInParameter(dc, "@EngagementId", DbType.Guid, Guid.Empty);
				db.AddInParameter(dc, "@ProjectId", DbType.Guid, criteria.ProjectId);
				db.AddInParameter(dc, "@BudgetProductId", DbType.Guid, Guid.Empty);

				using (reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(dc)))
				{
					// Only the first row is used; no row means the project was not found or not
					// visible to this user.
					if (reader.Read())
					{
						LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "AltCustomer"));
						LoadProperty(EngagementIdProperty, reader.GetIdentityField("EngagementId", "EngagementName", "AltEngagement"));
						LoadProperty(ProjectIdProperty, reader.GetIdentityField("ProjectId", "ProjectName", "AltProject"));
						LoadProperty(BillingOfficeIdProperty, reader.GetGuid("BillingOfficeId"));
						LoadProperty(EngBillingCurrencyProperty, reader.GetString("BillingCurrency"));
						// This flag drives EngProductRequired, so it must be loaded before
						// CheckRules runs.
						LoadProperty(AllowNonEngProductOnMaterialProperty, reader.GetBoolean("AllowNonEngProductOnMaterial"));
					}
					else
						throw new Albezo.CommonServices.BO.RecordNotFoundException();
				}
			}

			//Always Run this call to check for warnings
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Loads values for the <see cref="MaterialEntity"/> object.
		/// </summary>
		protected void DataPortal_Create(CriteriaCreateFromBudgetProduct criteria)
		{
			// Initialized identity fields & defaults (any non-0 default values)
			InitializeIdentityFields();

			// Load the MaterialId with a new value
			LoadProperty(MaterialIdProperty, criteria.NewMaterialId);

			Albezo.CommonServices.BO.Data.CPSafeDataReader reader;
			var db = CPUtilities.CreateDatabase();

			// The budget path reads a per-user, per-budget working copy, so the query text is
			// rewritten for that copy instead of calling the stored procedure directly.
			using (var dc = CPUtilities.GetSqlStringCommand(db, TempDbUtility.ParseQueryForTempDb("[~daMaterial_Create]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId, true)))
			{
				db.AddInParameter(dc, "@EngagementId", DbType.Guid, criteria.EngagementId);
				db.AddInParameter(dc, "@ProjectId", DbType.Guid, criteria.ProjectId);
				db.AddInParameter(dc, "@BudgetProductId", DbType.Guid, criteria.BudgetProductId);

				using (reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(dc)))
				{
					if (reader.Read())
					{
						LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "AltCustomer"));
						LoadProperty(EngagementIdProperty, reader.GetIdentityField("EngagementId", "EngagementName", "AltEngagement"));
						LoadProperty(ProjectIdProperty, reader.GetIdentityField("ProjectId", "ProjectName", "AltProject"));
						LoadProperty(BillingOfficeIdProperty, reader.GetGuid("BillingOfficeId"));
						LoadProperty(EngBillingCurrencyProperty, reader.GetString("BillingCurrency"));
						LoadProperty(AllowNonEngProductOnMaterialProperty, reader.GetBoolean("AllowNonEngProductOnMaterial"));
						LoadProperty(ProductIdProperty, reader.GetIdentityField("ProductId", "ProductName"));
						// The budget product date seeds the material date and is also kept apart,
						// so the source value stays visible after the user edits the date.
						LoadProperty(MaterialDateProperty, reader.GetSmartDate("BudgetProductDate"));
						LoadProperty(BudgetProductDateProperty, reader.GetSmartDate("BudgetProductDate"));
						LoadProperty(QuantityProperty, reader.GetDecimal("Quantity"));
						// The budget comment seeds Description and is also kept read-only in
						// BudgetProductDescription.
						LoadProperty(DescriptionProperty, reader.GetString("Comments"));
						LoadProperty(BudgetProductDescriptionProperty, reader.GetString("Comments"));
						LoadProperty(StandardCostProperty, reader.GetNullableDecimal("ProductUnitCost"));
						LoadProperty(StandardCurProperty, reader.GetString("ProductCurrency"));
						// The budgeted unit cost becomes the negotiated cost; the product's list
						// cost goes to StandardCost, which may be null.
						LoadProperty(NegotiatedCostProperty, reader.GetDecimal("UnitCost"));
						LoadProperty(NegotiatedCurProperty, reader.GetString("CurrencyCode"));
						LoadProperty(EngagementProductIDProperty, reader.GetIdentityField("EngagementProductId", "EngProductName"));
						LoadProperty(EngProductDateProperty, reader.GetSmartDate("EngProductDate"));
						LoadProperty(EngProductDescriptionProperty, reader.GetString("EPComments"));
						// Ties the new entry back to the budget product it came from.
						LoadProperty(BudgetProductIdProperty, reader.GetNullableIdentityField("BudgetProductId", "ProductName"));
					}
					else
						throw new Albezo.CommonServices.BO.RecordNotFoundException();
				}
			}

			//Always Run this call to check for warnings
			BusinessRules.CheckRules();
		}
		#endregion

		#region Data Access - Fetch

		/// <summary>
		/// Loads a Material_manual object from the database, based on given criteria.
		/// </summary>
		/// <param name="criteria">The Material id.</param>
		protected void DataPortal_Fetch(SingleCriteria<MaterialEntity, Guid> criteria)
		{
			// Initialized identity fields & defaults (any non-0 default values)
			InitializeIdentityFields();

			CPSafeDataReader reader;
			Database db = CPUtilities.CreateDatabase();


			// Reads from the live table; GetMaterialFromBudget reads the budget working copy
			// instead.
			using (DbCommand dc = CPUtilities.GetStoredProcCommand(db, "daMaterial_GetPK"))
			{
				db.AddInParameter(dc, "@MaterialId", DbType.Guid, criteria.Value);
				db.AddInParameter(dc, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
				db.AddInParameter(dc, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());

				using (reader = new CPSafeDataReader(db.ExecuteReader(dc)))
				{
					// A missing row throws rather than returning an empty object, so callers never
					// get a blank entry with a real id.
					if (reader.Read())
						Fetch(reader);
					else
						throw new Albezo.CommonServices.BO.RecordNotFoundException();

				}
			}
			//Always Run this call to check for warnings
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Loads a Material_manual object from the database, based on given criteria.
		/// </summary>
		/// <param name="criteria">The Material id and budget id.</param>
		protected void DataPortal_Fetch(CriteriaGetFromBudget criteria)
		{
			// Initialized identity fields & defaults (any non-0 default values)
			InitializeIdentityFields();

			CPSafeDataReader reader;
			Database db = CPUtilities.CreateDatabase();


			// Same fetch as above, but against the working copy of the given budget for the
			// logged-in user.
			using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, TempDbUtility.ParseQueryForTempDb("[~daMaterial_GetPK]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId, true)))
			{
				db.AddInParameter(dc, "@MaterialId", DbType.Guid, criteria.MaterialId);

				using (reader = new CPSafeDataReader(db.ExecuteReader(dc)))
				{
					if (reader.Read())
						Fetch(reader);
					else
						throw new Albezo.CommonServices.BO.RecordNotFoundException();

				}
			}
			//Always Run this call to check for warnings
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Loads the Material_manual object's values from the given reader.
		/// </summary>
		/// <param name="reader">The data reader positioned on the material row.</param>
		private void Fetch(CPSafeDataReader reader)
		{
			// Both fetch paths share this mapping, so both queries must return every column named
			// here.
			LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "AltCustomer"));
			LoadProperty(EngagementIdProperty, reader.GetIdentityField("EngagementId", "EngagementName", "AltEngagement"));
			LoadProperty(ProjectIdProperty, reader.GetIdentityField("ProjectId", "ProjectName", "AltProject"));
			LoadProperty(MaterialIdProperty, reader.GetGuid("MaterialId"));
			LoadProperty(EngagementProductIDProperty, reader.GetIdentityField("EngagementProductId", "EngProductName"));
			LoadProperty(BillingOfficeIdProperty, reader.GetGuid("BillingOfficeId"));
			LoadProperty(EngBillingCurrencyProperty, reader.GetString("BillingCurrency"));
			LoadProperty(AllowNonEngProductOnMaterialProperty, reader.GetBoolean("AllowNonEngProductOnMaterial"));
			LoadProperty(ProductIdProperty, reader.GetIdentityField("ProductId", "ProductName"));
			LoadProperty(MaterialDateProperty, reader.GetSmartDate("MaterialDate"));
			LoadProperty(QuantityProperty, reader.GetDecimal("Quantity"));
			LoadProperty(DescriptionProperty, reader.GetString("Description"));
			LoadProperty(ReferenceNumProperty, reader.GetString("ReferenceNum"));
			LoadProperty(StandardCostProperty, reader.GetNullableDecimal("ProductUnitCost"));
			LoadProperty(StandardCurProperty, reader.GetString("ProductCurrency"));
			LoadProperty(NegotiatedCostProperty, reader.GetDecimal("NegotiatedCost"));
			LoadProperty(NegotiatedCurProperty, reader.GetString("NegotiatedCur"));
			LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "ResourceName", "AltResource"));
			LoadProperty(CapitalProperty, reader.GetBoolean("Capital"));
			LoadProperty(ExportedProperty, reader.GetBoolean("Exported"));
			// The budget product name comes from BPProductName, not ProductName, so it does not
			// clash with the material's own product.
			LoadProperty(BudgetProductIdProperty, reader.GetNullableIdentityField("BudgetProductId", "BPProductName"));
			LoadProperty(BudgetProductDateProperty, reader.GetSmartDate("BudgetProductDate"));
			LoadProperty(BudgetProductDescriptionProperty, reader.GetString("BPComments"));
			// Engagement product date and text come from ProductDate and Comments, whereas the
			// budget-product create reads EngProductDate and EPComments.
			LoadProperty(EngProductDateProperty, reader.GetSmartDate("ProductDate"));
			LoadProperty(EngProductDescriptionProperty, reader.GetString("Comments"));
		}
		#endregion

		#region Data Access - Insert

		/// <summary>
		/// Inserts a new <see cref="MaterialEntity"/> object in the database.
		/// </summary>
		protected override void DataPortal_Insert()
		{
			// CreatedBy is set from the logged-in user at save time, so any value set earlier is
			// overwritten.
			LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			Database db;
			db = CPUtilities.CreateDatabase();

			var sb = new StringBuilder();

			sb.Append("INSERT INTO  [Materials] (");
			sb.Append("             CustomerId ");
			sb.Append("            ,EngagementId ");
			sb.Append("            ,ProjectId ");
			sb.Append("            ,ProductId ");
			sb.Append("            ,MaterialId ");
			sb.Append("            ,MaterialDate ");
			sb.Append("            ,Quantity ");
			sb.Append("            ,NegotiatedCost ");
			sb.Append("            ,NegotiatedCur ");
			sb.Append("            ,ReferenceNum ");
			sb.Append("            ,Description ");
			sb.Append("            ,CreatedOn ");
			sb.Append("            ,CreatedBy ");
			sb.Append("            ,EngagementProductID ");
			sb.Append("            ,Capital ");
			sb.Append("            ,ResourceId ");
			sb.Append("            ,BudgetProductId ");
			sb.Append(") VALUES (");
			sb.Append("             @CustomerId ");
			sb.Append("            ,@EngagementId ");
			sb.Append("            ,@ProjectId ");
			sb.Append("            ,@ProductId ");
			sb.Append("            ,@MaterialId ");
			sb.Append("            ,@MaterialDate ");
			sb.Append("            ,@Quantity ");
			sb.Append("            ,@NegotiatedCost ");
			sb.Append("            ,@NegotiatedCur ");
			sb.Append("            ,@ReferenceNum ");
			sb.Append("            ,@Description ");
			// CreatedOn comes from the database server clock, not the client.
			sb.Append("            ,getdate() ");
			sb.Append("            ,@CreatedBy ");
			sb.Append("            ,@EngagementProductID ");
			sb.Append("            ,@Capital ");
			sb.Append("            ,@ResourceId ");
			sb.Append("            ,@BudgetProductId ");
			sb.Append(")");

			// The command is given its own opened connection so it runs on this connection, not
			// one the Database object would open.
			using (var connection = (SqlConnection)db.CreateConnection())
			{
				connection.Open();
				try
				{
					using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
					{
						dc.Connection = connection;

						db.AddInParameter(dc, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty).DBValue);
						db.AddInParameter(dc, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty).DBValue);
						db.AddInParameter(dc, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty).DBValue);
						db.AddInParameter(dc, "@ProductId", DbType.Guid, ReadProperty(ProductIdProperty).DBValue);
						// MaterialId is a plain Guid, not an IdentityField, so it is passed
						// directly without DBValue.
						db.AddInParameter(dc, "@MaterialId", DbType.Guid, ReadProperty(MaterialIdProperty));
						db.AddInParameter(dc, "@MaterialDate", DbType.DateTime, ReadProperty(MaterialDateProperty).DBValue);
						db.AddInParameter(dc, "@Quantity", DbType.Decimal, ReadProperty(QuantityProperty));
						db.AddInParameter(dc, "@NegotiatedCost", DbType.Decimal, ReadProperty(NegotiatedCostProperty));
						db.AddInParameter(dc, "@NegotiatedCur", DbType.String, ReadProperty(NegotiatedCurProperty));
						db.AddInParameter(dc, "@ReferenceNum", DbType.String, ReadProperty(ReferenceNumProperty));
						db.AddInParameter(dc, "@Description", DbType.String, ReadProperty(DescriptionProperty));
						db.AddInParameter(dc, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
						db.AddInParameter(dc, "@EngagementProductID", DbType.Guid, ReadProperty(EngagementProductIDProperty).DBValue);
						db.AddInParameter(dc, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
						db.AddInParameter(dc, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
						db.AddInParameter(dc, "@BudgetProductId", DbType.Guid, ReadProperty(BudgetProductIdProperty).DBValue);
						// No rows-affected check is made here; a failure shows up only as a
						// database exception.
						dc.ExecuteNonQuery();
					}
				}
				catch (Exception)
				{
					throw;
				}
				connection.Close();
			}
		}
		#endregion

		#region Data Access - Update

		/// <summary>
		/// Updates in the database all changes made to the <see cref="MaterialEntity"/> object.
		/// </summary>
		protected override void DataPortal_Update()
		{
			// UpdatedBy is overwritten with the current user on every save.
			LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			Database db;
			db = CPUtilities.CreateDatabase();

			var sb = new StringBuilder();

			sb.Append("UPDATE  [Materials] ");
			// Customer, engagement and project are not in the SET list, so they cannot change
			// after insert.
			sb.Append("SET     MaterialDate = @MaterialDate ");
			sb.Append("       ,Description = @Description ");
			sb.Append("       ,NegotiatedCost = @NegotiatedCost ");
			sb.Append("       ,NegotiatedCur = @NegotiatedCur ");
			// No trailing space here; the next fragment starts with spaces, so the SQL still
			// parses.
			sb.Append("       ,Quantity = @Quantity");
			sb.Append("       ,Capital = @Capital ");
			sb.Append("       ,ReferenceNum = @ReferenceNum ");
			sb.Append("       ,ResourceId = @ResourceId ");
			sb.Append("       ,EngagementProductID = @EngagementProductID ");
			sb.Append("       ,ProductId = @ProductId ");
			sb.Append("       ,BudgetProductId = @BudgetProductId ");
			sb.Append("       ,UpdatedOn = GetDate() ");
			sb.Append("       ,UpdatedBy = @UpdatedBy ");
			// An unknown MaterialId updates no rows and raises no error.
			sb.Append("WHERE   MaterialId = @MaterialId ");
			using (var connection = (SqlConnection)db.CreateConnection())
			{
				connection.Open();
				try
				{
					using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
					{
						dc.Connection = connection;
						db.AddInParameter(dc, "@MaterialId", DbType.Guid, ReadProperty(MaterialIdProperty));
						db.AddInParameter(dc, "@MaterialDate", DbType.DateTime, ReadProperty(MaterialDateProperty).DBValue);
						db.AddInParameter(dc, "@Quantity", DbType.Decimal, ReadProperty(QuantityProperty));
						db.AddInParameter(dc, "@NegotiatedCost", DbType.Decimal, ReadProperty(NegotiatedCostProperty));
						db.AddInParameter(dc, "@NegotiatedCur", DbType.String, ReadProperty(NegotiatedCurProperty));
						db.AddInParameter(dc, "@ReferenceNum", DbType.String, ReadProperty(ReferenceNumProperty));
						db.AddInParameter(dc, "@Description", DbType.String, ReadProperty(DescriptionProperty));
						db.AddInParameter(dc, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
						db.AddInParameter(dc, "@EngagementProductID", DbType.Guid, ReadProperty(EngagementProductIDProperty).DBValue);
						db.AddInParameter(dc, "@ProductId", DbType.Guid, ReadProperty(ProductIdProperty).DBValue);
						db.AddInParameter(dc, "@BudgetProductId", DbType.Guid, ReadProperty(BudgetProductIdProperty).DBValue);
						db.AddInParameter(dc, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
						db.AddInParameter(dc, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
						dc.ExecuteNonQuery();
					}
				}
				catch (Exception)
				{
					throw;
				}
				connection.Close();
			}
		}
		#endregion

		#region Data Access - Delete

		/// <summary>
		/// Self deletes the <see cref="MaterialEntity"/> object from database.
		/// </summary>
		protected override void DataPortal_DeleteSelf()
		{
			// Self-delete uses the same soft-delete path as the static DeleteMaterial.
			DataPortal_Delete(new SingleCriteria<MaterialEntity, Guid>(ReadProperty(MaterialIdProperty)));
		}

		/// <summary>
		/// Deletes the <see cref="MaterialEntity"/> object from database based on ID.
		/// </summary>
		protected void DataPortal_Delete(SingleCriteria<MaterialEntity, Guid> criteria)
		{
			// The deleting user is recorded in UpdatedBy; this also changes the in-memory object.
			LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			var query = new StringBuilder();
			var db = CPUtilities.CreateDatabase();
			var success = false;
			using (var conn = (SqlConnection)db.CreateConnection())
			{
				conn.Open();
				// Soft delete: the row stays and only the Deleted flag and audit columns change,
				// so reads must filter on Deleted.
				query.Append("UPDATE Materials SET Deleted = 1, UpdatedOn=GetDate(), UpdatedBy=@UpdatedBy WHERE MaterialID = @MaterialId");
				using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, query.ToString()))
				{
					dc.Connection = conn;
					db.AddInParameter(dc, "@MaterialId", DbType.Guid, criteria.Value);
					db.AddInParameter(dc, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
					dc.ExecuteNonQuery();
					// Success only means the statement ran; zero matched rows still count as
					// success, so the warning below is raised only if no exception escaped but the
					// flag stayed false.
					success = true;
				}
				conn.Close();
			}
			if (!success)
				throw new Albezo.CommonServices.BO.RecordNotDeletedWarning();
		}
		#endregion

		#endregion



		#region Rules and Methods

		/// <summary>
		/// Object-level rule (no primary property) that blocks dates in a closed financial period
		/// for the billing office.
		/// </summary>
		private class CutOffDateRule : CPBusinessRule
		{
			public CutOffDateRule(IPropertyInfo primaryProperty, string fieldCaption) :
				base(primaryProperty, string.Empty, string.Empty, -9) { }


			public CutOffDateRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, Int32 apiErrorCode) :
				base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) { }

			/// <summary>
			/// Adds an error if the material date falls in a closed cut-off period
			/// </summary>
			/// <param name="context">The context.</param>
			protected override void Execute(IRuleContext context)
			{
				var target = (MaterialEntity)context.Target;
				bool good = true;

				string errorMessageCode = string.Empty;
				// When the "PPP" feature is on for the user, the cut-off check is skipped
				// entirely.
				if (!CPFeatures.CheckFeature(ApplicationContext.GlobalContext["LoggedInUser"].ToString(), "PPP", false))
				{

					// An empty date is left to the date-required rule, so no cut-off lookup runs.
					if (!target.MaterialDate.IsEmpty)
					{
						// New entries are checked against the create permission and existing ones
						// against the edit permission for the same date.
						if (target.IsNew)
						{
							// The date goes through a string and is parsed back in
							// checkCutoffDates, so both sides rely on the same culture format.
							if (checkCutoffDates(target.BillingOfficeId.ToString(), ApplicationContext.GlobalContext["LoggedInUser"].ToString(), "M", target.MaterialDate.ToString()).CreateRecord == 0)
							{
								errorMessageCode = "70975";
								good = false;
							}
						}
						else
						{
							if (checkCutoffDates(target.BillingOfficeId.ToString(), ApplicationContext.GlobalContext["LoggedInUser"].ToString(), "M", target.MaterialDate.ToString()).EditRecord == 0)
							{
								errorMessageCode = "70974";
								good = false;
							}
						}
						if (!good)
						{
							string message = PageContentNameValueList.GetStrings(errorMessageCode).GetPageContentValue(errorMessageCode);
							context.AddErrorResult(message);
						}
					}
				}
			}
		}

		/// <summary>
		/// Object-level rule: an engagement product is required only when the engagement forbids
		/// non-engagement products.
		/// </summary>
		private class EngProductRequired : CPBusinessRule
		{
			public EngProductRequired(IPropertyInfo primaryProperty) :
				base(primaryProperty, string.Empty, string.Empty, -9)
			{
			}


			/// <summary>
			/// Adds an error if no engagement product is selected and non-engagement products are not allowed
			/// </summary>
			/// <param name="context">The context.</param>
			protected override void Execute(IRuleContext context)
			{
				var target = (MaterialEntity)context.Target;
				//check if the user cannot select non-engagement product on material
				if (target.EngagementProductID.DBValue.Equals(Guid.Empty) && !target.AllowNonEngProductOnMaterial)
				{
					var pageContent = PageContentNameValueList.GetStrings("98302");
					GetDescriptionCommand engCaption = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement");
					GetDescriptionCommand product2Caption = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Product");

					// The message text is a template filled with the configured Engagement and
					// Product captions.
					var message = pageContent.GetPageContentValue(pageContent.GetPageContentValue("98302"), engCaption.Description,product2Caption.Description);
					context.AddErrorResult(message);
					return;
				}
			}
		}

		/// <summary>
		/// Object-level rule against entries where both quantity and cost are negative.
		/// </summary>
		private class NegativeQuantityNegCost : CPBusinessRule
		{
			public NegativeQuantityNegCost(IPropertyInfo primaryProperty) :
				base(primaryProperty, string.Empty, string.Empty, -9)
			{
			}


			/// <summary>
			/// If both Quantity and Negotiated Cost are negative, this record would result in a credit, so it does not make sense to allow this 
			/// </summary>
			/// <param name="context">The context.</param>
			protected override void Execute(IRuleContext context)
			{
				var target = (MaterialEntity)context.Target;
				// A single negative value is allowed: for example quantity -2 at cost 5 is a -10
				// credit, but -2 at -5 would come out as +10.
				if (target.Quantity < 0 && target.NegotiatedCost < 0)
				{
					var pageContent = PageContentNameValueList.GetStrings("92171");
					context.AddErrorResult(pageContent.GetPageContentValue("92171"));
					return;
				}
			}
		}

		/// <summary>
		/// Object-level rule capping the extended cost, quantity times negotiated cost.
		/// </summary>
		private class ExtendedCostMax : CPBusinessRule
		{
			public ExtendedCostMax(IPropertyInfo primaryProperty) :
				base(primaryProperty, string.Empty, string.Empty, -9)
			{
			}


			/// <summary>
			/// Adds an error if the value of Quantity * NegotiatedCost exceeds 999,999,999,999.99
			/// </summary>
			/// <param name="context">The context.</param>
			protected override void Execute(IRuleContext context)
			{
				var materialEntity = (MaterialEntity)context.Target;
				// Both limits can hold alone and still fail here: 9,999,999.99 × 999,999.9999 is
				// about 9.99e12, above the cap.
				var extendedCost = materialEntity.Quantity * materialEntity.NegotiatedCost;
				var maxDec = 999999999999.99m;
				// Only the upper bound is checked; a large negative extended cost is not limited.
				if (extendedCost > maxDec)
				{
					var pageContent = PageContentNameValueList.GetStrings("97828");
					// The cap is shown with the "N" format, so the separators follow the current
					// culture.
					var message = pageContent.GetPageContentValue(pageContent.GetPageContentValue("97828"), maxDec.ToString("N"));
					context.AddErrorResult(message);
					return;
				}
			}
		}
		#endregion
	}
	#endregion
}
