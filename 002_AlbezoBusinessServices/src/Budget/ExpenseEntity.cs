/*
 * Represents one budget expense line as a CSLA business object, with its stored fields registered
 * as managed properties. Static factories send criteria objects through the DataPortal to the
 * matching create, fetch or delete handler. Child_Fetch loads the fields from a reader, checks
 * rules, and keeps a copy of the loaded state in OriginalExpenseEntity. Insert and update run
 * their SQL command and then either a fiscal-period redistribution command or the child list's own
 * save, all in one transaction that rolls back on any exception. Validation rules come from
 * page-content text and metadata looked up under the key "BudgetExpenseEntity".
 */
namespace Albezo.BusinessServices.Budget
{
	using System;
	using System.Collections.Generic;
	using System.Data.Common;
	using System.Data.SqlClient;
	using Csla;
	using Csla.Core;
	using Csla.Data;
	using Albezo.CommonServices;
	using Microsoft.Practices.EnterpriseLibrary.Data;
	using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
	using Albezo.BusinessServices.Opportunity;
	using Albezo.CommonServices.BO;
	using Albezo.CommonServices.BO.Data;
	using Albezo.CommonServices.BO.DataTypes;
	using Albezo.CommonServices.BO.Globalization;
	using Albezo.CommonServices.BO.Rules;
	using Albezo.CommonServices.Extensions;
	using Albezo.CommonServices.MetaDataV2;

	/// <summary>
	/// Serializable lets the DataPortal move the object between tiers and lets Clone in Child_Fetch
	/// make its copy.
	/// </summary>
	[Serializable()]
	public class ExpenseEntity : CPBusinessBase<ExpenseEntity>, IMetadata
	{
		#region IMetadata Implementation
		/// <summary>
		/// Each read builds a new MetadataCache and looks up "BudgetExpenseEntity", the same key
		/// AddBusinessRules passes to the rules loader.
		/// </summary>
		public MetaDataEntityList MetaData
		{
			get
			{
				return new MetadataCache().Get("BudgetExpenseEntity");
			}
		}
		#endregion
		
		#region Instantiation and local variables
		
		/// <summary>
		/// Read by ExpenseEntityDataChangeRule, which does nothing unless this flag is true.
		/// </summary>
		bool changeRule_Changed = false;
		#endregion

		#region Property Registrations

