/*
 * Represents one row of the OpportunityWrkExpFiscalPeriods table, keyed by OpportunityExpenseId
 * and FiscalPeriodId, as a CSLA business object. Code holding a reader builds it through GetItem
 * and Child_Fetch, then saves it inside its own transaction through Child_Insert, Child_Update and
 * Child_DeleteSelf. Save and the three static factories instead open their own connection and
 * transaction to run a stored procedure. Validation combines limit rules loaded from page content
 * with two nested rules: one tests ExpenseDate against two ranges, the other tests whether
 * UnitCost and Quantity are both negative. Edits to UnitCost or Quantity re-run the object-level
 * rules. The nested criteria classes only carry values into the matching DataPortal_Create
 * overloads, which are called for their effect on the database and return nothing to the caller.
 */
using System;
using System.Text;
using System.Transactions;
using System.Data;
using System.Data.SqlClient;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Csla;
using Csla.Core;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;


namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// Callers set fields through SetProperty, and fetch code sets them through LoadProperty.
    /// Child_Insert and Child_Update write only eight fields to the table. The rest are fetched
    /// figures, rule inputs, or the ResourceId, FPBillingOfficeId and sXML values that
    /// DataPortal_Update sends to the stored procedure.
    /// </summary>
    [Serializable()]
    public class WrkExpenseFiscalPeriodEntity : CPBusinessBase<WrkExpenseFiscalPeriodEntity>
    {
        #region Business Rules

	    #region CheckUnitCostAndQuantity Rule

        /// <summary>
        /// Object-level rule that fails only when UnitCost and Quantity are both below zero; one
        /// negative value alone passes. For example, UnitCost -5 with Quantity -2 fails, while
        /// UnitCost -5 with Quantity 3, or UnitCost 0 with Quantity -2, passes.
        /// </summary>
        private class UnitCostAndQuantityRule : CPBusinessRule
        {
            #region DefaultMessages
            private const string DEFAULT_PAGECONTENTID = "70012"; // ERROR_UNIT_COST_AND_QUANTITY_NOT_NEGATIVE

            #endregion

            #region Constructors
            /// <summary>
            /// Uses the default page content id and reports with the DemandError result code;
            /// AddRules calls this overload with a null property and an empty caption.
            /// </summary>
            public UnitCostAndQuantityRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)RuleResultCode.DemandError)
            { }
            /// <summary>
            /// Lets the caller supply a different page content id and API error code in place of
            /// the defaults.
            /// </summary>
            public UnitCostAndQuantityRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            { }
            #endregion

            /// <summary>
            /// Reads both values from the target entity; the message text is looked up from page
            /// content only on failure, so a passing check costs no lookup.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                WrkExpenseFiscalPeriodEntity dataObject = (WrkExpenseFiscalPeriodEntity)context.Target;
                string errorMsg = String.Empty;

                // Zero counts as non-negative in this test, so a zero in either value always
                // passes.
                bool isValid = (
                    !(dataObject.UnitCost < 0 && dataObject.Quantity < 0)
                );

                if (!isValid)
                {
                    // Retrieve the correct error message.
                    string errorMessage = PageContentNameValueList.GetStrings(new string[] { PageContentId }).GetPageContentValue(PageContentId);

                    // The rule is registered with no primary property, so this error belongs to
                    // the object as a whole rather than to UnitCost or Quantity.
                    context.AddErrorResult(errorMessage);
                }
            }

        }
		#endregion

        #region ExpenseDateRangeRule Rule

        /// <summary>
        /// Property rule on ExpenseDate that passes when the date lies in either of two closed
        /// ranges held on the same entity: MinSDate through MinEDate, or FPStartDate through
        /// FPEndDate.
        /// </summary>
        private class ExpenseDateRangeRule : CPBusinessRule
        {
            #region DefaultMessages
            private const string DEFAULT_PAGECONTENTID = "79893"; // ERROR_EXPENSEDATE_OUTSIDE_PERIODS

            #endregion

            #region Constructors
            /// <summary>
            /// Chains to the four-argument constructor with the default page content id and the
            /// DemandError code.
            /// </summary>
            public ExpenseDateRangeRule(IPropertyInfo primaryProperty, string fieldCaption)
                : this(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)RuleResultCode.DemandError)
            { }
            public ExpenseDateRangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) { }
            #endregion

            /// <summary>
            /// Both ranges include their end points. For example, with the first range covering
            /// days 1 to 5 and the second covering days 20 to 30, days 5 and 20 pass, while day 10
            /// fails because it lies in neither range. The ranges need not touch or overlap; only
            /// membership in one of them matters.
            /// </summary>
            private bool CheckDate(WrkExpenseFiscalPeriodEntity obj)
            {
                if ((obj.ExpenseDate >= obj.MinSDate && obj.ExpenseDate <= obj.MinEDate) ||
                    (obj.ExpenseDate >= obj.FPStartDate && obj.ExpenseDate <= obj.FPEndDate))
                {
                    return true;
                }

                return false;
            }

            /// <summary>
            /// All five dates come from the fetched row, so the check depends on Child_Fetch having
            /// loaded them. The CheckRules call at the end of Child_Fetch runs this rule on every
            /// load.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                WrkExpenseFiscalPeriodEntity t = (WrkExpenseFiscalPeriodEntity)context.Target;
                if (!CheckDate(t))
                {
                    string message = PageContentNameValueList.GetStrings(new string[] { PageContentId }).GetPageContentValue(PageContentId);
                    // The error is tied to PrimaryProperty, which AddRules sets to
                    // ExpenseDateProperty, so it is reported against ExpenseDate rather than the
                    // whole object.
                    context.AddErrorResult(PrimaryProperty, message);
                    context.Complete();
                }
            }

        }
		#endregion

        /// <summary>
        /// CSLA runs this once per type. It loads page content for the two listed ids before
        /// registering rules; 79894 is the id the MaxValueRule instances below are given.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            MobileList<string> pageContentIds = new MobileList<string>();
            pageContentIds.Add("79894");
            pageContentIds.Add("99998");
            // The second argument is an empty string. The command returns both the page content
            // list and metadata, but only PageContent decides whether any rule below is added.
            BusinessRulesLoaderCommand loader = BusinessRulesLoaderCommand.Execute(pageContentIds, string.Empty);

            AddRules(loader.PageContent, loader.MetaData);
        }


        /// <summary>
        /// When pc is null, none of the rules below is registered, and only what
        /// base.AddBusinessRules added remains in force.
        /// </summary>
        private void AddRules(Albezo.CommonServices.BO.Globalization.PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            if (pc != null)
            {
                // The caption comes from the loaded page content by key, while the error text id
                // and result code are passed explicitly.
                BusinessRules.AddRule(new GuidRequiredRule(OpportunityIdProperty, pc.GetPageContentValue("X-OpportunityId"), "60055", (int)RuleResultCode.DemandError));
                // Upper limits: Quantity may reach 9,999,999.99 and UnitCost 99,999,999,999.9999,
                // so a Quantity of 10,000,000 is over its limit.
                BusinessRules.AddRule(new MaxValueRule<decimal>(QuantityProperty, string.Empty, "79894", 9999999.99m));
                BusinessRules.AddRule(new MaxValueRule<decimal>(UnitCostProperty, string.Empty, "79894", 99999999999.9999m));
                // ReBillingAmount gets a limit even though Child_Insert and Child_Update do not
                // write that property; CostAmount is capped at 999,999,999,999,999,999.99.
                BusinessRules.AddRule(new MaxValueRule<decimal>(ReBillingAmountProperty, string.Empty, "79894", 9999999999999999999999999.99m));
                BusinessRules.AddRule(new MaxValueRule<decimal>(CostAmountProperty, string.Empty, "79894", 999999999999999999.99m));
                // Attached to ExpenseDate with an empty caption, so it runs when ExpenseDate is
                // set through its property and on every CheckRules call.
                BusinessRules.AddRule(new WrkExpenseFiscalPeriodEntity.ExpenseDateRangeRule(ExpenseDateProperty, string.Empty));
                // Registered with a null primary property, which makes it an object-level rule.
                // PropertyHasChanged runs CheckObjectRules when UnitCost or Quantity change, so
                // the rule is evaluated again at that point.
                BusinessRules.AddRule(new WrkExpenseFiscalPeriodEntity.UnitCostAndQuantityRule(null, string.Empty));
            }
        }
        #endregion

        #region Properties & Fields

        #region ResourceId
        public static readonly PropertyInfo<IdentityField<Nullable<Guid>>> ResourceIdProperty = RegisterProperty<IdentityField<Nullable<Guid>>>(c => c.ResourceId);
        public IdentityField<Nullable<Guid>> ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }
        #endregion

        #region sXML
        /// <summary>
        /// Passed as a string to Opp_SaveTmpExpWorkSheet by DataPortal_Update. Fetch never loads
        /// it, so a fetched entity sends whatever value was set afterward.
        /// </summary>
        public static readonly PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
        public string sXML
        {
            get { return GetProperty(sXMLProperty); }
            set { SetProperty(sXMLProperty, value); }
        }
		#endregion

	    #region FPBillingOfficeId
        public static readonly PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
        public System.Guid FPBillingOfficeId
        {
            get { return GetProperty(FPBillingOfficeIdProperty); }
            set { SetProperty(FPBillingOfficeIdProperty, value); }
        }
		#endregion

	    #region OpportunityExpenseId
        /// <summary>
        /// Together with FiscalPeriodId, this identifies the row in Child_Update and
        /// Child_DeleteSelf; Fetch reads it from the OpportunityExpensesId column.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> OpportunityExpenseIdProperty = RegisterProperty<System.Guid>(p => p.OpportunityExpenseId);
        public System.Guid OpportunityExpenseId
        {
            get { return GetProperty(OpportunityExpenseIdProperty); }
            set { SetProperty(OpportunityExpenseIdProperty, value); }
        }
		#endregion

	    #region FiscalPeriodId
        public static readonly PropertyInfo<System.Guid> FiscalPeriodIdProperty = RegisterProperty<System.Guid>(p => p.FiscalPeriodId);
        public System.Guid FiscalPeriodId
        {
            get { return GetProperty(FiscalPeriodIdProperty); }
            set { SetProperty(FiscalPeriodIdProperty, value); }
        }
		#endregion

	    #region FiscalYearId
        /// <summary>
        /// Not loaded by Fetch, so a fetched entity holds Guid.Empty here unless a caller sets it.
        /// Child_Update then keeps the stored FiscalYearId through its NULLIF and ISNULL guard.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> FiscalYearIdProperty = RegisterProperty<System.Guid>(p => p.FiscalYearId);
        public System.Guid FiscalYearId
        {
            get { return GetProperty(FiscalYearIdProperty); }
            set { SetProperty(FiscalYearIdProperty, value); }
        }
		#endregion

	    #region OpportunityId
        /// <summary>
        /// Loaded in Child_Create from the parent expense but not in Fetch. GuidRequiredRule
        /// validates it, and Child_Update guards it the same way as FiscalYearId.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(p => p.OpportunityId);
        public System.Guid OpportunityId
        {
            get { return GetProperty(OpportunityIdProperty); }
            set { SetProperty(OpportunityIdProperty, value); }
        }
		#endregion

	    #region Quantity
        /// <summary>
        /// Setting it re-runs object-level rules through PropertyHasChanged.
        /// </summary>
        public static readonly PropertyInfo<decimal> QuantityProperty = RegisterProperty<decimal>(p => p.Quantity);
        public decimal Quantity
        {
            get { return GetProperty(QuantityProperty); }
            set { SetProperty(QuantityProperty, value); }
        }
		#endregion

	    #region NegotiatedUnitCost
        /// <summary>
        /// Keeps the value fetched for the row even after UnitCost is edited, since no shown path
        /// loads it again.
        /// </summary>
        public static readonly PropertyInfo<decimal> NegotiatedUnitCostProperty = RegisterProperty<decimal>(c => c.NegotiatedUnitCost);
        public decimal NegotiatedUnitCost
        {
            get { return GetProperty(NegotiatedUnitCostProperty); }
            set { SetProperty(NegotiatedUnitCostProperty, value); }
        }
		#endregion

	    #region UnitCost
        /// <summary>
        /// Setting it re-runs object-level rules through PropertyHasChanged, so a negative UnitCost
        /// paired with a negative Quantity is flagged at once.
        /// </summary>
        public static readonly PropertyInfo<decimal> UnitCostProperty = RegisterProperty<decimal>(p => p.UnitCost);
        public decimal UnitCost
        {
            get { return GetProperty(UnitCostProperty); }
            set { SetProperty(UnitCostProperty, value); }
        }
		#endregion

	    #region BillingAmount
        public static readonly PropertyInfo<decimal> BillingAmountProperty = RegisterProperty<decimal>(p => p.BillingAmount);
        public decimal BillingAmount
        {
            get { return GetProperty(BillingAmountProperty); }
            set { SetProperty(BillingAmountProperty, value); }
        }
		#endregion

	    #region CostAmount
        public static readonly PropertyInfo<decimal> CostAmountProperty = RegisterProperty<decimal>(p => p.CostAmount);
        public decimal CostAmount
        {
            get { return GetProperty(CostAmountProperty); }
            set { SetProperty(CostAmountProperty, value); }
        }
		#endregion

	    #region Type
        /// <summary>
        /// Filled from the integer Type column; no code in this class interprets its values.
        /// </summary>
        public static readonly PropertyInfo<int> TypeProperty = RegisterProperty<int>(c => c.Type);
        public int Type
        {
            get { return GetProperty(TypeProperty); }
            set { SetProperty(TypeProperty, value); }
        }
		#endregion

	    #region Margin
		public static readonly PropertyInfo<decimal> MarginProperty = RegisterProperty<decimal>(c=>c.Margin);
        public decimal Margin
        {
            get { return GetProperty(MarginProperty); }
            set { SetProperty(MarginProperty, value); }
        }
		#endregion

	    #region ReQuantity
		/// <summary>
		/// The Re and Total figures come only from Fetch; Child_Insert and Child_Update do not
		/// write them to the table.
		/// </summary>
		public static readonly PropertyInfo<decimal> ReQuantityProperty = RegisterProperty<decimal>(c=>c.ReQuantity);
        public decimal ReQuantity
        {
            get { return GetProperty(ReQuantityProperty); }
            set { SetProperty(ReQuantityProperty, value); }
        }
		#endregion

	    #region ReBillingAmount
		public static readonly PropertyInfo<decimal> ReBillingAmountProperty = RegisterProperty<decimal>(c=>c.ReBillingAmount);
        public decimal ReBillingAmount
        {
            get { return GetProperty(ReBillingAmountProperty); }
            set { SetProperty(ReBillingAmountProperty, value); }
        }
		#endregion

	    #region ReCostAmount
		public static readonly PropertyInfo<decimal> ReCostAmountProperty = RegisterProperty<decimal>(c=>c.ReCostAmount);
        public decimal ReCostAmount
        {
            get { return GetProperty(ReCostAmountProperty); }
            set { SetProperty(ReCostAmountProperty, value); }
        }
		#endregion

	    #region ReMargin
		public static readonly PropertyInfo<decimal> ReMarginProperty = RegisterProperty<decimal>(c=>c.ReMargin);
        public decimal ReMargin
        {
            get { return GetProperty(ReMarginProperty); }
            set { SetProperty(ReMarginProperty, value); }
        }
		#endregion

	    #region TotalQuantity
		public static readonly PropertyInfo<decimal> TotalQuantityProperty = RegisterProperty<decimal>(c=>c.TotalQuantity);
        public decimal TotalQuantity
        {
            get { return GetProperty(TotalQuantityProperty); }
            set { SetProperty(TotalQuantityProperty, value); }
        }
		#endregion

	    #region TotalBillingAmount
		public static readonly PropertyInfo<decimal> TotalBillingAmountProperty = RegisterProperty<decimal>(c=>c.TotalBillingAmount);
        public decimal TotalBillingAmount
        {
            get { return GetProperty(TotalBillingAmountProperty); }
            set { SetProperty(TotalBillingAmountProperty, value); }
        }
		#endregion

	    #region TotalCostAmount
		public static readonly PropertyInfo<decimal> TotalCostAmountProperty = RegisterProperty<decimal>(c=>c.TotalCostAmount);
        public decimal TotalCostAmount
        {
            get { return GetProperty(TotalCostAmountProperty); }
            set { SetProperty(TotalCostAmountProperty, value); }
        }
		#endregion

	    #region FPStartDate
        /// <summary>
        /// FPStartDate and FPEndDate form the second range that ExpenseDateRangeRule accepts.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> FPStartDateProperty = RegisterProperty<SmartDate>(c => c.FPStartDate);
        public SmartDate FPStartDate
        {
            get { return GetProperty(FPStartDateProperty); }
            set { SetProperty(FPStartDateProperty, value); }
        }
		#endregion

	    #region FPEndDate
        public static readonly PropertyInfo<SmartDate> FPEndDateProperty = RegisterProperty<SmartDate>(c => c.FPEndDate);
        public SmartDate FPEndDate
        {
            get { return GetProperty(FPEndDateProperty); }
            set { SetProperty(FPEndDateProperty, value); }
        }
		#endregion

	    #region ExpenseCategoryId
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> ExpenseCategoryIdProperty = RegisterProperty<IdentityField<Nullable<Guid>>>(c => c.ExpenseCategoryId);
        public IdentityField<Nullable<Guid>> ExpenseCategoryId
        {
            get { return GetProperty(ExpenseCategoryIdProperty); }
            set { SetProperty(ExpenseCategoryIdProperty, value); }
        }
		#endregion

	    #region ExpenseType
        public static readonly PropertyInfo<IdentityField<Nullable<Guid>>> ExpenseTypeProperty = RegisterProperty<IdentityField<Nullable<Guid>>>(c => c.ExpenseType);
        public IdentityField<Nullable<Guid>> ExpenseType
        {
            get { return GetProperty(ExpenseTypeProperty); }
            set { SetProperty(ExpenseTypeProperty, value); }
        }
		#endregion

	    #region ExpenseDate
        /// <summary>
        /// Validated by ExpenseDateRangeRule against the two date ranges held on this entity.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ExpenseDateProperty = RegisterProperty<SmartDate>(c => c.ExpenseDate);
        public SmartDate ExpenseDate
        {
            get { return GetProperty(ExpenseDateProperty); }
            set { SetProperty(ExpenseDateProperty, value); }
        }
		#endregion

	    #region ExpenseMultiplier
        public static readonly PropertyInfo<decimal> ExpenseMultiplierProperty = RegisterProperty<decimal>(c => c.ExpenseMultiplier);
        public decimal ExpenseMultiplier
        {
            get { return GetProperty(ExpenseMultiplierProperty); }
            set { SetProperty(ExpenseMultiplierProperty, value); }
        }
		#endregion

	    #region Billable
        public static readonly PropertyInfo<bool> BillableProperty = RegisterProperty<bool>(c => c.Billable);
        public bool Billable
        {
            get { return GetProperty(BillableProperty); }
            set { SetProperty(BillableProperty, value); }
        }
		#endregion

	    #region Capital
        public static readonly PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(c => c.Capital);
        public bool Capital
        {
            get { return GetProperty(CapitalProperty); }
            set { SetProperty(CapitalProperty, value); }
        }
		#endregion

	    #region ManualRecord
        public static readonly PropertyInfo<bool> ManualRecordProperty = RegisterProperty<bool>(c => c.ManualRecord);
        public bool ManualRecord
        {
            get { return GetProperty(ManualRecordProperty); }
            set { SetProperty(ManualRecordProperty, value); }
        }
		#endregion
		
		#region UnitPrice
        public static readonly PropertyInfo<decimal> UnitPriceProperty = RegisterProperty<decimal>(c => c.UnitPrice);
        public decimal UnitPrice
        {
            get { return GetProperty(UnitPriceProperty); }
            set { SetProperty(UnitPriceProperty, value); }
        }
		#endregion
		
		#region AllowBROverride
        public static readonly PropertyInfo<bool> AllowBROverrideProperty = RegisterProperty<bool>(c => c.AllowBROverride);
        public bool AllowBROverride
        {
            get { return GetProperty(AllowBROverrideProperty); }
            set { SetProperty(AllowBROverrideProperty, value); }
        }
		#endregion
		
		#region Comments
        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(c => c.Comments);
        public string Comments
        {
            get { return GetProperty(CommentsProperty); }
            set { SetProperty(CommentsProperty, value); }
        }
		#endregion

		#region RowPos
        public static readonly PropertyInfo<int> RowPosProperty = RegisterProperty<int>(c => c.RowPos);
        public int RowPos
        {
            get { return GetProperty(RowPosProperty); }
            set { SetProperty(RowPosProperty, value); }
        }
		#endregion

		#region MinSDate
        /// <summary>
        /// MinSDate and MinEDate form the first range that ExpenseDateRangeRule accepts.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> MinSDateProperty = RegisterProperty<SmartDate>(c => c.MinSDate);
        public SmartDate MinSDate
        {
            get { return GetProperty(MinSDateProperty); }
            set { SetProperty(MinSDateProperty, value); }
        }
		#endregion

		#region MinEDate
        public static readonly PropertyInfo<SmartDate> MinEDateProperty = RegisterProperty<SmartDate>(c => c.MinEDate);
        public SmartDate MinEDate
        {
            get { return GetProperty(MinEDateProperty); }
            set { SetProperty(MinEDateProperty, value); }
        }
		#endregion

		#region RowsCount
        public static readonly PropertyInfo<int> RowsCountProperty = RegisterProperty<int>(c => c.RowsCount);
        public int RowsCount
        {
            get { return GetProperty(RowsCountProperty); }
            set { SetProperty(RowsCountProperty, value); }
        }
		#endregion

		#region MinRStartDate
        public static readonly PropertyInfo<SmartDate> MinRStartDateProperty = RegisterProperty<SmartDate>(c => c.MinRStartDate);
        public SmartDate MinRStartDate
        {
            get { return GetProperty(MinRStartDateProperty); }
            set { SetProperty(MinRStartDateProperty, value); }
        }
		#endregion

		#region MinREndDate
        public static readonly PropertyInfo<SmartDate> MinREndDateProperty = RegisterProperty<SmartDate>(c => c.MinREndDate);
        public SmartDate MinREndDate
        {
            get { return GetProperty(MinREndDateProperty); }
            set { SetProperty(MinREndDateProperty, value); }
        }
		#endregion

		#region IsLinkedToFundingSource
        public static readonly PropertyInfo<bool> IsLinkedToFundingSourceProperty = RegisterProperty<bool>(c => c.IsLinkedToFundingSource);
        public bool IsLinkedToFundingSource
        {
            get { return GetProperty(IsLinkedToFundingSourceProperty); }
            set { SetProperty(IsLinkedToFundingSourceProperty, value); }
        }
		#endregion

		#region FPChanged
        public static readonly PropertyInfo<bool> FPChangedProperty = RegisterProperty<bool>(p => p.FPChanged);
        public bool FPChanged
        {
            get { return GetProperty(FPChangedProperty); }
            set { SetProperty(FPChangedProperty, value); }
        }
		#endregion

		#endregion

		#region Constructors

        /// <summary>
        /// Turning off IEditableObject keeps data binding from opening edit levels, since Save
        /// refuses to run while EditLevel is above zero.
        /// </summary>
        public WrkExpenseFiscalPeriodEntity()
        {
            DisableIEditableObject = true;
        }

		#endregion

		#region Factory Methods

        /// <summary>
        /// Builds one entity from the reader's current row through Child_Fetch; the caller
        /// positions the reader on that row.
        /// </summary>
        internal static WrkExpenseFiscalPeriodEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WrkExpenseFiscalPeriodEntity>(reader);
        }
        /// <summary>
        /// Runs Opp_SaveTmpExpWorkSheet through the matching DataPortal_Create overload. The
        /// created object is discarded, so the call is made only for its effect on the database.
        /// </summary>
        public static void UpdateTmpExpenseFromGrid(System.Guid opportunityId, System.Guid fpBillingOfficeId, System.Guid resourceId, string sXML)
        {
            DataPortal.Create<WrkExpenseFiscalPeriodEntity>(new CriteriaExpenseUpdateFromGrid(opportunityId, fpBillingOfficeId, resourceId, sXML));
        }
        /// <summary>
        /// The criteria constructor takes resourceId before fpBillingOfficeId, the reverse of this
        /// method's parameters, so the arguments are reordered here. Keep them in step if either
        /// signature changes.
        /// </summary>
        public static void InsertTmpExpenses(System.Guid opportunityId, System.Guid fpBillingOfficeId, System.Guid resourceId, bool fpChanged)
        {
            DataPortal.Create<WrkExpenseFiscalPeriodEntity>(new CriteriaInsertTmpExpenses(opportunityId, resourceId, fpBillingOfficeId, fpChanged));
        }
        /// <summary>
        /// Sends the XML string for one expense to Opp_OverrideTmpExpFiscalPeriods; nothing is
        /// returned to the caller.
        /// </summary>
        public static void OverrideFiscalPeriods(System.Guid opportunityExpenseId, string sXML)
        {
            DataPortal.Create<WrkExpenseFiscalPeriodEntity>(new CriteriaOverrideFiscalPeriods(opportunityExpenseId, sXML));
        }

		#endregion

		#region Methods
        protected void InitializeLists()
        {
        }

        /// <summary>
        /// RunLocal keeps creation on the calling side. The method copies OpportunityExpensesId and
        /// OpportunityId from the parent expense, then runs all rules so the new row starts with
        /// its validation state.
        /// </summary>
        [RunLocal()]
        protected void Child_Create(SingleCriteria<WrkExpenseFiscalPeriodEntity, WrkExpenseEntity> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(OpportunityExpenseIdProperty, criteria.Value.OpportunityExpensesId);
            LoadProperty(OpportunityIdProperty, criteria.Value.OpportunityId);
            // CheckRules runs after both ids are loaded because LoadProperty does not trigger
            // rules. Without this call, the required OpportunityId rule would not report until a
            // later edit.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Opens its own connection and transaction rather than joining a caller's. The stored
        /// procedure either commits alone or is rolled back, and the exception is then rethrown
        /// with its stack intact.
        /// </summary>
        protected void DataPortal_Create(CriteriaExpenseUpdateFromGrid criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                System.Data.Common.DbTransaction tx = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "Opp_SaveTmpExpWorkSheet"))
                    {
                        cmd.Connection = conn;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                        db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                        db.AddInParameter(cmd, "@sXML", DbType.String, criteria.sXML);
                        cmd.ExecuteNonQuery();
                    }
                    tx.Commit();
                }
                catch (Exception)
                {
                    // Rollback runs before rethrowing, so no partial change from the procedure
                    // stays in the database. The using block still disposes the connection even
                    // though Close below is skipped on failure.
                    tx.Rollback();
                    throw;
                }
                conn.Close();
            }
        }

        protected void DataPortal_Create(CriteriaInsertTmpExpenses criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                System.Data.Common.DbTransaction tx = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "Opp_InsertTmpExpenses"))
                    {
                        cmd.Connection = conn;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                        // The criteria's UserResourceId fills @ResourceId.
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.UserResourceId);
                        db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                        db.AddInParameter(cmd, "@PeriodsChanged", DbType.Boolean, criteria.FPChanged);
                        cmd.ExecuteNonQuery();
                    }
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                conn.Close();
            }
        }

        /// <summary>
        /// Same pattern again for Opp_OverrideTmpExpFiscalPeriods, which receives only the expense
        /// id and the XML string.
        /// </summary>
        protected void DataPortal_Create(CriteriaOverrideFiscalPeriods criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                System.Data.Common.DbTransaction tx = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "Opp_OverrideTmpExpFiscalPeriods"))
                    {
                        cmd.Connection = conn;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@OpportunityExpenseId", DbType.Guid, criteria.OpportunityExpenseId);
                        db.AddInParameter(cmd, "@sXML", DbType.String, criteria.sXML);
                        cmd.ExecuteNonQuery();
                    }
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                conn.Close();
            }
        }

        /// <summary>
        /// Identity fields and lists are prepared before Fetch overwrites values. CheckRules then
        /// validates the loaded row, which runs ExpenseDateRangeRule against the fetched ranges.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
        }
        /// <summary>
        /// Maps one reader row into fields with LoadProperty, which skips rules and change
        /// tracking, so a freshly fetched entity is not dirty. FiscalYearId, FPBillingOfficeId,
        /// OpportunityId, sXML and FPChanged are left unset.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(WrkExpenseFiscalPeriodEntity.OpportunityExpenseIdProperty, reader.GetGuid("OpportunityExpensesId"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.TypeProperty, reader.GetInt32("Type"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.QuantityProperty, reader.GetDecimal("Quantity"));
            // UnitCost and NegotiatedUnitCost are both loaded from the column named UnitCost.
            // Child_Insert and Child_Update write the UnitCost property back into the UnitCost column.
            LoadProperty(WrkExpenseFiscalPeriodEntity.UnitCostProperty, reader.GetDecimal("UnitCost"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.NegotiatedUnitCostProperty, reader.GetDecimal("UnitCost"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.BillingAmountProperty, reader.GetDecimal("BillingAmount"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.CostAmountProperty, reader.GetDecimal("CostAmount"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.MarginProperty, reader.GetDecimal("Margin"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.ReQuantityProperty, reader.GetDecimal("ReQuantity"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.ReBillingAmountProperty, reader.GetDecimal("ReBillingAmount"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.ReCostAmountProperty, reader.GetDecimal("ReCostAmount"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.ReMarginProperty, reader.GetDecimal("ReMargin"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.TotalQuantityProperty, reader.GetDecimal("TotalQuantity"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.TotalBillingAmountProperty, reader.GetDecimal("TotalBillingAmount"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.TotalCostAmountProperty, reader.GetDecimal("TotalCostAmount"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.FiscalPeriodIdProperty, reader.GetGuid("FiscalPeriodId"));
            // ExpenseDate alone is read with GetSmartDate; the other dates are read as DateTime
            // and cast to SmartDate.
            LoadProperty(WrkExpenseFiscalPeriodEntity.FPStartDateProperty, (SmartDate)reader.GetDateTime("FPStartDate"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.FPEndDateProperty, (SmartDate)reader.GetDateTime("FPEndDate"));
            // Each identity field pairs an id column with its matching name column.
            LoadProperty(WrkExpenseFiscalPeriodEntity.ExpenseCategoryIdProperty, reader.GetNullableIdentityField("ExpCategory", "ExpCategoryName"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.ExpenseTypeProperty, reader.GetNullableIdentityField("ExpType", "ExpTypeName"));

            LoadProperty(WrkExpenseFiscalPeriodEntity.ExpenseDateProperty, reader.GetSmartDate("ExpenseDate"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.ExpenseMultiplierProperty, reader.GetDecimal("ExpMultiplier"));
            // The flag columns arrive as integers. Convert.ToBoolean maps 0 to false and any other
            // value to true, so 2 also reads as true.
            LoadProperty(WrkExpenseFiscalPeriodEntity.BillableProperty, Convert.ToBoolean(reader.GetInt32("Billable")));
            LoadProperty(WrkExpenseFiscalPeriodEntity.CapitalProperty, Convert.ToBoolean(reader.GetInt32("Capital")));
            LoadProperty(WrkExpenseFiscalPeriodEntity.ManualRecordProperty, Convert.ToBoolean(reader.GetInt32("ManualRecord")));
            LoadProperty(WrkExpenseFiscalPeriodEntity.CommentsProperty, reader.GetString("Comments"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.RowPosProperty, reader.GetInt32("RowPos"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.MinSDateProperty, (SmartDate)reader.GetDateTime("MinSDate"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.MinEDateProperty, (SmartDate)reader.GetDateTime("MinEDate"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.RowsCountProperty, reader.GetInt32("RowsCount"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.MinRStartDateProperty, (SmartDate)reader.GetDateTime("MinRStartDate"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.MinREndDateProperty, (SmartDate)reader.GetDateTime("MinREndDate"));
            LoadProperty(WrkExpenseFiscalPeriodEntity.IsLinkedToFundingSourceProperty, Convert.ToBoolean(reader.GetInt32("IsLinkedToFundingSource")));
            // ResourceId is taken from the LoggedInUser entry in the global context, not from the
            // row. The entry must be present and its string form must parse as a GUID, otherwise
            // the fetch throws.
            LoadProperty(WrkExpenseFiscalPeriodEntity.ResourceIdProperty, new IdentityField<Nullable<Guid>>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
        }

        /// <summary>
        /// Writes the eight persisted fields as a new row using the caller's transaction and its
        /// connection; commit and rollback stay with the caller.
        /// </summary>
        protected void Child_Insert(System.Data.Common.DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder commandText = new StringBuilder();
            commandText.Append("INSERT INTO  [OpportunityWrkExpFiscalPeriods] (");
            commandText.Append("             OpportunityExpenseId ");
            commandText.Append("            ,FiscalPeriodId ");
            commandText.Append("            ,FiscalYearId ");
            commandText.Append("            ,OpportunityId ");
            commandText.Append("            ,Quantity ");
            commandText.Append("            ,UnitCost ");
            commandText.Append("            ,BillingAmount ");
            commandText.Append("            ,CostAmount ");
            commandText.Append(") VALUES (");
            commandText.Append("             @OpportunityExpenseId ");
            commandText.Append("            ,@FiscalPeriodId ");
            commandText.Append("            ,@FiscalYearId ");
            commandText.Append("            ,@OpportunityId ");
            commandText.Append("            ,@Quantity ");
            commandText.Append("            ,@UnitCost ");
            commandText.Append("            ,@BillingAmount ");
            commandText.Append("            ,@CostAmount ");
            commandText.Append(")");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, commandText.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@OpportunityExpenseId", DbType.Guid, ReadProperty(OpportunityExpenseIdProperty));
                db.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                db.AddInParameter(cmd, "@FiscalYearId", DbType.Guid, ReadProperty(FiscalYearIdProperty));
                db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                db.AddInParameter(cmd, "@Quantity", DbType.Decimal, ReadProperty(QuantityProperty));
                db.AddInParameter(cmd, "@UnitCost", DbType.Decimal, ReadProperty(UnitCostProperty));
                db.AddInParameter(cmd, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                db.AddInParameter(cmd, "@CostAmount",DbType.Decimal,ReadProperty(CostAmountProperty));
                cmd.ExecuteNonQuery();
            }
            // Child objects in the field manager are saved with the same transaction after the
            // row, so they share the caller's commit or rollback.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Rewrites the amounts for the row matched by OpportunityExpenseId and FiscalPeriodId;
        /// those two keys themselves are never changed here.
        /// </summary>
        protected void Child_Update(System.Data.Common.DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder commandText = new StringBuilder();
            commandText.Append("UPDATE  [OpportunityWrkExpFiscalPeriods] ");
            // NULLIF turns an all-zero GUID into NULL, and ISNULL then keeps the column's current
            // value. An unset Guid property, which defaults to Guid.Empty, therefore does not
            // overwrite FiscalYearId or OpportunityId.
            commandText.Append("SET     FiscalYearId = ISNULL(NULLIF(@FiscalYearId, '00000000-0000-0000-0000-000000000000'), FiscalYearId) ");
            commandText.Append("       ,OpportunityId = ISNULL(NULLIF(@OpportunityId, '00000000-0000-0000-0000-000000000000'), OpportunityId) ");
            // Quantity, UnitCost, BillingAmount and CostAmount have no such guard and are always
            // replaced, zero included.
            commandText.Append("       ,Quantity = @Quantity ");
            commandText.Append("       ,UnitCost = @UnitCost ");
            commandText.Append("       ,BillingAmount = @BillingAmount ");
            commandText.Append("       ,CostAmount = @CostAmount ");
            commandText.Append("WHERE   OpportunityExpenseId = @OpportunityExpenseId ");
            commandText.Append("AND     FiscalPeriodId = @FiscalPeriodId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, commandText.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@OpportunityExpenseId", DbType.Guid, ReadProperty(OpportunityExpenseIdProperty));
                db.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                db.AddInParameter(cmd, "@FiscalYearId", DbType.Guid, ReadProperty(FiscalYearIdProperty));
                db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                db.AddInParameter(cmd, "@Quantity", DbType.Decimal, ReadProperty(QuantityProperty));
                db.AddInParameter(cmd, "@UnitCost", DbType.Decimal, ReadProperty(UnitCostProperty));
                db.AddInParameter(cmd, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                db.AddInParameter(cmd, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                cmd.ExecuteNonQuery();
            }
            // As in Child_Insert, children save within the same transaction after the row.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Runs when Save finds the object dirty. Instead of the row-level SQL, it sends the
        /// entity's OpportunityId, FPBillingOfficeId, ResourceId and sXML to the same stored
        /// procedure that UpdateTmpExpenseFromGrid uses, in a transaction of its own.
        /// </summary>
        protected override void DataPortal_Update()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                System.Data.Common.DbTransaction tx = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "Opp_SaveTmpExpWorkSheet"))
                    {
                        cmd.Connection = conn;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(WrkExpenseFiscalPeriodEntity.OpportunityIdProperty));
                        db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, ReadProperty(WrkExpenseFiscalPeriodEntity.FPBillingOfficeIdProperty));
                        // ResourceId is an identity field, so its Id is what is sent; Fetch sets
                        // it from the logged-in user.
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(WrkExpenseFiscalPeriodEntity.ResourceIdProperty).Id);
                        db.AddInParameter(cmd, "@sXML", DbType.String, ReadProperty(WrkExpenseFiscalPeriodEntity.sXMLProperty));
                        cmd.ExecuteNonQuery();
                    }
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                conn.Close();
            }
        }

        /// <summary>
        /// Deletes through a stored procedure keyed the same way as Child_Update, within the
        /// caller's transaction and connection.
        /// </summary>
        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daOpportunityWrkExpFiscalPeriods_Delete"))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@OpportunityExpenseId", DbType.Guid, ReadProperty(OpportunityExpenseIdProperty));
                db.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                // @Deleted is declared as a one-byte output parameter and read back after the
                // procedure runs.
                db.AddOutParameter(cmd, "@Deleted", DbType.Boolean, 1);
                cmd.ExecuteNonQuery();
                bool Deleted = Convert.ToBoolean(db.GetParameterValue(cmd, "@Deleted"));
            }
        }

        /// <summary>
        /// After the base handling, object-level rules re-run when UnitCost or Quantity changed.
        /// For example, with UnitCost at -3, setting Quantity to -1 adds the error, and setting it
        /// back to 2 clears it.
        /// </summary>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            base.PropertyHasChanged(property);

            // Property names are compared as strings; only these two properties feed the
            // object-level rule, so other edits skip the extra check.
            if (property.Name == UnitCostProperty.Name || property.Name == QuantityProperty.Name)
            {
                BusinessRules.CheckObjectRules();
            }
        }

        /// <summary>
        /// Replaces the base Save with this guard order: open edit levels, then an invalid state
        /// unless the object is deleted, then a busy state. An invalid but deleted object may still
        /// proceed.
        /// </summary>
        public override WrkExpenseFiscalPeriodEntity Save()
        {
            WrkExpenseFiscalPeriodEntity returnObj = this;

            if (EditLevel > 0)
                throw new InvalidOperationException(Csla.Properties.Resources.NoSaveEditingException);
            if (!this.IsValid && !this.IsDeleted)
                throw new Csla.Rules.ValidationException(Csla.Properties.Resources.NoSaveInvalidException);
            if (this.IsBusy)
                throw new InvalidOperationException(Csla.Properties.Resources.BusyObjectsMayNotBeSaved);

            // A clean object skips the data portal, yet OnSaved is still raised with it, so Saved
            // handlers fire on both paths. Callers receive whatever DataPortal.Update returns, or
            // this instance when nothing changed.
            if (this.IsDirty)
                returnObj = DataPortal.Update(this);
            else
                returnObj = this;

            OnSaved(returnObj, null, null);
            return returnObj;
        }

		#endregion

        #region Nested Classes

        /// <summary>
        /// Carries the four values for the grid save into DataPortal_Create; LoadProperty and
        /// ReadProperty store them without rules or change tracking.
        /// </summary>
        [Serializable]
        protected internal class CriteriaExpenseUpdateFromGrid : CPCriteriaBase<CriteriaExpenseUpdateFromGrid>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }


            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }


            public static readonly PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
            internal string sXML
            {
                get { return ReadProperty(sXMLProperty); }
                set { LoadProperty(sXMLProperty, value); }
            }
            internal CriteriaExpenseUpdateFromGrid()
            {
            }

            internal CriteriaExpenseUpdateFromGrid(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, string sXML)
            {
                this.OpportunityId = opportunityId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.ResourceId = resourceId;
                this.sXML = sXML;
            }
        }

        /// <summary>
        /// Carries the values for Opp_InsertTmpExpenses; the resource id travels under the name
        /// UserResourceId.
        /// </summary>
        [Serializable]
        protected internal class CriteriaInsertTmpExpenses : CPCriteriaBase<CriteriaInsertTmpExpenses>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> UserResourceIdProperty = RegisterProperty<Guid>(c => c.UserResourceId);
            internal Guid UserResourceId
            {
                get { return ReadProperty(UserResourceIdProperty); }
                set { LoadProperty(UserResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);

            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<bool> FPChangedProperty = RegisterProperty<bool>(c => c.FPChanged);
            internal bool FPChanged
            {
                get { return ReadProperty(FPChangedProperty); }
                set { LoadProperty(FPChangedProperty, value); }
            }

            internal CriteriaInsertTmpExpenses() { }
            internal CriteriaInsertTmpExpenses(Guid opportunityId, Guid resourceId, Guid fpBillingOfficeId, bool fpChanged)
            {
                this.OpportunityId = opportunityId;
                this.UserResourceId = resourceId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.FPChanged = fpChanged;
            }
        }

        /// <summary>
        /// Carries one expense id and an XML string; unlike the other two criteria classes, it has
        /// only the constructor that takes values.
        /// </summary>
        [Serializable]
        protected internal class CriteriaOverrideFiscalPeriods : CPCriteriaBase<CriteriaOverrideFiscalPeriods>
        {
            public static readonly PropertyInfo<Guid> OpportunityExpenseIdProperty = RegisterProperty<Guid>(c => c.OpportunityExpenseId);
            internal Guid OpportunityExpenseId
            {
                get { return ReadProperty(OpportunityExpenseIdProperty); }
                set { LoadProperty(OpportunityExpenseIdProperty, value); }
            }

            public static readonly PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
            internal string sXML
            {
                get { return ReadProperty(sXMLProperty); }
                set { LoadProperty(sXMLProperty, value); }
            }

            internal CriteriaOverrideFiscalPeriods(Guid opportunityExpenseId, string xml)
            {
                this.OpportunityExpenseId = opportunityExpenseId;
                this.sXML = xml;
            }
        }
        #endregion
    }
}
