/*
 * Holds the full settings and figures of one project: schedule dates, effort in hours, days and
 * FTE, budgets, approval and editing flags, billing and currency references, and access lists.
 * Each member is a plain auto-property with no logic. The key type of each identity model shows
 * whether a reference can be empty: non-nullable Guid keys where it cannot, nullable Guid keys
 * where it can, string keys for currency, status and type, and a nullable int for archiving
 * status.
 */
namespace Albezo.WebApi.Models.Project
{
  using Albezo.WebApi.Models;
  using Albezo.WebApi.Models.KnowledgeManagement;
  using System;
  using System.Collections.Generic;

  public class ProjectModel : BaseModel
  {
    #region Public Properties   

    /// <summary>
    /// Actual effort and dates are nullable, so a project with no recorded work can report null
    /// instead of zero.
    /// </summary>
    public Nullable<decimal> ActualDays { get; set; }

    public Nullable<DateTime> ActualFinish { get; set; }

    public Nullable<decimal> ActualFTE { get; set; }

    public Nullable<decimal> ActualHours { get; set; }

    public Nullable<DateTime> ActualStart { get; set; }

    public bool AllowCreateSubProject { get; set; }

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

    public IdentityModel<Guid?> AltSecondLevelApproval { get; set; }

    public bool AltTimeApprovalDelegated { get; set; }

    /// <summary>
    /// ArchivingStatus is the only reference in this class keyed by a nullable int.
    /// </summary>
    public IdentityModel<int?> ArchivingStatus { get; set; }

    public bool AvailableToAll { get; set; }

    public bool AvailableToGuest { get; set; }

    /// <summary>
    /// A plain Guid, not wrapped in an identity model and not nullable, so it cannot express
    /// absence with null.
    /// </summary>
    public Guid AwardedToCompetitor { get; set; }

    public Nullable<decimal> BaselineDays { get; set; }

    public Nullable<DateTime> BaselineFinish { get; set; }

    public Nullable<decimal> BaselineFTE { get; set; }

    public Nullable<decimal> BaselineHours { get; set; }

    public Nullable<DateTime> BaselineStart { get; set; }

    public Boolean Billable { get; set; }

    public IdentityModel<Guid?> BillingContact { get; set; }

    public IdentityModel<Guid?> Budget { get; set; }

    public decimal ConversionToDays { get; set; }

    /// <summary>
    /// CostCenter uses a non-nullable Guid key here, while ProjectFinanceCardModel declares its
    /// CostCenter with a nullable key, so mapping between the two must handle the empty case.
    /// </summary>
    public IdentityModel<Guid> CostCenter { get; set; }

    public IdentityModel<Guid?> CPProjectType { get; set; }

    public IdentityModel<Guid> CreatedBy { get; set; }

    public DateTime CreatedOn { get; set; }

    public IdentityModel<string> Currency { get; set; }

    public IdentityModel<Guid> Customer { get; set; }

    public IdentityModel<Guid?> DelegateAltTimeApprover { get; set; }

    public IdentityModel<Guid?> DelegateTimeApprover { get; set; }

    public string Description { get; set; }

    public bool DisableRequestRestriction { get; set; }

    public bool DisplayMSPWBS { get; set; }

    /// <summary>
    /// Editors, Viewers, PortfolioMembership and KnowledgeItems have no initializer and the class
    /// has no constructor, so each list is null until assigned; readers must check before
    /// iterating.
    /// </summary>
    public IList<IdentityModel<Guid>> Editors { get; set; }

    public bool EnableCalculateCriticalPath { get; set; }

    public bool EnableProjectTimeApproval { get; set; }

    public IdentityModel<Guid> Engagement { get; set; }

    public Nullable<decimal> ExpenseBudget { get; set; }

    public Nullable<DateTime> FirstStatus { get; set; }

    public IdentityModel<Guid?> FiscalPeriodBillingOffice { get; set; }

