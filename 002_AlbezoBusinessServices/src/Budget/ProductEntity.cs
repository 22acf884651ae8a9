/*
 * Holds one product line of a budget revision as a CSLA business object: registered typed
 * properties, date validation rules, and data portal methods that fetch, create, copy, insert,
 * update and delete its working row. A parent list fetches rows from its reader, and each fetched
 * object keeps a clone of its loaded state as a snapshot that the date rules compare against.
 * Validation reloads the billing office bounds and a fiscal cutoff date, then blocks edits to rows
 * dated before the cutoff and dates outside the office range. Inserts and updates run in a SQL
 * transaction that is either opened here or handed in by a caller, and that transaction then goes
 * on to either the fiscal period redistribution procedure or the child lists. Static helpers run
 * two fiscal procedures, each in its own transaction.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using Csla.Core;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// The class is serializable so the object, its criteria and its snapshot can cross the CSLA
    /// data portal and be deep-copied by Clone in Child_Fetch.
    /// </summary>
    [Serializable()]
    public class ProductEntity : CPBusinessBase<ProductEntity>, IMetadata
    {
        private const string NULLID = "00000000-0000-0000-0000-000000000000";

        /// <summary>
        /// BudgetProductId is the key of the working row; together with BudgetId it selects the
        /// single row the UPDATE touches, and it is passed to every stored procedure called here.
        /// </summary>
        public static readonly PropertyInfo<Guid> BudgetProductIdProperty = RegisterProperty<Guid>(p => p.BudgetProductId);
        public Guid BudgetProductId { get { return GetProperty<Guid>(BudgetProductIdProperty); } set { SetProperty<Guid>(BudgetProductIdProperty, value); } }

        public static readonly PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(p => p.BudgetId);
        public Guid BudgetId { get { return GetProperty<Guid>(BudgetIdProperty); } set { SetProperty<Guid>(BudgetIdProperty, value); } }

        /// <summary>
        /// Project is written as ReadProperty(ProjectProperty).DBValue with no null check in
        /// Child_Insert, SaveFiscalPeriods and Child_DeleteSelf, so it must not be null before any
        /// of those run.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> ProjectProperty = RegisterProperty<IdentityField<Guid?>>(p => p.Project);
        public IdentityField<Guid?> Project { get { return GetProperty<IdentityField<Guid?>>(ProjectProperty); } set { SetProperty<IdentityField<Guid?>>(ProjectProperty, value); } }

        public static readonly PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(p => p.RevisionId);
        public Guid RevisionId { get { return GetProperty<Guid>(RevisionIdProperty); } set { SetProperty<Guid>(RevisionIdProperty, value); } }

        public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
        public Guid EngagementId { get { return GetProperty<Guid>(EngagementIdProperty); } set { SetProperty<Guid>(EngagementIdProperty, value); } }

        /// <summary>
        /// FPBillingOfficeId gates both date rules: when it is Guid.Empty neither rule checks
        /// anything, and otherwise it is the key passed to GetBillingOfficeDates and
        /// GetCurrentFiscalDates.
        /// </summary>
        public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
        public Guid FPBillingOfficeId { get { return GetProperty<Guid>(FPBillingOfficeIdProperty); } set { SetProperty<Guid>(FPBillingOfficeIdProperty, value); } }

        public static readonly PropertyInfo<IdentityField<Guid?>> EngagementProductProperty = RegisterProperty<IdentityField<Guid?>>(c => c.EngagementProduct);
        public IdentityField<Guid?> EngagementProduct { get { return GetProperty<IdentityField<Guid?>>(EngagementProductProperty); } set { SetProperty<IdentityField<Guid?>>(EngagementProductProperty, value); } }

        public static readonly PropertyInfo<IdentityField<Guid?>> ProductProperty = RegisterProperty<IdentityField<Guid?>>(c => c.Product);
        public IdentityField<Guid?> Product { get { return GetProperty<IdentityField<Guid?>>(ProductProperty); } set { SetProperty<IdentityField<Guid?>>(ProductProperty, value); } }

        /// <summary>
        /// BudgetProductDate is nullable: ValidateBillingOfficeDatesRule skips its range check
        /// while it has no value, and it is one of the nine fields ValidateDatesRule compares with
        /// the snapshot.
        /// </summary>
        public static readonly PropertyInfo<SmartDate?> BudgetProductDateProperty = RegisterProperty<SmartDate?>(p => p.BudgetProductDate);
		public SmartDate? BudgetProductDate
        {
            get { return GetProperty(BudgetProductDateProperty); }
            set { SetProperty(BudgetProductDateProperty, value); }
        }

        public static readonly PropertyInfo<decimal> QuantityProperty = RegisterProperty<decimal>(c => c.Quantity);
        public decimal Quantity { get { return GetProperty<decimal>(QuantityProperty); } set { SetProperty(QuantityProperty, value); } }

        public static readonly PropertyInfo<decimal> PriceProperty = RegisterProperty<decimal>(c => c.Price);
        public decimal Price { get { return GetProperty<decimal>(PriceProperty); } set { SetProperty(PriceProperty, value); } }

        public static readonly PropertyInfo<decimal> CostProperty = RegisterProperty<decimal>(c => c.Cost);
        public decimal Cost { get { return GetProperty<decimal>(CostProperty); } set { SetProperty(CostProperty, value); } }

        public static readonly PropertyInfo<decimal> StandardPriceProperty = RegisterProperty<decimal>(c => c.StandardPrice);
        public decimal StandardPrice { get { return GetProperty<decimal>(StandardPriceProperty); } set { SetProperty(StandardPriceProperty, value); } }

        public static readonly PropertyInfo<decimal> StandardCostProperty = RegisterProperty<decimal>(c => c.StandardCost);
        public decimal StandardCost { get { return GetProperty<decimal>(StandardCostProperty); } set { SetProperty(StandardCostProperty, value); } }

        public static readonly PropertyInfo<decimal> BillingAmountProperty = RegisterProperty<decimal>(c => c.BillingAmount);
        public decimal BillingAmount { get { return GetProperty<decimal>(BillingAmountProperty); } set { SetProperty(BillingAmountProperty, value); } }

        public static readonly PropertyInfo<decimal> CostAmountProperty = RegisterProperty<decimal>(c => c.CostAmount);
        public decimal CostAmount { get { return GetProperty<decimal>(CostAmountProperty); } set { SetProperty(CostAmountProperty, value); } }

        public static readonly PropertyInfo<decimal?> ExpectedRevAmtProperty = RegisterProperty<decimal?>(c => c.ExpectedRevAmt);
        public decimal? ExpectedRevAmt { get { return GetProperty<decimal?>(ExpectedRevAmtProperty); } set { SetProperty(ExpectedRevAmtProperty, value); } }

        public static readonly PropertyInfo<decimal> MarginProperty = RegisterProperty<decimal>(c => c.Margin);
        public decimal Margin { get { return GetProperty<decimal>(MarginProperty); } set { SetProperty(MarginProperty, value); } }

        public static readonly PropertyInfo<decimal> ReQuantityProperty = RegisterProperty<decimal>(c => c.ReQuantity);
        public decimal ReQuantity { get { return GetProperty<decimal>(ReQuantityProperty); } set { SetProperty(ReQuantityProperty, value); } }

        public static readonly PropertyInfo<decimal> ReBillingAmountProperty = RegisterProperty<decimal>(c => c.ReBillingAmount);
        public decimal ReBillingAmount { get { return GetProperty<decimal>(ReBillingAmountProperty); } set { SetProperty(ReBillingAmountProperty, value); } }

        public static readonly PropertyInfo<decimal> ReCostAmountProperty = RegisterProperty<decimal>(c => c.ReCostAmount);
        public decimal ReCostAmount { get { return GetProperty<decimal>(ReCostAmountProperty); } set { SetProperty(ReCostAmountProperty, value); } }

        public static readonly PropertyInfo<decimal> ReMarginProperty = RegisterProperty<decimal>(c => c.ReMargin);
        public decimal ReMargin { get { return GetProperty<decimal>(ReMarginProperty); } set { SetProperty(ReMarginProperty, value); } }

        public static readonly PropertyInfo<bool> CommitedProperty = RegisterProperty<bool>(c => c.Commited);
        public bool Commited { get { return GetProperty<bool>(CommitedProperty); } set { SetProperty(CommitedProperty, value); } }

        public static readonly PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(c => c.Capital);
        public bool Capital { get { return GetProperty<bool>(CapitalProperty); } set { SetProperty(CapitalProperty, value); } }

        public static readonly PropertyInfo<IdentityField<Guid?>> BudgetItemTypeProperty = RegisterProperty<IdentityField<Guid?>>(c => c.BudgetItemType);
        public IdentityField<Guid?> BudgetItemType { get { return GetProperty<IdentityField<Guid?>>(BudgetItemTypeProperty); } set { SetProperty<IdentityField<Guid?>>(BudgetItemTypeProperty, value); } }

        public static readonly PropertyInfo<decimal> DiscountPercentageProperty = RegisterProperty<decimal>(c => c.DiscountPercentage);
        public decimal DiscountPercentage { get { return GetProperty<decimal>(DiscountPercentageProperty); } set { SetProperty(DiscountPercentageProperty, value); } }

        public static readonly PropertyInfo<decimal> BurdenRateProperty = RegisterProperty<decimal>(c => c.BurdenRate);
        public decimal BurdenRate { get { return GetProperty<decimal>(BurdenRateProperty); } set { SetProperty(BurdenRateProperty, value); } }

        public static readonly PropertyInfo<bool> WorksheetUpdatedProperty = RegisterProperty<bool>(c => c.WorksheetUpdated);
        public bool WorksheetUpdated { get { return GetProperty<bool>(WorksheetUpdatedProperty); } set { SetProperty(WorksheetUpdatedProperty, value); } }

        public static readonly PropertyInfo<bool> ManualProperty = RegisterProperty<bool>(c => c.Manual);
        public bool Manual { get { return GetProperty<bool>(ManualProperty); } set { SetProperty(ManualProperty, value); } }

        public static readonly PropertyInfo<bool> IncludedInTotalProperty = RegisterProperty<bool>(c => c.IncludedInTotal);
        public bool IncludedInTotal { get { return GetProperty<bool>(IncludedInTotalProperty); } set { SetProperty(IncludedInTotalProperty, value); } }

        /// <summary>
        /// RevenueMethod holds an integer key plus its description; on update the
        /// RevenueMethodDescription column is refilled from the RevenueMethod table by the SQL
        /// join, not from this property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<int?>> RevenueMethodProperty = RegisterProperty<IdentityField<int?>>(c => c.RevenueMethod);
        public IdentityField<int?> RevenueMethod { get { return GetProperty(RevenueMethodProperty); } set { SetProperty(RevenueMethodProperty, value); } }

        public static readonly PropertyInfo<bool> UseRevRecRulesProperty = RegisterProperty<bool>(c => c.UseRevRecRules);
        public bool UseRevRecRules { get { return GetProperty<bool>(UseRevRecRulesProperty); } set { SetProperty(UseRevRecRulesProperty, value); } }

        public static readonly PropertyInfo<string> ProductTypeProperty = RegisterProperty<string>(c => c.ProductType);
        public string ProductType { get { return GetProperty<string>(ProductTypeProperty); } set { SetProperty(ProductTypeProperty, value); } }

        public static readonly PropertyInfo<decimal?> PastFPAmountProperty = RegisterProperty<decimal?>(c => c.PastFPAmount);
        public decimal? PastFPAmount { get { return GetProperty<decimal?>(PastFPAmountProperty); } set { SetProperty(PastFPAmountProperty, value); } }

        public static readonly PropertyInfo<bool> ModifiedProperty = RegisterProperty<bool>(c => c.Modified);
        public bool Modified { get { return GetProperty<bool>(ModifiedProperty); } set { SetProperty(ModifiedProperty, value); } }

        public static readonly PropertyInfo<decimal?> LMProperty = RegisterProperty<decimal?>(c => c.LM);
        public decimal? LM { get { return GetProperty<decimal?>(LMProperty); } set { SetProperty(LMProperty, value); } }


        public static readonly PropertyInfo<bool> PastReplacedProperty = RegisterProperty<bool>(c => c.PastReplaced);
        public bool PastReplaced { get { return GetProperty<bool>(PastReplacedProperty); } set { SetProperty(PastReplacedProperty, value); } }

        public static readonly PropertyInfo<bool> AllowBROverrideProperty = RegisterProperty<bool>(c => c.AllowBROverride);
        public bool AllowBROverride { get { return GetProperty<bool>(AllowBROverrideProperty); } set { SetProperty(AllowBROverrideProperty, value); } }

        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(c => c.Comments);
        public string Comments { get { return GetProperty<string>(CommentsProperty); } set { SetProperty(CommentsProperty, value); } }

        /// <summary>
        /// DerivedFromId is saved only by Child_Update; the insert procedure does not receive it.
        /// </summary>
        public static readonly PropertyInfo<Guid?> DerivedFromIdProperty = RegisterProperty<Guid?>(c => c.DerivedFromId);
        public Guid? DerivedFromId { get { return GetProperty<Guid?>(DerivedFromIdProperty); } set { SetProperty(DerivedFromIdProperty, value); } }

        public static readonly PropertyInfo<bool> IsLinkedToFundingSourceProperty = RegisterProperty<bool>(c => c.IsLinkedToFundingSource);
        public bool IsLinkedToFundingSource { get { return GetProperty<bool>(IsLinkedToFundingSourceProperty); } set { SetProperty(IsLinkedToFundingSourceProperty, value); } }

        public static readonly PropertyInfo<bool> AllowReplacePastProperty = RegisterProperty<bool>(p => p.AllowReplacePast);
        public bool AllowReplacePast
        {
            get { return GetProperty(AllowReplacePastProperty); }
            set { SetProperty(AllowReplacePastProperty, value); }
        }

        public static readonly PropertyInfo<string> StrRequestIdsProperty = RegisterProperty<string>(c => c.StrRequestIds);
        public string StrRequestIds { get { return GetProperty<string>(StrRequestIdsProperty); } set { SetProperty(StrRequestIdsProperty, value); } }

        public static readonly PropertyInfo<string> StrRequestNumsProperty = RegisterProperty<string>(c => c.StrRequestNums);
        public string StrRequestNums { get { return GetProperty<string>(StrRequestNumsProperty); } set { SetProperty(StrRequestNumsProperty, value); } }

        /// <summary>
        /// UserAction is sent on insert and update, but the UPDATE keeps any stored value that is
        /// not an empty string, so a later action does not replace the first one recorded.
        /// </summary>
        public static readonly PropertyInfo<string> UserActionProperty = RegisterProperty<string>(p => p.UserAction);
        public string UserAction
        {
            get { return GetProperty<string>(UserActionProperty); }
            set { SetProperty(UserActionProperty, value); }
        }

        /// <summary>
        /// DistributeEvenly picks the second half of a save: true runs the redistribution procedure
        /// in SaveFiscalPeriods, false hands the transaction to the child lists through
        /// FieldManager.UpdateChildren; a single save never does both.
        /// </summary>
        public static readonly PropertyInfo<bool> DistributeEvenlyProperty = RegisterProperty<bool>(p => p.DistributeEvenly);
        public bool DistributeEvenly
        {
            get { return GetProperty(DistributeEvenlyProperty); }
            set { SetProperty(DistributeEvenlyProperty, value); }
        }


        /// <summary>
        /// The third RegisterProperty argument is the default value, so SaveFiscalPeriod starts as
        /// true on every new instance.
        /// </summary>
        public static readonly PropertyInfo<bool> SaveFiscalPeriodProperty = RegisterProperty<bool>(c => c.SaveFiscalPeriod, "", true);
        public bool SaveFiscalPeriod { get { return GetProperty(SaveFiscalPeriodProperty); } set { SetProperty(SaveFiscalPeriodProperty, value); } }

        /// <summary>
        /// EditPastFiscal also defaults to true; LoadCurrentStartDate uses it to choose the cutoff
        /// date, and ValidateDatesRule reloads the cutoff whenever this value differs from the
        /// snapshot.
        /// </summary>
        public static readonly PropertyInfo<bool> EditPastFiscalProperty = RegisterProperty<bool>(c => c.EditPastFiscal, "", true);
        public bool EditPastFiscal { get { return GetProperty<bool>(EditPastFiscalProperty); } set { SetProperty(EditPastFiscalProperty, value); } }

        /// <summary>
        /// CurrentStartDate is the cutoff for the past-period checks in ValidateDatesRule; it is
        /// filled only by LoadCurrentStartDate and is never read from or written to the database.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CurrentStartDateProperty = RegisterProperty<SmartDate>(c => c.CurrentStartDate);
        public SmartDate CurrentStartDate
        {
            get { return GetProperty(CurrentStartDateProperty); }
            set { SetProperty(CurrentStartDateProperty, value); }
        }

        /// <summary>
        /// BillingOfficeStartDate and BillingOfficeEndDate bound the allowed BudgetProductDate,
        /// inclusive at both ends; they are loaded on create and reloaded by LoadCurrentStartDate,
        /// and are not saved.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> BillingOfficeStartDateProperty = RegisterProperty<SmartDate>(c => c.BillingOfficeStartDate);
        public SmartDate BillingOfficeStartDate
        {
            get { return GetProperty(BillingOfficeStartDateProperty); }
            set { SetProperty(BillingOfficeStartDateProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> BillingOfficeEndDateProperty = RegisterProperty<SmartDate>(c => c.BillingOfficeEndDate);
        public SmartDate BillingOfficeEndDate
        {
            get { return GetProperty(BillingOfficeEndDateProperty); }
            set { SetProperty(BillingOfficeEndDateProperty, value); }
        }

        /// <summary>
        /// OriginalProductEntity holds the clone taken right after a fetch, so it keeps the values
        /// as read while the live properties change; objects from NewProduct or CopyProduct have no
        /// clone, and ValidateDatesRule does nothing for them.
        /// </summary>
        public static readonly PropertyInfo<ProductEntity> OriginalProductEntityProperty = RegisterProperty<ProductEntity>(c => c.OriginalProductEntity);
        public ProductEntity OriginalProductEntity { get { return GetProperty(OriginalProductEntityProperty); } set { SetProperty(OriginalProductEntityProperty, value); } }

        /// <summary>
        /// Currency pairs a code with its description; it is written as
        /// ReadProperty(CurrencyProperty).DBValue with no null check, so it must be set before a
        /// save, and on update the description column is refilled from CurrencyDescription.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> CurrencyProperty = RegisterProperty<IdentityField<string>>(p => p.Currency);
        public IdentityField<string> Currency
        {
            get { return GetProperty(CurrencyProperty); }
            set { SetProperty(CurrencyProperty, value); }
        }

        public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);
        /// <summary>
        /// ExchangeRate is a plain decimal written on insert and update, with no conversion applied
        /// here.
        /// </summary>
        public decimal ExchangeRate { get { return GetProperty<decimal>(ExchangeRateProperty); } set { SetProperty(ExchangeRateProperty, value); } }

        public static readonly PropertyInfo<int?> NumOfFPProperty = RegisterProperty<int?>(c => c.NumOfFP);
        public int? NumOfFP { get { return GetProperty(NumOfFPProperty); } set { SetProperty(NumOfFPProperty, value); } }

        /// <summary>
        /// DisplayOrder is written only by the insert procedure.
        /// </summary>
        public static readonly PropertyInfo<int> DisplayOrderProperty = RegisterProperty<int>(c => c.DisplayOrder);
        public int DisplayOrder { get { return GetProperty<int>(DisplayOrderProperty); } set { SetProperty(DisplayOrderProperty, value); } }

        /// <summary>
        /// ProductFiscalPeriods and Milestones are saved by FieldManager.UpdateChildren in the same
        /// transaction as this row, but only when DistributeEvenly is false.
        /// </summary>
        public static readonly PropertyInfo<ProductFiscalPeriodEntityList> ProductFiscalPeriodsProperty = RegisterProperty<ProductFiscalPeriodEntityList>(c => c.ProductFiscalPeriods);
        public ProductFiscalPeriodEntityList ProductFiscalPeriods { get { return GetProperty(ProductFiscalPeriodsProperty); } set { SetProperty(ProductFiscalPeriodsProperty, value); } }

        public static readonly PropertyInfo<ProductMilestoneEntityList> MilestonesProperty = RegisterProperty<ProductMilestoneEntityList>(c => c.Milestones);
        public ProductMilestoneEntityList Milestones { get { return GetProperty(MilestonesProperty); } set { SetProperty(MilestonesProperty, value); } }
        #region Metadata
        /// <summary>
        /// Each read creates a new MetadataCache and returns its entry for the same key that
        /// AddBusinessRules passes to the rules loader.
        /// </summary>
        public MetaDataEntityList MetaData { get { return new MetadataCache().Get("BudgetProductEntity"); } }
        #endregion

        /// <summary>
        /// Rules come from the loader's metadata and page content; the key list includes 94786,
        /// 99908 and 99909, the keys whose text the two date rules look up when they report an
        /// error.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            var strings = new MobileList<string> { "94829", "97392", "97393", "94786", "99908", "99909" };
            var loader = BusinessRulesLoaderCommand.Execute(strings, "BudgetProductEntity");
            AddRules(loader.PageContent, loader.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Metadata rules are added only when the loader returned metadata, and the date rules
            // only when it returned page content, so without page content none of the date checks
            // are attached.
            if (metaData != null)
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager, CPMetadataMode.All);
            if (pc != null)
            {
                // ValidateDatesRule is attached once for each of the ten tracked fields, with that
                // field as its primary and only input property, so an error appears on whichever
                // field the rule ran for; PropertyHasChanged reruns all ten when any one changes.
                this.BusinessRules.AddRule(new ValidateDatesRule(ProductEntity.BudgetProductDateProperty, string.Empty, string.Empty, -1));
                this.BusinessRules.AddRule(new ValidateDatesRule(ProductEntity.QuantityProperty, string.Empty, string.Empty, -1));
                this.BusinessRules.AddRule(new ValidateDatesRule(ProductEntity.BillingAmountProperty, string.Empty, string.Empty, -1));
                this.BusinessRules.AddRule(new ValidateDatesRule(ProductEntity.CostAmountProperty, string.Empty, string.Empty, -1));
                this.BusinessRules.AddRule(new ValidateDatesRule(ProductEntity.StandardCostProperty, string.Empty, string.Empty, -1));
                this.BusinessRules.AddRule(new ValidateDatesRule(ProductEntity.StandardPriceProperty, string.Empty, string.Empty, -1));
                this.BusinessRules.AddRule(new ValidateDatesRule(ProductEntity.RevenueMethodProperty, string.Empty, string.Empty, -1));
                this.BusinessRules.AddRule(new ValidateDatesRule(ProductEntity.UseRevRecRulesProperty, string.Empty, string.Empty, -1));
                this.BusinessRules.AddRule(new ValidateDatesRule(ProductEntity.EditPastFiscalProperty, string.Empty, string.Empty, -1));
                this.BusinessRules.AddRule(new ValidateDatesRule(ProductEntity.IncludedInTotalProperty, string.Empty, string.Empty, -1));
                // A second rule on BudgetProductDate adds the range check against the billing
                // office start and end dates.
                this.BusinessRules.AddRule(new ValidateBillingOfficeDatesRule(ProductEntity.BudgetProductDateProperty, string.Empty, string.Empty, -1));
            }
        }

        /// <summary>
        /// Reports an error when a fetched row that has been edited is dated before the cutoff, or
        /// when its date is moved to before the cutoff.
        /// </summary>
        private class ValidateDatesRule : CPBusinessRule
        {
            public ValidateDatesRule(IPropertyInfo primaryProperty, string pageContentId, string caption, int apiErrorCode) : base(primaryProperty, String.Empty, caption, apiErrorCode)
            {
                // Listing only the primary property as input means CSLA reruns this rule by itself
                // only when that property changes; PropertyHasChanged supplies the reruns for the
                // other fields.
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var target = (ProductEntity)context.Target;
                var billOffice = target.FPBillingOfficeId;
                // Checks apply only to rows with a billing office and a snapshot, which means rows
                // loaded through Child_Fetch.
                if (billOffice != Guid.Empty && target.OriginalProductEntity != null)
                {
                    // When EditPastFiscal differs from the snapshot the cutoff is reloaded to
                    // match the new setting; otherwise CurrentStartDate keeps whatever the last
                    // LoadCurrentStartDate call left in it.
                    if (target.EditPastFiscal != target.OriginalProductEntity.EditPastFiscal)
                        target.LoadCurrentStartDate();
                    // The empty block is the no-error case: when all nine compared fields still
                    // equal the snapshot, a row dated in a past period can stay as it is.
                    if (target.Quantity == target.OriginalProductEntity.Quantity &&
                        target.BillingAmount == target.OriginalProductEntity.BillingAmount &&
                        target.CostAmount == target.OriginalProductEntity.CostAmount &&
                        target.BudgetProductDate == target.OriginalProductEntity.BudgetProductDate &&
                        target.StandardCost == target.OriginalProductEntity.StandardCost &&
                        target.StandardPrice == target.OriginalProductEntity.StandardPrice &&
                        target.RevenueMethod == target.OriginalProductEntity.RevenueMethod &&
                        target.UseRevRecRules == target.OriginalProductEntity.UseRevRecRules &&
                        target.IncludedInTotal == target.OriginalProductEntity.IncludedInTotal)
                    { }
                    else
                    {
                        // Example: cutoff 1 Mar, stored date 15 Feb, quantity changed from 5 to 6;
                        // 15 Feb is before 1 Mar, so message 94786 is added. The snapshot's date
                        // must have a value here, since .Value is read without a check.
                        if (target.OriginalProductEntity.BudgetProductDate.Value < target.CurrentStartDate)
                        {
                            // Message text is fetched by key from the page content strings, using
                            // the same key for the list and the value.
                            string sMsg = PageContentNameValueList.GetStrings("94786").GetPageContentValue("94786");
                            context.AddErrorResult(this.PrimaryProperty, sMsg);
                        }
                        else
                        {
                            // If the date is also changing, make sure its also in the future as well.
                            if (target.BudgetProductDate != target.OriginalProductEntity.BudgetProductDate.Value)
                            {
                                // Example: cutoff 1 Mar and stored date 10 Mar; moving it to 20
                                // Feb adds message 99908, moving it to 5 Apr adds nothing, and
                                // clearing it adds nothing because HasValue is false.
                                if (target.BudgetProductDate.HasValue && target.BudgetProductDate.Value < target.CurrentStartDate)
                                {
                                    string sMsg = PageContentNameValueList.GetStrings("99908").GetPageContentValue("99908");
                                    context.AddErrorResult(this.PrimaryProperty, sMsg);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// This rule check is the budget product date is within the current product budget dates
        /// </summary>
        private class ValidateBillingOfficeDatesRule : CPBusinessRule
        {
            public ValidateBillingOfficeDatesRule(IPropertyInfo primaryProperty, string pageContentId, string caption, int apiErrorCode) : base(primaryProperty, String.Empty, caption, apiErrorCode)
            {
                // As in ValidateDatesRule, the only input is the primary property, here
                // BudgetProductDate, so the rule reruns when that date changes.
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Checks only when a billing office is set and the date has a value, and reloads the
            /// office dates first, so the range used is the one GetBillingOfficeDates returns now
            /// rather than the one loaded on create.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var target = (ProductEntity)context.Target;
                var billOffice = target.FPBillingOfficeId;
                if (billOffice != Guid.Empty)
                {
                    if (target.BudgetProductDate.HasValue)
                    {
                        // This call also refreshes CurrentStartDate, the value that
                        // ValidateDatesRule reads as its cutoff.
                        target.LoadCurrentStartDate();
                        // Check if budget product date lying outside the current bill office fp billing dates
                        if (target.BudgetProductDate < target.BillingOfficeStartDate ||
                            target.BudgetProductDate > target.BillingOfficeEndDate)
                        {
                            // Example: office range 1 Jan to 31 Dec; a date of 31 Dec passes
                            // because both bounds are inclusive, while 2 Jan of the next year adds
                            // message 99909.
                            string sMsg = PageContentNameValueList.GetStrings("99909").GetPageContentValue("99909");
                            context.AddErrorResult(this.PrimaryProperty, sMsg);
                        }
                    }
                }
            }
        }


		/// <summary>
		/// A parent calls this for each reader row; the data portal runs Child_Fetch on that
		/// reader, so the reader must already be positioned on the row to load.
		/// </summary>
		internal static ProductEntity GetItem(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<ProductEntity>(reader);
		}

        /// <summary>
        /// Root fetch of one product by its BudgetProductId, wrapped in a SingleCriteria for the
        /// data portal.
        /// </summary>
        public static ProductEntity GetProduct(Guid id)
        {
            return DataPortal.Fetch<ProductEntity>(new SingleCriteria<ProductEntity, Guid>(id));
        }

		/// <summary>
		/// A fresh id is generated here; DataPortal_Create for this criteria is RunLocal, so it
		/// runs in the calling process.
		/// </summary>
		public static ProductEntity NewProduct(Guid budgetId, Guid revisionId, Guid fpBillingOfficeId)
        {
            var newBudgetProductId = Guid.NewGuid();
            var crit = new CriteriaCreateProductEntity
            {
                BudgetId = budgetId,
                RevisionId = revisionId,
                FPBillingOfficeId = fpBillingOfficeId,
                BudgetProductId = newBudgetProductId
            };
			return DataPortal.Create<ProductEntity>(crit);
        }

        /// <summary>
        /// Same as the overload above, but the caller supplies the new row's id.
        /// </summary>
        public static ProductEntity NewProduct(Guid budgetId, Guid revisionId, Guid fpBillingOfficeId, Guid newProductId)
        {
            var crit = new CriteriaCreateProductEntity
            {
                BudgetId = budgetId,
                RevisionId = revisionId,
                FPBillingOfficeId = fpBillingOfficeId,
                BudgetProductId = newProductId
            };
			return DataPortal.Create<ProductEntity>(crit);
        }

        public static ProductEntity CopyProduct(Guid budgetId, Guid revisionId, Guid projectId, Guid fpBillingOfficeId, Guid budgetProductId, Guid newBudgetProductId, Boolean copyAssociation)
        {
			return DataPortal.Create<ProductEntity>(new CriteriaCopyProduct(budgetId, revisionId, projectId, fpBillingOfficeId, budgetProductId, newBudgetProductId, copyAssociation));
        }

        /// <summary>
        /// Sends the budget and product ids to the data portal delete in a CriteriaDeleteProduct.
        /// </summary>
        public static void DeleteProduct(Guid budgetId, Guid productId)
        {
            DataPortal.Delete<ProductEntity>(new CriteriaDeleteProduct(budgetId, productId));
        }

        public ProductEntity()
        {
            // Turning off IEditableObject means data-binding BeginEdit and CancelEdit calls do not
            // take or restore CSLA edit snapshots of this object.
            DisableIEditableObject = true;
        }

        protected void  InitializeLists()
        {
            
        }

        /// <summary>
        /// RunLocal makes the data portal run this create in the caller's process rather than on a
        /// remote server; it still calls GetBillingOfficeDates.
        /// </summary>
        [RunLocal]
        protected void DataPortal_Create(CriteriaCreateProductEntity criteria)
        {
            // LoadProperty sets values without raising PropertyHasChanged, so no rule runs until
            // the CheckRules call at the end.
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(BudgetIdProperty, criteria.BudgetId);
            LoadProperty(RevisionIdProperty, criteria.RevisionId);
            LoadProperty(FPBillingOfficeIdProperty, criteria.FPBillingOfficeId);
            LoadProperty(BudgetProductIdProperty, criteria.BudgetProductId);
            // GetBillingOfficeDates is called twice, once for each bound.
            LoadProperty(BillingOfficeStartDateProperty, Opportunity.OpportunityCommand.GetBillingOfficeDates(criteria.FPBillingOfficeId).StartDate);
            LoadProperty(BillingOfficeEndDateProperty, Opportunity.OpportunityCommand.GetBillingOfficeDates(criteria.FPBillingOfficeId).EndDate);
            // Runs all rules once on the new object; ValidateDatesRule finds no snapshot and the
            // office range rule finds no date yet, so neither date rule adds an error here.
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Runs the milestone fiscal period procedure for one product in its own transaction;
        /// budgetId and resourceId go only into ParseQueryForTempDb, whose result is the command
        /// text, while BillingOfficeId, BudgetProductId and RRAF become its parameters.
        /// </summary>
        public static void SaveFiscalPeriodFromMilestones(Guid budgetId, Guid BillingOfficeId, Guid resourceId, Guid BudgetProductId, Double RRAF)
        {
            var db = CPUtilities.CreateDatabase();
            using (var connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();
                //Start connection
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    var query = TempDbUtility.ParseQueryForTempDb("[~BGT_SaveFiscalPeriodFromProductMilestones]", resourceId, budgetId);
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, query))
                    {
                        // Binding the command to both the connection and the transaction makes it
                        // part of the transaction; a command without the transaction set would not
                        // run on a connection that has an open one.
                        cmd.Connection = tx.Connection;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, BillingOfficeId);
                        db.AddInParameter(cmd, "@BudgetProductId", DbType.Guid, BudgetProductId);
                        db.AddInParameter(cmd, "@RRAF", DbType.Double, RRAF);
                        cmd.ExecuteNonQuery();
                        tx.Commit();
                    }
                }
                catch (Exception)
                {
                    // Any exception rolls the transaction back and is rethrown unchanged; the
                    // finally block closes the connection on both the success and the failure
                    // path.
                    tx.Rollback();
                    throw;
                }
                finally
                {
                    connection.Close();
                }
            }
        }


        /// <summary>
        /// Uses the same connection, transaction and rollback pattern as
        /// SaveFiscalPeriodFromMilestones for the rollup procedure, whose only parameter is
        /// bUpdateProduct.
        /// </summary>
        public static void UpdateWrkFiscalRollup(Guid budgetId, Guid resourceId, Boolean bUpdateProduct)
        {
            var db = CPUtilities.CreateDatabase();
            using (var connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();
                //Start connection
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    var query = TempDbUtility.ParseQueryForTempDb("[~BGT_UpdateWrkFiscalRollup]", resourceId, budgetId);
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, query))
                    {
                        cmd.Connection = tx.Connection;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@bUpdateProduct", DbType.Boolean, bUpdateProduct);
                        cmd.ExecuteNonQuery();
                        tx.Commit();
                    }
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                finally
                {
                    connection.Close();
                }
            }
        }
        /// <summary>
        /// Runs the redistribution procedure for this product inside the caller's transaction and
        /// does not commit; Child_Insert and Child_Update call it instead of saving the child lists
        /// when DistributeEvenly is true.
        /// </summary>
        private void SaveFiscalPeriods(DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();
            // GlobalContext must hold "LoggedInUser" as a Guid string, since it is converted with
            // ToString and new Guid; the same lookup appears in each instance save method.
            var query = TempDbUtility.ParseQueryForTempDb("[~BGT_ReDistrubuteProductFiscalPeriods]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty));
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, query))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                db.AddInParameter(cmd, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                // Project must not be null here, as DBValue is read directly.
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectProperty).DBValue);
                db.AddInParameter(cmd, "@BudgetProductId", DbType.Guid, ReadProperty(BudgetProductIdProperty));
                cmd.ExecuteNonQuery();
            }
        }


		/// <summary>
		/// Copy-create runs the copy procedure on its own connection and commits before checking
		/// rules; ExecuteNonQuery returns no row, so the properties of this object are not filled
		/// from the copied row.
		/// </summary>
		protected void DataPortal_Create(CriteriaCopyProduct criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            var db = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();
                //Start connection
                DbTransaction tx = connection.BeginTransaction();
                // ParseQueryForTempDb gets the logged-in user and the source budget id, the same
                // pair the other save methods pass.
                var query = TempDbUtility.ParseQueryForTempDb("[~BGT_CopyBudgetProduct]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId);
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, query))
                {
                    cmd.Connection = tx.Connection;
                    cmd.Transaction = tx;
                    db.AddInParameter(cmd, "@UserID", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    db.AddInParameter(cmd, "@BudgetId", DbType.Guid, criteria.BudgetId);
                    db.AddInParameter(cmd, "@RevisionId", DbType.Guid, criteria.RevisionId);
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.ProjectId);
                    db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                    db.AddInParameter(cmd, "@BudgetProductId", DbType.Guid, criteria.BudgetProductId);
                    db.AddInParameter(cmd, "@NewBudgetProductId", DbType.Guid, criteria.NewBudgetProductId);
                    db.AddInParameter(cmd, "@CopyAssociation", DbType.Boolean, criteria.CopyAssociation);
                    cmd.ExecuteNonQuery();
                    // The commit happens inside the using block, before the connection closes and
                    // before CheckRules runs.
                    tx.Commit();
                }
                connection.Close();
            }
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fills properties from the current reader row, then stores a clone; the clone is taken
        /// after Fetch and while OriginalProductEntity is still null, so it holds the values as
        /// read and has no snapshot of its own.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            // LoadProperty stores the snapshot without raising PropertyHasChanged or running
            // rules.
            LoadProperty(OriginalProductEntityProperty, this.Clone());
        }

        /// <summary>
        /// Maps one reader row onto the properties; identity and code fields are read as pairs of
        /// an id or code column and a name column.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(BudgetProductIdProperty, reader.GetGuid("BudgetProductId"));
            // GetNullableIdentityField pairs an id column with its display name column, for
            // example ProjectId with ProjectName.
            LoadProperty(ProjectProperty, reader.GetNullableIdentityField("ProjectId", "ProjectName"));
            LoadProperty(ProductProperty, reader.GetNullableIdentityField("ProductId", "ProductName"));
            LoadProperty(BudgetProductDateProperty, reader.GetSmartDate("BudgetProductDate"));
            LoadProperty(QuantityProperty, reader.GetDecimal("Quantity"));
            LoadProperty(PriceProperty, reader.GetDecimal("Price"));
            LoadProperty(StandardPriceProperty, reader.GetDecimal("StandardPrice"));
            LoadProperty(CostProperty, reader.GetDecimal("Cost"));
            LoadProperty(StandardCostProperty, reader.GetDecimal("StandardCost"));
            LoadProperty(BillingAmountProperty, reader.GetDecimal("BillingAmount"));
            LoadProperty(CostAmountProperty, reader.GetDecimal("CostAmount"));
            LoadProperty(MarginProperty, reader.GetDecimal("Margin"));
            LoadProperty(ReQuantityProperty, reader.GetDecimal("ReQuantity"));
            LoadProperty(ReBillingAmountProperty, reader.GetDecimal("ReBillingAmount"));
            LoadProperty(ReCostAmountProperty, reader.GetDecimal("ReCostAmount"));
            LoadProperty(ReMarginProperty, reader.GetDecimal("ReMargin"));
            // Boolean columns are read as raw values and converted with Convert.ToBoolean rather
            // than read with a typed getter.
            LoadProperty(CapitalProperty, Convert.ToBoolean(reader.GetValue("Capital")));
            LoadProperty(BudgetItemTypeProperty, reader.GetNullableIdentityField("BudgetItemType", "BudgetItemTypeName"));
            LoadProperty(DiscountPercentageProperty, reader.GetDecimal("DiscountPercentage"));
            LoadProperty(BurdenRateProperty, reader.GetDecimal("BurdenRate"));
            LoadProperty(WorksheetUpdatedProperty, Convert.ToBoolean(reader.GetValue("WorksheetUpdated")));
            LoadProperty(ManualProperty, Convert.ToBoolean(reader.GetValue("Manual")));
            LoadProperty(IncludedInTotalProperty, Convert.ToBoolean(reader.GetValue("IncludedInTotal")));
            LoadProperty(UseRevRecRulesProperty, Convert.ToBoolean(reader.GetValue("UseRevRecRules")));
            // RevenueMethod uses GetNullableKeyField, which fills the integer-keyed field from
            // RevenueMethod and RevenueMethodDescription.
            LoadProperty(RevenueMethodProperty, reader.GetNullableKeyField("RevenueMethod", "RevenueMethodDescription"));
            LoadProperty(ProductTypeProperty, reader.GetString("ProductType"));
            LoadProperty(PastFPAmountProperty, reader.GetNullableDecimal("PastFPAmount"));
            LoadProperty(ModifiedProperty, Convert.ToBoolean(reader.GetValue("Modified")));
            LoadProperty(LMProperty, reader.GetNullableDecimal("LM"));
            LoadProperty(PastReplacedProperty, Convert.ToBoolean(reader.GetValue("PastReplaced")));
            LoadProperty(AllowBROverrideProperty, Convert.ToBoolean(reader.GetValue("AllowBROverride")));
            // The Comments property is loaded from the ProductDescription column.
            LoadProperty(CommentsProperty, reader.GetString("ProductDescription"));
            LoadProperty(DerivedFromIdProperty, reader.GetGuid("DerivedFromId"));
            LoadProperty(IsLinkedToFundingSourceProperty, Convert.ToBoolean(reader.GetValue("IsLinkedToFundingSource")));
            LoadProperty(StrRequestIdsProperty, reader.GetString("StrRequestIds"));
            LoadProperty(StrRequestNumsProperty, reader.GetString("StrRequestNums"));
            // GetCodeField pairs the CurrencyCode column with the Currency description column.
            LoadProperty(CurrencyProperty, reader.GetCodeField("CurrencyCode", "Currency"));
            LoadProperty(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));
            LoadProperty(AllowReplacePastProperty, Convert.ToBoolean(reader.GetValue("AllowReplacePast")));
            LoadProperty(NumOfFPProperty, reader.GetNullableInt32("NumOfFP"));
        }

        /// <summary>
        /// Reloads the office bounds and the cutoff. Example: office runs 1 Jan to 31 Dec and the
        /// current fiscal period starts 1 Jun; with EditPastFiscal true the cutoff is 1 Jan, with
        /// false it is 1 Jun, so a row dated 15 Mar can be changed only in the first case.
        /// </summary>
        private void LoadCurrentStartDate()
        {
            LoadProperty(BillingOfficeStartDateProperty, Opportunity.OpportunityCommand.GetBillingOfficeDates(this.FPBillingOfficeId).StartDate);
            LoadProperty(BillingOfficeEndDateProperty, Opportunity.OpportunityCommand.GetBillingOfficeDates(this.FPBillingOfficeId).EndDate);
            if (ReadProperty(EditPastFiscalProperty))
            {
                LoadProperty(CurrentStartDateProperty, ReadProperty(BillingOfficeStartDateProperty));
            }
            else
            {
                LoadProperty(CurrentStartDateProperty, Opportunity.OpportunityCommand.GetCurrentFiscalDates(this.FPBillingOfficeId).CurrentFPStartDate);
            }
        }

        /// <summary>
        /// Root insert opens its own connection and transaction around Child_Insert(tx), commits on
        /// success, and rolls back and rethrows on failure.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            using (SqlConnection connection = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                connection.Open();
                //Start connection
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    Child_Insert(tx);
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                // Reached only after a commit, since the catch rethrows; the using block disposes
                // the connection on either path.
                connection.Close();
            }
        }

        /// <summary>
        /// Inserts the row through the insert procedure inside the caller's transaction and then
        /// saves fiscal periods one of two ways; it never commits, so the caller owns the outcome.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();
            var query = TempDbUtility.ParseQueryForTempDb("[~BGT_InsertWrkBudgetProductRow]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty));
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, query))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));
                db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectProperty).DBValue);
                db.AddInParameter(cmd, "@BudgetProductId", DbType.Guid, ReadProperty(BudgetProductIdProperty));
                // Nullable identity fields turn a null property into a null parameter; Project and
                // Currency are read without this check.
                db.AddInParameter(cmd, "@ProductId", DbType.Guid, ReadProperty(ProductProperty) == null ? null : ReadProperty(ProductProperty).DBValue);
                db.AddInParameter(cmd, "@EngagementProductId", DbType.Guid, ReadProperty(EngagementProductProperty) == null ? null : ReadProperty(EngagementProductProperty).DBValue);
                db.AddInParameter(cmd, "@Quantity", DbType.Decimal, ReadProperty(QuantityProperty));
                db.AddInParameter(cmd, "@BudgetProductDate", DbType.DateTime, ReadProperty(BudgetProductDateProperty));
                db.AddInParameter(cmd, "@Price", DbType.Decimal, ReadProperty(PriceProperty));
                db.AddInParameter(cmd, "@Cost", DbType.Decimal, ReadProperty(CostProperty));
                // StandardPrice goes to @UnitPrice and StandardCost to @UnitCost, matching the
                // column names in the UPDATE.
                db.AddInParameter(cmd, "@UnitPrice", DbType.Decimal, ReadProperty(StandardPriceProperty));
                db.AddInParameter(cmd, "@UnitCost", DbType.Decimal, ReadProperty(StandardCostProperty));
                db.AddInParameter(cmd, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
                db.AddInParameter(cmd, "@BudgetItemType", DbType.Guid, ReadProperty(BudgetItemTypeProperty) == null ? null : ReadProperty(BudgetItemTypeProperty).DBValue);
                db.AddInParameter(cmd, "@DiscountPercentage", DbType.Decimal, ReadProperty(DiscountPercentageProperty));
                db.AddInParameter(cmd, "@BurdenRate", DbType.Decimal, ReadProperty(BurdenRateProperty));
                db.AddInParameter(cmd, "@Manual", DbType.Boolean, ReadProperty(ManualProperty));
                db.AddInParameter(cmd, "@RevenueMethod", DbType.Int32, ReadProperty(RevenueMethodProperty) == null ? null : ReadProperty(RevenueMethodProperty).DBValue);
                db.AddInParameter(cmd, "@UseRevRecRules", DbType.Boolean, ReadProperty(UseRevRecRulesProperty));
                db.AddInParameter(cmd, "@PastReplaced", DbType.Boolean, ReadProperty(PastReplacedProperty));
                db.AddInParameter(cmd, "@ExpectedRevAmt", DbType.Decimal, ReadProperty(ExpectedRevAmtProperty));
                db.AddInParameter(cmd, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                db.AddInParameter(cmd, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                db.AddInParameter(cmd, "@IncludedInTotal", DbType.Boolean, ReadProperty(IncludedInTotalProperty));
                db.AddInParameter(cmd, "@ProductType", DbType.String, ReadProperty(ProductTypeProperty));
                db.AddInParameter(cmd, "@PastFPAmount", DbType.Decimal, ReadProperty(PastFPAmountProperty));
                db.AddInParameter(cmd, "@Modified", DbType.Boolean, ReadProperty(ModifiedProperty));
                db.AddInParameter(cmd, "@LM", DbType.Decimal, ReadProperty(LMProperty));
                db.AddInParameter(cmd, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                db.AddInParameter(cmd, "@AllowBROverride", DbType.Boolean, ReadProperty(AllowBROverrideProperty));
                db.AddInParameter(cmd, "@IsLinkedToFundingSource", DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));
                db.AddInParameter(cmd, "@UserAction", DbType.String, ReadProperty(UserActionProperty));
                db.AddInParameter(cmd, "@CurrencyCode", DbType.String, ReadProperty(CurrencyProperty).DBValue);
                db.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));
                db.AddInParameter(cmd, "@DistributeEvenly", DbType.Boolean, ReadProperty(DistributeEvenlyProperty));
                db.AddInParameter(cmd, "@AllowReplacePast", DbType.Boolean, ReadProperty(AllowReplacePastProperty));
                db.AddInParameter(cmd, "@NumOfFP", DbType.Int32, ReadProperty(NumOfFPProperty));
                db.AddInParameter(cmd, "@DisplayOrder", DbType.Int32, ReadProperty(DisplayOrderProperty));
                cmd.ExecuteNonQuery();
            }

            // Exactly one branch runs for each save, chosen by DistributeEvenly, and both use the
            // same transaction as the insert.
            if (ReadProperty(DistributeEvenlyProperty))
                SaveFiscalPeriods(tx);
            else
                FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Used when the data portal calls Child_Insert without a transaction; it opens a
        /// connection and transaction of its own, and the using block disposes the connection.
        /// </summary>
        protected void Child_Insert()
        {
            using (SqlConnection connection = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                connection.Open();
                //Start connection
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    Child_Insert(tx);
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
            }
        }

        /// <summary>
        /// Same wrapper for updates: its own connection and transaction around Child_Update(tx),
        /// with rollback and rethrow on failure.
        /// </summary>
        protected void Child_Update()
        {
            using (SqlConnection connection = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                connection.Open();
                //Start connection
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    Child_Update(tx);
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                connection.Close();
            }
        }

        /// <summary>
        /// Builds one UPDATE ... FROM statement that writes every editable column of this working
        /// row inside the caller's transaction, then saves fiscal periods the same way Child_Insert
        /// does.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();
            try
            {
                var sb = new StringBuilder();
                // Description columns are set from joined lookup tables in the same statement, so
                // they follow the new codes being written.
                sb.Append("UPDATE [~BudgetWrkProduct] ");
                sb.Append("SET [ProductId] = @ProductId ");
                // If @ProductId matches no Product row, the left join yields NULL and ProductName
                // is set to NULL; RevenueMethodDescription and Currency behave the same way.
                sb.Append(",[ProductName] = P.ProductName ");
                sb.Append(",[Quantity] = @Quantity ");
                sb.Append(",[BudgetProductDate] = @BudgetProductDate ");
                sb.Append(",[Price] = @Price ");
                sb.Append(",[Cost] = @Cost ");
                sb.Append(",[UnitPrice] = @UnitPrice ");
                sb.Append(",[UnitCost] = @UnitCost ");
                sb.Append(",[Capital] = @Capital ");
                sb.Append(",[BudgetItemType] = @BudgetItemType ");
                // ISNULL turns a missing BudgetItemType match into an empty string rather than
                // NULL.
                sb.Append(",[BudgetItemTypeDescription] = ISNULL(BI.Description, '') ");
                sb.Append(",[DiscountPercentage] = @DiscountPercentage ");
                sb.Append(",[BurdenRate] = @BurdenRate ");
                sb.Append(",[Manual] = @Manual ");
                sb.Append(",[RevenueMethod] = @RevenueMethod ");
                sb.Append(",[RevenueMethodDescription] = rm.Description ");
                sb.Append(",[UseRevRecRules] = @UseRevRecRules ");
                sb.Append(",[PastReplaced] = @PastReplaced ");
                sb.Append(",[ExpectedRevAmt] = @ExpectedRevAmt ");
                sb.Append(",[BillingAmount] = @BillingAmount ");
                sb.Append(",[CostAmount] = @CostAmount ");
                sb.Append(",[IncludedInTotal] = @IncludedInTotal ");
                sb.Append(",[ProductType] = @ProductType ");
                sb.Append(",[PastFPAmount] = @PastFPAmount ");
                sb.Append(",[Modified] = @Modified ");
                sb.Append(",[LM] = @LM ");
                sb.Append(",[Comments] = @Comments ");
                sb.Append(",[AllowBROverride] = @AllowBROverride ");
                sb.Append(",[IsLinkedToFundingSource] = @IsLinkedToFundingSource ");
                // Example: stored 'X' with new 'Y' stays 'X', stored '' becomes 'Y', and a stored
                // NULL stays NULL because NULL = '' is not true.
                sb.Append(",UserAction = CASE WHEN UserAction='' THEN @UserAction ELSE UserAction END ");
                sb.Append(",CurrencyCode = @CurrencyCode ");
                sb.Append(",Currency = cur.Description ");
                sb.Append(",ExchangeRate = @ExchangeRate ");
                sb.Append(",AllowReplacePast = @AllowReplacePast ");
                sb.Append(",DerivedFromId = @DerivedFromId ");
                sb.Append(",NumOfFP = @NumOfFP ");
                sb.Append("FROM [~BudgetWrkProduct] BP  ");
                sb.Append("LEFT OUTER JOIN Product P WITH (NOLOCK) ON P.ProductId=@ProductId  ");
                // This is an outer join on the product's category, so a missing product or
                // category does not remove the working row from the UPDATE.
                sb.Append("LEFT OUTER JOIN ProductCategory PC  WITH (NOLOCK) ON P.ProductCategoryId = PC.ProductCategoryId  ");
                sb.Append("LEFT OUTER JOIN Product EP WITH (NOLOCK) ON EP.ProductId = BP.EngagementProductId ");
                sb.Append("LEFT OUTER JOIN CurrencyDescription cur WITH (NOLOCK) ON cur.Code = @CurrencyCode ");
                sb.Append("LEFT OUTER JOIN BudgetItemType BI  WITH (NOLOCK) ON BI.code = @BudgetItemType ");
                sb.Append("LEFT OUTER JOIN RevenueMethod rm WITH (NOLOCK) ON rm.RevenueMethod = @RevenueMethod ");
                // Both ids are required to match, so at most the one row for this product in this
                // budget is updated; when none matches no row changes.
                sb.Append("WHERE BP.BudgetId = @BudgetId AND BP.BudgetProductId = @BudgetProductId ");
                // The whole statement, not only a procedure name, goes through ParseQueryForTempDb
                // with the logged-in user and budget id before it runs.
                var query = TempDbUtility.ParseQueryForTempDb(sb.ToString(), new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty));
                // GetSqlStringCommand runs the built text as SQL, whereas the other saves use
                // GetStoredProcCommand.
                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, query))
                {
                    cmd.Connection = tx.Connection;
                    cmd.Transaction = tx;
                    db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                    db.AddInParameter(cmd, "@BudgetProductId", DbType.Guid, ReadProperty(BudgetProductIdProperty));
                    db.AddInParameter(cmd, "@ProductId", DbType.Guid, ReadProperty(ProductProperty) == null ? null : ReadProperty(ProductProperty).DBValue);
                    db.AddInParameter(cmd, "@Quantity", DbType.Decimal, ReadProperty(QuantityProperty));
                    db.AddInParameter(cmd, "@BudgetProductDate", DbType.DateTime, ReadProperty(BudgetProductDateProperty));
                    db.AddInParameter(cmd, "@Price", DbType.Decimal, ReadProperty(PriceProperty));
                    db.AddInParameter(cmd, "@Cost", DbType.Decimal, ReadProperty(CostProperty));
                    db.AddInParameter(cmd, "@UnitPrice", DbType.Decimal, ReadProperty(StandardPriceProperty));
                    db.AddInParameter(cmd, "@UnitCost", DbType.Decimal, ReadProperty(StandardCostProperty));
                    db.AddInParameter(cmd, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
                    db.AddInParameter(cmd, "@BudgetItemType", DbType.Guid, ReadProperty(BudgetItemTypeProperty) == null ? null : ReadProperty(BudgetItemTypeProperty).DBValue);
                    db.AddInParameter(cmd, "@DiscountPercentage", DbType.Decimal, ReadProperty(DiscountPercentageProperty));
                    db.AddInParameter(cmd, "@BurdenRate", DbType.Decimal, ReadProperty(BurdenRateProperty));
                    db.AddInParameter(cmd, "@Manual", DbType.Boolean, ReadProperty(ManualProperty));
                    db.AddInParameter(cmd, "@RevenueMethod", DbType.Int32, ReadProperty(RevenueMethodProperty) == null ? null : ReadProperty(RevenueMethodProperty).DBValue);
                    db.AddInParameter(cmd, "@UseRevRecRules", DbType.Boolean, ReadProperty(UseRevRecRulesProperty));
                    db.AddInParameter(cmd, "@PastReplaced", DbType.Boolean, ReadProperty(PastReplacedProperty));
                    db.AddInParameter(cmd, "@ExpectedRevAmt", DbType.Decimal, ReadProperty(ExpectedRevAmtProperty));
                    db.AddInParameter(cmd, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                    db.AddInParameter(cmd, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                    db.AddInParameter(cmd, "@IncludedInTotal", DbType.Boolean, ReadProperty(IncludedInTotalProperty));
                    db.AddInParameter(cmd, "@ProductType", DbType.String, ReadProperty(ProductTypeProperty));
                    db.AddInParameter(cmd, "@PastFPAmount", DbType.Decimal, ReadProperty(PastFPAmountProperty));
                    db.AddInParameter(cmd, "@Modified", DbType.Boolean, ReadProperty(ModifiedProperty));
                    db.AddInParameter(cmd, "@LM", DbType.Decimal, ReadProperty(LMProperty));
                    db.AddInParameter(cmd, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                    db.AddInParameter(cmd, "@AllowBROverride", DbType.Boolean, ReadProperty(AllowBROverrideProperty));
                    db.AddInParameter(cmd, "@IsLinkedToFundingSource", DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));
                    db.AddInParameter(cmd, "@UserAction", DbType.String, ReadProperty(UserActionProperty));
                    db.AddInParameter(cmd, "@CurrencyCode", DbType.String, ReadProperty(CurrencyProperty).DBValue);
                    db.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));
                    db.AddInParameter(cmd, "@AllowReplacePast", DbType.Boolean, ReadProperty(AllowReplacePastProperty));
                    // A null DerivedFromId is sent as a null parameter; otherwise the stored Guid
                    // is sent.
                    if (ReadProperty(DerivedFromIdProperty) == null)
                        db.AddInParameter(cmd, "@DerivedFromId", DbType.Guid, null);
                    else
                        db.AddInParameter(cmd, "@DerivedFromId", DbType.Guid, ReadProperty(DerivedFromIdProperty));
                    db.AddInParameter(cmd, "@NumOfFP", DbType.Int32, ReadProperty(NumOfFPProperty));
                    cmd.ExecuteNonQuery();
                }

                // Same choice as in Child_Insert: the redistribution procedure or the child lists,
                // never both.
                if (ReadProperty(DistributeEvenlyProperty))
                    SaveFiscalPeriods(tx);
                else
                    FieldManager.UpdateChildren(tx);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Deletes through the procedure on its own connection without a transaction, so the delete
        /// is not tied to any transaction used by the parent's other saves.
        /// </summary>
        protected void Child_DeleteSelf()
        {
            var db = CPUtilities.CreateDatabase();
            using (var connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();
                var query = TempDbUtility.ParseQueryForTempDb("[~BGT_DeleteBudgetProduct]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty));
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, query))
                {
                    cmd.Connection = connection;
                    db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                    db.AddInParameter(cmd, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectProperty).DBValue);
                    db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                    db.AddInParameter(cmd, "@BudgetProductId", DbType.Guid, ReadProperty(BudgetProductIdProperty));
                    cmd.ExecuteNonQuery();
                }
                connection.Close();
            }
        }

        /// <summary>
        /// Criteria for CopyProduct, carrying the source and target product ids plus the budget,
        /// revision, project and office they belong to; it is serializable so it can cross the data
        /// portal.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCopyProduct : CPCriteriaBase<CriteriaCopyProduct>
        {
            internal static PropertyInfo<Guid> BudgetProductIdProperty = RegisterProperty<Guid>(c => c.BudgetProductId);
            internal Guid BudgetProductId { get { return ReadProperty(BudgetProductIdProperty); } set { LoadProperty(BudgetProductIdProperty, value); } }

            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId { get { return ReadProperty(BudgetIdProperty); } set { LoadProperty(BudgetIdProperty, value); } }

            internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);
            internal Guid RevisionId { get { return ReadProperty(RevisionIdProperty); } set { LoadProperty(RevisionIdProperty, value); } }

            internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId { get { return ReadProperty(ProjectIdProperty); } set { LoadProperty(ProjectIdProperty, value); } }

            internal static PropertyInfo<Guid> NewBudgetProductIdProperty = RegisterProperty<Guid>(c => c.NewBudgetProductId);
            internal Guid NewBudgetProductId { get { return ReadProperty(NewBudgetProductIdProperty); } set { LoadProperty(NewBudgetProductIdProperty, value); } }

            internal static PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId { get { return ReadProperty(FPBillingOfficeIdProperty); } set { LoadProperty(FPBillingOfficeIdProperty, value); } }

            internal static PropertyInfo<bool> CopyAssociationProperty = RegisterProperty<bool>(c => c.CopyAssociation);
            internal bool CopyAssociation { get { return ReadProperty(CopyAssociationProperty); } set { LoadProperty(CopyAssociationProperty, value); } }

            internal CriteriaCopyProduct()
            { }

            /// <summary>
            /// Fills every property from the arguments.
            /// </summary>
            internal CriteriaCopyProduct(Guid budgetId, Guid revisionId, Guid projectId, Guid fpBillingOfficeId, Guid budgetProductId, Guid newBudgetProductId, Boolean copyAssociation)
            {
                this.BudgetId = budgetId;
                this.RevisionId = revisionId;
                this.ProjectId = projectId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.BudgetProductId = budgetProductId;
                this.NewBudgetProductId = newBudgetProductId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.CopyAssociation = copyAssociation;
            }
        }

        /// <summary>
        /// Criteria for NewProduct; NewProduct fills it through the parameterless constructor and
        /// the property setters.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCreateProductEntity : CPCriteriaBase<CriteriaCreateProductEntity>
        {
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId { get { return ReadProperty(BudgetIdProperty); } set { LoadProperty(BudgetIdProperty, value); } }

            internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);
            internal Guid RevisionId { get { return ReadProperty(RevisionIdProperty); } set { LoadProperty(RevisionIdProperty, value); } }

            internal static PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId { get { return ReadProperty(FPBillingOfficeIdProperty); } set { LoadProperty(FPBillingOfficeIdProperty, value); } }

            internal static PropertyInfo<Guid> BudgetProductIdProperty = RegisterProperty<Guid>(c => c.BudgetProductId);
            internal Guid BudgetProductId { get { return ReadProperty(BudgetProductIdProperty); } set { LoadProperty(BudgetProductIdProperty, value); } }

            internal CriteriaCreateProductEntity()
            { }

            internal CriteriaCreateProductEntity(Guid budgetId, Guid revisionId, Guid fpBillingOfficeId, Guid budgetProductId)
            {
                this.BudgetId = budgetId;
                this.RevisionId = revisionId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.BudgetProductId = budgetProductId;
            }
        }

        /// <summary>
        /// Criteria for DeleteProduct, holding the budget id and the product id.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaDeleteProduct : CPCriteriaBase<CriteriaDeleteProduct>
        {
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId { get { return ReadProperty(BudgetIdProperty); } set { LoadProperty(BudgetIdProperty, value); } }

            internal static PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(c => c.ProductId);
            internal Guid ProductId { get { return ReadProperty(ProductIdProperty); } set { LoadProperty(ProductIdProperty, value); } }

            internal CriteriaDeleteProduct()
            { }

            internal CriteriaDeleteProduct(Guid budgetId, Guid productId)
            {
                this.BudgetId = budgetId;
                this.ProductId = productId;                
            }
        }

        /// <summary>
        /// Reruns the rules for all ten tracked properties when any one changes through its setter,
        /// because each ValidateDatesRule lists only its own property as input; otherwise changing
        /// Quantity back to its stored value would leave the earlier error on BudgetProductDate in
        /// place.
        /// </summary>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            // Base handling runs first, before the extra rule checks.
            base.PropertyHasChanged(property);
            switch (property.Name)
            {
                // Only changes made through SetProperty reach here; values set with LoadProperty,
                // as in Fetch and DataPortal_Create, do not trigger these reruns.
                case "Quantity":
                case "BillingAmount":
                case "CostAmount":
                case "IncludedInTotal":
                case "BudgetProductDate":
                case "StandardPrice":
                case "StandardCost":
                case "RevenueMethod":
                case "UseRevRecRules":
                case "EditPastFiscal":
                    BusinessRules.CheckRules(QuantityProperty);
                    BusinessRules.CheckRules(BillingAmountProperty);
                    BusinessRules.CheckRules(CostAmountProperty);
                    BusinessRules.CheckRules(IncludedInTotalProperty);
                    BusinessRules.CheckRules(BudgetProductDateProperty);
                    BusinessRules.CheckRules(StandardPriceProperty);
                    BusinessRules.CheckRules(StandardCostProperty);
                    BusinessRules.CheckRules(RevenueMethodProperty);
                    BusinessRules.CheckRules(UseRevRecRulesProperty);
                    BusinessRules.CheckRules(EditPastFiscalProperty);
                    BusinessRules.CheckRules(IncludedInTotalProperty);
                    break;
            }
        }        
    }
}
