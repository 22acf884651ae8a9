/*
 * Packs the inputs of many unrelated budget operations into one serializable CSLA command object
 * and runs each of them through a single execution method. Every static factory calls
 * CanExecuteCommand, builds a fresh instance with an object initializer that sets only the
 * properties its operation reads plus the private CommandType, then calls DataPortal_Execute on
 * that same instance and returns it. All properties share one pool of CSLA-managed storage, so a
 * slot such as Id, SourceBudgetId or EntityType carries a different meaning depending on which
 * factory filled it. Callers read results from the returned instance; assigning properties on a
 * new instance does not by itself run anything.
 */
#region

using System;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.Security;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Security;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;

#endregion

namespace Albezo.BusinessServices.Budget
{
    // The CA1500 entry covers parameters that share a name with a member, as
    // BudgetFixedFeeUsedInService does with its BudgetFixedFeeId parameter. Each CA2211 entry
    // names one member of BudgetCommand by its full name, and every member listed is an instance
    // property over CSLA-managed storage, not a static field. Each entry matches by exact name, so
    // renaming a property leaves its entry matching nothing, and a new property gets no
    // suppression until it is listed here.
    [SuppressMessage("Microsoft.Maintainability", "CA1500:VariableNamesShouldNotMatchFieldNames", MessageId = "command", Justification = "Casing for command is defined in CSLA framework")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.RevisionId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.BudgetId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.SourceBudgetId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.BudgetFixedFeeId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.BudgetItemId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.Id")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.OpportunityId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.TargetCustomerId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.TargetEngagmentId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.TargetProjectId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.BudgetName")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.RevisionName")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.NewRevision")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.StaffingId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.CopyFiscalPeriods")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.SelectedAll")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.tableName")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.CopyServices")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.CopyFixedFees")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.CopyProducts")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.CopyExpenses")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.SrvNumberOfPeriods")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.FFNumberOfPeriods")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ProdNumberOfPeriods")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ExpNumberOfPeriods")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ServicesList")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.FixedFeesList")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ProductsList")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ExpensesList")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ExchangeRateDateType")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ExchangeRateDate")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.FromCurrency")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ToCurrency")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ResourceId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.Ids")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.EngCurr")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.LangId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.StartDate")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.EndDate")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.GlobalString")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.RStartDate")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.REndDate")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.Status")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.searchFilter")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.GlobalWorkgroupId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.WorkgroupId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.bRROn")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.bRRDel")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.bMovePastToCurrentFP")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.bMoveFutureToLastFP")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.dbRRAF")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.LM")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.Output")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.FiscalPeriodName")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.bNew")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.bAll")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.MovePast")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ExcludeActuals")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.Commited")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ReplacePast")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.LockedBy")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.FPItemCount")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.TotalHours")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.TotalCost")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.TotalBilling")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.TotalQuantity")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ExchangeRate")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.Price")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.FiscalPeriodId")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ReturnDate")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.OppFixedFees")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.OppProducts")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.OppServices")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.OppExpenses")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.ReturnDataset")]
    [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible", Justification = "False Positive", MessageId = "Albezo.BusinessServices.Budget.BudgetCommand.EntityType")]

    [Serializable]
    public partial class BudgetCommand : CPCommandBase<BudgetCommand>
    {
        // Returns true without looking at any input, so the guard that opens every factory below
        // passes and its SecurityException is not thrown as the code stands. Every factory calls
        // this one method, so any rule placed here applies to all budget commands at once rather
        // than to a single command type.
        public static bool CanExecuteCommand()
        {
            return true;
        }

        #region Command Types

        #endregion //Command Types

        #region Properties

        // Selects which operation DataPortal_Execute performs. Because the property is private,
        // only code inside the class can set it, so each public factory fixes its own operation
        // and outside callers cannot pair a command type with a hand-picked set of inputs.
        private BudgetCommandType CommandType
        {
            // ReadProperty and LoadProperty are the CSLA accessors that skip authorization and
            // business-rule checks. Every property in this region uses the same pair, so no setter
            // validates or rejects a value, and a property that no one assigns keeps its
            // registered default.
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        // Revision slot. ReviseBudget puts the revision being revised here. DoesRevisionCommited
        // and DoesRevisionExists put the revision they ask about here and pass no budget id with
        // it.
        public Guid RevisionId
        {
            get { return ReadProperty(RevisionIdProperty); }
            set { LoadProperty(RevisionIdProperty, value); }
        }

        // Used as the budget key by ReviseBudget, both request-association factories,
        // GetPreviousPeriodValues, CheckProductTotals, ShouldRebalance, CheckReplacePastEnabled,
        // ReplacePastWithActuals and HasPastFiscalPeriods. GetCurrentRevision,
        // BudgetFixedFeeUsedInService and CheckServicesTotalsWithoutId take a parameter named for
        // the budget but route it through SourceBudgetId instead. Which of the two slots holds the
        // budget therefore depends on the command type.
        public Guid BudgetId
        {
            get
            {

                return ReadProperty(BudgetIdProperty);

            }
            set { LoadProperty(BudgetIdProperty, value); }
        }

        // The most widely shared input slot: most factories put their leading id parameter here,
        // whatever that parameter is called. SaveRequestAssociation is the exception to watch for.
        // It stores the budget item id here and sends the real budget id to BudgetId, so code
        // executing that command must read this slot as an item, not a budget.
        public Guid SourceBudgetId
        {
            get { return ReadProperty(SourceBudgetIdProperty); }
            set { LoadProperty(SourceBudgetIdProperty, value); }
        }

        // Only BudgetFixedFeeUsedInService fills this slot. GetBudgetFixedFeeTotals,
        // GetAotoScheduleTotal and GetPastFPAmount also receive a fixed-fee id but route it
        // through Id. Moving them onto this property would change which slot their execution has
        // to read.
        public Guid BudgetFixedFeeId
        {
            get { return ReadProperty(BudgetFixedFeeIdProperty); }
            set { LoadProperty(BudgetFixedFeeIdProperty, value); }
        }

        // No factory below assigns BudgetItemId. The item-level factories carry their item id in
        // Id, except SaveRequestAssociation, which uses SourceBudgetId.
        public Guid BudgetItemId
        {
            get { return ReadProperty(BudgetItemIdProperty); }
            set { LoadProperty(BudgetItemIdProperty, value); }
        }

        // General-purpose secondary key whose meaning follows the command type. It holds the new
        // revision id for ReviseBudget, the request id for SaveRequestAssociation and the budget
        // item id for GetRequestAssociation. It holds the service, product or fixed-fee id for the
        // totals factories, and the item id for the milestone, billing-date, fiscal-period and
        // past-amount lookups. CheckServicesTotals, the existence checks and the revision checks
        // leave it at its default.
        public Guid Id
        {
            get { return ReadProperty(IdProperty); }
            set { LoadProperty(IdProperty, value); }
        }

        // No factory below sets OpportunityId, TargetCustomerId or TargetProjectId, so every
        // instance those factories create keeps the registered defaults for these three.
        public Guid OpportunityId
        {
            get { return ReadProperty(OpportunityIdProperty); }
            set { LoadProperty(OpportunityIdProperty, value); }
        }

        public Guid TargetCustomerId
        {
            get { return ReadProperty(TargetCustomerIdProperty); }
            set { LoadProperty(TargetCustomerIdProperty, value); }
        }

        // Set only by AllowPrjResourceRequest, which passes nothing else, so this engagement id is
        // that command's single input.
        public Guid TargetEngagmentId
        {
            get { return ReadProperty(TargetEngagmentIdProperty); }
            set { LoadProperty(TargetEngagmentIdProperty, value); }
        }

        public Guid TargetProjectId
        {
            get { return ReadProperty(TargetProjectIdProperty); }
            set { LoadProperty(TargetProjectIdProperty, value); }
        }

        // No factory below assigns BudgetName, RevisionName or NewRevision, ReviseBudget included.
        // That factory supplies only the budget id, the old revision id and the new revision id.
        public string BudgetName
        {
            get { return ReadProperty(BudgetNameProperty); }
            set { LoadProperty(BudgetNameProperty, value); }
        }

        public string RevisionName
        {
            get { return ReadProperty(RevisionNameProperty); }
            set { LoadProperty(RevisionNameProperty, value); }
        }

        public bool NewRevision
        {
            get { return ReadProperty(NewRevisionProperty); }
            set { LoadProperty(NewRevisionProperty, value); }
        }

        public Guid StaffingId
        {
            get { return ReadProperty(StaffingIdProperty); }
            set { LoadProperty(StaffingIdProperty, value); }
        }

        // No factory below sets CopyFiscalPeriods, SelectedAll, tableName or the four Copy flags
        // that follow. Each keeps its registered default on every instance those factories return.
        public bool CopyFiscalPeriods
        {
            get { return ReadProperty(CopyFiscalPeriodsProperty); }
            set { LoadProperty(CopyFiscalPeriodsProperty, value); }
        }

        public bool SelectedAll
        {
            get { return ReadProperty(SelectedAllProperty); }
            set { LoadProperty(SelectedAllProperty, value); }
        }

        public string tableName
        {
            get { return ReadProperty(tableNameProperty); }
            set { LoadProperty(tableNameProperty, value); }
        }

        public bool CopyServices
        {
            get { return ReadProperty(CopyServicesProperty); }
            set { LoadProperty(CopyServicesProperty, value); }
        }

        public bool CopyFixedFees
        {
            get { return ReadProperty(CopyFixedFeesProperty); }
            set { LoadProperty(CopyFixedFeesProperty, value); }
        }

        public bool CopyProducts
        {
            get { return ReadProperty(CopyProductsProperty); }
            set { LoadProperty(CopyProductsProperty, value); }
        }

        public bool CopyExpenses
        {
            get { return ReadProperty(CopyExpensesProperty); }
            set { LoadProperty(CopyExpensesProperty, value); }
        }

        // None of the factories below fills the four period counts or the four list strings that
        // follow them. The counts are plain ints with no range check in their setters.
        public int SrvNumberOfPeriods
        {
            get { return ReadProperty(SrvNumberOfPeriodsProperty); }
            set { LoadProperty(SrvNumberOfPeriodsProperty, value); }
        }

        public int FFNumberOfPeriods
        {
            get { return ReadProperty(FFNumberOfPeriodsProperty); }
            set { LoadProperty(FFNumberOfPeriodsProperty, value); }
        }

        public int ProdNumberOfPeriods
        {
            get { return ReadProperty(ProdNumberOfPeriodsProperty); }
            set { LoadProperty(ProdNumberOfPeriodsProperty, value); }
        }

        public int ExpNumberOfPeriods
        {
            get { return ReadProperty(ExpNumberOfPeriodsProperty); }
            set { LoadProperty(ExpNumberOfPeriodsProperty, value); }
        }

        public string ServicesList
        {
            get { return ReadProperty(ServicesListProperty); }
            set { LoadProperty(ServicesListProperty, value); }
        }

        public string FixedFeesList
        {
            get { return ReadProperty(FixedFeesListProperty); }
            set { LoadProperty(FixedFeesListProperty, value); }
        }

        public string ProductsList
        {
            get { return ReadProperty(ProductsListProperty); }
            set { LoadProperty(ProductsListProperty, value); }
        }

        public string ExpensesList
        {
            get { return ReadProperty(ExpensesListProperty); }
            set { LoadProperty(ExpensesListProperty, value); }
        }

        public short ExchangeRateDateType
        {
            get { return ReadProperty(ExchangeRateDateTypeProperty); }
            set { LoadProperty(ExchangeRateDateTypeProperty, value); }
        }

        // GetMinItemDate stores its FPEndDate argument here rather than in EndDate, so for that
        // command this slot holds a fiscal-period end date, not an exchange-rate date. No factory
        // below sets ExchangeRateDateType.
        public SmartDate ExchangeRateDate
        {
            get { return ReadProperty(ExchangeRateDateProperty); }
            set { LoadProperty(ExchangeRateDateProperty, value); }
        }

        public string FromCurrency
        {
            get { return ReadProperty(FromCurrencyProperty); }
            set { LoadProperty(FromCurrencyProperty, value); }
        }

        public string ToCurrency
        {
            get { return ReadProperty(ToCurrencyProperty); }
            set { LoadProperty(ToCurrencyProperty, value); }
        }

        public Guid ResourceId
        {
            get { return ReadProperty(ResourceIdProperty); }
            set { LoadProperty(ResourceIdProperty, value); }
        }

        public string Ids
        {
            get { return ReadProperty(IdsProperty); }
            set { LoadProperty(IdsProperty, value); }
        }
        public bool EngCurr
        {
            get { return ReadProperty(EngCurrProperty); }
            set { LoadProperty(EngCurrProperty, value); }
        }
        public string LangId
        {
            get { return ReadProperty(LangIdProperty); }
            set { LoadProperty(LangIdProperty, value); }
        }
        // GetPastFPAmount stores the current fiscal period's start date here. No other factory
        // below sets StartDate, and none sets EndDate.
        public SmartDate StartDate
        {
            get { return ReadProperty(StartDateProperty); }
            set { LoadProperty(StartDateProperty, value); }
        }

        public SmartDate EndDate
        {
            get { return ReadProperty(EndDateProperty); }
            set { LoadProperty(EndDateProperty, value); }
        }

        public string GlobalString
        {
            get { return ReadProperty(GlobalStringProperty); }
            set { LoadProperty(GlobalStringProperty, value); }
        }

        public string RStartDate
        {
            get { return ReadProperty(RStartDateProperty); }
            set { LoadProperty(RStartDateProperty, value); }
        }

        public string REndDate
        {
            get { return ReadProperty(REndDateProperty); }
            set { LoadProperty(REndDateProperty, value); }
        }

        public string Status
        {

            get { return ReadProperty(StatusProperty); }
            set { LoadProperty(StatusProperty, value); }
        }

        public string searchFilter
        {

            get { return ReadProperty(searchFilterProperty); }
            set { LoadProperty(searchFilterProperty, value); }
        }

        public Guid GlobalWorkgroupId
        {

            get { return ReadProperty(GlobalWorkgroupIdProperty); }
            set { LoadProperty(GlobalWorkgroupIdProperty, value); }
        }

        public Guid WorkgroupId
        {

            get { return ReadProperty(WorkgroupIdProperty); }
            set { LoadProperty(WorkgroupIdProperty, value); }
        }
        // No factory below assigns bRROn, bRRDel, bMovePastToCurrentFP, bMoveFutureToLastFP,
        // dbRRAF or LM. Like every setter in this region, theirs store whatever value they are
        // given.
        public bool bRROn
        {

            get { return ReadProperty(bRROnProperty); }
            set { LoadProperty(bRROnProperty, value); }
        }

        public bool bRRDel
        {

            get { return ReadProperty(bRRDelProperty); }
            set { LoadProperty(bRRDelProperty, value); }
        }

        public bool bMovePastToCurrentFP
        {

            get { return ReadProperty(bMovePastToCurrentFPProperty); }
            set { LoadProperty(bMovePastToCurrentFPProperty, value); }
        }

        public bool bMoveFutureToLastFP
        {

            get { return ReadProperty(bMoveFutureToLastFPProperty); }
            set { LoadProperty(bMoveFutureToLastFPProperty, value); }
        }
        public double dbRRAF
        {

            get { return ReadProperty(dbRRAFProperty); }
            set { LoadProperty(dbRRAFProperty, value); }
        }

        public double LM
        {

            get { return ReadProperty(LMProperty); }
            set { LoadProperty(LMProperty, value); }
        }

        public string Output
        {

            get { return ReadProperty(OutputProperty); }
            set { LoadProperty(OutputProperty, value); }
        }

        public string FiscalPeriodName
        {

            get { return ReadProperty(FiscalPeriodNameProperty); }
            set { LoadProperty(FiscalPeriodNameProperty, value); }
        }

        public bool bNew
        {

            get { return ReadProperty(bNewProperty); }
            set { LoadProperty(bNewProperty, value); }
        }

        public bool bAll
        {
            get { return ReadProperty(bAllProperty); }
            set { LoadProperty(bAllProperty, value); }
        }

        // ReplacePastWithActuals copies its movePast argument here without any check, so any int,
        // zero or negative included, reaches execution exactly as the caller gave it.
        public int MovePast
        {
            get { return ReadProperty(MovePastProperty); }
            set { LoadProperty(MovePastProperty, value); }
        }

        // Filled only by ReplacePastWithActuals, from its excludeActuals argument.
        public bool ExcludeActuals
        {
            get { return ReadProperty(ExcludeActualsProperty); }
            set { LoadProperty(ExcludeActualsProperty, value); }
        }

        // DoesRevisionCommited assigns only RevisionId and CommandType, so this flag is not one of
        // that command's inputs.
        public bool Commited
        {
            get { return ReadProperty(CommitedProperty); }
            set { LoadProperty(CommitedProperty, value); }
        }

        // ReplacePastWithActuals stores its enabled argument here, so the same command type
        // carries whichever boolean the caller passes. CheckReplacePastEnabled takes only a budget
        // id and does not set this flag.
        public bool ReplacePast
        {
            get { return ReadProperty(ReplacePastProperty); }
            set { LoadProperty(ReplacePastProperty, value); }
        }

        public IdentityField<Guid?> LockedBy
        {
            get { return ReadProperty(LockedByProperty); }
            set { LoadProperty(LockedByProperty, value); }
        }

        // GetFPItemCount assigns only the budget id, the item id and the entity type, so this
        // count is not an input of that command.
        public int FPItemCount
        {
            get { return ReadProperty(FPItemCountProperty); }
            set { LoadProperty(FPItemCountProperty, value); }
        }

        // No factory below assigns TotalHours, TotalCost, TotalBilling or TotalQuantity. The
        // totals factories pass only ids and, where needed, an entity type.
        public decimal TotalHours
        {
            get { return ReadProperty(TotalHoursProperty); }
            set { LoadProperty(TotalHoursProperty, value); }
        }

        public decimal TotalCost
        {
            get { return ReadProperty(TotalCostProperty); }
            set { LoadProperty(TotalCostProperty, value); }
        }

        public decimal TotalBilling
        {
            get { return ReadProperty(TotalBillingProperty); }
            set { LoadProperty(TotalBillingProperty, value); }
        }

        public decimal TotalQuantity
        {
            get { return ReadProperty(TotalQuantityProperty); }
            set { LoadProperty(TotalQuantityProperty, value); }
        }

        public decimal ExchangeRate
        {
            get { return ReadProperty(ExchangeRateProperty); }
            set { LoadProperty(ExchangeRateProperty, value); }
        }

        public decimal Price
        {
            get { return ReadProperty(PriceProperty); }
            set { LoadProperty(PriceProperty, value); }
        }

        // The only nullable Guid among the plain id properties, so it can hold null where the
        // others hold a Guid value. No factory below sets it.
        public Guid? FiscalPeriodId
        {
            get { return ReadProperty(FiscalPeriodIdProperty); }
            set { LoadProperty(FiscalPeriodIdProperty, value); }
        }

        public SmartDate ReturnDate
        {
            get { return ReadProperty(ReturnDateProperty); }
            set { LoadProperty(ReturnDateProperty, value); }
        }

        // No factory below assigns the four opportunity DataSets or ReturnDataset.
        public DataSet OppFixedFees
        {
            get { return ReadProperty(OppFixedFeesProperty); }
            set { LoadProperty(OppFixedFeesProperty, value); }
        }

        public DataSet OppProducts
        {
            get { return ReadProperty(OppProductsProperty); }
            set { LoadProperty(OppProductsProperty, value); }
        }

        public DataSet OppServices
        {
            get { return ReadProperty(OppServicesProperty); }
            set { LoadProperty(OppServicesProperty, value); }
        }

        public DataSet OppExpenses
        {
            get { return ReadProperty(OppExpensesProperty); }
            set { LoadProperty(OppExpensesProperty, value); }
        }

        public DataSet ReturnDataset
        {
            get { return ReadProperty(ReturnDatasetProperty); }
            set { LoadProperty(ReturnDatasetProperty, value); }
        }

        // Free-form string naming the kind of item or field the ids refer to. Depending on the
        // factory it carries budgetItemType, type, entityType, changedField or sType. No factory
        // validates or normalizes it, so casing, spelling and null all reach execution exactly as
        // passed.
        public string EntityType
        {
            get { return ReadProperty(EntityTypeProperty); }
            set { LoadProperty(EntityTypeProperty, value); }
        }
        #endregion //Properties

        #region Factory Methods

        // Revises a budget. RevisionId receives the revision being revised and Id receives the id
        // for the new revision, so the caller chooses the new revision's key before the command
        // runs.
        public static BudgetCommand ReviseBudget(Guid budgetId, Guid revisionId, Guid newRevisionId)
        {
            // This guard, repeated in every factory, defers to CanExecuteCommand. When it fails, a
            // SecurityException is thrown before any instance is built.
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // The object initializer assigns each property through its LoadProperty setter.
            // CommandType can be assigned here only because the initializer sits inside the class,
            // where its private setter is reachable.
            BudgetCommand result = new BudgetCommand
            {
                BudgetId = budgetId,
                RevisionId = revisionId,
                Id = newRevisionId,
                CommandType = BudgetCommandType.ReviseBudget
            };
            // DataPortal_Execute is called directly on the new instance rather than through a CSLA
            // DataPortal call, so the work runs in the caller's process on this very object. The
            // returned instance is the one it ran on, carrying anything that method stored in its
            // properties.
            result.DataPortal_Execute();
            return result;
        }

        // Records an association between a budget item and a request. The parameter-to-slot
        // mapping is unusual: budgetItemId goes to SourceBudgetId, budgetItemType to EntityType,
        // requestId to Id, and budgetId to BudgetId.
        public static BudgetCommand SaveRequestAssociation(Guid budgetItemId, string budgetItemType, Guid requestId, Guid budgetId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = budgetItemId,
                EntityType = budgetItemType,
                Id = requestId,
                BudgetId = budgetId,
                CommandType = BudgetCommandType.SaveRequestAssociation
            };
            result.DataPortal_Execute();
            return result;
        }

        // Reads back an item's request association. Here the item id travels in Id, not in
        // SourceBudgetId as it does in SaveRequestAssociation, so the two halves of this pair do
        // not share a slot layout.
        public static BudgetCommand GetRequestAssociation(Guid budgetItemId, string budgetItemType, Guid budgetId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                Id = budgetItemId,
                EntityType = budgetItemType,
                BudgetId = budgetId,
                CommandType = BudgetCommandType.GetRequestAssociation
            };
            result.DataPortal_Execute();
            return result;
        }

        // The budget service id travels in Id and the budget in BudgetId.
        public static BudgetCommand GetPreviousPeriodValues(Guid budgetServiceId, Guid budgetId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                BudgetId = budgetId,
                Id = budgetServiceId,
                CommandType = BudgetCommandType.GetPreviousPeriodValues
            };
            result.DataPortal_Execute();
            return result;
        }

        // The product id parameter, capitalised as BudgetProductId, goes into Id. The budget goes
        // into BudgetId, unlike the services-totals factories, which use SourceBudgetId.
        public static BudgetCommand CheckProductTotals(Guid budgetId, Guid BudgetProductId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                BudgetId = budgetId,
                Id = BudgetProductId,
                CommandType = BudgetCommandType.CheckProductTotals
            };
            result.DataPortal_Execute();
            return result;
        }


        // Uses the same CheckServicesTotals command type as the one-argument overload below. This
        // version also fills Id, so the two calls differ in their inputs only by whether Id
        // carries a value.
        public static BudgetCommand CheckServicesTotalsWithoutId(Guid budgetid, Guid id)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = budgetid,
                Id = id,
                CommandType = BudgetCommandType.CheckServicesTotals
            };
            result.DataPortal_Execute();
            return result;
        }

        // Sets only SourceBudgetId and leaves Id at its registered default. That default is the
        // only input that tells this call apart from CheckServicesTotalsWithoutId under the shared
        // command type.
        public static BudgetCommand CheckServicesTotals(Guid id)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                CommandType = BudgetCommandType.CheckServicesTotals
            };
            result.DataPortal_Execute();
            return result;
        }

        // The fixed-fee id is carried in Id and the budget in SourceBudgetId. GetAotoScheduleTotal
        // below fills the same two slots and differs only in command type.
        public static BudgetCommand GetBudgetFixedFeeTotals(Guid id, Guid budgetFixedFeeId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                Id = budgetFixedFeeId,
                CommandType = BudgetCommandType.GetBudgetFixedFeeTotals
            };
            result.DataPortal_Execute();
            return result;
        }

        // Same inputs and slot layout as GetBudgetFixedFeeTotals. Only the command type chosen
        // here makes the two calls differ.
        public static BudgetCommand GetAotoScheduleTotal(Guid id, Guid budgetFixedFeeId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                Id = budgetFixedFeeId,
                CommandType = BudgetCommandType.GetAotoScheduleTotal
            };
            result.DataPortal_Execute();
            return result;
        }

        // Builds the same id, item id and type triple that GetItemMinBillingDate and
        // GetFPItemCount use. Only the command type tells the three apart, so changing the
        // CommandType value in one of them runs a different operation on identical inputs.
        public static BudgetCommand GetAotoMilestoneTotal(Guid id, Guid itemId, string type)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                Id = itemId,
                EntityType = type,
                CommandType = BudgetCommandType.GetAotoMilestoneTotal
            };
            result.DataPortal_Execute();
            return result;
        }

        // The triple here is the same as in GetAotoMilestoneTotal: the budget in SourceBudgetId,
        // the item in Id and its type in EntityType.
        public static BudgetCommand GetItemMinBillingDate(Guid id, Guid itemId, string type)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                Id = itemId,
                EntityType = type,
                CommandType = BudgetCommandType.GetItemMinBillingDate
            };
            result.DataPortal_Execute();
            return result;
        }

        // Besides the shared triple, this factory passes FPEndDate through ExchangeRateDate. Code
        // executing this command must read the date from there, not from EndDate.
        public static BudgetCommand GetMinItemDate(Guid id, Guid itemId, SmartDate FPEndDate, string type)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                Id = itemId,
                ExchangeRateDate = FPEndDate,
                EntityType = type,
                CommandType = BudgetCommandType.GetMinItemDate
            };
            result.DataPortal_Execute();
            return result;
        }

        // Passes the same triple as the other item lookups and takes no date.
        public static BudgetCommand GetFPItemCount(Guid id, Guid itemId, string type)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                Id = itemId,
                EntityType = type,
                CommandType = BudgetCommandType.GetFPItemCount
            };
            result.DataPortal_Execute();
            return result;
        }

        // Carries the item id in Id, although the parameter is named for a fixed fee, along with
        // entityType. It puts the current fiscal period's start date in StartDate, the only
        // factory here that fills that slot.
        public static BudgetCommand GetPastFPAmount(Guid id, Guid budgetFixedFeeId, string entityType, SmartDate curFPStartDate)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                EntityType = entityType,
                Id = budgetFixedFeeId,
                StartDate = curFPStartDate,
                CommandType = BudgetCommandType.GetPastFPAmount
            };
            result.DataPortal_Execute();
            return result;
        }
        /// <summary>
        /// Method to determine whether budget has any items
        /// </summary>
        public static BudgetCommand BudgetItemsExist(Guid id)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Only the budget id, in SourceBudgetId, is passed. The answer is read from the
            // returned instance.
            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                CommandType = BudgetCommandType.BudgetItemsExist
            };
            result.DataPortal_Execute();
            return result;
        }

        // changedField is carried in EntityType, the slot other factories use for an item type, so
        // the code that runs this command reads the field name from there.
        public static BudgetCommand DeleteBudgetItems(Guid id, string changedField)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                EntityType = changedField,
                CommandType = BudgetCommandType.DeleteBudgetItems
            };
            result.DataPortal_Execute();
            return result;
        }

        // sType goes into EntityType, and the budget goes into BudgetId rather than
        // SourceBudgetId.
        public static BudgetCommand ShouldRebalance(Guid budgetId, string sType)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                BudgetId = budgetId,
                EntityType = sType,
                CommandType = BudgetCommandType.ShouldRebalance
            };
            result.DataPortal_Execute();
            return result;
        }

        // The engagement id is the only input; this command sets no budget id of either kind.
        public static BudgetCommand AllowPrjResourceRequest(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                TargetEngagmentId = engagementId,
                CommandType = BudgetCommandType.AllowPrjResourceRequest
            };
            result.DataPortal_Execute();
            return result;
        }

        // BudgetItemsUseRevRecExist, FForPRODUseRevRecExist and ExpenseorSrvUseRevRecExist each
        // pass only SourceBudgetId and differ solely in command type.
        public static BudgetCommand BudgetItemsUseRevRecExist(Guid id)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                CommandType = BudgetCommandType.BudgetItemsUseRevRecExist
            };
            result.DataPortal_Execute();
            return result;
        }

        // Same single-slot layout as BudgetItemsUseRevRecExist above.
        public static BudgetCommand FForPRODUseRevRecExist(Guid id)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                CommandType = BudgetCommandType.FForPRODUseRevRecExist
            };
            result.DataPortal_Execute();
            return result;
        }

        // Same single-slot layout again; only CommandType differs from the two factories above.
        public static BudgetCommand ExpenseorSrvUseRevRecExist(Guid id)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                CommandType = BudgetCommandType.ExpenseorSrvUseRevRecExist
            };
            result.DataPortal_Execute();
            return result;
        }


        // Takes the budget through BudgetId, the same slot ReplacePastWithActuals uses, and sets
        // no ReplacePast value.
        public static BudgetCommand CheckReplacePastEnabled(Guid budgetId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                BudgetId = budgetId,
                CommandType = BudgetCommandType.CheckReplacePastEnabled
            };
            result.DataPortal_Execute();
            return result;
        }

        // Copies enabled, movePast and excludeActuals straight into ReplacePast, MovePast and
        // ExcludeActuals. Nothing here checks the range of movePast or how the three values
        // combine.
        public static BudgetCommand ReplacePastWithActuals(Guid budgetId, bool enabled, int movePast, bool excludeActuals)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                BudgetId = budgetId,
                ReplacePast = enabled,
                MovePast = movePast,
                ExcludeActuals = excludeActuals,
                CommandType = BudgetCommandType.ReplacePastWithActuals
            };
            result.DataPortal_Execute();
            return result;
        }


        // Puts budgetId in SourceBudgetId, unlike most factories whose parameter is named
        // budgetId, which use BudgetId. Code handling this command must read the budget from
        // SourceBudgetId.
        public static BudgetCommand GetCurrentRevision(Guid budgetId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = budgetId,
                CommandType = BudgetCommandType.GetCurrentRevision
            };
            result.DataPortal_Execute();
            return result;
        }

        // The id goes into SourceBudgetId and entityType into EntityType, the same two slots
        // DeleteBudgetItems fills for a different command.
        public static BudgetCommand DoesBudgetExist(Guid id, string entityType)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = id,
                EntityType = entityType,
                CommandType = BudgetCommandType.DoesBudgetExist
            };
            result.DataPortal_Execute();
            return result;
        }

        // Needs all three of BudgetId, Id and EntityType. It is one of the few item-level
        // factories that keys the budget through BudgetId rather than SourceBudgetId.
        public static BudgetCommand HasPastFiscalPeriods(Guid budgetId, Guid id, string entityType)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                BudgetId = budgetId,
                Id = id,
                EntityType = entityType,
                CommandType = BudgetCommandType.HasPastFiscalPeriods
            };
            result.DataPortal_Execute();
            return result;
        }

        // The revision check passes only RevisionId. No budget id is supplied, so the revision id
        // alone identifies what is checked.
        public static BudgetCommand DoesRevisionCommited(Guid id)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                RevisionId = id,
                CommandType = BudgetCommandType.DoesRevisionCommited
            };
            result.DataPortal_Execute();
            return result;
        }

        // Same single-slot layout as DoesRevisionCommited; only the command type differs.
        public static BudgetCommand DoesRevisionExists(Guid id)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            BudgetCommand result = new BudgetCommand
            {
                RevisionId = id,
                CommandType = BudgetCommandType.DoesRevisionExists
            };
            result.DataPortal_Execute();
            return result;
        }

        // Checks a fixed fee against a budget. This is the only factory that uses the dedicated
        // BudgetFixedFeeId slot; the budget goes into SourceBudgetId.
        public static BudgetCommand BudgetFixedFeeUsedInService(Guid budgetId, Guid BudgetFixedFeeId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Inside the initializer, the left-hand BudgetFixedFeeId names the property and the
            // right-hand one resolves to the parameter of the same name, so the argument reaches
            // the property. Renaming only the parameter would make the right side refer to the
            // instance property, which does not compile inside this static method.
            BudgetCommand result = new BudgetCommand
            {
                SourceBudgetId = budgetId,
                BudgetFixedFeeId = BudgetFixedFeeId,
                CommandType = BudgetCommandType.BudgetFixedFeeUsedInService
            };
            result.DataPortal_Execute();
            return result;
        }
        #endregion //Factory Methods
    }
}
