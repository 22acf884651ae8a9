/*
 * Models an expense report as a CSLA editable business object. Registered properties hold the
 * report header, the advance and cash-return amounts, and child lists of expenses, attachments and
 * account totals. Rules built from page content check the currency, total, items and
 * advance/return figures whenever CheckRules runs. Reports are read one at a time through the
 * daExpenseReport_GetPK procedure, or in bulk by GetExpenseReports, which runs one SQL batch and
 * builds each report in memory from the shared DataSet; both paths map the header row through
 * Fetch. Insert writes the header, then links expenses, recomputes totals and adjusts the
 * resource's advance balance on one transaction, and rolls everything back on any failure.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Text;
using Albezo.BusinessServices.Resource;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Shared;
using Csla;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Shared.CommandObjects;
using Albezo.CommonServices.MetaDataV2;
using System.Data;
using Albezo.CommonServices.CPCache;

namespace Albezo.BusinessServices.Expense
{
    /// <summary>
    /// Marked serializable so CSLA's data portal can move instances between client and server.
    /// Every property below follows one pattern: a static PropertyInfo registered with
    /// RegisterProperty, plus a wrapper that calls GetProperty and SetProperty, so values live in
    /// CSLA's field manager. SetProperty marks the object dirty and runs that property's rules. The
    /// data access code uses LoadProperty and ReadProperty instead, which set and read values
    /// without triggering rules.
    /// </summary>
    [Serializable]

    public class ExpenseReportEntity : CPBusinessBase<ExpenseReportEntity>
    {
        #region Properties

        /// <summary>
        /// Primary key of the report. DataPortal_Create loads it from the criteria Guid and Fetch
        /// loads it from the ExpenseReportID column. DataPortal_Insert and every helper in its
        /// transaction pass it as the report id, and GuidRequiredRule requires it.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> ExpenseReportIDProperty = RegisterProperty<System.Guid>(p => p.ExpenseReportID);

        public static readonly PropertyInfo<int> ExpenseReportNumberProperty = RegisterProperty<int>(p => p.ExpenseReportNumber);


        public Guid ExpenseReportID
        {
            get { return GetProperty(ExpenseReportIDProperty); }
            set { SetProperty(ExpenseReportIDProperty, value); }
        }

        /// <summary>
        /// The setter is internal, so only code in this assembly can assign it; Fetch fills it from
        /// the ExpenseReportNumber column. The INSERT in DataPortal_Insert has no such column and
        /// nothing reads it back afterwards, so a newly inserted object keeps whatever value it
        /// held before the save.
        /// </summary>
        public int ExpenseReportNumber
        {
            get { return GetProperty(ExpenseReportNumberProperty); }
            internal set { SetProperty(ExpenseReportNumberProperty, value); }
        }

        /// <summary>
        /// Identity fields pair an id with display text. Fetch fills them from an id column plus a
        /// name column and, where present, an alternate-name column, and DataPortal_Insert writes
        /// only their DBValue as the parameter. GlobalWorkgroupId is read with a name column only.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> GlobalWorkgroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.GlobalWorkgroupId);
        public IdentityField<Guid> GlobalWorkgroupId
        {
            get { return GetProperty(GlobalWorkgroupIdProperty); }
            set { SetProperty(GlobalWorkgroupIdProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> WorkgroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkgroupId);
        public IdentityField<Guid> WorkgroupId
        {
            get { return GetProperty(WorkgroupIdProperty); }
            set { SetProperty(WorkgroupIdProperty, value); }
        }


        public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);
        public IdentityField<Guid> ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> ResourceSubmitDateProperty = RegisterProperty<SmartDate>(p => p.ResourceSubmitDate);
        public SmartDate ResourceSubmitDate
        {
            get { return GetProperty(ResourceSubmitDateProperty); }
            set { SetProperty(ResourceSubmitDateProperty, value); }
        }

        /// <summary>
        /// ManagerId, FinanceID, ThresholdManagerId, UpdatedBy and SubmittedBy wrap Guid? rather
        /// than Guid and are read with GetNullableIdentityField. The bulk query left-joins
        /// Resources for each of them, so an unset id yields null name columns and the report row
        /// is still returned.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> ManagerIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ManagerId);
        public IdentityField<Guid?> ManagerId
        {
            get { return GetProperty<IdentityField<Guid?>>(ManagerIdProperty); }
            set { SetProperty<IdentityField<Guid?>>(ManagerIdProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> ManagerActionDateProperty = RegisterProperty<SmartDate>(p => p.ManagerActionDate);
        public SmartDate ManagerActionDate
        {
            get { return GetProperty(ManagerActionDateProperty); }
            set { SetProperty(ManagerActionDateProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> FinanceIDProperty = RegisterProperty<IdentityField<Guid?>>(p => p.FinanceID);
        public IdentityField<Guid?> FinanceID
        {
            get { return GetProperty(FinanceIDProperty); }
            set { SetProperty(FinanceIDProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> FinanceActionDateProperty = RegisterProperty<SmartDate>(p => p.FinanceActionDate);
        public SmartDate FinanceActionDate
        {
            get { return GetProperty(FinanceActionDateProperty); }
            set { SetProperty(FinanceActionDateProperty, value); }
        }

        /// <summary>
        /// Holds the status code together with its localized description, which GetCodeField loads
        /// from ExpenseReportStatusID and ExpenseReportStatusIdDesc. The codes used in this class
        /// are A, D, PF, R, RF, RM, RMT, S and ST, and all of them fit the three-character limit
        /// added in AddRules. Only the DBValue is written on insert.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> ExpenseReportStatusIDProperty = RegisterProperty<IdentityField<string>>(p => p.ExpenseReportStatusID);
        public IdentityField<string> ExpenseReportStatusID
        {
            get { return GetProperty(ExpenseReportStatusIDProperty); }
            set { SetProperty(ExpenseReportStatusIDProperty, value); }
        }

        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(p => p.Comments);
        public string Comments
        {
            get { return GetProperty(CommentsProperty); }
            set { SetProperty(CommentsProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> EngagementIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.EngagementId);
        public IdentityField<Guid> EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }

        /// <summary>
        /// CreatedOn and UpdatedOn are not sent on insert. The INSERT uses GetDate() on the
        /// database server for both columns, and the object's values are not refreshed afterwards.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }

        /// <summary>
        /// DataPortal_Insert overwrites CreatedBy and UpdatedBy with the logged-in user from the
        /// CSLA global context before building its command, so any value a caller sets here is
        /// replaced.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
            set { SetProperty(UpdatedOnProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }

        /// <summary>
        /// DeletedBy, Deleted, DeletedOn and Language are written by DataPortal_Insert but are not
        /// loaded by Fetch, so fetched objects keep their defaults for them. Both read paths
        /// exclude rows whose Deleted bit is set.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> DeletedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.DeletedBy);
        public IdentityField<Guid?> DeletedBy
        {
            get { return GetProperty(DeletedByProperty); }
            set { SetProperty(DeletedByProperty, value); }
        }

        public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);
        public bool Deleted
        {
            get { return GetProperty(DeletedProperty); }
            set { SetProperty(DeletedProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> DeletedOnProperty = RegisterProperty<SmartDate>(p => p.DeletedOn);
        public SmartDate DeletedOn
        {
            get { return GetProperty(DeletedOnProperty); }
            set { SetProperty(DeletedOnProperty, value); }
        }

        public static readonly PropertyInfo<string> LanguageProperty = RegisterProperty<string>(p => p.Language);
        public string Language
        {
            get { return GetProperty(LanguageProperty); }
            set { SetProperty(LanguageProperty, value); }
        }

        /// <summary>
        /// Nullable advance amount. The bulk query returns isNull(er.Advance, 0), so reports built
        /// by GetExpenseReports carry 0 rather than null. A null advance passes every advance check
        /// in ValidateExpenseAdvanceAndReturn, and UpdateResourceAdvanceBalance counts it as 0 when
        /// it subtracts the advance from the balance.
        /// </summary>
        public static readonly PropertyInfo<decimal?> AdvanceProperty = RegisterProperty<decimal?>(p => p.Advance);
        public decimal? Advance
        {
            get { return GetProperty(AdvanceProperty); }
            set { SetProperty(AdvanceProperty, value); }
        }

        /// <summary>
        /// ReturnCash and ReturnedCurrencyAmount are two alternative ways to enter a cash return.
        /// ValidateExpenseAdvanceAndReturn rejects the report when both are non-zero, and requires
        /// ReturnedCurrency when either one is. Both amounts are subtracted from the advance
        /// balance on insert, and the bulk query turns nulls into 0.
        /// </summary>
        public static readonly PropertyInfo<decimal?> ReturnCashProperty = RegisterProperty<decimal?>(p => p.ReturnCash);
        public decimal? ReturnCash
        {
            get { return GetProperty(ReturnCashProperty); }
            set { SetProperty(ReturnCashProperty, value); }
        }

        /// <summary>
        /// Currency of the returned cash. Whenever a return amount or this currency is entered, the
        /// rule asks for an exchange rate between this currency and the resource's base currency,
        /// and it adds an error when no usable rate comes back.
        /// </summary>
        public static readonly PropertyInfo<string> ReturnedCurrencyProperty = RegisterProperty<string>(p => p.ReturnedCurrency);
        public string ReturnedCurrency
        {
            get { return GetProperty(ReturnedCurrencyProperty); }
            set { SetProperty(ReturnedCurrencyProperty, value); }
        }

        public static readonly PropertyInfo<decimal?> ReturnedCurrencyAmountProperty = RegisterProperty<decimal?>(p => p.ReturnedCurrencyAmount);
        public decimal? ReturnedCurrencyAmount
        {
            get { return GetProperty(ReturnedCurrencyAmountProperty); }
            set { SetProperty(ReturnedCurrencyAmountProperty, value); }
        }

        /// <summary>
        /// Currency is the value the bulk query joins to CurrencyDescription.Code, and the rules
        /// require it to be one to three characters long. CurrencyCode is filled by that query from
        /// the matched row's Description column. DataPortal_Insert writes both values back as they
        /// stand.
        /// </summary>
        public static readonly PropertyInfo<string> CurrencyProperty = RegisterProperty<string>(p => p.Currency);
        public string Currency
        {
            get { return GetProperty(CurrencyProperty); }
            set { SetProperty(CurrencyProperty, value); }
        }

        public static readonly PropertyInfo<string> CurrencyCodeProperty = RegisterProperty<string>(p => p.CurrencyCode);
        public string CurrencyCode
        {
            get { return GetProperty(CurrencyCodeProperty); }
            set { SetProperty(CurrencyCodeProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> ThresholdManagerIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ThresholdManagerId);
        public IdentityField<Guid?> ThresholdManagerId
        {
            get { return GetProperty(ThresholdManagerIdProperty); }
            set { SetProperty(ThresholdManagerIdProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> ThresholdActionDateProperty = RegisterProperty<SmartDate>(p => p.ThresholdActionDate);
        public SmartDate ThresholdActionDate
        {
            get { return GetProperty(ThresholdActionDateProperty); }
            set { SetProperty(ThresholdActionDateProperty, value); }
        }

        /// <summary>
        /// Report total. It is not summed from Expenses in memory. On insert the stored value comes
        /// from this property, and UpdateExpenseReportTotal then runs in the same transaction with
        /// only the report and resource ids. The rules accept negative totals within the bounds set
        /// in AddRules, and ValidateMandatoryTotalExpenseValue checks the total together with
        /// Advance.
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalExpensesProperty = RegisterProperty<decimal>(p => p.TotalExpenses);
        public decimal TotalExpenses
        {
            get { return GetProperty(TotalExpensesProperty); }
            set { SetProperty(TotalExpensesProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<System.Guid?>> SubmittedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.SubmittedBy);
        public IdentityField<System.Guid?> SubmittedBy
        {
            get { return GetProperty(SubmittedByProperty); }
            set { SetProperty(SubmittedByProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> CutoffDateProperty = RegisterProperty<SmartDate>(p => p.CutoffDate);
        public SmartDate CutoffDate
        {
            get { return GetProperty(CutoffDateProperty); }
            set { SetProperty(CutoffDateProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> CustomerIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CustomerId);
        public IdentityField<Guid> CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        /// <summary>
        /// No insert writes this value. The bulk query builds it from ResourceAddress: the office
        /// number, then ' ext. ' and the extension when the extension is not empty. So 100 with
        /// extension 7 becomes '100 ext. 7', while an empty extension leaves just '100'.
        /// </summary>
        public static readonly PropertyInfo<string> ResourceOfficeNumberProperty = RegisterProperty<string>(p => p.ResourceOfficeNumber);
        public string ResourceOfficeNumber
        {
            get { return GetProperty(ResourceOfficeNumberProperty); }
            set { SetProperty(ResourceOfficeNumberProperty, value); }
        }

        /// <summary>
        /// Display text computed by the bulk query and never written on insert. For status ST or PF
        /// it is the page content for one of two keys, chosen by whether an approver resource was
        /// joined. For other statuses it is the joined approver's name, or the page content for key
        /// 64571 when none was joined. The approver comes from the first ExpenseApproverRecords row
        /// per report, picked by ROW_NUMBER.
        /// </summary>
        public static readonly PropertyInfo<string> ExpenseApproverProperty = RegisterProperty<string>(p => p.ExpenseApprover);
        public string ExpenseApprover
        {
            get { return GetProperty(ExpenseApproverProperty); }
            set { SetProperty(ExpenseApproverProperty, value); }
        }

        public static readonly PropertyInfo<string> UserDefinedResourceIdProperty = RegisterProperty<string>(p => p.UserDefinedResourceId);
        public string UserDefinedResourceId
        {
            get { return GetProperty(UserDefinedResourceIdProperty); }
            set { SetProperty(UserDefinedResourceIdProperty, value); }
        }

        /// <summary>
        /// Expenses to attach when the report is first saved, each with its id, currency and
        /// exchange rate. DataPortal_Create sets it to an empty list, ValidateMandatoryExpenseItem
        /// requires it to be non-null and non-empty, and LinkExpenseToExpenseReport walks it during
        /// insert. Neither fetch method loads it.
        /// </summary>
        public static readonly PropertyInfo<MobileList<ExpenseReportItem>> ExpenseReportItemsProperty = RegisterProperty<MobileList<ExpenseReportItem>>(c => c.ExpenseReportItems);
        public MobileList<ExpenseReportItem> ExpenseReportItems
        {

            get { return GetProperty(ExpenseReportItemsProperty); }
            set { SetProperty(ExpenseReportItemsProperty, value); }
        }

        /// <summary>
        /// Copied from the report's workgroup by the bulk query. It is nullable because that
        /// workgroup is left-joined.
        /// </summary>
        public static readonly PropertyInfo<bool?> UseThresholdExpenseProperty = RegisterProperty<bool?>(c => c.UseThresholdExpense);
        public bool? UseThresholdExpense
        {
            get { return GetProperty(UseThresholdExpenseProperty); }
            set { SetProperty(UseThresholdExpenseProperty, value); }
        }

        /// <summary>
        /// Expense rows linked to the report, loaded from the second result set on either fetch
        /// path. InitializeLists gives it an empty list first, so it is not null after create or
        /// fetch, even when the report has no expenses.
        /// </summary>
        public static readonly PropertyInfo<ExpenseEntityList> ExpensesProperty = RegisterProperty<ExpenseEntityList>(c => c.Expenses);
        public ExpenseEntityList Expenses
        {
            get { return GetProperty(ExpensesProperty); }
            set { SetProperty(ExpensesProperty, value); }
        }

        /// <summary>
        /// Tax and category totals from the last result set. The bulk query unions tax detail,
        /// recoverable tax, and billable and non-billable category totals. A priority column ranks
        /// category rows after tax rows, and rows are ordered by report, reimbursable flag,
        /// priority and tax code. InitializeLists does not set it, so a bulk-fetched report without
        /// such rows leaves it unloaded.
        /// </summary>
        public static readonly PropertyInfo<ExpenseReportAccountInfoList> ExpensesAccountProperty = RegisterProperty<ExpenseReportAccountInfoList>(c => c.ExpensesAccount);
        public ExpenseReportAccountInfoList ExpensesAccount
        {
            get { return GetProperty(ExpensesAccountProperty); }
            set { SetProperty(ExpensesAccountProperty, value); }
        }

        /// <summary>
        /// Report-level attachments. The bulk path keeps only rows whose EntityType is RPT here,
        /// while expense-level rows (EXP) go to each expense's own Attachments list.
        /// </summary>
        public static readonly PropertyInfo<ExpenseAttachmentEntityList> AttachmentsProperty = RegisterProperty<ExpenseAttachmentEntityList>(c => c.Attachments);
        public ExpenseAttachmentEntityList Attachments
        {
            get { return GetProperty(AttachmentsProperty); }
            set { SetProperty(AttachmentsProperty, value); }
        }

        #endregion

        #region BusinessRules

        /// <summary>
        /// Business rules associated with Expense Report Entity
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Add base class rules
            base.AddBusinessRules();
            /* Large code page keys need to be added to 
            * this array in order to minimize
            * calls to the server */
            MobileList<string> pageCodes = new MobileList<string> {
                "99999",
                "99998",
                "93188",
                "96045",
                "75080"
            };
            // One call returns the page content for the preloaded keys, which supplies the rule
            // messages that AddRules looks up by key.
            BusinessRulesLoaderCommand loaderCommand = BusinessRulesLoaderCommand.Execute(pageCodes, string.Empty);
            AddRules(loaderCommand.PageContent, loaderCommand.MetaData);
        }

        /// <summary>
        /// Adds the property rules and object rules, taking their messages from pc by key. When pc
        /// is null nothing is added here, so the object is checked only by the base class rules.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (pc != null)
            {
                // Each rule takes its display text from page content, keyed here either by an X-
                // prefixed label or by a numeric code. The trailing integer is the
                // ErrorSeverityEnum value passed through unchanged.
                BusinessRules.AddRule(new GuidRequiredRule(ExpenseReportIDProperty, pc.GetPageContentValue("X-ExpenseReportID"), "60055", (int)ErrorSeverityEnum.DenyHours));

                BusinessRules.AddRule(new StringMaxLengthRule(ExpenseReportStatusIDProperty, pc.GetPageContentValue("X-ExpenseReportStatusID"), 3));

                // Together with the maximum rule below, this holds Currency to one to three
                // characters: a three-letter code passes, while an empty string or a
                // four-character value fails.
                BusinessRules.AddRule(new StringMinLengthRule(CurrencyProperty, pc.GetPageContentValue("X-Currency"), 1));

                BusinessRules.AddRule(new StringMaxLengthRule(CurrencyProperty, pc.GetPageContentValue("X-Currency"), 3));



                // Built with a null primary property, this rule and the item rule are object-level
                // rules in CSLA. They run when the whole object is checked, as in
                // BusinessRules.CheckRules, rather than when a single property changes.
                BusinessRules.AddRule(new ValidateMandatoryTotalExpenseValue(null));

                // Total Expenses Value can be less than 0 --we need to change the rule to accomodate lesser than 0 expenses and totals
                BusinessRules.AddRule(new MinValueRule<decimal>(TotalExpensesProperty, pc.GetPageContentValue("93188"), -10000000000000000000m));

                // The two bounds accept any total from -10^19 to 10^19, and both report the
                // message stored under key 93188.
                BusinessRules.AddRule(new MaxValueRule<decimal>(TotalExpensesProperty, pc.GetPageContentValue("93188"), 10000000000000000000m));

                BusinessRules.AddRule(new ValidateMandatoryExpenseItem(null));

                // Checks the advance and cash-return amounts against the resource's balance. Each
                // run also performs a resource lookup and, when a return is entered, an
                // exchange-rate lookup.
                BusinessRules.AddRule(new ValidateExpenseAdvanceAndReturn());
            }
        }


        #region For manage screens

        /// <summary>
        /// Requires at least one expense to link. A null ExpenseReportItems and an empty one both
        /// produce the message stored under key 75080. Right after DataPortal_Create, with its
        /// empty list, the object is therefore invalid until an item is added.
        /// </summary>
        private class ValidateMandatoryExpenseItem : CPBusinessRule
        {
            public ValidateMandatoryExpenseItem(Csla.Core.IPropertyInfo primaryProperty)
                : base(primaryProperty, string.Empty, string.Empty, (int)ErrorSeverityEnum.DenyHours)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                ExpenseReportEntity t = (ExpenseReportEntity)context.Target;
                // The early return keeps Count from being read on a null list.
                if (t.ExpenseReportItems == null)
                {
                    // The text is fetched again by key each time the rule runs, rather than taken
                    // from the pc list given to AddRules. 75080 is one of the preloaded pageCodes.
                    var engageErrorMessage = PageContentNameValueList.GetStrings("75080").GetPageContentValue("75080");
                    context.AddErrorResult(engageErrorMessage);
                    return;
                }
                if (t.ExpenseReportItems.Count == 0)
                {
                    var engageErrorMessage = PageContentNameValueList.GetStrings("75080").GetPageContentValue("75080");
                    context.AddErrorResult(engageErrorMessage);
                }
            }
        }

        /// <summary>
        /// Rejects a report that has an advance but no positive total. Example: TotalExpenses 0
        /// with Advance 50 adds the message under key 96045. TotalExpenses 0 with Advance null adds
        /// nothing, because the lifted comparison null &gt; 0 is false.
        /// </summary>
        private class ValidateMandatoryTotalExpenseValue : CPBusinessRule
        {
            public ValidateMandatoryTotalExpenseValue(Csla.Core.IPropertyInfo primaryProperty)
                : base(primaryProperty, string.Empty, string.Empty, (int)ErrorSeverityEnum.DenyHours)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                ExpenseReportEntity t = (ExpenseReportEntity)context.Target;
                if (t.TotalExpenses <= 0)
                {
                    if (t.Advance > 0)
                    {
                        var errorMessage = PageContentNameValueList.GetStrings("96045").GetPageContentValue("96045");
                        context.AddErrorResult(errorMessage);

                    }
                }
            }
        }

        #endregion

        /// <summary>
        /// Checks the advance and the cash return against the resource's current advance balance.
        /// Errors accumulate, except in three cases that end evaluation early: both return amounts
        /// are set, no returned currency is given, or no usable exchange rate is found.
        /// </summary>
        private class ValidateExpenseAdvanceAndReturn: CPBusinessRule
        {
            public ValidateExpenseAdvanceAndReturn(Csla.Core.IPropertyInfo primaryProperty = null)
              : base(primaryProperty, string.Empty, string.Empty, (int)ErrorSeverityEnum.DenyHours)
            { }
            
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                ExpenseReportEntity e = (ExpenseReportEntity)context.Target;

                // Looks up the resource by id on every run. Its AdvanceBalance and BaseCurrency
                // are the reference values for the checks below.
                var resInfo = ResourceInformation.GetResourceInformation(e.ResourceId.Id);

                // All nine messages this rule can report are loaded in one call.
                PageContentNameValueList page = PageContentNameValueList.GetStrings("97024", "61003", "61004", "63380", "62552",
                    "97025", "63365", "47444", "47445");
                
                // With Advance null this test is true, because a lifted != between null and 0
                // yields true. Every comparison inside is then false, so a null advance adds no
                // error.
                if (e.Advance != 0)
                {
                    if (e.Advance < 0)
                    {
                        context.AddErrorResult(page.GetPageContentValue("97024"));
                    }
                    // The upper bound is a literal just under 10^19, matching the cap used for the
                    // return amount further down.
                    if (e.Advance > 9999999999999999999.99m)
                    {
                        context.AddErrorResult(page.GetPageContentValue("61004"));
                    }
                    // Example: with an AdvanceBalance of 150, an advance of 200 adds the 63380
                    // message, while an advance of 150 does not.
                    if (e.Advance > resInfo.AdvanceBalance)
                    {
                        context.AddErrorResult(page.GetPageContentValue("63380"));
                    }
                }

                // The last two terms imply the first group, so this fires exactly when ReturnCash
                // and ReturnedCurrencyAmount are both non-zero. Example: 30 and 25 add the 47445
                // message and skip every later check.
                if ((e.ReturnCash.GetValueOrDefault() != 0 || e.ReturnedCurrencyAmount.GetValueOrDefault() != 0 || !string.IsNullOrWhiteSpace(e.ReturnedCurrency))
                    && e.ReturnCash.GetValueOrDefault() != 0 && e.ReturnedCurrencyAmount.GetValueOrDefault() != 0)
                {
                    context.AddErrorResult(page.GetPageContentValue("47445"));
                    return;
                }

                // Reached with at most one of the two amounts non-zero. Either a non-zero amount
                // or a non-blank returned currency triggers the checks below.
                if (e.ReturnCash.GetValueOrDefault() != 0 || e.ReturnedCurrencyAmount.GetValueOrDefault() != 0 || !string.IsNullOrWhiteSpace(e.ReturnedCurrency))
                {
                    // An advance alongside a return is flagged when the resource has no balance
                    // left. Example: AdvanceBalance 0, Advance 40 and ReturnCash 10 add the 47444
                    // message.
                    if (resInfo.AdvanceBalance == 0 && e.Advance.GetValueOrDefault() != 0)
                    {
                        context.AddErrorResult(page.GetPageContentValue("47444"));
                    }
                    // Without a returned currency no rate can be requested, so the rule stops
                    // after adding the 62552 message.
                    if (string.IsNullOrWhiteSpace(e.ReturnedCurrency))
                    {
                        context.AddErrorResult(page.GetPageContentValue("62552"));
                        return;
                    }
                    // Requests a rate between ReturnedCurrency and the resource's BaseCurrency at
                    // DateTime.Now, for the user id stored in the CSLA global context under
                    // LoggedInUser. If that entry is missing, ToString on null throws.
                    var exchRate = CheckCommand.GetExchangeRate(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()),
                        e.ReturnedCurrency, resInfo.BaseCurrency, DateTime.Now);
                    // A rate that is not found, or whose ReturnAmount is 0, gets the same message
                    // as a missing currency and ends the rule.
                    if (!exchRate.Found || exchRate.ReturnAmount == 0)
                    {
                        context.AddErrorResult(page.GetPageContentValue("62552"));
                        return;
                    }

                    // ReturnCash is used when it is non-zero; otherwise ReturnedCurrencyAmount is
                    // used. Example: ReturnCash 0, ReturnedCurrencyAmount 80 and AdvanceBalance 50
                    // give an amount of 80, which adds the 63365 message.
                    var amount = e.ReturnCash.GetValueOrDefault() != 0 ? e.ReturnCash : e.ReturnedCurrencyAmount.GetValueOrDefault();
                    if (amount < 0)
                    {
                        context.AddErrorResult(page.GetPageContentValue("97025"));
                    }
                    if (amount > resInfo.AdvanceBalance)
                    {
                        context.AddErrorResult(page.GetPageContentValue("63365"));
                    }
                    if (amount > 9999999999999999999.99m)
                    {
                        context.AddErrorResult(page.GetPageContentValue("61003"));
                    }
                }
            }


        }

        #endregion

        #region INIT

        /// <summary>
        /// Setting DisableIEditableObject turns off CSLA's IEditableObject handling, so
        /// data-binding controls do not begin or cancel edits on this object.
        /// </summary>
        public ExpenseReportEntity()
        {
            DisableIEditableObject = true;
        }

        #endregion

        #region Static Factory Methods

        /// <summary>
        /// Creates a new Expense Report.
        /// </summary>
        /// <returns>The new Expense Report object.</returns>
        public static ExpenseReportEntity NewExpenseReport()
        {
            // Creates a report with a fresh random Guid through the data portal, which runs
            // DataPortal_Create with that Guid as the criteria.
            return DataPortal.Create<ExpenseReportEntity>(new SingleCriteria<ExpenseReportEntity, Guid>(Guid.NewGuid()));
        }

        /// <summary>
        /// Creates a new Expense Report.
        /// </summary>
        /// <param name="newExpenseReportEntityId">The Expense Report GUID.</param>
        /// <returns>The new Expense Report object.</returns>
        public static ExpenseReportEntity NewExpenseReport(Guid newExpenseReportEntityId)
        {
            // Same path as the parameterless overload, but the caller's Guid becomes the new
            // ExpenseReportID.
            return DataPortal.Create<ExpenseReportEntity>(new SingleCriteria<ExpenseReportEntity, Guid>(newExpenseReportEntityId));
        }

        /// <summary>
        /// Gets an existing Expense Report
        /// </summary>
        /// <param name="id">The Expense Report GUID</param>
        /// <returns>The existing Expense Report object</returns>
        public static ExpenseReportEntity GetExpenseReport(Guid id)
        {
            // Runs DataPortal_Fetch(SingleCriteria). That method first calls the approver update
            // command, and it throws RecordNotFoundException when the procedure returns no header
            // row.
            return DataPortal.Fetch<ExpenseReportEntity>(new SingleCriteria<ExpenseReportEntity, Guid>(id));
        }


        /// <summary>
        /// Method retrieves a list of Expense Reports corresponding to a specified resource
        /// and a Language preference
        /// </summary>
        /// <param name="language">Language specifier</param>
        /// <param name="isITD">Is ITD enabled</param>
        /// <param name="resourceId">The resource ID</param>
        /// <param name="expenseReportStatus">The expense report status</param>
        /// <param name="customerId">The customer ID</param>
        /// <param name="engagementId">The engagement ID</param>
        /// <returns>An enumerable list of Expense Reports</returns>
        public static IEnumerable<ExpenseReportEntity> GetExpenseReports(string language, bool isITD, Guid resourceId,  ExpenseReportStatus expenseReportStatus, Guid? customerId = null, Guid? engagementId = null)
        {
            // Loads every report of one resource that matches a status, in one database round
            // trip. The batch returns four result sets, and each report is then built in memory
            // from that shared DataSet. Optional customer and engagement filters are collected
            // here and spliced into the batch; a null or Guid.Empty filter is ignored.
            List<string> whereClause = new List<string>();
            // The customer filter works through the engagement: a report qualifies when its
            // engagement belongs to the given customer.
            if (customerId.HasValue && !customerId.Value.Equals(Guid.Empty))
            {
                whereClause.Add(string.Format("EXISTS(SELECT TOP 1 1 FROM Engagement e WITH (NOLOCK) WHERE er.EngagementId = e.EngagementId AND e.CustomerId = '{0}')", customerId.Value));
            }
            if (engagementId.HasValue && !engagementId.Value.Equals(Guid.Empty))
            {
                whereClause.Add(string.Format("er.EngagementId = '{0}'", engagementId.Value));
            }
            List<ExpenseReportEntity> list = new List<ExpenseReportEntity>();
            Database database = CPUtilities.CreateDatabase();
            DataSet result;
            // The batch first collects the qualifying report ids in a table variable. When
            // @ExpenseReportStatusId is empty it takes every status for the language; otherwise it
            // takes the codes returned by dbo.FT_StringToTable. It then returns, in order, report
            // headers, expenses, attachments and, inside IF EXISTS, account totals. The {0}
            // placeholder receives the extra conditions, each prefixed by AND, and receives
            // nothing when there are none.
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(database, string.Format(@"DECLARE @ExpenseReports TABLE (ExpenseReportId UNIQUEIDENTIFIER)

            -- Determine expense reports to be fetched
            SET @ExpenseReportStatusId = LTRIM(RTRIM(ISNULL(@ExpenseReportStatusId, '')))

            -- Determine the status range available for expense report selection
            DECLARE @ExpenseReportStatus TABLE (ExpenseReportStatusId VARCHAR(3))
            IF @ExpenseReportStatusId = ''
	            INSERT @ExpenseReportStatus SELECT ers.ExpenseStatusID FROM ExpenseReportStatus ers WITH (NOLOCK) WHERE ers.Language=@Language
            ELSE
	            INSERT @ExpenseReportStatus SELECT Items FROM dbo.FT_StringToTable(@ExpenseReportStatusId)

            INSERT	@ExpenseReports (ExpenseReportId)
            SELECT	er.ExpenseReportID
            FROM	ExpenseReport er WITH (NOLOCK)
            INNER JOIN @ExpenseReportStatus ers ON er.ExpenseReportStatusID = ers.ExpenseReportStatusId
            WHERE	er.ResourceId = @ResourceId
            -- insert additional where clause here
            {0}
            -- end additional where clause
            -------------------------------------------------
            -- Expense Report Information
            -------------------------------------------------
			;WITH ear (RowNo, ExpenseReportID, ResourceApproverId, ApproverId, ResourceId)
			AS (
				SELECT  ROW_NUMBER() OVER (PARTITION BY earint.ExpenseReportId ORDER BY earint.ExpenseReportID), 
                        earint.ExpenseReportID,
                        earint.ResourceApproverId,
                        earint.ApproverId,
                        earint.ResourceId
				FROM    ExpenseApproverRecords earint WITH (NOLOCK) 
				        INNER JOIN @ExpenseReports erep ON earint.ExpenseReportId = erep.ExpenseReportId
			) 
            SELECT  er.ExpenseReportID
            , er.ExpenseReportNumber
            , er.GlobalWorkgroupId
            , gwp.Name								'GlobalWorkgroupName'
            , er.WorkgroupId
            , wg.Name								'WorkgroupName'
            , wg.AlternateName						'WorkgroupAlternateName'
            , er.ResourceId
            , r.Name								'resourcename'
            , r.AlternateName						'resourcealternatename'
            , case
            when len(ra.OfficeNumberExt) > 0 then ra.OfficeNumber + ' ext. ' + ra.OfficeNumberExt
            else ra.OfficeNumber
              end	'ResourceOfficeNumber'
            , r.UserDefinedResourceId
            , er.ExpenseReportStatusID
            , case
            when er.ExpenseReportStatusID = 'A' then
                dbo.F_GetPageContent( '200432', @Language, @ITDFlag )
            when er.ExpenseReportStatusID = 'D' then
                dbo.F_GetPageContent( '200433', @Language, @ITDFlag )
            when er.ExpenseReportStatusID = 'PF' then
                dbo.F_GetPageContent( '200434', @Language, @ITDFlag )
            when er.ExpenseReportStatusID = 'R' then
                dbo.F_GetPageContent( '200436', @Language, @ITDFlag )
            when er.ExpenseReportStatusID = 'RF' then
                dbo.F_GetPageContent( '200437', @Language, @ITDFlag )
            when er.ExpenseReportStatusID = 'RM' then
                dbo.F_GetPageContent( '200438', @Language, @ITDFlag )
            when er.ExpenseReportStatusID = 'RMT' then
                dbo.F_GetPageContent( '200439', @Language, @ITDFlag )
            when er.ExpenseReportStatusID = 'S' then
                dbo.F_GetPageContent( '200440', @Language, @ITDFlag )
            when er.ExpenseReportStatusID = 'ST' then
                dbo.F_GetPageContent( '200442', @Language, @ITDFlag )
            ELSE ers.[Description]
              end 'expensereportstatusiddesc'
            , case
            when er.ExpenseReportStatusID = 'ST' then  -- Submitted Threshold
                dbo.F_GetPageContent( case when isNull(rear.ResourceId , '00000000-0000-0000-0000-000000000000') <> '00000000-0000-0000-0000-000000000000' then '92991' else '64571' end , @Language, @ITDFlag )
            when er.ExpenseReportStatusID = 'PF' then  -- Pending Finance
                dbo.F_GetPageContent( case when isNull(rear.ResourceId , '00000000-0000-0000-0000-000000000000') <> '00000000-0000-0000-0000-000000000000' then '64162' else '64571' end , @Language, @ITDFlag )
            else
                case
                    when rear.ResourceId is null then
                         dbo.F_GetPageContent('64571', @Language, @ITDFlag )
                    else rear.name
                end
              end 'ExpenseApprover'
            , er.Comments
            , er.CreatedOn
            , er.CreatedBy
            , cb.Name								'createdbyname'
            , cb.AlternateName						'createdbyalternatename'
            , er.UpdatedOn
            , er.UpdatedBy
            , ub.Name								'updatedbyname'
            , ub.AlternateName						'updatedbyalternatename'
            , er.thresholdmanagerid
            , tm.Name								'thresholdmanagername'
            , tm.AlternateName						'thresholdmanageralternatename'
            , er.ThresholdActionDate
            , er.TotalExpenses
            , er.SubmittedBy
            , sb.Name								'submittedbyname'
            , sb.AlternateName						'submittedbyalternatename'
            , er.CutoffDate
            , cus.CustomerId
            , cus.Name								'CustomerName'
            , cus.AlternateName						'CustomerAlternativeName'
            , e.EngagementId
            , e.Name								'EngagementName'
            , e.AlternateName						'EngagementAternativeName'
            , isNull(er.Advance, 0)					'Advance'
            , isNull(er.ReturnCash, 0)				'ReturnCash'
            , er.ReturnedCurrency
            , isNull(er.ReturnedCurrencyAmount, 0)	'ReturnedCurrencyAmount'
            , er.Currency
            , cd.[Description]                       'CurrencyCode'
            -- Expense Report Status Summary
            , er.ResourceSubmitDate
            , er.ManagerId
            , m.Name								'managername'
            , m.AlternateName						'manageralternatename'
            , er.ManagerActionDate
            , er.FinanceID
            , f.Name								'financename'
            , f.AlternateName						'financealternatename'
            , er.FinanceActionDate
            , er.ExpenseReportStatusID
            , wg.UseThresholdExpense
            FROM    ExpenseReport er WITH (NOLOCK)
            INNER JOIN CurrencyDescription cd WITH (NOLOCK) ON er.Currency = cd.Code
            LEFT OUTER JOIN Resources cb WITH (NOLOCK) ON er.CreatedBy = cb.ResourceId
            LEFT OUTER JOIN Resources ub WITH (NOLOCK) ON er.UpdatedBy = ub.ResourceId
            LEFT OUTER JOIN Resources r WITH (NOLOCK) ON er.ResourceId = r.ResourceId
            LEFT OUTER JOIN Resources m WITH (NOLOCK) ON er.ManagerId = m.ResourceId
            LEFT OUTER JOIN Resources f WITH (NOLOCK) ON er.FinanceID = f.ResourceId
            LEFT OUTER JOIN Resources tm WITH (NOLOCK) ON er.ThresholdManagerid = tm.ResourceId
            LEFT OUTER JOIN Resources sb WITH (NOLOCK) ON er.SubmittedBy = sb.ResourceId
            LEFT OUTER JOIN Resources db WITH (NOLOCK) ON er.SubmittedBy = db.ResourceId
            LEFT OUTER JOIN ExpenseReportStatus ers WITH (NOLOCK) ON er.ExpenseReportStatusID = ers.ExpenseStatusID
            AND ers.[Language] = @Language
            LEFT OUTER JOIN GlobalWorkgroup gwp WITH (NOLOCK) ON er.GlobalWorkgroupId = gwp.GlobalWorkgroupId
            LEFT OUTER JOIN Workgroup wg WITH (NOLOCK) on wg.WorkgroupId = er.WorkgroupId
            LEFT OUTER JOIN ResourceAddress ra WITH (NOLOCK) on ra.ResourceId = er.ResourceId
            LEFT OUTER JOIN Engagement e WITH (NOLOCK) on e.EngagementId = er.EngagementID
            LEFT OUTER JOIN Customer cus WITH (NOLOCK) on cus.CustomerId = e.CustomerId
            LEFT OUTER JOIN ear ON ear.ExpenseReportId = er.ExpenseReportID AND ear.RowNo = 1
            LEFT OUTER JOIN Resources rear WITH (NOLOCK) on rear.ResourceId = ear.ResourceApproverId
            and rear.ResourceId <> ear.ResourceId
            and rear.Deleted = 0x0
            and (
                    (
                        er.ExpenseReportStatusID = 'S'
                        and
                        ear.ResourceApproverId <> '00000000-0000-0000-0000-000000000000'
                    )
                    or
                    (
                        (
                            er.ExpenseReportStatusID = 'ST'
                            or
                            er.ExpenseReportStatusID = 'PF'
                        )
                        and
                        ear.ApproverId <> '00000000-0000-0000-0000-000000000000'
                    )
                    or er.ExpenseReportStatusID <> ''
                )
            WHERE    EXISTS (SELECT TOP 1 1 FROM @ExpenseReports ter WHERE er.ExpenseReportID = ter.ExpenseReportId)
             and er.Deleted = 0x0
            ORDER BY er.ExpenseReportID, er.CreatedOn DESC

            ---------------------------------------------------
            ---- Expense
            ---------------------------------------------------
            SELECT	DISTINCT ExpenseReportID
            , cust.Customerid
            , cust.Name							'Customername'
            , cust.Alternatename				'Customeralternatename'
            , eg.Engagementid
            , eg.Name							'Engagementname'
            , eg.Alternatename					'Engagementalternatename'
            , p.Projectid
            , p.Name							'Projectname'
            , p.Alternatename					'Projectalternatename'
            , t.Taskid
            , t.Name							'Taskname'
            , ec.Id								'ExpenseCategoryId'
            , ec.Name							'Expensecategoryname'
            , et.Expensetypeid
            , et.[Description]					'ExpenseTypeName'
            , Expense.Expenseid
            , null								'CCFeedId'
            , Expense.Globalworkgroupid
            , gwg.Name							'Globalworkgroupname'
            , Expense.Workgroupid
            , wg.Name							'Workgroupname'
            , Expense.Resourceid
            , r.Name							'Resourcename'
            , Expense.[Description]
            , Expense.Billable
            , Expense.Reimbursableexpense
            , Expense.Expensedate
            , Expense.Quantity
            , Expense.Unitprice
            , Expense.Rejected
            , Expense.Reason
            , Expense.Recoverabletaxid
            , Expense.Taxamount
            , Expense.Currencycode
            , cd.[Description]					'Currencycodename'
            , Expense.Exchangerate
            , Expense.Worklocationgroupid
            , wlg.Name							'Worklocationgroupname'
            , wlg.[Description]					'Worklocationgroupalternatename'
            , Expense.Worklocationid
            , wl.Name							'Worklocationname'
            , wl.[Description]					'Worklocationalternatename'
            , Expense.Workcodecategoryid
            , wcc.Name							'Workcodecategoryname'
            , wcc.[Description]					'Workcodecategoryalternatename'
            , Expense.Workcodeid
            , wc.Name Workcodename
            , wc.[Description]					'Workcodealternatename'
            , ts.Name							'Taxdescription'
            , et.FixedQuantity
            , et.FixedUnitCost
            , et.EnableCurrency
            , Expense.Fixedfeeid
            , Left(Isnull(ff.Deliverable,''),20)
               + ' | '
               + Cast(Isnull(ff.Billingdate,'') AS VARCHAR(12))
               + ' | '
               + Cast(Isnull(ff.Billingamount,0) AS VARCHAR(20)) 'Fixedfeedescription'
            , Expense.Createdon
            , Expense.Createdby
            , cb.Name Createdbyname
            , Expense.Updatedon
            , Expense.Updatedby
            , ub.Name							'Updatedbyname'
            , eg.FedAudit
            , ( Expense.Quantity * Expense.UnitPrice	)			'ExpenseAmount'
            , ( Expense.Quantity * Expense.UnitPrice	)
            *
            case 
                when isNull(Expense.Exchangerate, 0) = 0 then isNull(ex.ExchangeRate, 1)
                else Expense.ExchangeRate
            end 'ExpenseTotal'
            , Expense.BookedByResourceId
            , bb.Name							'BookedByResourceName'
            ,pwd.AllLocations, pwd.AllWorkCodes
            ,pwd.AllowExpenseLocOverride, pwd.AllowNonProjectLocations, p.AllowExpenseOveride
            ,pwd.WorkLocationGroupID defWorkLocationGroupID
            ,pwd.WorkLocationID defWorkLocationID
            ,pwd.WorkCodeCategoryID defWorkCodeCategoryID
            ,pwd.WorkCodeID defWorkCodeID
            ,tp.TaxAmount 'TaxPercentage'
            ,p.ProjectStatus
            ,eg.BillingOfficeId
            ,tt.AttachStatus AttachStatus
            ,et.AttachmentRequired AttachmentRequired
            ,et.AttachmentThreshold AttachmentThreshold
            ,et.AttachThresholdCurrency AttachThresholdCurrency
            ,tt.AttachThresholdRate AttachThresholdRate
            ,Expense.Editable Editable
            ,CASE WHEN Expense.CurrencyCode = r.BaseCurrency THEN 1.0 ELSE isNull(ex.ExchangeRate, 1.0)
             END	'CalculatedExchangeRate'
            ,0.0	'CCExpenseAmount'
            , ''	'CCCurrencycode'
            , ''	'CCCurrencycodename'
            ,0.0	'CCExchangeRate'
            ,Expense.ApprovalStatus
            ,''	'ApprovalStatusDesc'
            ,Expense.ExpenseReportID 'ExpenseReportId'
            ,null 'ExpenseReportNumber'
            ,'' 'BODescription'
            , ff.Deliverable 'FFDeliverable'
            , ff.BillingDate 'FFBillingDate'
            , ff.BillingAmount 'FFBillingAmount'
            ,Expense.RejectedOn
			,Expense.RejectedBy
			,rejectedres.Name 'RejectedByName'
            FROM	Customer cust WITH (NOLOCK)
            INNER JOIN Engagement eg WITH (NOLOCK) ON cust.Customerid = eg.Customerid
            INNER JOIN Project p WITH (NOLOCK) ON eg.Engagementid = p.Engagementid
            INNER JOIN Expense WITH (NOLOCK) ON p.Projectid = Expense.Projectid
            LEFT OUTER JOIN Tasks t WITH (NOLOCK) ON Expense.Associatedtaskid = t.Taskid
            INNER JOIN Expensecategory ec WITH (NOLOCK) ON ec.Id = Expense.Categoryid
            INNER JOIN Expensetype et WITH (NOLOCK) ON et.Expensetypeid = Expense.Expensetype
            LEFT OUTER JOIN Taxschedule ts WITH (NOLOCK) ON ts.Taxscheduleid = Expense.Recoverabletaxid
            AND ts.Deleted = 0x0
            LEFT OUTER JOIN Fixedfeeschedule ff ON Expense.Fixedfeeid = ff.Fixedfeeid
            AND ff.Deleted = 0x0
            LEFT OUTER JOIN Resources r WITH (NOLOCK) ON Expense.Resourceid = r.Resourceid
            INNER JOIN Worklocationgroups wlg WITH (NOLOCK) ON Expense.Worklocationgroupid = wlg.Worklocationgroupid
            INNER JOIN Worklocations wl WITH (NOLOCK) ON Expense.Worklocationid = wl.Worklocationid
            LEFT OUTER JOIN Workcodecategories wcc WITH (NOLOCK) ON Expense.Workcodecategoryid = wcc.Workcodecategoryid
            LEFT OUTER JOIN Workcodes wc WITH (NOLOCK) ON Expense.Workcodeid = wc.Workcodeid
            LEFT OUTER JOIN Currencydescription cd WITH (NOLOCK) ON Expense.Currencycode = cd.Code
            LEFT OUTER JOIN Globalworkgroup gwg WITH (NOLOCK) ON Expense.Globalworkgroupid = gwg.Globalworkgroupid
            LEFT OUTER JOIN Workgroup wg WITH (NOLOCK) ON Expense.Workgroupid = wg.Workgroupid
            LEFT OUTER JOIN Resources cb WITH (NOLOCK) ON Expense.Createdby = cb.Resourceid
            LEFT OUTER JOIN Resources ub WITH (NOLOCK) ON Expense.Updatedby = ub.Resourceid
            LEFT OUTER JOIN Resources bb WITH (NOLOCK) ON Expense.BookedByResourceId = bb.Resourceid
            LEFT OUTER JOIN Resources rejectedres WITH (NOLOCK) ON Expense.RejectedBy = rejectedres.ResourceId
            -- LEFT OUTER JOIN WorkgroupMember wgm WITH (NOLOCK) ON  wgm.WorkgroupId = Expense.Workgroupid
            cross apply (select top 1 GlobalWorkgroupId, WorkgroupId from WorkgroupMember   WITH (NOLOCK)
            where WorkgroupId = Expense.Workgroupid) wgm
            LEFT OUTER JOIN ProjectWorkDefaults pwd WITH (NOLOCK) ON p.ProjectId=pwd.projectId
			CROSS APPLY dbo.FT_FindInvoiceExchangeRate(wg.DefaultBillingOfficeId,wgm.GlobalWorkgroupId,wgm.WorkgroupId,Expense.CurrencyCode,r.BaseCurrency,Expense.ExpenseDate) AS ex
            CROSS APPLY dbo.FT_ValidateExpenseAttachment(Expense.ResourceId, 'RPT') tt
            CROSS APPLY (select TaxAmount from dbo.FT_TaxSchedule (Expense.Recoverabletaxid, Expense.Expensedate,100, DEFAULT, DEFAULT) where TaxCodeID = '00000000-0000-0000-0000-000000000000' ) as tp
            WHERE 	EXISTS (SELECT TOP 1 1 FROM @ExpenseReports ter WHERE Expense.ExpenseReportID = ter.ExpenseReportId)
            AND tt.ExpenseId = Expense.ExpenseId
            ORDER BY Expense.ExpenseReportID, p.Name, Expense.ExpenseDate, Expense.ExpenseId
            --------------------------------------------------
            ---- Attachments
            ---------------------------------------------------
            SELECT	e.ExpenseReportID,
            eam.expenseattachmentid,
            eam.expenseid,
            eam.entitytype,
            ea.DESCRIPTION,
            ea.filename,
            ea.fileextension,
            ea.createdon,
            ea.createdby,
            ea.updatedon,
            ea.updatedby,
            rescb.name AS createdbyname,
            rescb.alternatename AS createdbyalternatename,
            resub.name AS updatedbyname,
            resub.alternatename AS updatedbyalternatename
            FROM   expenseattachmentmapping eam
            INNER JOIN expenseattachment ea WITH (NOLOCK)
            ON eam.expenseattachmentid = ea.expenseattachmentid
            INNER JOIN expense e
            ON e.expenseid = eam.expenseid
            LEFT JOIN resources rescb WITH (NOLOCK)
            ON ea.createdby = rescb.resourceid
            LEFT JOIN resources resub WITH (NOLOCK)
            ON ea.updatedby = resub.resourceid
            WHERE  EXISTS (SELECT TOP 1 1 FROM @ExpenseReports ter WHERE e.ExpenseReportID = ter.ExpenseReportId)
            order by
            ExpenseReportID, createdon desc

            IF (EXISTS(SELECT ExpenseReportStatusId FROM ExpenseReport er WITH (NOLOCK) WHERE EXISTS (SELECT TOP 1 1 FROM @ExpenseReports ter WHERE er.ExpenseReportID = ter.ExpenseReportId)))
            BEGIN
            SELECT   et.ExpenseReportID
                , 0 'priority'
                , et.TaxCode
                , SUM(et.TaxAmount) 'TaxAmount'
                , cast(0 as bit) 'Billable'
                , g.GLACode
                , e.ReimbursableExpense
            FROM     ExpenseReportTaxDetail et WITH (NOLOCK)
                INNER JOIN ExpenseReport er WITH (NOLOCK) ON et.ExpenseReportId = er.ExpenseReportID AND er.Deleted = 0x0
                INNER JOIN Expense e WITH (NOLOCK) ON e.ExpenseId = et.ExpenseId
                LEFT OUTER JOIN GLACodes g  WITH (NOLOCK) ON g.Id = et.ExpenseGLAId
            WHERE    EXISTS (SELECT TOP 1 1 FROM @ExpenseReports ter WHERE et.ExpenseReportID = ter.ExpenseReportId)
            GROUP BY
            et.ExpenseReportID, et.TaxCodeId, et.TaxCode, g.GLACode, e.ReimbursableExpense

            UNION

            SELECT   ter.ExpenseReportId
                , 0 'priority'
                , ft.TaxCode
                , SUM(ft.TaxAmount) 'TaxAmount'
                , cast(0 as bit) 'Billable'
                , ft.GLACode
                , e.ReimbursableExpense
            FROM     @ExpenseReports ter
                INNER JOIN ExpenseReport er WITH (NOLOCK) ON ter.ExpenseReportId = er.ExpenseReportID AND er.Deleted = 0x0
                CROSS APPLY dbo.FT_RecoverableTaxForExRpt(ter.ExpenseReportId) ft
                INNER JOIN Expense e  WITH (NOLOCK)  ON e.ExpenseId = ft.ExpenseId
            GROUP BY ter.ExpenseReportId, ft.TaxCodeId, ft.TaxCode, ft.GLACode,e.ReimbursableExpense

			UNION

            SELECT   ect.ExpenseReportID
                , 1 'priority'
                , ec.Name
                , isNull(ect.Total,0)    'TaxAmount'
                , cast(ect.Billable as bit)     'Billable'
                , bGLA.GLACode
               , cast(ect.reimbursable as bit) 'ReimbursableExpense'
            FROM     ExpenseReportCategoryTotals ect WITH (NOLOCK)
                INNER JOIN expensecategory ec WITH (NOLOCK) ON ec.id = ect.id
                left outer join expenseglas eg WITH (NOLOCK) ON eg.id = ect.id
                    AND eg.globalworkgroupid = ect.globalworkgroupid
                    AND eg.workgroupid = ect.workgroupid
                LEFT OUTER JOIN GLACodes bGLA WITH (NOLOCK) ON bGLA.ID=eg.BillableGLAId
            where
                EXISTS (SELECT TOP 1 1 FROM @ExpenseReports ter WHERE ect.ExpenseReportID = ter.ExpenseReportId)
                AND ec.deleted=0x0 AND ect.Billable=0x1
            UNION

            SELECT   ect.ExpenseReportID
                , 1 'priority'
                , ec.Name
                , isNull(ect.Total,0) 'TaxAmount'
                , cast(ect.Billable as bit)     'Billable'
                , bGLA.GLACode
                , cast(ect.reimbursable as bit) 'ReimbursableExpense'
            FROM     ExpenseReportCategoryTotals ect WITH (NOLOCK)
                INNER JOIN expensecategory ec WITH (NOLOCK) ON ec.id = ect.id
                left outer join expenseglas eg WITH (NOLOCK) ON eg.id = ect.id
                    AND eg.globalworkgroupid = ect.globalworkgroupid
                    AND eg.workgroupid = ect.workgroupid
                LEFT OUTER JOIN GLACodes bGLA WITH (NOLOCK) ON bGLA.ID=eg.NONBillableGLAId
            where
            EXISTS (SELECT TOP 1 1 FROM @ExpenseReports ter WHERE ect.ExpenseReportID = ter.ExpenseReportId)
            AND ec.deleted=0x0 AND ect.Billable=0x0
            ORDER BY ExpenseReportID, ReimbursableExpense, priority, TaxCode
            END", (whereClause.Count > 0 ? " AND " + string.Join(" AND ", whereClause) : string.Empty))))
            {
                // Maps the requested status to the code list for @ExpenseReportStatusId. Two enum
                // values stand for groups: Unsubmitted covers RM, RMT and RF, and PendingApproval
                // covers S, ST and PF. An enum value without a case leaves the empty string, which
                // makes the batch accept every status defined for the language.
                string erStatus = "";
                switch (expenseReportStatus)
                {
                case ExpenseReportStatus.Approved:
                    erStatus = "A";
                    break;
                case ExpenseReportStatus.Deleted:
                    erStatus = "D";
                    break;
                case ExpenseReportStatus.PendingFinanceApproval:
                    erStatus = "PF";
                    break;
                case ExpenseReportStatus.Rejected:
                    erStatus = "R";
                    break;
                case ExpenseReportStatus.RejectedAsFinance:
                    erStatus = "RF";
                    break;
                case ExpenseReportStatus.RejectedAsManager:
                    erStatus = "RM";
                    break;
                case ExpenseReportStatus.RejectedAsThresholdManager:
                    erStatus = "RMT";
                    break;
                case ExpenseReportStatus.Submitted:
                    erStatus = "S";
                    break;
                case ExpenseReportStatus.SubmittedForThreshold:
                    erStatus = "ST";
                    break;
                case ExpenseReportStatus.Unsubmitted:
                    erStatus = "RM,RMT,RF";
                    break;
                case ExpenseReportStatus.PendingApproval:
                    erStatus = "S,ST,PF";
                    break;
                }
                // Parameters are added after the command text is built and before it runs.
                // @Language selects status rows and localized text, and @ITDFlag goes to every
                // dbo.F_GetPageContent call in the header query.
                database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);

                database.AddInParameter(cmd, "@ExpenseReportStatusId", DbType.String, erStatus);

                database.AddInParameter(cmd, "@Language", DbType.String, language);

                database.AddInParameter(cmd, "@ITDFlag", DbType.Boolean, isITD);

                // ExecuteDataSet loads all result sets into one DataSet, and the bulk
                // DataPortal_Fetch reads them by position, 0 to 3.
                result = database.ExecuteDataSet(cmd);
            }
            // One report is built per header row, in the header query's order by report id. Each
            // fetch receives the whole DataSet and filters it by its own id.
            for (int i = 0; i < result.Tables[0].Rows.Count; i++)
            {
                var e = DataPortal.Fetch<ExpenseReportEntity>(new CriteriaGetExpenseReports { Result = result, ExpenseReportId = (Guid)result.Tables[0].Rows[i]["ExpenseReportID"] });
                list.Add(e);
            }
            return list;
        }

        /// <summary>
        /// Criteria for the bulk path. It carries the DataSet from GetExpenseReports and the id of
        /// the report to build, and its members are internal, so only this assembly can set them.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseReports : CPCriteriaBase<CriteriaGetExpenseReports>
        {
            internal System.Guid ExpenseReportId { get; set; }
            internal DataSet Result { get; set; }
        }

        /// <summary>
        /// Describes one expense to link when a new report is inserted. It has no parameterless
        /// constructor, so every item is built with all three values. LinkExpenseToExpenseReport
        /// sends ExpenseID and ExchangeRate to the linking procedure.
        /// </summary>
        [Serializable]
        public class ExpenseReportItem
        {
            public Guid ExpenseID { get; set; }
            public string CurrencyCode { get; set; }
            public decimal ExchangeRate { get; set; }

            public ExpenseReportItem(Guid expenseID, string currencyCode, decimal exchangeRate)
            {
                ExpenseID = expenseID;
                CurrencyCode = currencyCode;
                this.ExchangeRate = exchangeRate;
            }
        }

        /// <summary>
        /// Deletes an existing Expense Report
        /// </summary>
        /// <param name="id">The Expense Report GUID</param>
        public static void DeleteExpenseReport(Guid id)
        {
            // Passes the id to the data portal's delete operation, wrapped as a single-Guid
            // criteria.
            DataPortal.Delete<ExpenseReportEntity>(new SingleCriteria<ExpenseReportEntity, Guid>(id));
        }


        /// <summary>
        /// Initializes all aggregated properties (collections) such that they are not null.
        /// </summary>
        protected void InitializeLists()
        {
            // Only the Expenses list is preset here, to an empty list; Attachments and
            // ExpensesAccount are set later by the fetch methods. LoadProperty sets the list
            // without marking the object dirty or running rules.
            LoadProperty(ExpensesProperty, ExpenseEntityList.NewList());
        }
        #endregion

        #region Data portal methods

        /// <summary>
        /// Server-side create. It initializes identity fields and the expense list, sets the id,
        /// starts ExpenseReportItems as an empty list, then checks all rules, so the new object
        /// reports its errors at once, including the item rule.
        /// </summary>
        protected void DataPortal_Create(SingleCriteria<ExpenseReportEntity, Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(ExpenseReportIDProperty, criteria.Value);
            // Assigned through the property setter rather than LoadProperty, so CSLA records it as
            // a change to that property.
            ExpenseReportItems = new MobileList<ExpenseReportItem>();
            BusinessRules.CheckRules();
        }


        /// <summary>
        /// Single-report fetch. It runs the approver update command, then calls
        /// daExpenseReport_GetPK. The procedure's result sets must arrive in the order header,
        /// expenses, report attachments, account info, and each NextResult call moves to the next
        /// one. Rules are checked at the end.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<ExpenseReportEntity, Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            
            // To support Expense Report editing, resubmission and approval
            ExpenseReportProcessCommand.Execute(ExpenseReportProcessCommand.ExpenseReportAction.UpdateApprovers, criteria.Value);

            Database db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daExpenseReport_GetPK"))
            {
                db.AddInParameter(cmd, "@ExpenseReportId", DbType.Guid, criteria.Value);
                // The user, language and company profile come from the CSLA global context. If any
                // key is absent, ToString on the null entry throws NullReferenceException.
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@Language", DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString());
                // The ITD flag is true only when the uppercased company profile equals ITD, so itd
                // and Itd count as well.
                db.AddInParameter(cmd, "@ITDFlag", DbType.Boolean, Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first header row is mapped. Without one, the fetch stops with
                    // RecordNotFoundException before any child list is read.
                    if (reader.Read())
                    {
                        Fetch(reader);
                    }
                    else
                    {
                        throw new RecordNotFoundException();
                    }
                    // ExpenseEntityList.GetList receives false as its second argument here and
                    // true on the bulk path.
                    reader.NextResult();
                    LoadProperty(ExpensesProperty, ExpenseEntityList.GetList(reader, false));
                    reader.NextResult();
                    LoadProperty<ExpenseAttachmentEntityList>(AttachmentsProperty, ExpenseAttachmentEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty<ExpenseReportAccountInfoList>(ExpensesAccountProperty, ExpenseReportAccountInfoList.GetList(reader));
                }
            }
            BusinessRules.CheckRules();
        }


        /// <summary>
        /// Bulk-path fetch that builds this report from the DataSet GetExpenseReports already
        /// loaded, with no database call. Each table is filtered with a DataTable.Select expression
        /// on ExpenseReportId. Unlike the single fetch, it does not check rules at the end.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetExpenseReports criteria)
        {
            DataTable erDataTable = criteria.Result.Tables[0];
            DataTable expDataTable = criteria.Result.Tables[1];
            DataTable attDataTable = criteria.Result.Tables[2];
            // Tables[3] exists whenever this method runs. It is called only for a header row, so
            // the report id is in the batch's table variable, and the closing IF EXISTS therefore
            // returns the account result set.
            DataTable accountDataTable = criteria.Result.Tables[3];

            // The Guid is formatted into a quoted literal for DataTable.Select. Later filters
            // extend this text with AND conditions.
            var whereClause = string.Format("ExpenseReportId='{0}'", criteria.ExpenseReportId);
            InitializeIdentityFields();
            InitializeLists();
            // A missing header row for the id throws RecordNotFoundException, as in the single
            // fetch.
            using (CPSafeDataReader reader = new CPSafeDataReader(erDataTable.Select(whereClause)))
            {
                if (reader.Read())
                {
                    Fetch(reader);
                }
                else
                {
                    throw new RecordNotFoundException();
                }

                DataRow[] rows = expDataTable.Select(whereClause);
                // If the report has no expense rows, Expenses keeps the empty list set by
                // InitializeLists.
                if (rows.Length > 0)
                {
                    LoadProperty(ExpensesProperty, ExpenseEntityList.GetList(new CPSafeDataReader(rows), true));
                }

                // Each expense's attachments are refreshed from the rows with its ExpenseId and
                // EntityType EXP. With an empty Expenses list the loop does nothing.
                foreach (ExpenseEntity expense in Expenses)
                {
                    expense.Attachments.RefreshFrom(attDataTable.Select(string.Format("ExpenseId='{0}' AND EntityType='EXP'", expense.ExpenseId)));
                }

                // Report-level attachments are the RPT rows for this report. When there are none,
                // Attachments is not loaded, unlike Expenses, which already has a default list.
                rows = attDataTable.Select(whereClause + " AND EntityType='RPT'");
                if (rows.Length > 0)
                {
                    LoadProperty<ExpenseAttachmentEntityList>(AttachmentsProperty, ExpenseAttachmentEntityList.GetList(new CPSafeDataReader(rows)));
                }

                // When the report has no account rows, ExpensesAccount likewise stays unloaded.
                rows = accountDataTable.Select(whereClause);
                if (rows.Length > 0)
                {
                    LoadProperty<ExpenseReportAccountInfoList>(ExpensesAccountProperty, ExpenseReportAccountInfoList.GetList(new CPSafeDataReader(rows)));
                }
            }
        }


        /// <summary>
        /// Maps one header row onto the properties with LoadProperty, so no rules run and the
        /// object is not marked dirty. It serves both the procedure's reader and the DataRow-based
        /// reader, so every column name used here must exist in both result shapes. For example,
        /// the key EngagementAternativeName must match the alias the bulk query uses.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(ExpenseReportIDProperty, reader.GetGuid("ExpenseReportID"));
            LoadProperty(ExpenseReportNumberProperty, reader.GetInt32("ExpenseReportNumber"));
            LoadProperty(GlobalWorkgroupIdProperty, reader.GetIdentityField("GlobalWorkgroupId", "GlobalWorkgroupName"));
            LoadProperty(WorkgroupIdProperty, reader.GetIdentityField("workgroupid", "WorkgroupName", "WorkgroupAlternateName"));
            LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "ResourceName", "ResourceAlternateName"));
            LoadProperty<string>(ResourceOfficeNumberProperty, reader.GetString("ResourceOfficeNumber"));
            LoadProperty<string>(UserDefinedResourceIdProperty, reader.GetString("UserDefinedResourceId"));
            // GetCodeField pairs the status code with the localized description that the query's
            // CASE expression chose.
            LoadProperty(ExpenseReportStatusIDProperty, reader.GetCodeField("ExpenseReportStatusID", "ExpenseReportStatusIdDesc"));
            LoadProperty<string>(ExpenseApproverProperty, reader.GetString("ExpenseApprover"));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(ThresholdManagerIdProperty, reader.GetNullableIdentityField("ThresholdManagerId", "ThresholdManagerName", "ThresholdManagerAlternateName"));
            LoadProperty(ThresholdActionDateProperty, reader.GetSmartDate("ThresholdActionDate"));
            LoadProperty(TotalExpensesProperty, reader.GetDecimal("TotalExpenses"));
            LoadProperty(SubmittedByProperty, reader.GetNullableIdentityField("SubmittedBy", "submittedbyname", "submittedbyalternatename"));
            LoadProperty(CutoffDateProperty, reader.GetSmartDate("CutoffDate"));
            LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "CustomerAlternativeName"));
            LoadProperty(EngagementIdProperty, reader.GetIdentityField("EngagementId", "EngagementName", "EngagementAternativeName"));
            LoadProperty(ResourceSubmitDateProperty, reader.GetSmartDate("ResourceSubmitDate"));
            LoadProperty(ManagerIdProperty, reader.GetNullableIdentityField("ManagerId", "ManagerName", "ManagerAlternateName"));
            LoadProperty(ManagerActionDateProperty, reader.GetSmartDate("ManagerActionDate"));
            LoadProperty(FinanceIDProperty, reader.GetNullableIdentityField("FinanceID", "FinanceName", "FinanceAlternateName"));
            LoadProperty(FinanceActionDateProperty, reader.GetSmartDate("FinanceActionDate"));
            LoadProperty(AdvanceProperty, reader.GetNullableDecimal("Advance"));
            LoadProperty(ReturnCashProperty, reader.GetNullableDecimal("ReturnCash"));
            LoadProperty(ReturnedCurrencyProperty, reader.GetString("ReturnedCurrency"));
            LoadProperty(ReturnedCurrencyAmountProperty, reader.GetNullableDecimal("ReturnedCurrencyAmount"));
            LoadProperty(CurrencyProperty, reader.GetString("Currency"));
            LoadProperty(CurrencyCodeProperty, reader.GetString("CurrencyCode"));
            LoadProperty(UseThresholdExpenseProperty, reader.GetNullableBoolean("UseThresholdExpense"));
        }

        /// <summary>
        /// Inserts a new Expense Report into the database.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            // Both audit ids are set to the logged-in user before the command is built. The same
            // Guid is written as creator and updater, and it is also passed to
            // LinkExpenseReportToExpenses as @UpdatedBy.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            Database db = CPUtilities.CreateDatabase();
            // 1824 is only the builder's starting capacity; the text may grow past it.
            StringBuilder sb = new StringBuilder(1824);

            //Create New Record
            sb.Append("INSERT INTO  [ExpenseReport] (");
            sb.Append("             ExpenseReportID ");
            sb.Append("            ,GlobalWorkgroupId ");
            sb.Append("            ,WorkgroupId ");
            sb.Append("            ,ResourceId ");
            sb.Append("            ,ResourceSubmitDate ");
            sb.Append("            ,ManagerId ");
            sb.Append("            ,ManagerActionDate ");
            sb.Append("            ,FinanceID ");
            sb.Append("            ,FinanceActionDate ");
            sb.Append("            ,ExpenseReportStatusID ");
            sb.Append("            ,Comments ");
            sb.Append("            ,EngagementID ");
            sb.Append("            ,CreatedOn ");
            sb.Append("            ,CreatedBy ");
            sb.Append("            ,UpdatedOn ");
            sb.Append("            ,UpdatedBy ");
            sb.Append("            ,DeletedBy ");
            sb.Append("            ,Deleted ");
            sb.Append("            ,DeletedOn ");
            sb.Append("            ,Language ");
            sb.Append("            ,Advance ");
            sb.Append("            ,ReturnCash ");
            sb.Append("            ,ReturnedCurrency ");
            sb.Append("            ,ReturnedCurrencyAmount ");
            sb.Append("            ,Currency ");
            sb.Append("            ,CurrencyCode ");
            sb.Append("            ,ThresholdManagerId ");
            sb.Append("            ,ThresholdActionDate ");
            sb.Append("            ,TotalExpenses ");
            sb.Append("            ,SubmittedBy ");
            sb.Append("            ,CutoffDate ");
            sb.Append(") VALUES (");
            sb.Append("             @ExpenseReportID ");
            sb.Append("            ,@GlobalWorkgroupId ");
            sb.Append("            ,@WorkgroupId ");
            sb.Append("            ,@ResourceId ");
            sb.Append("            ,@ResourceSubmitDate ");
            sb.Append("            ,@ManagerId ");
            sb.Append("            ,@ManagerActionDate ");
            sb.Append("            ,@FinanceID ");
            sb.Append("            ,@FinanceActionDate ");
            sb.Append("            ,@ExpenseReportStatusID ");
            sb.Append("            ,@Comments ");
            sb.Append("            ,@EngagementID ");
            // CreatedOn and UpdatedOn take the database server's current time rather than the
            // object's values.
            sb.Append("            ,GetDate() ");
            sb.Append("            ,@CreatedBy ");
            sb.Append("            ,GetDate() ");
            sb.Append("            ,@UpdatedBy ");
            sb.Append("            ,@DeletedBy ");
            sb.Append("            ,@Deleted ");
            sb.Append("            ,@DeletedOn ");
            sb.Append("            ,@Language ");
            sb.Append("            ,@Advance ");
            sb.Append("            ,@ReturnCash ");
            sb.Append("            ,@ReturnedCurrency ");
            sb.Append("            ,@ReturnedCurrencyAmount ");
            sb.Append("            ,@Currency ");
            sb.Append("            ,@CurrencyCode ");
            sb.Append("            ,@ThresholdManagerId ");
            sb.Append("            ,@ThresholdActionDate ");
            sb.Append("            ,@TotalExpenses ");
            sb.Append("            ,@SubmittedBy ");
            sb.Append("            ,@CutoffDate ");
            sb.Append(")");

            // One connection and one transaction cover the header insert, the expense links, the
            // total and category updates, the advance balance change and the child updates. Any
            // exception rolls all of them back and is rethrown to the caller.
            using (DbConnection conn = db.CreateConnection())
            {
                conn.Open();
                DbTransaction ts = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        cmd.Connection = conn;
                        cmd.Transaction = ts;
                        // Identity fields and smart dates are passed as their DBValue. Plain
                        // values, such as Comments, the amounts and Deleted, are passed as read.
                        db.AddInParameter(cmd, "@ExpenseReportID", DbType.Guid, this.ReadProperty(ExpenseReportIDProperty));
                        db.AddInParameter(cmd, "@GlobalWorkgroupId", DbType.Guid, this.ReadProperty(GlobalWorkgroupIdProperty).DBValue);
                        db.AddInParameter(cmd, "@WorkgroupId", DbType.Guid, this.ReadProperty(WorkgroupIdProperty).DBValue);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, this.ReadProperty(ResourceIdProperty).DBValue);
                        db.AddInParameter(cmd, "@ResourceSubmitDate", DbType.DateTime, this.ReadProperty(ResourceSubmitDateProperty).DBValue);
                        db.AddInParameter(cmd, "@ManagerId", DbType.Guid, this.ReadProperty(ManagerIdProperty).DBValue);
                        db.AddInParameter(cmd, "@ManagerActionDate", DbType.DateTime, this.ReadProperty(ManagerActionDateProperty).DBValue);
                        db.AddInParameter(cmd, "@FinanceID", DbType.Guid, this.ReadProperty(FinanceIDProperty).DBValue);
                        db.AddInParameter(cmd, "@FinanceActionDate", DbType.DateTime, this.ReadProperty(FinanceActionDateProperty).DBValue);
                        // Status, language and currency strings are sent as AnsiString, that is as
                        // non-Unicode parameters, while Comments is sent as String.
                        db.AddInParameter(cmd, "@ExpenseReportStatusID", DbType.AnsiString, this.ReadProperty(ExpenseReportStatusIDProperty).DBValue);
                        db.AddInParameter(cmd, "@Comments", DbType.String, this.ReadProperty(CommentsProperty));
                        db.AddInParameter(cmd, "@EngagementID", DbType.Guid, this.ReadProperty(EngagementIdProperty).DBValue);
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, this.ReadProperty(CreatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@DeletedBy", DbType.Guid, this.ReadProperty(DeletedByProperty).DBValue);
                        db.AddInParameter(cmd, "@Deleted", DbType.Boolean, this.ReadProperty(DeletedProperty));
                        db.AddInParameter(cmd, "@DeletedOn", DbType.DateTime, this.ReadProperty(DeletedOnProperty).DBValue);
                        db.AddInParameter(cmd, "@Language", DbType.AnsiString, this.ReadProperty(LanguageProperty));
                        db.AddInParameter(cmd, "@Advance", DbType.Decimal, this.ReadProperty(AdvanceProperty));
                        db.AddInParameter(cmd, "@ReturnCash", DbType.Decimal, this.ReadProperty(ReturnCashProperty));
                        db.AddInParameter(cmd, "@ReturnedCurrency", DbType.AnsiString, this.ReadProperty(ReturnedCurrencyProperty));
                        db.AddInParameter(cmd, "@ReturnedCurrencyAmount", DbType.Decimal, this.ReadProperty(ReturnedCurrencyAmountProperty));
                        db.AddInParameter(cmd, "@Currency", DbType.AnsiString, this.ReadProperty(CurrencyProperty));
                        db.AddInParameter(cmd, "@CurrencyCode", DbType.AnsiString, this.ReadProperty(CurrencyCodeProperty));
                        db.AddInParameter(cmd, "@ThresholdManagerId", DbType.Guid, this.ReadProperty(ThresholdManagerIdProperty).DBValue);
                        db.AddInParameter(cmd, "@ThresholdActionDate", DbType.DateTime, this.ReadProperty(ThresholdActionDateProperty).DBValue);
                        db.AddInParameter(cmd, "@TotalExpenses", DbType.Decimal, this.ReadProperty(TotalExpensesProperty));
                        db.AddInParameter(cmd, "@SubmittedBy", DbType.Guid, this.ReadProperty(SubmittedByProperty).DBValue);
                        db.AddInParameter(cmd, "@CutoffDate", DbType.DateTime, this.ReadProperty(CutoffDateProperty).DBValue);
                        cmd.ExecuteNonQuery();
                    }

                    // The helpers run in this order on the same transaction. Expenses are linked
                    // first. The total and category procedures receive only ids, so they work from
                    // rows already written in this transaction. The advance balance is adjusted
                    // last, before children are saved.
                    LinkExpenseToExpenseReport(ts);
                    UpdateTotal(ts);
                    AddCategoryTotal(ts);
                    UpdateResourceAdvanceBalance(ts);
                    // FieldManager.UpdateChildren passes the transaction as the parameter for each
                    // child's update, so child saves run inside the same transaction as the
                    // report.
                    FieldManager.UpdateChildren(ts);
                    ts.Commit();
                }
                catch (Exception)
                {
                    // Rollback undoes all database work on the transaction, including the balance
                    // update. The cache entry removed in UpdateResourceAdvanceBalance is not put
                    // back.
                    ts.Rollback();
                    throw;
                }
                conn.Close();
            }
        }


        /// <summary>
        /// Runs LinkExpenseReportToExpenses once per item in ExpenseReportItems, reusing one
        /// command on the insert transaction's connection. An empty list makes no calls, and a null
        /// list throws when the foreach starts.
        /// </summary>
        private void LinkExpenseToExpenseReport(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "LinkExpenseReportToExpenses"))
            {
                // Each helper creates its own Database object only to build the command. Attaching
                // the transaction's connection and the transaction itself is what keeps the call
                // inside the insert.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                foreach (ExpenseReportItem obj in ExpenseReportItems)
                {
                    db.AddInParameter(cmd, "@ExpenseReportID", DbType.Guid, this.ReadProperty(ExpenseReportIDProperty));
                    db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
                    db.AddInParameter(cmd, "@ExpenseID", DbType.Guid, obj.ExpenseID);
                    db.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, obj.ExchangeRate);
                    cmd.ExecuteNonQuery();
                    // Clearing the parameters after each call lets the next iteration add the same
                    // four names again without duplicates.
                    cmd.Parameters.Clear();
                }
            }
        }

        /// <summary>
        /// Calls UpdateExpenseReportTotal with the report id and the resource id inside the insert
        /// transaction, after the expenses have been linked.
        /// </summary>
        private void UpdateTotal(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "UpdateExpenseReportTotal"))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@ExpenseReportId", DbType.Guid, this.ReadProperty(ExpenseReportIDProperty));
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, this.ReadProperty(ResourceIdProperty).DBValue);
                cmd.ExecuteNonQuery();
                cmd.Parameters.Clear();
            }
        }

        /// <summary>
        /// Calls COM_AddExpenseCategoryTotal with only the report id inside the insert transaction.
        /// </summary>
        private void AddCategoryTotal(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "COM_AddExpenseCategoryTotal"))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@ExpenseReportId", DbType.Guid, this.ReadProperty(ExpenseReportIDProperty));
                cmd.ExecuteNonQuery();
                cmd.Parameters.Clear();
            }
        }


        /// <summary>
        /// Adjusts the ResourcePayroll advance balance by this report's amounts, writes the result
        /// rounded to two places, and then drops the cached resource entry. The cache entry is
        /// removed while the transaction is still open.
        /// </summary>
        private void UpdateResourceAdvanceBalance(DbTransaction tx)
        {
            // The balance is read on the transaction passed in, with an update lock on the row, so
            // another report for the same resource waits until this adjustment is committed.
            decimal balance;
            Database lockDb = CPUtilities.CreateDatabase();
            using (DbCommand lockCmd = CPUtilities.GetSqlStringCommand(lockDb, "SELECT ISNULL(AdvanceBalance, 0) FROM ResourcePayroll WITH (UPDLOCK, ROWLOCK) WHERE ResourceId = @ResourceID"))
            {
                lockCmd.Connection = tx.Connection;
                lockCmd.Transaction = tx;
                lockDb.AddInParameter(lockCmd, "@ResourceID", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                // If the resource has no ResourcePayroll row, ExecuteScalar returns null,
                // Convert.ToDecimal turns that into 0, and the UPDATE below affects no rows.
                balance = Convert.ToDecimal(lockCmd.ExecuteScalar());
            }
            // Subtracts the advance, the returned cash and the returned-currency amount from the
            // balance read above; a null amount converts to 0. Example: a balance of 500
            // less an advance of 120 and returned cash of 30 leaves 350.
            balance = balance - Convert.ToDecimal(ReadProperty(AdvanceProperty)) - Convert.ToDecimal(ReadProperty(ReturnCashProperty)) - Convert.ToDecimal(ReadProperty(ReturnedCurrencyAmountProperty));
            IdentityField<Guid> resId = ReadProperty(ResourceIdProperty);

            Database db = CPUtilities.CreateDatabase();
            const string updateAdvanceBalance = @" UPDATE	ResourcePayroll  
                                                   SET	AdvanceBalance = @Amount 
                                                        , UpdatedOn = GetDate() 
                                                        , UpdatedBy = @BookedBy 
                                                   WHERE	ResourceId = @ResourceID ";
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateAdvanceBalance))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                // Math.Round with two places uses banker's rounding by default, so 350.125 is
                // stored as 350.12 and 350.135 as 350.14.
                db.AddInParameter(cmd, "@Amount", DbType.Decimal, Math.Round(balance, 2));
                // @BookedBy is the logged-in user, not the report's resource.
                db.AddInParameter(cmd, "@BookedBy", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@ResourceID", DbType.Guid, resId.DBValue);
                cmd.ExecuteNonQuery();
                cmd.Parameters.Clear();
            }
            // clear cache for the affected resource id(s)
            Albezo.CommonServices.CPCache.MemCache.CacheRemove(string.Format("{0}{1}", CacheKeys.ResInfo, resId.Id), CacheRegion.ResourceInformation, true);
        }

        #endregion


    }
}