		/// <summary>
		/// The third argument is the default value, so a new object starts with SaveFiscalPeriod
		/// set to true.
		/// </summary>
		public static readonly PropertyInfo<bool> SaveFiscalPeriodProperty = RegisterProperty<bool>(c => c.SaveFiscalPeriod, string.Empty, true);
		/// <summary>
		/// Holds the copy taken at the end of Child_Fetch, so it reflects the values as loaded and
		/// not later edits.
		/// </summary>
		public static readonly PropertyInfo<ExpenseEntity> OriginalExpenseEntityProperty = RegisterProperty<ExpenseEntity>(c => c.OriginalExpenseEntity);
		public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
		public static readonly PropertyInfo<Guid> BudgetExpenseIdProperty = RegisterProperty<Guid>(p => p.BudgetExpenseId);
		public static readonly PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(p => p.BudgetId);
		public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.ResourceId);
		public static readonly PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);
		public static readonly PropertyInfo<Csla.SmartDate> RevisionDateProperty = RegisterProperty<Csla.SmartDate>(c => c.RevisionDate);
		public static readonly PropertyInfo<int> RevisionNumProperty = RegisterProperty<int>(c => c.RevisionNum);
		public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
		public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
		public static readonly PropertyInfo<IdentityField<Guid>> ExpCategoryProperty = RegisterProperty<IdentityField<Guid>>(p => p.ExpCategory);
		public static readonly PropertyInfo<IdentityField<Guid?>> ExpTypeProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ExpType);
		public static readonly PropertyInfo<Csla.SmartDate> BudgetExpensesDateProperty = RegisterProperty<Csla.SmartDate>(p => p.BudgetExpensesDate);
		public static readonly PropertyInfo<decimal> QuantityProperty = RegisterProperty<decimal>(p => p.Quantity);
		public static readonly PropertyInfo<decimal> CostProperty = RegisterProperty<decimal>(p => p.Cost);
		public static readonly PropertyInfo<decimal> OrigCostProperty = RegisterProperty<decimal>(p => p.OrigCost);
		public static readonly PropertyInfo<decimal> BillingAmountProperty = RegisterProperty<decimal>(c => c.BillingAmount);
		public static readonly PropertyInfo<decimal> CostAmountProperty = RegisterProperty<decimal>(c => c.CostAmount);
		public static readonly PropertyInfo<decimal> MarginProperty = RegisterProperty<decimal>(c => c.Margin);
		public static readonly PropertyInfo<decimal> ReQuantityProperty = RegisterProperty<decimal>(c => c.ReQuantity);
		public static readonly PropertyInfo<decimal> ReCostProperty = RegisterProperty<decimal>(c => c.ReCost);
		public static readonly PropertyInfo<decimal> ReBillingAmountProperty = RegisterProperty<decimal>(c => c.ReBillingAmount);
		public static readonly PropertyInfo<decimal> ReCostAmountProperty = RegisterProperty<decimal>(c => c.ReCostAmount);
		public static readonly PropertyInfo<decimal> ReMarginProperty = RegisterProperty<decimal>(c => c.ReMargin);
		public static readonly PropertyInfo<bool> BillableProperty = RegisterProperty<bool>(p => p.Billable);
		public static readonly PropertyInfo<decimal> ExpMultiplierProperty = RegisterProperty<decimal>(p => p.ExpMultiplier);
		public static readonly PropertyInfo<decimal> DiscountPercentageProperty = RegisterProperty<decimal>(c => c.DiscountPercentage);
		public static readonly PropertyInfo<IdentityField<Guid?>> BudgetItemTypeProperty = RegisterProperty<IdentityField<Guid?>>(c => c.BudgetItemType);
		public static readonly PropertyInfo<bool> CommitedProperty = RegisterProperty<bool>(c => c.Commited);
		public static readonly PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(p => p.Capital);
		public static readonly PropertyInfo<bool> ManualProperty = RegisterProperty<bool>(p => p.Manual);
		public static readonly PropertyInfo<bool> DistributeEvenlyProperty = RegisterProperty<bool>(p => p.DistributeEvenly);
		public static readonly PropertyInfo<string> UserActionProperty = RegisterProperty<string>(p => p.UserAction);
		public static readonly PropertyInfo<decimal> BurdenRateProperty = RegisterProperty<decimal>(c => c.BurdenRate);
		public static readonly PropertyInfo<int> RowNumProperty = RegisterProperty<int>(p => p.RowNum);
		public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(p => p.Comments);
		public static readonly PropertyInfo<decimal> UnitPriceProperty = RegisterProperty<decimal>(c => c.UnitPrice);
		public static readonly PropertyInfo<decimal> TotalQuantityProperty = RegisterProperty<decimal>(c => c.TotalQuantity);
		public static readonly PropertyInfo<decimal> TotalBillingAmountProperty = RegisterProperty<decimal>(c => c.TotalBillingAmount);
		public static readonly PropertyInfo<decimal> TotalCostAmountProperty = RegisterProperty<decimal>(c => c.TotalCostAmount);
		public static readonly PropertyInfo<bool> AllowBROverrideProperty = RegisterProperty<bool>(c => c.AllowBROverride);
		public static readonly PropertyInfo<bool> IsLinkedToFundingSourceProperty = RegisterProperty<bool>(p => p.IsLinkedToFundingSource);
		public static readonly PropertyInfo<bool> AllowReplacePastProperty = RegisterProperty<bool>(p => p.AllowReplacePast);
		public static readonly PropertyInfo<int> TypeProperty = RegisterProperty<int>(c => c.Type);
		/// <summary>
		/// Defaults to true in the same way as SaveFiscalPeriodProperty.
		/// </summary>
		public static readonly PropertyInfo<bool> EditPastFiscalProperty = RegisterProperty<bool>(c => c.EditPastFiscal, string.Empty, true);
		public static readonly PropertyInfo<IdentityField<Guid>> FiscalPeriodProperty = RegisterProperty<IdentityField<Guid>>(c => c.FiscalPeriod);
		public static readonly PropertyInfo<Csla.SmartDate> FPStartDateProperty = RegisterProperty<Csla.SmartDate>(c => c.FPStartDate);
		public static readonly PropertyInfo<bool> IncludedInTotalProperty = RegisterProperty<bool>(c => c.IncludedInTotal);
		public static readonly PropertyInfo<bool> PastReplacedProperty = RegisterProperty<bool>(c => c.PastReplaced);
		public static readonly PropertyInfo<Csla.SmartDate> MinSDateProperty = RegisterProperty<Csla.SmartDate>(c => c.MinSDate);
		public static readonly PropertyInfo<Csla.SmartDate> MinEDateProperty = RegisterProperty<Csla.SmartDate>(c => c.MinEDate);
		public static readonly PropertyInfo<Guid?> DerivedFromIdProperty = RegisterProperty<Guid?>(c => c.DerivedFromId);
		public static readonly PropertyInfo<bool> ModifiedProperty = RegisterProperty<bool>(p => p.Modified);
		public static readonly PropertyInfo<string> RequestNumberProperty = RegisterProperty<string>(c => c.RequestNumber);
		public static readonly PropertyInfo<IdentityField<string>> CurrencyProperty = RegisterProperty<IdentityField<string>>(p => p.Currency);
		public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);
		public static readonly PropertyInfo<bool> UseRevRecRulesProperty = RegisterProperty<bool>(c => c.UseRevRecRules);
		public static readonly PropertyInfo<IdentityField<Guid?>> BudgetFixedFeeIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.BudgetFixedFeeId);
		public static readonly PropertyInfo<IdentityField<Guid?>> FixedFeeIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.FixedFeeId);
		public static readonly PropertyInfo<int> DisplayOrderProperty = RegisterProperty<int>(c => c.DisplayOrder);
		/// <summary>
		/// The child list that FieldManager.UpdateChildren saves during insert and update when
		/// DistributeEvenly is false.
		/// </summary>
		public static readonly PropertyInfo<ExpenseFiscalPeriodEntityList> ExpenseFiscalPeriodsProperty = RegisterProperty<ExpenseFiscalPeriodEntityList>(c => c.ExpenseFiscalPeriods);

		#endregion

		#region Business Methods

		public bool SaveFiscalPeriod
		{
			get { return GetProperty(SaveFiscalPeriodProperty); }
			set { SetProperty(SaveFiscalPeriodProperty, value); }
		}

		public ExpenseEntity OriginalExpenseEntity
		{
			get { return GetProperty(OriginalExpenseEntityProperty); }
			set { SetProperty(OriginalExpenseEntityProperty, value); }
		}

		
		public Guid FPBillingOfficeId
		{
			get { return GetProperty(FPBillingOfficeIdProperty); }
			set { SetProperty(FPBillingOfficeIdProperty, value); }
		}
		
		
		/// <summary>
		/// Gets and sets the BudgetExpenseId value.
		/// </summary>
		public Guid BudgetExpenseId
		{
			get { return GetProperty(BudgetExpenseIdProperty); }
			set { SetProperty(BudgetExpenseIdProperty, value); }
		}

		/// <summary>
		/// Gets and sets the BudgetId value.
		/// </summary>
		public Guid BudgetId
		{
			get { return GetProperty(BudgetIdProperty); }
			set { SetProperty(BudgetIdProperty, value); }
		}

		/// <summary>
		/// Gets and sets the ResourceId value.
		/// </summary>
		public IdentityField<Guid> ResourceId
		{
			get { return GetProperty(ResourceIdProperty); }
			set { SetProperty(ResourceIdProperty, value); }
		}

		/// <summary>
		/// Gets and sets the RevisionId value.
		/// </summary>
		public Guid RevisionId
		{
			get { return GetProperty(RevisionIdProperty); }
			set { SetProperty(RevisionIdProperty, value); }
		}
		
		public Csla.SmartDate RevisionDate
		{
			get { return GetProperty(RevisionDateProperty); }
			set { SetProperty(RevisionDateProperty, value); }
		}
		
		public int RevisionNum
		{
			get { return GetProperty(RevisionNumProperty); }
			set { SetProperty(RevisionNumProperty, value); }
		}
		
		/// <summary>
		/// Gets and sets the EngagementId value.
		/// </summary>
		public Guid EngagementId
		{
			get { return GetProperty(EngagementIdProperty); }
			set { SetProperty(EngagementIdProperty, value); }
		}

		/// <summary>
		/// Gets and sets the ProjectId value.
		/// </summary>
		public Guid ProjectId
		{
			// ReadProperty and LoadProperty skip authorization, rule checks and change
			// notification. Setting ProjectId therefore does not mark the object dirty and does
			// not rerun any rule.
			get { return ReadProperty(ProjectIdProperty); }
			set { LoadProperty(ProjectIdProperty, value); }
		}

		/// <summary>
		/// Gets and sets the ExpCategory value.
		/// </summary>
		public IdentityField<Guid> ExpCategory
		{
			get { return GetProperty(ExpCategoryProperty); }
			set { SetProperty(ExpCategoryProperty, value); }
		}

		/// <summary>
		/// Gets and sets the ExpType value.
		/// </summary>
		public IdentityField<Guid?> ExpType
		{
			get { return GetProperty(ExpTypeProperty); }
			set { SetProperty(ExpTypeProperty, value); }
		}

		/// <summary>
		/// Gets and sets the BudgetExpensesDate value.
		/// </summary>
		public Csla.SmartDate BudgetExpensesDate
		{
			get { return GetProperty(BudgetExpensesDateProperty); }
			set { SetProperty(BudgetExpensesDateProperty, value); }
		}

		/// <summary>
		/// Gets and sets the Quantity value.
		/// </summary>
		public decimal Quantity
		{
			get { return GetProperty(QuantityProperty); }
			set { SetProperty(QuantityProperty, value); }
		}

		/// <summary>
		/// Gets and sets the Cost value.
		/// </summary>
		public decimal Cost
		{
			get { return GetProperty(CostProperty); }
			set { SetProperty(CostProperty, value); }
		}

		public decimal OrigCost
		{
			get { return GetProperty(OrigCostProperty); }
			set { SetProperty(OrigCostProperty, value); }
		}

		public decimal BillingAmount
		{
			get { return GetProperty(BillingAmountProperty); }
			set { SetProperty(BillingAmountProperty, value); }
		}

		public decimal CostAmount
		{
			get { return GetProperty(CostAmountProperty); }
			set { SetProperty(CostAmountProperty, value); }
		}

		public decimal Margin
		{
			get { return GetProperty(MarginProperty); }
			set { SetProperty(MarginProperty, value); }
		}

		public decimal ReQuantity
		{
			get { return GetProperty(ReQuantityProperty); }
			set { SetProperty(ReQuantityProperty, value); }
		}

		public decimal ReCost
		{
			get { return GetProperty(ReCostProperty); }
			set { SetProperty(ReCostProperty, value); }
		}

		public decimal ReBillingAmount
		{
			get { return GetProperty(ReBillingAmountProperty); }
			set { SetProperty(ReBillingAmountProperty, value); }
		}

		public decimal ReCostAmount
		{
			get { return GetProperty(ReCostAmountProperty); }
			set { SetProperty(ReCostAmountProperty, value); }
		}

		public decimal ReMargin
		{
			get { return GetProperty(ReMarginProperty); }
			set { SetProperty(ReMarginProperty, value); }
		}

		/// <summary>
		/// Gets and sets the Billable value.
		/// </summary>
		public bool Billable
		{
			get { return GetProperty(BillableProperty); }
			set { SetProperty(BillableProperty, value); }
		}

		/// <summary>
		/// Gets and sets the ExpMultiplier value.
		/// </summary>
		public decimal ExpMultiplier
		{
			get { return GetProperty(ExpMultiplierProperty); }
			set { SetProperty(ExpMultiplierProperty, value); }
		}

		/// <summary>
		/// Gets and sets the DiscountPercentage value.
		/// </summary>
		public decimal DiscountPercentage
		{
			get { return GetProperty(DiscountPercentageProperty); }
			set { SetProperty(DiscountPercentageProperty, value); }
		}

		/// <summary>
		/// Gets and sets the BudgetItemType value.
		/// </summary>
		public IdentityField<Guid?> BudgetItemType
		{
			get { return GetProperty(BudgetItemTypeProperty); }
			set { SetProperty(BudgetItemTypeProperty, value); }
		}

		public bool Commited
		{
			get { return GetProperty(CommitedProperty); }
			set { SetProperty(CommitedProperty, value); }
		}

		/// <summary>
		/// Gets and sets the Capital value.
		/// </summary>
		public bool Capital
		{
			get { return GetProperty(CapitalProperty); }
			set { SetProperty(CapitalProperty, value); }
		}

		/// <summary>
		/// Gets and sets the Manual value.
		/// </summary>
		public bool Manual
		{
			get { return GetProperty(ManualProperty); }
			set { SetProperty(ManualProperty, value); }
		}

		/// <summary>
		/// Gets and sets the DistributeEvenly value.
		/// </summary>
		public bool DistributeEvenly
		{
			get { return GetProperty(DistributeEvenlyProperty); }
			set { SetProperty(DistributeEvenlyProperty, value); }
		}

		/// <summary>
		/// Gets and sets the UserAction value.
		/// </summary>
		public string UserAction
		{
			get { return GetProperty(UserActionProperty); }
			set { SetProperty(UserActionProperty, value); }
		}

		public decimal BurdenRate
		{
			get { return GetProperty(BurdenRateProperty); }
			set { SetProperty(BurdenRateProperty, value); }
		}

		public int RowNum
		{
			get { return GetProperty(RowNumProperty); }
			set { SetProperty(RowNumProperty, value); }
		}

		public string Comments
		{
			get { return GetProperty(CommentsProperty); }
			set { SetProperty(CommentsProperty, value); }
		}

		public decimal UnitPrice
		{
			get { return GetProperty(UnitPriceProperty); }
			set { SetProperty(UnitPriceProperty, value); }
		}

		public decimal TotalQuantity
		{
			get { return GetProperty(TotalQuantityProperty); }
			set { SetProperty(TotalQuantityProperty, value); }
		}

		public decimal TotalBillingAmount
		{
			get { return GetProperty(TotalBillingAmountProperty); }
			set { SetProperty(TotalBillingAmountProperty, value); }
		}

		public decimal TotalCostAmount
		{
			get { return GetProperty(TotalCostAmountProperty); }
			set { SetProperty(TotalCostAmountProperty, value); }
		}

		public bool AllowBROverride
		{
			get { return GetProperty(AllowBROverrideProperty); }
			set { SetProperty(AllowBROverrideProperty, value); }
		}

		public bool IsLinkedToFundingSource
		{
			get { return GetProperty(IsLinkedToFundingSourceProperty); }
			set { SetProperty(IsLinkedToFundingSourceProperty, value); }
		}
		
		public bool AllowReplacePast
		{
			get { return GetProperty(AllowReplacePastProperty); }
			set { SetProperty(AllowReplacePastProperty, value); }
		}
		
		/// <summary>
		/// Gets and sets the Type value.
		/// </summary>
		public int Type
		{
			get { return GetProperty(TypeProperty); }
			set { SetProperty(TypeProperty, value); }
		}

		public bool EditPastFiscal
		{
			get { return GetProperty(EditPastFiscalProperty); }
			set { SetProperty(EditPastFiscalProperty, value); }
		}

		public IdentityField<Guid> FiscalPeriod
		{
			get { return GetProperty(FiscalPeriodProperty); }
			set { SetProperty(FiscalPeriodProperty, value); }
		}

		public Csla.SmartDate FPStartDate
		{
			get { return GetProperty(FPStartDateProperty); }
			set { SetProperty(FPStartDateProperty, value); }
		}
		
		public bool IncludedInTotal
		{
			get { return GetProperty(IncludedInTotalProperty); }
			set { SetProperty(IncludedInTotalProperty, value); }
		}

		public bool PastReplaced
		{
			get { return GetProperty(PastReplacedProperty); }
			set { SetProperty(PastReplacedProperty, value); }
		}

		public Csla.SmartDate MinSDate
		{
			get { return GetProperty(MinSDateProperty); }
			set { SetProperty(MinSDateProperty, value); }
		}

		public Csla.SmartDate MinEDate
		{
			get { return GetProperty(MinEDateProperty); }
			set { SetProperty(MinEDateProperty, value); }
		}
		public Guid? DerivedFromId
		{
			get { return GetProperty(DerivedFromIdProperty); }
			set { SetProperty(DerivedFromIdProperty, value); }
		}
		
		public bool Modified
		{
			get { return GetProperty(ModifiedProperty); }
			set { SetProperty(ModifiedProperty, value); }
		}

		public string RequestNumber
		{
			get { return GetProperty(RequestNumberProperty); }
			set { SetProperty(RequestNumberProperty, value); }
		}
		public IdentityField<string> Currency
		{
			get { return GetProperty(CurrencyProperty); }
			set { SetProperty(CurrencyProperty, value); }
		}

		public decimal ExchangeRate
		{
			get { return GetProperty(ExchangeRateProperty); }
			set { SetProperty(ExchangeRateProperty, value); }
		}
		
		public bool UseRevRecRules
		{
			get { return GetProperty(UseRevRecRulesProperty); }
			set { SetProperty(UseRevRecRulesProperty, value); }
		}
		public IdentityField<Guid?> BudgetFixedFeeId
		{
			get { return GetProperty(BudgetFixedFeeIdProperty); }
			set { SetProperty(BudgetFixedFeeIdProperty, value); }
		}

		public IdentityField<Guid?> FixedFeeId
		{
			get { return GetProperty(FixedFeeIdProperty); }
			set { SetProperty(FixedFeeIdProperty, value); }
		}

		public int DisplayOrder {
			get { return GetProperty(DisplayOrderProperty); }
			set { SetProperty(DisplayOrderProperty, value); }
		}


		public ExpenseFiscalPeriodEntityList ExpenseFiscalPeriods
		{
			get { return GetProperty(ExpenseFiscalPeriodsProperty); }
			set { SetProperty(ExpenseFiscalPeriodsProperty, value); }
		}

		/// <summary>
		/// The value is returned as a string. Pass propertyType "Id" to get an identity field's Id;
		/// any other value gives its Name. The cast fails for properties whose type CallByName
		/// leaves unconverted, such as ExpenseFiscalPeriods.
		/// </summary>
		public string FindPropertyValue(string propertyName, string propertyType = "")
		{
			return (string)CallByName(this, propertyName, propertyType);
		}

		/// <summary>
		/// Reads a public instance property by name through reflection, then turns the common value
		/// types into strings. The type checks match exact types only. A string value passes
		/// through unchanged. Name must exist on the runtime type; otherwise GetProperty returns
		/// null and the GetValue call throws.
		/// </summary>
		public static object CallByName(object target, string Name, string propertyType)
		{
			var t = target.GetType();
			var prop = t.GetProperty(Name);
			var a = prop.GetValue(target, null);

			// A null property value becomes an empty string, for example an unset Comments or
			// RequestNumber.
			if (a == null) return "";
			// For an IdentityField<Guid?> whose Id has no value, Id.ToString() gives an empty
			// string, so the "Id" form yields "" rather than throwing.
			if (a.GetType().Equals(typeof(IdentityField<string>))) a = (propertyType == "Id" ? ((IdentityField<string>)a).Id : ((IdentityField<string>)a).Name);
			else if (a.GetType().Equals(typeof(IdentityField<Guid>))) a = (propertyType == "Id" ? ((IdentityField<Guid>)a).Id.ToString() : ((IdentityField<Guid>)a).Name);
			else if (a.GetType().Equals(typeof(IdentityField<Guid?>))) a = (propertyType == "Id" ? ((IdentityField<Guid?>)a).Id.ToString() : ((IdentityField<Guid?>)a).Name);
 			else if (a.GetType().Equals(typeof(IdentityField<Int32>))) a = (propertyType == "Id" ? ((IdentityField<Int32>)a).Id.ToString() : ((IdentityField<Int32>)a).Name);
            else if (a.GetType().Equals(typeof(IdentityField<Int32?>))) a = (propertyType == "Id" ? ((IdentityField<Int32?>)a).Id.ToString() : ((IdentityField<Int32?>)a).Name);
            else if (a.GetType().Equals(typeof(Guid))) a = ((Guid)a).ToString();
            else if (a.GetType().Equals(typeof(Boolean))) a = ((Boolean)a).ToString();
            else if (a.GetType().Equals(typeof(Csla.SmartDate))) a = ((Csla.SmartDate)a).ToString();
            else if (a.GetType().Equals(typeof(Decimal))) a = ((Decimal)a).ToString();
            else if (a.GetType().Equals(typeof(Int32))) a = ((Int32)a).ToString();

            // This second null check covers an identity field whose chosen Id or Name is itself
            // null, such as an IdentityField<string> with no Name.
            if (a == null) a = "";

            return a;
		}


		/// <summary>
		/// The base rules are added first. The listed page-content ids are then fetched together
		/// with the entity metadata in one loader call, and the resulting texts become the messages
		/// of the rules added in AddRules.
		/// </summary>
		protected override void AddBusinessRules() {
			base.AddBusinessRules();

			MobileList<string> pageContentIds = new MobileList<string>();
			pageContentIds.Add("99999"); //Invalid Numeric characters
            pageContentIds.Add("99998"); //Required Field
            pageContentIds.Add("98201"); //Comments
			pageContentIds.Add("62688"); // Category
			pageContentIds.Add("62516"); // Date

            var validationValues = BusinessRulesLoaderCommand.Execute(pageContentIds, "BudgetExpenseEntity");
			AddRules(validationValues.PageContent, validationValues.MetaData);
		}


		/// <summary>
		/// Metadata rules are added whenever metadata is present. The fixed rules below need the
		/// page-content list, so a null list leaves the object with no required, length,
		/// special-character or date rules.
		/// </summary>
		void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
		{
			if (metaData != null)
			{
				metaData.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.NotForUse);
			}
			if (pc != null)
			{
				// ExpCategory is an IdentityField<Guid>, so the check is done by a Guid rule
				// rather than by a string or reference rule.
				BusinessRules.AddRule(new GuidRequiredRule(ExpCategoryProperty, pc.GetPageContentValue("62688"), "60055", -9));
                BusinessRules.AddRule(new DateRequiredRule(BudgetExpensesDateProperty, pc.GetPageContentValue("62516")));
				// Comments longer than 255 characters break this rule. The insert and update
				// commands send Comments as entered, without trimming.
				BusinessRules.AddRule(new StringMaxLengthRule(CommentsProperty, pc.GetPageContentValue("98201"), 255));
				BusinessRules.AddRule(new ValidateSpecialCharRule(CommentsProperty, pc.GetPageContentValue("98201"), "96211", -9)); //validate comments against special characters

                // This uses the constructor that takes the class's default page-content id for its
                // message, not one of the ids loaded above.
                BusinessRules.AddRule(new ExpenseDateWithinBODateRangeRule(BudgetExpensesDateProperty, "x"));
				// A null primary property makes this an object-level rule, so its error is not
				// tied to any single field.
				BusinessRules.AddRule(new ExpenseEntityDataChangeRule(null, string.Empty ));
			}
		}

		#region Business Rule Classes
		/// <summary>
		/// Checks that the expense date lies within the
		/// billing office's start and end dates.
		/// </summary>
		private class ExpenseDateWithinBODateRangeRule : CPBusinessRule
		{
			/// <summary>
			/// This id is looked up for the message text only when the check fails.
			/// </summary>
			private const string DEFAULT_PAGECONTENTID = "99909"; 
			public ExpenseDateWithinBODateRangeRule(IPropertyInfo primaryProperty, string fieldCaption) : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9) {
				// Declaring the primary property as an input means the rule is rerun whenever
				// BudgetExpensesDate changes.
				InputProperties = new List<IPropertyInfo> { primaryProperty };
			}
			public ExpenseDateWithinBODateRangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
				InputProperties = new List<IPropertyInfo> { primaryProperty };
			}			
			/// <summary>
			/// An empty billing-office id passes without any lookup. Otherwise the office's dates
			/// are fetched on every run of the rule, and the expense date must lie between them,
			/// with both ends included. An expense dated exactly on the office's EndDate is valid.
			/// </summary>
			protected override void Execute(Csla.Rules.IRuleContext context)
			{
				var target = (ExpenseEntity)context.Target;
				bool isValid = false;
				if (target.FPBillingOfficeId != Guid.Empty)
				{
					OpportunityCommand billingOfficeDates = Albezo.BusinessServices.Opportunity.OpportunityCommand.GetBillingOfficeDates(target.FPBillingOfficeId);
					Csla.SmartDate fromDate = billingOfficeDates.StartDate;
					Csla.SmartDate toDate = billingOfficeDates.EndDate;

					isValid = target.BudgetExpensesDate >= fromDate && target.BudgetExpensesDate <= toDate;
				}
				else {
					isValid = true;
				}

				if (!isValid)
				{
					// The message text is resolved at failure time from PageContentId, which comes
					// from whichever constructor created the rule.
					string msg = PageContentNameValueList.GetStrings(new string[] { PageContentId }).GetPageContentValue(PageContentId);
					context.AddErrorResult(this.PrimaryProperty, msg);
				}
			}
		}


		/// <summary>
		/// Adds an error when the expense has changed and
		/// the date check fails.
		/// </summary>
		private class ExpenseEntityDataChangeRule : CPBusinessRule
		{
			#region Local Variables
            private const string DEFAULT_PAGECONTENTID = "94786";
			#endregion
			#region Constructor
			/// <summary>
			/// Create a rule
			/// </summary>
			/// <param name="primaryProperty"></param>
			/// <param name="fieldCaption"></param>
			public ExpenseEntityDataChangeRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9) { }
			/// <summary>
			/// Create a rule specifying the page content id and API error code
			/// </summary>
			/// <param name="primaryProperty"></param>
			/// <param name="pageContentId"></param>
			/// <param name="fieldCaption"></param>
			/// <param name="apiErrorCode"></param>
			public ExpenseEntityDataChangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) { }
    
			#endregion

			#region Change Rule
			private bool CheckDates(ExpenseEntity obj, ref string pageContentId)
			{
				return false;
			}
			#endregion

			#region Execute Method
			/// <summary>
			/// When the target's changeRule_Changed flag is set, the rule asks CheckDates whether
			/// the dates are acceptable. On a false result it looks up the message for the id
			/// CheckDates placed in pageContentId and adds an object-level error.
			/// </summary>
			protected override void Execute(Csla.Rules.IRuleContext context)
			{
				var target = (ExpenseEntity)context.Target;

				if (target.changeRule_Changed)
				{
					var pageContentId = string.Empty;

					if (!CheckDates(target, ref pageContentId))
					{
						var msg = PageContentNameValueList.GetStrings(new string[] { pageContentId }).GetPageContentValue(pageContentId);

						context.AddErrorResult(msg);
					}
				}
			}
			#endregion

		}

		#endregion


		#endregion

		#region Constructors

		/// <summary>
		/// The public parameterless constructor is what the DataPortal uses to build the instance
		/// before it calls a Create, Fetch or Child_Fetch handler.
		/// </summary>
		public ExpenseEntity()
		{
			// Avoid unnecessary BeginEdit/CancelEdit calls.
			DisableIEditableObject = true;
		}

		/// <summary>
		/// The caller must position the reader on the row for this expense. FetchChild routes it to
		/// Child_Fetch, which marks the object as a child.
		/// </summary>
		internal static ExpenseEntity GetItem(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<ExpenseEntity>(reader);
		}

		/// <summary>
		/// Routes to DataPortal_Create(CriteriaCreateExpenseEntity). The new object has its
		/// identity fields initialised and its rules already checked, so required-field errors show
		/// before any edit.
		/// </summary>
		public static ExpenseEntity NewBudgetExpenseEntity(Guid budgetId, Guid revisionId, Guid fpBillingOfficeId)
		{
			return DataPortal.Create<ExpenseEntity>(new CriteriaCreateExpenseEntity(budgetId, Guid.NewGuid(), revisionId, fpBillingOfficeId));
		}
		/// <summary>
		/// Routes to DataPortal_Create(CriteriaCopyExpense), which makes the copy in the database
		/// under newId. The object returned carries only BudgetId and default values, not the
		/// copied row's data.
		/// </summary>
		public static ExpenseEntity CopyExpense(Guid budgetId, Guid budgetExpenseId, Guid newId, bool editPast, bool copyAssociation) {
			return DataPortal.Create<ExpenseEntity>(new CriteriaCopyExpense(budgetId, budgetExpenseId, newId, editPast, copyAssociation));
		}
				/// <summary>
		/// Loads a ExpenseEntity object from the database, based on given criteria.
		/// </summary>
		/// <param name="id"></param>
		/// <returns>A reference to the fetched <see cref="ExpenseEntity"/> object.</returns>
		public static ExpenseEntity GetBudgetExpense(System.Guid id)
		{
			return DataPortal.Fetch<ExpenseEntity>(new SingleCriteria<ExpenseEntity, Guid>(id));
		}

		/// <summary>
		/// Deletes the BudgetExpense object with specified criteria from the database.
		/// </summary>
		/// <param name="budgetId"></param>
		/// <param name="revisionId"></param>
		/// <param name="expenseId"></param>
		public static void DeleteBudgetExpense(Guid budgetId, Guid revisionId, Guid expenseId)
		{
			DataPortal.Delete<ExpenseEntity>(new CriteriaDeleteExpense(budgetId,revisionId, expenseId));
		}
		#endregion

		#region Data Access

		protected void InitializeLists()
		{
		
		}
		

		/// <summary>
		/// Does the same setup as DataPortal_Create(CriteriaCreateExpenseEntity), for the case
		/// where a parent creates this object through the child data portal.
		/// </summary>
		[RunLocal]
		protected void Child_Create(CriteriaCreateExpenseEntity criteria)
		{
			InitializeIdentityFields();
			InitializeLists();
			LoadProperty(BudgetIdProperty, criteria.BudgetId);
			// A fresh id is generated here. This is the key that Child_Update and Child_DeleteSelf
			// later use in their WHERE clause or parameter.
			LoadProperty(BudgetExpenseIdProperty, Guid.NewGuid());
			LoadProperty(RevisionIdProperty, criteria.RevisionId);
			LoadProperty(FPBillingOfficeIdProperty, criteria.FPBillingOfficeId);

			// Rules are checked once after loading because LoadProperty does not trigger them.
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// The redistribution command runs on the caller's connection and transaction, so it
		/// commits or rolls back together with the insert or update that ran just before it.
		/// </summary>
		private void SaveExpenseFiscalPeriods(System.Data.Common.DbTransaction tx)
		{
			SqlDatabase db = CPUtilities.CreateDatabase();
			// The object name is resolved by TempDbUtility from the logged-in user and the budget
			// id. GlobalContext["LoggedInUser"] must hold a Guid string; otherwise new Guid
			// throws, or ToString throws on a missing entry.
			using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, TempDbUtility.ParseQueryForTempDb("[~BGT_ReDistrubuteExpenseFiscalPeriods]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), this.ReadProperty(BudgetIdProperty), true)))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;
				
				db.AddInParameter(cmd, "@BudgetId", System.Data.DbType.Guid, ReadProperty(BudgetIdProperty));
				db.AddInParameter(cmd, "@RevisionId", System.Data.DbType.Guid, ReadProperty(RevisionIdProperty));
				db.AddInParameter(cmd, "@ProjectId", System.Data.DbType.Guid, ReadProperty(ProjectIdProperty));
				db.AddInParameter(cmd, "@EngagementId", System.Data.DbType.Guid, ReadProperty(EngagementIdProperty));
				db.AddInParameter(cmd, "@BillingOfficeId", System.Data.DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
				db.AddInParameter(cmd, "@BudgetExpenseID", System.Data.DbType.Guid, ReadProperty(BudgetExpenseIdProperty));
				cmd.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Used by NewBudgetExpenseEntity. It generates its own BudgetExpenseId and takes only
		/// BudgetId, RevisionId and FPBillingOfficeId from the criteria.
		/// </summary>
		protected void DataPortal_Create(CriteriaCreateExpenseEntity criteria)
		{
			InitializeIdentityFields();
			InitializeLists();
			LoadProperty(BudgetIdProperty, criteria.BudgetId);
			LoadProperty(BudgetExpenseIdProperty, Guid.NewGuid());
			LoadProperty(RevisionIdProperty, criteria.RevisionId);
			LoadProperty(FPBillingOfficeIdProperty, criteria.FPBillingOfficeId);

			BusinessRules.CheckRules();
		}

		/// <summary>
		/// BudgetId is loaded first because the command text below reads it to resolve the object
		/// name. The copy procedure runs on its own connection and transaction, which is committed
		/// before this method returns.
		/// </summary>
		protected void DataPortal_Create(CriteriaCopyExpense criteria) {
			InitializeIdentityFields();
			InitializeLists();
			LoadProperty(BudgetIdProperty, criteria.BudgetId);
			SqlDatabase db = CPUtilities.CreateDatabase();
			using (SqlConnection localTransConn = (SqlConnection)db.CreateConnection()) {
				localTransConn.Open();
				DbTransaction tx = localTransConn.BeginTransaction();
				using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, TempDbUtility.ParseQueryForTempDb("[~BGT_CopyBudgetExpense]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), this.ReadProperty(BudgetIdProperty), true)))
				{
					cmd.Connection = localTransConn;
					cmd.Transaction = tx;

					// The logged-in user is parsed again here and passed as @UserID, as well as
					// being used for name resolution.
					db.AddInParameter(cmd, "@UserID", System.Data.DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
					db.AddInParameter(cmd, "@BudgetExpenseId", System.Data.DbType.Guid, criteria.BudgetExpenseId);
					db.AddInParameter(cmd, "@NewBudgetExpenseId", System.Data.DbType.Guid, criteria.NewBudgetExpenseId);
					db.AddInParameter(cmd, "@CopyAssociation", System.Data.DbType.Boolean, criteria.CopyAssociation);

					cmd.ExecuteNonQuery();
					tx.Commit();
				}
				localTransConn.Close();
			}
			// Rules are checked after the database copy, against an object that holds only
			// BudgetId and defaults.
			BusinessRules.CheckRules();

		}

		/// <summary>
		/// Loads a ExpenseEntity object from the given SafeDataReader.
		/// </summary>
		/// <param name="reader">The SafeDataReader to use.</param>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// The order matters. Fields are loaded, then rules are checked so broken-rule state
			// matches the data, and only then is the copy taken, so OriginalExpenseEntity also
			// holds the validated loaded state.
			InitializeIdentityFields();
			InitializeLists();
			
			Fetch(reader);
			
			BusinessRules.CheckRules();
			LoadProperty(OriginalExpenseEntityProperty, this.Clone());
		}

		/// <summary>
		/// Loads the <see cref="ExpenseEntity"/> fields from the given reader.
		/// </summary>
		/// <param name="reader">The reader to load from.</param>
		private void Fetch(CPSafeDataReader reader)
		{
			// Every column named here must be present in the reader's result set. BudgetId,
			// EngagementId, ProjectId and FPBillingOfficeId are not loaded here and keep whatever
			// value they already had.
			LoadProperty(BudgetExpenseIdProperty, reader.GetGuid("BudgetExpenseId"));
			LoadProperty(ExpCategoryProperty, reader.GetIdentityField("ExpCategory", "ExpCategoryName"));
			LoadProperty(ExpTypeProperty, reader.GetNullableIdentityField("ExpType", "ExpTypeDescription"));
			LoadProperty(BudgetExpensesDateProperty, reader.GetSmartDate("BudgetExpensesDate"));
			LoadProperty(QuantityProperty, reader.GetDecimal("Quantity"));
			LoadProperty(CostProperty, reader.GetDecimal("Cost"));
			LoadProperty(OrigCostProperty, reader.GetDecimal("OrigCost"));
			LoadProperty(BillingAmountProperty, reader.GetDecimal("BillingAmount"));
			LoadProperty(CostAmountProperty, reader.GetDecimal("CostAmount"));
			LoadProperty(MarginProperty, reader.GetDecimal("Margin"));
			LoadProperty(ReQuantityProperty, reader.GetDecimal("ReQuantity"));
			LoadProperty(ReCostProperty, reader.GetDecimal("ReCost"));
			LoadProperty(ReBillingAmountProperty, reader.GetDecimal("ReBillingAmount"));
			LoadProperty(ReCostAmountProperty, reader.GetDecimal("ReCostAmount"));
			LoadProperty(ReMarginProperty, reader.GetDecimal("ReMargin"));
			LoadProperty(RevisionIdProperty, reader.GetGuid("RevisionId"));
			LoadProperty(ExpMultiplierProperty, reader.GetDecimal("ExpMultiplier"));
			LoadProperty(RevisionDateProperty, reader.GetSmartDate("RevisionDate"));
			LoadProperty(RevisionNumProperty, reader.GetInt32("RevisionNum"));
			// The fiscal period's id comes from FiscalPeriodId and its display name from the
			// Period column.
			LoadProperty(FiscalPeriodProperty, reader.GetIdentityField("FiscalPeriodId", "Period"));
			LoadProperty(TypeProperty, reader.GetInt32("Type"));
			LoadProperty(BillableProperty, reader.GetBoolean("Billable"));
			// Convert.ToBoolean accepts a bit or a numeric column value; any nonzero number gives
			// true.
			LoadProperty(CapitalProperty, Convert.ToBoolean(reader.GetValue("Capital")));
			LoadProperty(ManualProperty, Convert.ToBoolean(reader.GetValue("Manual")));
			LoadProperty(BudgetItemTypeProperty, reader.GetNullableIdentityField("BudgetItemType", "BudgetItemTypeDescription"));
			LoadProperty(DiscountPercentageProperty, reader.GetDecimal("DiscountPercentage"));
			LoadProperty(BurdenRateProperty, reader.GetDecimal("BurdenRate"));
			LoadProperty(FPStartDateProperty, reader.GetSmartDate("FPStartDate"));
			LoadProperty(IncludedInTotalProperty, reader.GetBoolean("IncludedInTotal"));
			// Both fixed-fee identity fields take their display name from the same DeliverableName
			// column.
			LoadProperty(BudgetFixedFeeIdProperty, reader.GetNullableIdentityField("BudgetFixedFeeId", "DeliverableName"));
			LoadProperty(FixedFeeIdProperty, reader.GetNullableIdentityField("FixedFeeID", "DeliverableName"));
			LoadProperty(UnitPriceProperty, reader.GetDecimal("UnitPrice"));
			LoadProperty(TotalQuantityProperty, reader.GetDecimal("TotalQuantity"));
			LoadProperty(TotalBillingAmountProperty, reader.GetDecimal("TotalBillingAmount"));
			LoadProperty(TotalCostAmountProperty, reader.GetDecimal("TotalCostAmount"));
			LoadProperty(AllowBROverrideProperty, Convert.ToBoolean(reader.GetValue("AllowBROverride")));
			LoadProperty(CommentsProperty, reader.GetString("Comments"));
			LoadProperty(PastReplacedProperty, Convert.ToBoolean(reader.GetValue("PastReplaced")));
			// RowNum is filled from the RowPos column; the property and column names differ.
			LoadProperty(RowNumProperty, reader.GetInt32("RowPos"));
			LoadProperty(MinSDateProperty, reader.GetSmartDate("MinSDate"));
			LoadProperty(MinEDateProperty, reader.GetSmartDate("MinEDate"));
			// The Guid is wrapped in a nullable that always has a value, so DerivedFromId is never
			// null after a fetch.
			LoadProperty(DerivedFromIdProperty, new Guid?(reader.GetGuid("DerivedFromId")));
			LoadProperty(RequestNumberProperty, reader.GetString("RequestNumber"));
			// Currency is a code field: its Id is the currency code and its Name comes from the
			// Currency column.
			LoadProperty(CurrencyProperty, reader.GetCodeField("CurrencyCode", "Currency"));
			LoadProperty(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));
			LoadProperty(UseRevRecRulesProperty, Convert.ToBoolean(reader.GetValue("UseRevRecRules")));
			LoadProperty(AllowReplacePastProperty, Convert.ToBoolean(reader.GetValue("AllowReplacePast")));
		}



		/// <summary>
		/// Inserts a new ExpenseEntity object in the database.
		/// </summary>
		protected override void DataPortal_Insert()
		{
			#region Sql
			// The insert command and the follow-up save share one transaction. Any exception rolls
			// back both and is rethrown to the caller.
			SqlDatabase db = CPUtilities.CreateDatabase();
			using (SqlConnection localTransConn = (SqlConnection)db.CreateConnection())
			{
				localTransConn.Open();
				DbTransaction tx = localTransConn.BeginTransaction();
				try
				{
					using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, TempDbUtility.ParseQueryForTempDb("[~daBudgetExpense_Insert]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), this.ReadProperty(BudgetIdProperty), true)))
					{
						cmd.Connection = localTransConn;
						cmd.Transaction = tx;
						
						db.AddInParameter(cmd, "@BudgetId", System.Data.DbType.Guid, ReadProperty(BudgetIdProperty));
						db.AddInParameter(cmd, "@BudgetExpenseId", System.Data.DbType.Guid, ReadProperty(BudgetExpenseIdProperty));
						// DBValue is the form of the identity value sent to the database. The Name
						// is also sent, so the row stores a display name alongside the id.
						db.AddInParameter(cmd, "@ExpCategory", System.Data.DbType.Guid, ReadProperty(ExpCategoryProperty).DBValue);
						db.AddInParameter(cmd, "@ExpCategoryName", System.Data.DbType.String, ReadProperty(ExpCategoryProperty).Name);
						// An unset ExpType is sent as two null parameters. The same null handling
						// is repeated below for BudgetItemType and both fixed-fee fields.
						if (ReadProperty(ExpTypeProperty) == null)
						{
							db.AddInParameter(cmd, "@ExpType", System.Data.DbType.Guid, null);
							db.AddInParameter(cmd, "@ExpTypeDescription", System.Data.DbType.String, null);
						}
						else
						{
							db.AddInParameter(cmd, "@ExpType", System.Data.DbType.Guid, ReadProperty(ExpTypeProperty).DBValue);
							db.AddInParameter(cmd, "@ExpTypeDescription", System.Data.DbType.String, ReadProperty(ExpTypeProperty).Name);
						}
						db.AddInParameter(cmd, "@BudgetExpensesDate", System.Data.DbType.DateTime, ReadProperty(BudgetExpensesDateProperty).DBValue);
						db.AddInParameter(cmd, "@Quantity", System.Data.DbType.Decimal, ReadProperty(QuantityProperty));
						db.AddInParameter(cmd, "@Cost", System.Data.DbType.Decimal, ReadProperty(CostProperty));
						db.AddInParameter(cmd, "@ExpMultiplier", System.Data.DbType.Decimal, ReadProperty(ExpMultiplierProperty));
						db.AddInParameter(cmd, "@RevisionId", System.Data.DbType.Guid, ReadProperty(RevisionIdProperty));
						db.AddInParameter(cmd, "@Billable", System.Data.DbType.Boolean, ReadProperty(BillableProperty));
						db.AddInParameter(cmd, "@Manual", System.Data.DbType.Boolean, ReadProperty(ManualProperty));
						db.AddInParameter(cmd, "@Capital", System.Data.DbType.Boolean, ReadProperty(CapitalProperty));
						db.AddInParameter(cmd, "@DiscountPercentage", System.Data.DbType.Decimal, ReadProperty(DiscountPercentageProperty));
						if (ReadProperty(BudgetItemTypeProperty) == null)
						{
							db.AddInParameter(cmd, "@BudgetItemType", System.Data.DbType.Guid, null);
							db.AddInParameter(cmd, "@BudgetItemTypeDescription", System.Data.DbType.String, null);
						}
						else
						{
							db.AddInParameter(cmd, "@BudgetItemType", System.Data.DbType.Guid, ReadProperty(BudgetItemTypeProperty).DBValue);
							db.AddInParameter(cmd, "@BudgetItemTypeDescription", System.Data.DbType.String, ReadProperty(BudgetItemTypeProperty).Name);
						}
						db.AddInParameter(cmd, "@BurdenRate", System.Data.DbType.Decimal, ReadProperty(BurdenRateProperty));
						db.AddInParameter(cmd, "@UseRevRecRules", System.Data.DbType.Boolean, ReadProperty(UseRevRecRulesProperty));
						db.AddInParameter(cmd, "@CostAmount", System.Data.DbType.Decimal, ReadProperty(CostAmountProperty));
						db.AddInParameter(cmd, "@BillingAmount", System.Data.DbType.Decimal, ReadProperty(BillingAmountProperty));

						if (ReadProperty(BudgetFixedFeeIdProperty) == null)
						{
							db.AddInParameter(cmd, "@BudgetFixedFeeId", System.Data.DbType.Guid, null);
							db.AddInParameter(cmd, "@BudgetFixedFee", System.Data.DbType.String, null);
						}
						else
						{
							db.AddInParameter(cmd, "@BudgetFixedFeeId", System.Data.DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty).DBValue);
							db.AddInParameter(cmd, "@BudgetFixedFee", System.Data.DbType.String, ReadProperty(BudgetFixedFeeIdProperty).Name);
						}

						if (ReadProperty(FixedFeeIdProperty) == null)
						{
							db.AddInParameter(cmd, "@FixedFeeId", System.Data.DbType.Guid, null);
							db.AddInParameter(cmd, "@FixedFee", System.Data.DbType.String, null);
						}
						else
						{
							db.AddInParameter(cmd, "@FixedFeeId", System.Data.DbType.Guid, ReadProperty(FixedFeeIdProperty).DBValue);
							db.AddInParameter(cmd, "@FixedFee", System.Data.DbType.String, ReadProperty(FixedFeeIdProperty).Name);
						}
						db.AddInParameter(cmd, "@UnitPrice", System.Data.DbType.Decimal, ReadProperty(UnitPriceProperty));
						db.AddInParameter(cmd, "@PastReplaced", System.Data.DbType.Boolean, ReadProperty(PastReplacedProperty));
						db.AddInParameter(cmd, "@IncludedInTotal", System.Data.DbType.Boolean, ReadProperty(IncludedInTotalProperty));
						db.AddInParameter(cmd, "@ReQuantity", System.Data.DbType.Decimal, ReadProperty(ReQuantityProperty));
						db.AddInParameter(cmd, "@ReBillingAmount", System.Data.DbType.Decimal, ReadProperty(ReBillingAmountProperty));
						db.AddInParameter(cmd, "@ReCostAmount", System.Data.DbType.Decimal, ReadProperty(ReCostAmountProperty));
						db.AddInParameter(cmd, "@Modified", System.Data.DbType.Boolean, ReadProperty(ModifiedProperty));
						db.AddInParameter(cmd, "@DerivedFromId", System.Data.DbType.Guid, ReadProperty(DerivedFromIdProperty));
						db.AddInParameter(cmd, "@AllowBROverride", System.Data.DbType.Boolean, ReadProperty(AllowBROverrideProperty));
						db.AddInParameter(cmd, "@IsLinkedToFundingSource", System.Data.DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));
						db.AddInParameter(cmd, "@UserAction", System.Data.DbType.String, ReadProperty(UserActionProperty));
						db.AddInParameter(cmd, "@DistributeEvenly", System.Data.DbType.Boolean, ReadProperty(DistributeEvenlyProperty));
						db.AddInParameter(cmd, "@Comments", System.Data.DbType.String, ReadProperty(CommentsProperty));
						// Currency is read without a null check, so an insert needs Currency to be
						// set.
						db.AddInParameter(cmd, "@CurrencyCode", System.Data.DbType.String, ReadProperty(CurrencyProperty).DBValue);
						db.AddInParameter(cmd, "@Currency", System.Data.DbType.String, ReadProperty(CurrencyProperty).Name);
						db.AddInParameter(cmd, "@ExchangeRate", System.Data.DbType.Decimal, ReadProperty(ExchangeRateProperty));
						db.AddInParameter(cmd, "@AllowReplacePast", System.Data.DbType.Boolean, ReadProperty(AllowReplacePastProperty));
						db.AddInParameter(cmd, "@DisplayOrder", System.Data.DbType.Int32, ReadProperty(DisplayOrderProperty));
						
						cmd.ExecuteNonQuery();
					}

					// DistributeEvenly picks one follow-up. When true, the database redistributes
					// the expense across fiscal periods and the ExpenseFiscalPeriods list is not
					// saved. When false, the child list saves its own rows inside this
					// transaction.
					if (ReadProperty(DistributeEvenlyProperty))
					{
						SaveExpenseFiscalPeriods(tx);
					}
					else
					{
						// The transaction is passed as the parameter that each child's update
						// method receives.
						FieldManager.UpdateChildren(tx);
					}
					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}
				localTransConn.Close();
			}
			#endregion
		}
		/// <summary>
		/// Updates in the database all changes made to the ExpenseEntity object.
		/// </summary>
		protected void Child_Update()
		{
			#region Sql
			// The UPDATE text names its table with a "~" prefix, which TempDbUtility resolves in
			// the same way as the procedure names. Columns not in the SET list, such as UnitPrice,
			// DisplayOrder and the Re* amounts, keep their stored values.
			var sqlParams = new System.Text.StringBuilder();
			sqlParams.Append("UPDATE  [~BudgetWrkExpense] ");
			sqlParams.Append("SET     BudgetId = @BudgetId ");
			sqlParams.Append("       ,ExpCategory = @CategoryId ");
			sqlParams.Append("       ,ExpType = @ExpenseTypeId ");
			sqlParams.Append("       ,ExpTypeDescription = @ExpTypeDescription ");
			sqlParams.Append("       ,BudgetExpensesDate = @ExpenseDate ");
			sqlParams.Append("       ,Quantity = @Quantity ");
			sqlParams.Append("       ,Cost = @Cost ");
			sqlParams.Append("       ,BillingAmount = @BillingAmount ");
			sqlParams.Append("       ,CostAmount = @CostAmount ");
			sqlParams.Append("       ,Billable = @Billable ");
			sqlParams.Append("       ,ExpMultiplier = @ExpMultiplier ");
			sqlParams.Append("       ,Capital = @Capital ");
			sqlParams.Append("       ,Manual = @Manual ");
			sqlParams.Append("       ,DistributeEvenly = @DistributeEvenly ");
			// The stored UserAction is replaced only while it is empty. For example, a stored ''
			// becomes 'U', but a stored 'I' stays 'I', so the first recorded action is kept.
			sqlParams.Append("       ,UserAction = CASE WHEN UserAction='' THEN @UserAction ELSE UserAction END ");
			sqlParams.Append("       ,Comments = @Comments ");
			sqlParams.Append("       ,IsLinkedToFundingSource = @IsLinkedToFundingSource ");
			sqlParams.Append("       ,CurrencyCode = @CurrencyCode ");
			sqlParams.Append("       ,Currency = @Currency ");
			sqlParams.Append("       ,Exchangerate = @Exchangerate ");
			sqlParams.Append("       ,UseRevRecRules = @UseRevRecRules ");
			sqlParams.Append("       ,BudgetFixedFeeID = @BudgetFixedFeeId ");
			sqlParams.Append("       ,BudgetFixedFee = @BudgetFixedFee ");
			sqlParams.Append("       ,FixedFeeID = @FixedFeeId ");
			sqlParams.Append("       ,FixedFee = @FixedFee ");
			sqlParams.Append("       ,AllowReplacePast = @AllowReplacePast ");
			sqlParams.Append("       ,PastReplaced = @PastReplaced    ");
			sqlParams.Append("       ,DerivedFromId = @DerivedFromId ");
			sqlParams.Append("       ,DiscountPercentage = @DiscountPercentage ");
			sqlParams.Append("       ,BurdenRate = @BurdenRate ");
			sqlParams.Append("       ,BudgetItemType = @BudgetItemType ");
			sqlParams.Append("       ,BudgetItemTypeDescription = @BudgetItemTypeDescription ");
			sqlParams.Append("       ,IncludedInTotal = @IncludedInTotal ");
			// The row is found by BudgetExpenseId alone. The parameter is named @BudgetExpensesId
			// to match the WHERE clause.
			sqlParams.Append("WHERE   BudgetExpenseId = @BudgetExpensesId ");
			SqlDatabase db = CPUtilities.CreateDatabase();
			using (SqlConnection localTransConn = (SqlConnection)db.CreateConnection())
			{
				localTransConn.Open();
				DbTransaction tx = localTransConn.BeginTransaction();
				try
				{
					using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, TempDbUtility.ParseQueryForTempDb(sqlParams.ToString(), new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), this.ReadProperty(BudgetIdProperty), true)))
					{
						cmd.Connection = tx.Connection;
						cmd.Transaction = tx;
						// A null or empty UserAction is sent as "U"; any other value is sent
						// unchanged.
						string s = ReadProperty(UserActionProperty);
						string userAction = s;
						userAction = string.IsNullOrEmpty(s) ? "U" : userAction;

						db.AddInParameter(cmd, "@BudgetExpensesId", System.Data.DbType.Guid, ReadProperty(BudgetExpenseIdProperty));
						db.AddInParameter(cmd, "@BudgetId", System.Data.DbType.Guid, ReadProperty(BudgetIdProperty));
						db.AddInParameter(cmd, "@CategoryId", System.Data.DbType.Guid, ReadProperty(ExpCategoryProperty).DBValue);
						db.AddInParameter(cmd, "@ExpenseTypeId", System.Data.DbType.Guid, ReadProperty(ExpTypeProperty).DBValue);
						db.AddInParameter(cmd, "@ExpTypeDescription", System.Data.DbType.String, ReadProperty(ExpTypeProperty).Name);
						db.AddInParameter(cmd, "@ExpenseDate", System.Data.DbType.DateTime, ReadProperty(BudgetExpensesDateProperty).DBValue);
						db.AddInParameter(cmd, "@Quantity", System.Data.DbType.Decimal, ReadProperty(QuantityProperty));
						db.AddInParameter(cmd, "@Cost", System.Data.DbType.Decimal, ReadProperty(CostProperty));
						db.AddInParameter(cmd, "@BillingAmount", System.Data.DbType.Decimal, ReadProperty(BillingAmountProperty));
						db.AddInParameter(cmd, "@CostAmount", System.Data.DbType.Decimal, ReadProperty(CostAmountProperty));
						db.AddInParameter(cmd, "@Billable", System.Data.DbType.Boolean, ReadProperty(BillableProperty));
						db.AddInParameter(cmd, "@ExpMultiplier", System.Data.DbType.Decimal, ReadProperty(ExpMultiplierProperty));
						db.AddInParameter(cmd, "@Capital", System.Data.DbType.Boolean, ReadProperty(CapitalProperty));
						db.AddInParameter(cmd, "@Manual", System.Data.DbType.Boolean, ReadProperty(ManualProperty));
						db.AddInParameter(cmd, "@DistributeEvenly", System.Data.DbType.Boolean, ReadProperty(DistributeEvenlyProperty));
						// UserAction is sent as AnsiString, unlike the other string parameters,
						// which use DbType.String.
						db.AddInParameter(cmd, "@UserAction", System.Data.DbType.AnsiString, userAction);
						db.AddInParameter(cmd, "@Comments", System.Data.DbType.String, ReadProperty(CommentsProperty));
						db.AddInParameter(cmd, "@IsLinkedToFundingSource", System.Data.DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));
						db.AddInParameter(cmd, "@CurrencyCode", System.Data.DbType.String, ReadProperty(CurrencyProperty).DBValue);
						db.AddInParameter(cmd, "@Currency", System.Data.DbType.String, ReadProperty(CurrencyProperty).Name);
						db.AddInParameter(cmd, "@ExchangeRate", System.Data.DbType.Decimal, ReadProperty(ExchangeRateProperty));
						db.AddInParameter(cmd, "@UseRevRecRules", System.Data.DbType.Boolean, ReadProperty(UseRevRecRulesProperty));
						db.AddInParameter(cmd, "@BudgetFixedFeeId", System.Data.DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty).DBValue);
						db.AddInParameter(cmd, "@BudgetFixedFee", System.Data.DbType.String, ReadProperty(BudgetFixedFeeIdProperty).Name);
						db.AddInParameter(cmd, "@FixedFeeId", System.Data.DbType.Guid, ReadProperty(FixedFeeIdProperty).DBValue);
						db.AddInParameter(cmd, "@FixedFee", System.Data.DbType.String, ReadProperty(FixedFeeIdProperty).Name);
						db.AddInParameter(cmd, "@AllowReplacePast", System.Data.DbType.Boolean, ReadProperty(AllowReplacePastProperty));
						db.AddInParameter(cmd, "@PastReplaced", System.Data.DbType.Boolean, ReadProperty(PastReplacedProperty));
						db.AddInParameter(cmd, "@DerivedFromId", System.Data.DbType.Guid, ReadProperty(DerivedFromIdProperty));
						db.AddInParameter(cmd, "@DiscountPercentage", System.Data.DbType.Decimal, ReadProperty(DiscountPercentageProperty));
						db.AddInParameter(cmd, "@BurdenRate", System.Data.DbType.Decimal, ReadProperty(BurdenRateProperty));
						db.AddInParameter(cmd, "@BudgetItemType", System.Data.DbType.Guid, ReadProperty(BudgetItemTypeProperty).DBValue);
						db.AddInParameter(cmd, "@BudgetItemTypeDescription", System.Data.DbType.String, ReadProperty(BudgetItemTypeProperty).Name);
						db.AddInParameter(cmd, "@IncludedInTotal", System.Data.DbType.Boolean, ReadProperty(IncludedInTotalProperty));

						cmd.ExecuteNonQuery();
					}

					// This is the same DistributeEvenly branch as in DataPortal_Insert: either the
					// database redistributes the fiscal periods, or the child list is saved with
					// this transaction.
					if (ReadProperty(DistributeEvenlyProperty))
					{
						SaveExpenseFiscalPeriods(tx);
					}
					else
					{
						FieldManager.UpdateChildren(tx);
					}
					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}
				localTransConn.Close();
			}
			#endregion
		}

		/// <summary>
		/// Self deletes the ExpenseEntity object from database.
		/// </summary>
		protected void Child_DeleteSelf()
		{
			#region Sql
			// The delete runs on its own connection without a transaction, so it is not part of
			// any transaction a parent may hold. Only BudgetExpenseId is sent; BudgetId serves
			// only to resolve the procedure name.
			SqlDatabase db = CPUtilities.CreateDatabase();
			using (SqlConnection localTransConn = (SqlConnection)db.CreateConnection())
			{
				localTransConn.Open();
				using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, TempDbUtility.ParseQueryForTempDb("[~BGT_DeleteBudgetExpense]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), this.ReadProperty(BudgetIdProperty), true)))
				{
					cmd.Connection = localTransConn;

					db.AddInParameter(cmd, "@BudgetExpenseId", System.Data.DbType.Guid, ReadProperty(BudgetExpenseIdProperty));

					cmd.ExecuteNonQuery();
				}
				localTransConn.Close();
			}
			#endregion
		}

		#endregion


		#region Helper Classes

		/// <summary>
		/// Criteria objects are serializable so they can cross the DataPortal. Their properties use
		/// ReadProperty and LoadProperty, so no rules or authorization run on them.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaCopyExpense : CPCriteriaBase<CriteriaCopyExpense> {

			internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);

			internal Guid BudgetId
			{
				get { return ReadProperty(BudgetIdProperty); }
				set { LoadProperty(BudgetIdProperty, value); }
			}

			internal static PropertyInfo<Guid> BudgetExpenseIdProperty = RegisterProperty<Guid>(c => c.BudgetExpenseId);

			internal Guid BudgetExpenseId
			{
				get { return ReadProperty(BudgetExpenseIdProperty); }
				set { LoadProperty(BudgetExpenseIdProperty, value); }
			}

			internal static PropertyInfo<Guid> NewBudgetExpenseIdProperty = RegisterProperty<Guid>(c => c.NewBudgetExpenseId);

			internal Guid NewBudgetExpenseId {
				get { return ReadProperty(NewBudgetExpenseIdProperty); }
				set { LoadProperty(NewBudgetExpenseIdProperty, value); }
			}
			internal static PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.ResourceId);

			internal IdentityField<Guid> ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}
			internal static PropertyInfo<int> RowNumProperty = RegisterProperty<int>(c => c.RowNum);

			internal int RowNum
			{
				get { return ReadProperty(RowNumProperty); }
				set { LoadProperty(RowNumProperty, value); }
			}

			internal static PropertyInfo<IdentityField<Guid>> FPBillingOfficeIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.FPBillingOfficeId);
			internal IdentityField<Guid> FPBillingOfficeId
			{
				get { return ReadProperty(FPBillingOfficeIdProperty); }
				set { LoadProperty(FPBillingOfficeIdProperty, value); }
			}
			public static readonly PropertyInfo<bool> EditPastProperty = RegisterProperty<bool>(c => c.EditPast);
			public bool EditPast
			{
				get { return ReadProperty(EditPastProperty); }
				set { LoadProperty(EditPastProperty, value); }
			}
			internal static PropertyInfo<bool> CopyAssociationProperty = RegisterProperty<bool>(c => c.CopyAssociation);
			internal bool CopyAssociation
			{
				get { return ReadProperty(CopyAssociationProperty); }
				set { LoadProperty(CopyAssociationProperty, value); }
			}

			/// <summary>
			/// Only five fields are filled here. ResourceId, RowNum and FPBillingOfficeId keep
			/// their defaults unless set afterwards.
			/// </summary>
			internal CriteriaCopyExpense(Guid budgetId, Guid budgetExpenseId, Guid newId, bool editPast, bool copyAssociation) {
				this.BudgetId = budgetId;
				this.BudgetExpenseId = budgetExpenseId;
				this.NewBudgetExpenseId = newId;
				this.EditPast = editPast;
				this.CopyAssociation = copyAssociation;
			}

		}
		/// <summary>
		/// Nested class to encapsulate the criteria.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaCreateExpenseEntity : CPCriteriaBase<CriteriaCreateExpenseEntity>
		{
			internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);

			internal Guid BudgetId
			{
				get { return ReadProperty(BudgetIdProperty); }
				set { LoadProperty(BudgetIdProperty, value); }
			}

			internal static PropertyInfo<Guid> BudgetExpenseIdProperty = RegisterProperty<Guid>(c => c.BudgetExpenseId);

			internal Guid BudgetExpenseId
			{
				get { return ReadProperty(BudgetExpenseIdProperty); }
				set { LoadProperty(BudgetExpenseIdProperty, value); }
			}

			internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);

			internal Guid RevisionId {
				get { return ReadProperty(RevisionIdProperty); }
				set { LoadProperty(RevisionIdProperty, value); }
			}

			internal static PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
			internal Guid FPBillingOfficeId
			{
				get { return ReadProperty(FPBillingOfficeIdProperty); }
				set { LoadProperty(FPBillingOfficeIdProperty, value); }
			}
			
			
			/// <summary>
			/// Initializes a new <see cref="CriteriaCreateExpenseEntity"/> criteria.
			/// </summary>
			internal CriteriaCreateExpenseEntity()
			{
				
			}
			/// <summary>
			/// Built by NewBudgetExpenseEntity with a freshly generated BudgetExpenseId.
			/// </summary>
			internal CriteriaCreateExpenseEntity(Guid budgetId, Guid budgetExpenseId, Guid revisionId, Guid fpBillingOfficeId)
			{
				BudgetId = budgetId;
				BudgetExpenseId = budgetExpenseId;
				RevisionId = revisionId;
				FPBillingOfficeId = fpBillingOfficeId;
			}


		}

		[Serializable()]
		protected internal class CriteriaDeleteExpense : CPCriteriaBase<CriteriaDeleteExpense>
		{

			internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);

			internal Guid BudgetId
			{
				get { return ReadProperty(BudgetIdProperty); }
				set { LoadProperty(BudgetIdProperty, value); }
			}

			internal static PropertyInfo<Guid> BudgetExpenseIdProperty = RegisterProperty<Guid>(c => c.BudgetExpenseId);

			internal Guid BudgetExpenseId
			{
				get { return ReadProperty(BudgetExpenseIdProperty); }
				set { LoadProperty(BudgetExpenseIdProperty, value); }
			}

			internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);						
			
			internal Guid RevisionId {
				get { return ReadProperty(RevisionIdProperty); }
				set { LoadProperty(RevisionIdProperty, value); }
			}
			/// <summary>
			/// Initializes a new <see cref="CriteriaDeleteExpense"/> criteria.
			/// </summary>
			internal CriteriaDeleteExpense()
			{
				
			}
			/// <summary>
			/// The argument order is budget, revision, then expense. DeleteBudgetExpense passes its
			/// values in that same order.
			/// </summary>
			internal CriteriaDeleteExpense(Guid budgetId, Guid revisionId, Guid budgetexpenseId)
			{
				BudgetId = budgetId;
				RevisionId = revisionId;
				BudgetExpenseId = budgetexpenseId;
			}
		}

		#endregion
	}
}