    public bool IncludePlannedInRollup { get; set; }

    public bool InheritProjectManager { get; set; }

    public IList<KnowledgeItemModel> KnowledgeItems { get; set; }

    public Nullable<decimal> LabourBudget { get; set; }

    public IdentityModel<Guid> Manager { get; set; }

    public bool MSPLinked { get; set; }

    public IdentityModel<Guid?> Opportunity { get; set; }

    public IdentityModel<Guid?> OriginatingRequest { get; set; }
    public Nullable<decimal> OtherExpenseBudget { get; set; }

    public IdentityModel<Guid?> Phase { get; set; }

    /// <summary>
    /// PlannedDays and PlannedFTE are non-nullable and read as zero when unset, while PlannedHours
    /// and the planned dates are nullable.
    /// </summary>
    public decimal PlannedDays { get; set; }

    public Nullable<DateTime> PlannedFinish { get; set; }

    public decimal PlannedFTE { get; set; }

    public Nullable<decimal> PlannedHours { get; set; }

    public Nullable<DateTime> PlannedStart { get; set; }

    public string PNDUnitType { get; set; }

    public IList<IdentityModel<Guid>> PortfolioMembership { get; set; }

    public String PPWorkspaceId { get; set; }

    public String PPWorkspaceLink { get; set; }

    public IdentityModel<Guid> Project { get; set; }

    public IdentityModel<Guid?> ProjectContact { get; set; }

    public Boolean ProjectTeamEnabled { get; set; }

    /// <summary>
    /// ProjectValue is a non-nullable decimal, while LabourBudget, ExpenseBudget and
    /// OtherExpenseBudget are nullable, so only the budgets can be left unset.
    /// </summary>
    public Decimal ProjectValue { get; set; }

    public IdentityModel<Guid?> ProposedPhase { get; set; }

    public bool RestrictTaskAssignmentPlannedDates { get; set; }

    public bool RestrictTaskAssignmentPlannedEfforts { get; set; }

    public bool RestrictTaskPlannedDates { get; set; }

    public bool RestrictTaskPlannedEfforts { get; set; }

    public bool RestrictTimePlannedDates { get; set; }

    public bool RestrictTimePlannedEfforts { get; set; }

    /// <summary>
    /// All the Rollup values are nullable and are stored as given; nothing in this class computes
    /// them.
    /// </summary>
    public Nullable<DateTime> RollupForecastFinish { get; set; }

    public Nullable<DateTime> RollupForecastStart { get; set; }

    public Nullable<DateTime> RollupLastDate { get; set; }

    public Nullable<decimal> RollupRemainingDays { get; set; }

    public Nullable<decimal> RollupRemainingFTE { get; set; }

    public Nullable<decimal> RollupRemainingHours { get; set; }

    public IdentityModel<Guid?> SecondLevelApproval { get; set; }

    public bool ServiceSchedulerEnabled { get; set; }

    public IdentityModel<string> Status { get; set; }

    /// <summary>
    /// Int16 limits StatusFrequency to the range -32768 to 32767.
    /// </summary>
    public Int16 StatusFrequency { get; set; }

    public Boolean StatusRequired { get; set; }

    public bool SyncProjectPlace { get; set; }

    public bool TimeApprovalDelegated { get; set; }

    public IdentityModel<string> Type { get; set; }

    /// <summary>
    /// UpdatedBy and UpdatedOn are nullable, whereas CreatedBy and CreatedOn are not, so a project
    /// that was never updated can leave both empty.
    /// </summary>
    public IdentityModel<Guid?> UpdatedBy { get; set; }

    public Nullable<DateTime> UpdatedOn { get; set; }

    public string UserDefinedProjectId { get; set; }

    public IList<IdentityModel<Guid>> Viewers { get; set; }

    public IdentityModel<Guid> WorkPerformedFor { get; set; }
    #endregion
  }
}
