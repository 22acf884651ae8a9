/*
 * Holds one project's data as plain settable properties with no behaviour of their own. Related
 * records such as the manager, customer, engagement, billing contact and approvers appear as an Id
 * with Name and often AlternateName companions, so a reader can show them without a further
 * lookup. Codes such as Status, Type, Currency and Phase come with a matching Description.
 * Nullable types mark values that may be absent, while non-nullable ones fall back to their type
 * default when unset. The three list properties start as empty lists, so they are not null unless
 * a caller assigns null.
 */
using Albezo.CommonServices.BO.DataTypes;
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.Project
{
    public class ProjectDTO
    {
        /// <summary>
        /// Actual, Baseline, Planned and Rollup groups each measure effort in days, FTE and hours,
        /// with dates alongside; every actual and baseline figure is nullable.
        /// </summary>
        public decimal? ActualDays { get; set; }
        
        public DateTime? ActualFinish { get; set; }
        
        public decimal? ActualFTE { get; set; }
        
        public decimal? ActualHours { get; set; }
        
        public DateTime? ActualStart { get; set; }
        
        /// <summary>
        /// The boolean permission and behaviour switches are false on a new instance until set.
        /// </summary>
        public bool AllowCreateSubProject { get; set; }
        
        /// <summary>
        /// The AllowEditor group and the AllowSummaryTskMgr group below name parallel actions:
        /// adding or creating a task, deleting a task and saving baselines. Only the summary task
        /// manager group also has an edit-task flag.
        /// </summary>
        public bool AllowEditorAddNewTask { get; set; }
        
        public bool AllowEditorAssignSummaryTask { get; set; }
        
        public bool AllowEditorDeleteTask { get; set; }
        
        public bool AllowEditorSaveBaselines { get; set; }
        
        public bool AllowEditToAll { get; set; }
        
        public bool AllowExpenseOverride { get; set; }
        
        public bool AllowProjectManagerBillContact { get; set; }
        
        public bool AllowProjectOverride { get; set; }
        
        public bool AllowSummaryTskMgrCreateTask { get; set; }
        
        public bool AllowSummaryTskMgrDeleteTask { get; set; }
        
        public bool AllowSummaryTskMgrEditTask { get; set; }
        
        public bool AllowSummaryTskMgrSaveBaselines { get; set; }
        
        public bool AllowTaskExpenses { get; set; }
        
        public bool AllowTransfer { get; set; }
        
        public string AlternateName { get; set; }
        
        /// <summary>
        /// AltSecondLevelApprovalId is nullable and its Name and AlternateName are strings, so all
        /// three can be absent together.
        /// </summary>
        public string AltSecondLevelApprovalAlternateName { get; set; }
        
        public Guid? AltSecondLevelApprovalId { get; set; }
        
        public string AltSecondLevelApprovalName { get; set; }
        
        public bool AltTimeApprovalDelegated { get; set; }
        
        public bool AvailableToAll { get; set; }
        
        public bool AvailToGuest { get; set; }
        
        /// <summary>
        /// AwardedToCompetitorId is a non-nullable Guid, unlike OpportunityId, so it can never be
        /// null.
        /// </summary>
        public Guid AwardedToCompetitorId { get; set; }
        
        public decimal? BaselineDays { get; set; }
        
        public DateTime? BaselineFinish { get; set; }
        
        public decimal? BaselineFTE { get; set; }
        
        public decimal? BaselineHours { get; set; }
        
        public DateTime? BaselineStart { get; set; }
        
        public bool Billable { get; set; }
        
        /// <summary>
        /// BillingContactId is nullable, and BillingContactName carries its display text alongside.
        /// </summary>
        public Guid? BillingContactId { get; set; }
        
        public string BillingContactName { get; set; }
        
        public Guid? BudgetId { get; set; }
        
        public string BudgetName { get; set; }
        
        /// <summary>
        /// CostCenterId is non-nullable here, while ProjectFinanceCardDTO declares CostCenterId as
        /// nullable, so copying from that type into this one needs a choice for the null case.
        /// </summary>
        public Guid CostCenterId { get; set; }
        
        public string CostCenterName { get; set; }
        
        public Guid? CPProjectType { get; set; }
        
        public string CPProjectTypeDescription { get; set; }
        
        /// <summary>
        /// CreatedBy and CreatedOn are both non-nullable, so creation details cannot be null.
        /// </summary>
        public Guid CreatedBy { get; set; }
        
        public string CreatedByAlternateName { get; set; }
        
        public string CreatedByName { get; set; }
        
        public DateTime CreatedOn { get; set; }
        
        public bool CriticalPath { get; set; }
        
        /// <summary>
        /// Currency holds a code and CurrencyDescription its text, following the same
        /// code-plus-description pairing as Status, Type and Phase.
        /// </summary>
        public string Currency { get; set; }
        
        public string CurrencyDescription { get; set; }
        
        public string CustomerAlternateName { get; set; }
        
        public Guid CustomerId { get; set; }
        
        public string CustomerName { get; set; }

        /// <summary>
        /// The list of Editors delegated by this Project.
        /// </summary>
        public IList<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>> Editors { get; set; } = new List<IdentityField<Guid>>();
        
        /// <summary>
        /// Delegated time approval and alternate time approval each carry a nullable delegate Id
        /// plus Name and AlternateName. TimeApprovalDelegated and AltTimeApprovalDelegated are the
        /// separate flags for them.
        /// </summary>
        public string DelegateAltTimeApprovalAlternateName { get; set; }
        
        public Guid? DelegateAltTimeApprovalId { get; set; }
        
        public string DelegateAltTimeApprovalName { get; set; }
        
        public string DelegateTimeApprovalAlternateName { get; set; }
        
        public Guid? DelegateTimeApprovalId { get; set; }
        
        public string DelegateTimeApprovalName { get; set; }
        
        public string Description { get; set; }
        
        public bool DisableRequestRestriction { get; set; }
        
        public bool DisplayMSPWBS { get; set; }
        
        public bool EnableProjectTimeApproval { get; set; }
        
        public string EngagementAlternateName { get; set; }
        
        public Guid EngagementId { get; set; }
        
        public string EngagementName { get; set; }
        
        /// <summary>
        /// ExpenseBudget, LabourBudget and OtherExpenseBudget are nullable, whereas
        /// ProjectFinanceCardDTO's ExpensesValue, LaborValue and OtherExpensesValue are
        /// non-nullable decimals.
        /// </summary>
        public decimal? ExpenseBudget { get; set; }
        
        public DateTime? FirstStatus { get; set; }
        
        public string FPBillingOfficeDescription { get; set; }
        
        /// <summary>
        /// FPBillingOfficeId is non-nullable here but nullable in ProjectFinanceCardDTO.
        /// </summary>
        public Guid FPBillingOfficeId { get; set; }
        
        public bool IncludePlannedInRollup { get; set; }
        
        public bool InheritProjectManager { get; set; }
        
        public decimal? LabourBudget { get; set; }
        
        public string ManagerAlternateName { get; set; }
        
        /// <summary>
        /// ManagerId, CustomerId, EngagementId and WorkPerformedForId are non-nullable Guids,
        /// whereas OpportunityId, RequestId and the approver Ids are nullable.
        /// </summary>
        public Guid ManagerId { get; set; }
        
        public string ManagerName { get; set; }
        
        /// <summary>
        /// MSPProjectId is a nullable int, the only integer identifier among these properties.
        /// </summary>
        public int? MSPProjectId { get; set; }
        
        public string Name { get; set; }
        
        public string OpportunityAlternateName { get; set; }
        
        public Guid? OpportunityId { get; set; }
        
        public string OpportunityName { get; set; }
        
        /// <summary>
        /// OriginatingRequestId and RequestId are separate nullable references, each paired with
        /// its own number string.
        /// </summary>
        public Guid? OriginatingRequestId { get; set; }
        
        public string OriginatingRequestNumber { get; set; }
        
        public decimal? OtherExpenseBudget { get; set; }
        
        public Guid? Phase { get; set; }
        
        public string PhaseDescription { get; set; }
        
        /// <summary>
        /// PlannedDays and PlannedFTE are non-nullable, while PlannedHours, PlannedStart and
        /// PlannedFinish are nullable, so planned hours can be absent where planned days cannot.
        /// </summary>
        public decimal PlannedDays { get; set; }
        
        public DateTime? PlannedFinish { get; set; }
        
        public decimal PlannedFTE { get; set; }
        
        public decimal? PlannedHours { get; set; }
        
        public DateTime? PlannedStart { get; set; }
        
        public string PNDUnitType { get; set; }
        
        /// <summary>
        /// PPWorkspaceId is a string rather than a Guid, and PPWorkspaceLink is text kept beside
        /// it.
        /// </summary>
        public string PPWorkspaceId { get; set; }
        
        public string PPWorkspaceLink { get; set; }
        
        public bool ProjectAllocation { get; set; }
        
        public Guid? ProjectContactId { get; set; }
        
        public string ProjectContactName { get; set; }
        
        /// <summary>
        /// ProjectId is the project's non-nullable Guid, and UserDefinedProjectId is a separate
        /// string.
        /// </summary>
        public Guid ProjectId { get; set; }
        
        public bool ProjectTeamEnabled { get; set; }
        
        public decimal ProjectValue { get; set; }
        
        public Guid? ProposedPhase { get; set; }
        
        public string ProposedPhaseDescription { get; set; }
        
        public Guid? RequestId { get; set; }
        
        public string RequestNumber { get; set; }
        
        /// <summary>
        /// There are six Restrict flags, covering planned dates and planned efforts for each of
        /// three areas: task assignments, tasks and time.
        /// </summary>
        public bool RestrictTaskAssignmentPlannedDates { get; set; }
        
        public bool RestrictTaskAssignmentPlannedEfforts { get; set; }
        
        public bool RestrictTaskPlannedDates { get; set; }
        
        public bool RestrictTaskPlannedEfforts { get; set; }
        
        public bool RestrictTimePlannedDates { get; set; }
        
        public bool RestrictTimePlannedEfforts { get; set; }
        
        /// <summary>
        /// The revenue recognition amounts and date are nullable, while the two Based flags among
        /// them are non-nullable booleans.
        /// </summary>
        public decimal? RevenueRecognition { get; set; }
        
        public decimal? RevenueRecognitionAdjustment { get; set; }
        
        public DateTime? RevenueRecognitionDate { get; set; }
        
        public decimal? RevenueRecognitionExpense { get; set; }
        
        public decimal? RevenueRecognitionExpenseAdjustment { get; set; }
        
        public bool RevenueRecognitionExpenseBased { get; set; }
        
        public decimal? RevenueRecognitionTentative { get; set; }
        
        public decimal? RevenueRecognitionTentativeExpense { get; set; }
        
        public decimal? RevenueRecognitionTimeAdjustment { get; set; }
        
        public bool RevenueRecognitionTimeAndExpenseBased { get; set; }
        
        /// <summary>
        /// The Rollup values are forecast start and finish, a last date, and remaining days, FTE
        /// and hours, all nullable.
        /// </summary>
        public DateTime? RollupForecastFinish { get; set; }
        
        public DateTime? RollupForecastStart { get; set; }
        
        public DateTime? RollupLastDate { get; set; }
        
        public decimal? RollupRemainingDays { get; set; }
        
        public decimal? RollupRemainingFTE { get; set; }
        
        public decimal? RollupRemainingHours { get; set; }
        
        /// <summary>
        /// SecondLevelApproval is a plain flag, while SecondLevelApprovalId and its two name
        /// strings can each be absent.
        /// </summary>
        public bool SecondLevelApproval { get; set; }
        
        public string SecondLevelApprovalAlternateName { get; set; }
        
        public Guid? SecondLevelApprovalId { get; set; }
        
        public string SecondLevelApprovalName { get; set; }
        
        public bool ServiceSchedulerEnabled { get; set; }
        
        /// <summary>
        /// Status and Type each pair a code string with a Description. StatusFrequency is a short
        /// and StatusRequired a flag.
        /// </summary>
        public string Status { get; set; }
        
        public string StatusDescription { get; set; }
        
        public short StatusFrequency { get; set; }
        
        public bool StatusRequired { get; set; }
        
        public bool SyncProjectPlace { get; set; }
        
        public bool TimeApprovalDelegated { get; set; }
        
        public string Type { get; set; }
        
        public string TypeDescription { get; set; }
        
        public Guid? UpdatedBy { get; set; }
        
        public string UpdatedByAlternateName { get; set; }
        
        public string UpdatedByName { get; set; }
        
        /// <summary>
        /// UpdatedOn is non-nullable even though UpdatedBy is nullable, so a date can sit beside an
        /// unset UpdatedBy.
        /// </summary>
        public DateTime UpdatedOn { get; set; }
        
        public string UserDefinedProjectId { get; set; }

        /// <summary>
        /// The list of Portfolios that this Project is a member of.
        /// </summary>
        public IList<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>> PortfolioMembership { get; set; } =
            new List<IdentityField<Guid>>();

        public string WorkPerformedForAlternateName { get; set; }
        
        /// <summary>
        /// WorkPerformedForId is a non-nullable Guid, paired with Name and AlternateName.
        /// </summary>
        public Guid WorkPerformedForId { get; set; }
        
        public string WorkPerformedForName { get; set; }

        /// <summary>
        /// The list of Viewers delegated by this Project.
        /// </summary>
        public IList<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>> Viewers { get; set; } = new List<IdentityField<Guid>>();
    }
}
