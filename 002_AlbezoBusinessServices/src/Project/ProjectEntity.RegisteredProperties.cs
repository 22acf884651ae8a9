/*
 * Registers the managed properties of ProjectEntity, one public static readonly PropertyInfo field
 * per property. Each field comes from RegisterProperty with a lambda that names the instance
 * property it describes. The generic type argument fixes what kind of value the CSLA field manager
 * stores for that property. The fields are built once, when the class's static fields are
 * initialized, and every ProjectEntity instance shares them. The accessors that read, set or load
 * each property pass these objects in. Scalar values come first: strings, flags, numbers,
 * SmartDate values and IdentityField wrappers. Collection-typed children and a single child entity
 * are registered last.
 */
using Albezo.BusinessServices.Shared;
using Albezo.BusinessServices.TeamFolder;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Csla.Core;
using Csla.Serialization;
using System;
using Albezo.BusinessServices.Task;

namespace Albezo.BusinessServices.Project
{
    public partial class ProjectEntity : CPBusinessBase<ProjectEntity>, IPNDMetadata
    { 
        #region Properties

        /// <summary>
        /// The lambda parameter is typed as ProjectEntity, and its member access supplies the
        /// property name. The compiler therefore checks that the property exists, and renaming the
        /// property changes the registration with it. The same pattern holds for every field below.
        /// </summary>
        public static readonly PropertyInfo<String> PNDUnitTypeProperty = RegisterProperty<String>(p => p.PNDUnitType);
        /// <summary>
        /// Wraps a non-nullable Guid in IdentityField. Compare the IdentityField&lt;Guid?&gt;
        /// registrations further down, whose inner value can be null.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CustomerIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CustomerId);
        public static readonly PropertyInfo<IdentityField<Guid>> EngagementIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.EngagementId);
        /// <summary>
        /// Unlike CustomerId and EngagementId just above, ProjectId is a bare Guid with no
        /// IdentityField wrapper. Code that reads it gets the Guid directly.
        /// </summary>
        public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(p => p.ProjectId);
        public static readonly PropertyInfo<String> NameProperty = RegisterProperty<String>(p => p.Name);
        public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(p => p.Description);
        public static readonly PropertyInfo<String> UserDefinedProjectIdProperty = RegisterProperty<String>(p => p.UserDefinedProjectId);
        /// <summary>
        /// Boolean registrations can't hold null. Until they are loaded or set they carry the
        /// type's default, false. The same holds for every Boolean flag in this list.
        /// </summary>
        public static readonly PropertyInfo<Boolean> BillableProperty = RegisterProperty<Boolean>(p => p.Billable);
        public static readonly PropertyInfo<Boolean> AllowExpenseOverideProperty = RegisterProperty<Boolean>(p => p.AllowExpenseOveride);
        /// <summary>
        /// A non-nullable Decimal, so an unset priority reads as 0 and can't be told apart from an
        /// explicit 0.
        /// </summary>
        public static readonly PropertyInfo<Decimal> ProjectPriorityProperty = RegisterProperty<Decimal>(p => p.ProjectPriority);
        public static readonly PropertyInfo<IdentityField<String>> ProjectTypeProperty = RegisterProperty<IdentityField<String>>(p => p.ProjectType);
        public static readonly PropertyInfo<IdentityField<String>> ProjectStatusProperty = RegisterProperty<IdentityField<String>>(p => p.ProjectStatus);
        /// <summary>
        /// SmartDate can represent an empty date as well as a real one. Start and finish are
        /// registered independently, and nothing here requires the start to fall before the finish.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> BaselineStartProperty = RegisterProperty<SmartDate>(p => p.BaselineStart);
        public static readonly PropertyInfo<SmartDate> BaselineFinishProperty = RegisterProperty<SmartDate>(p => p.BaselineFinish);
        /// <summary>
        /// The hours, days and FTE baseline figures are nullable Decimals. Null means "no value",
        /// which is distinct from 0. The three are stored separately, and this registration does
        /// not keep them in step with each other.
        /// </summary>
        public static readonly PropertyInfo<Decimal?> BaselineHoursProperty = RegisterProperty<Decimal?>(p => p.BaselineHours);
        public static readonly PropertyInfo<Decimal?> BaselineDaysProperty = RegisterProperty<Decimal?>(p => p.BaselineDays);
        public static readonly PropertyInfo<Decimal?> BaselineFteProperty = RegisterProperty<Decimal?>(p => p.BaselineFTE);
        public static readonly PropertyInfo<SmartDate> PlannedStartProperty = RegisterProperty<SmartDate>(p => p.PlannedStart);
        public static readonly PropertyInfo<SmartDate> PlannedFinishProperty = RegisterProperty<SmartDate>(p => p.PlannedFinish);
        /// <summary>
        /// These planned-unit figures are non-nullable Decimals, unlike the nullable baseline and
        /// actual figures around them. An unset planned unit therefore reads as 0, never null.
        /// </summary>
        public static readonly PropertyInfo<Decimal> PndhPlannedUnitProperty = RegisterProperty<Decimal>(p => p.PNDHPlannedUnit);
        public static readonly PropertyInfo<Decimal> PnddPlannedUnitProperty = RegisterProperty<Decimal>(p => p.PNDDPlannedUnit);
        public static readonly PropertyInfo<Decimal> PndfPlannedUnitProperty = RegisterProperty<Decimal>(p => p.PNDFPlannedUnit);
        public static readonly PropertyInfo<SmartDate> ActualStartProperty = RegisterProperty<SmartDate>(p => p.ActualStart);
        public static readonly PropertyInfo<SmartDate> ActualFinishProperty = RegisterProperty<SmartDate>(p => p.ActualFinish);
        /// <summary>
        /// The actual hours, days and FTE use the same nullable shape as the baseline trio above. A
        /// project with no recorded actuals can carry null rather than 0.
        /// </summary>
        public static readonly PropertyInfo<Decimal?> ActualHoursProperty = RegisterProperty<Decimal?>(p => p.ActualHours);
        public static readonly PropertyInfo<Decimal?> ActualDaysProperty = RegisterProperty<Decimal?>(p => p.ActualDays);
        public static readonly PropertyInfo<Decimal?> ActualFteProperty = RegisterProperty<Decimal?>(p => p.ActualFTE);
        /// <summary>
        /// The labour, expense and other-expense budgets are separate nullable Decimals. Null
        /// leaves a budget unset without implying a zero budget.
        /// </summary>
        public static readonly PropertyInfo<Decimal?> LabourBudgetProperty = RegisterProperty<Decimal?>(p => p.LabourBudget);
        public static readonly PropertyInfo<Decimal?> ExpenseBudgetProperty = RegisterProperty<Decimal?>(p => p.ExpenseBudget);
        public static readonly PropertyInfo<Decimal?> OtherExpenseBudgetProperty = RegisterProperty<Decimal?>(p => p.OtherExpenseBudget);
        public static readonly PropertyInfo<SmartDate> FirstStatusProperty = RegisterProperty<SmartDate>(p => p.FirstStatus);
        /// <summary>
        /// Int16 limits the value to -32768 through 32767. An Int32 source must be cast explicitly
        /// before it is stored.
        /// </summary>
        public static readonly PropertyInfo<Int16> StatusFrequencyProperty = RegisterProperty<Int16>(p => p.StatusFrequency);
        /// <summary>
        /// These are nullable Int32 values, so both the id and the sub-project order can be absent
        /// rather than 0.
        /// </summary>
        public static readonly PropertyInfo<Int32?> MSpProjectIdProperty = RegisterProperty<Int32?>(p => p.MSPProjectID);
        public static readonly PropertyInfo<Int32?> SubProjectOrderProperty = RegisterProperty<Int32?>(p => p.SubProjectOrder);
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        /// <summary>
        /// The creator is held as IdentityField&lt;Guid&gt;, with a non-nullable inner value. The
        /// updater on the next registration but one uses Guid?, so a record that was never updated
        /// can carry no updater id.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public static readonly PropertyInfo<Boolean> DeletedProperty = RegisterProperty<Boolean>(p => p.Deleted);
        public static readonly PropertyInfo<Boolean> AllowTransferProperty = RegisterProperty<Boolean>(p => p.AllowTransfer);
        /// <summary>
        /// RRChg and RRExpChg are two independent Boolean flags registered side by side.
        /// </summary>
        public static readonly PropertyInfo<Boolean> RRChgProperty = RegisterProperty<Boolean>(p => p.RRChg);
        public static readonly PropertyInfo<Boolean> RRExpChgProperty = RegisterProperty<Boolean>(p => p.RRExpChg);
        /// <summary>
        /// Each revenue figure in this group is a nullable Decimal. Some are paired with a
        /// SmartDate (RevPrev with RevPrevDate, RevRec with RevRecDate), and each amount and its
        /// date are stored as separate properties.
        /// </summary>
        public static readonly PropertyInfo<Decimal?> RevPrevProperty = RegisterProperty<Decimal?>(p => p.RevPrev);
        public static readonly PropertyInfo<SmartDate> RevPrevDateProperty = RegisterProperty<SmartDate>(p => p.RevPrevDate);
        public static readonly PropertyInfo<Decimal?> RevTentProperty = RegisterProperty<Decimal?>(p => p.RevTent);
        public static readonly PropertyInfo<Decimal?> RevRecProperty = RegisterProperty<Decimal?>(p => p.RevRec);
        public static readonly PropertyInfo<SmartDate> RevRecDateProperty = RegisterProperty<SmartDate>(p => p.RevRecDate);
        public static readonly PropertyInfo<Decimal?> RevAdjProperty = RegisterProperty<Decimal?>(p => p.RevAdj);
        /// <summary>
        /// A Boolean switch followed by two nullable IdentityField ids. The ids can stay null
        /// whatever the flag holds, because nothing in the registration links them.
        /// </summary>
        public static readonly PropertyInfo<Boolean> SecondLevelApprovalProperty = RegisterProperty<Boolean>(p => p.SecondLevelApproval);
        public static readonly PropertyInfo<IdentityField<Guid?>> SecondLevelApprovalIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.SecondLevelApprovalId);
        public static readonly PropertyInfo<IdentityField<Guid?>> AltSecondLevelApprovalIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.AltSecondLevelApprovalId);
        public static readonly PropertyInfo<String> AlternateNameProperty = RegisterProperty<String>(p => p.AlternateName);
        /// <summary>
        /// FullName and AlternateName are plain strings registered alongside Name. The registration
        /// does not derive any one of them from the others.
        /// </summary>
        public static readonly PropertyInfo<String> FullNameProperty = RegisterProperty<String>(p => p.FullName);
        public static readonly PropertyInfo<IdentityField<Guid?>> ProjectContactIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ProjectContactId);
        public static readonly PropertyInfo<IdentityField<Guid?>> BillingContactIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.BillingContactId);
        /// <summary>
        /// From here through SyncProjectPlace and the two PP workspace strings, each value is
        /// registered independently of the others.
        /// </summary>
        public static readonly PropertyInfo<Boolean> DisplayMspwbsProperty = RegisterProperty<Boolean>(p => p.DisplayMSPWBS);
        public static readonly PropertyInfo<Boolean> SyncProjectPlaceProperty = RegisterProperty<Boolean>(p => p.SyncProjectPlace);
        public static readonly PropertyInfo<String> PPWorkspaceIdProperty = RegisterProperty<String>(p => p.PPWorkspaceId);
        public static readonly PropertyInfo<String> PPWorkspaceLinkProperty = RegisterProperty<String>(p => p.PPWorkspaceLink);
        /// <summary>
        /// The stored value is a byte array reference. It can be null, and the registration places
        /// no limit on its length.
        /// </summary>
        public static readonly PropertyInfo<Byte[]> MSpAttachmentProjectProperty = RegisterProperty<Byte[]>(p => p.MSPAttachmentProject);
        public static readonly PropertyInfo<IdentityField<Guid?>> CPProjectTypeProperty = RegisterProperty<IdentityField<Guid?>>(p => p.CPProjectType);
        /// <summary>
        /// ProjectValue is a non-nullable Decimal, while the currency code and its description are
        /// separate strings. The amount itself carries no currency, so readers must pair it with
        /// Currency.
        /// </summary>
        public static readonly PropertyInfo<Decimal> ProjectValueProperty = RegisterProperty<Decimal>(p => p.ProjectValue);
        public static readonly PropertyInfo<String> CurrencyProperty = RegisterProperty<String>(p => p.Currency);
        public static readonly PropertyInfo<String> CurrencyDescriptionProperty = RegisterProperty<String>(p => p.CurrencyDescription);
        public static readonly PropertyInfo<String> ObsProperty = RegisterProperty<String>(p => p.Obs);
        /// <summary>
        /// Lcid is another Int16 registration, with the same -32768 through 32767 range as
        /// StatusFrequency.
        /// </summary>
        public static readonly PropertyInfo<Int16> LcidProperty = RegisterProperty<Int16>(p => p.Lcid);
        public static readonly PropertyInfo<Boolean> MSpOfflineProperty = RegisterProperty<Boolean>(p => p.MSPOffline);
        /// <summary>
        /// The delegate approver ids are nullable IdentityField values. The two Boolean flags that
        /// follow are stored separately, so a flag and its matching id can be read or set
        /// independently.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> DelegateTimeApproverIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.DelegateTimeApproverId);
        public static readonly PropertyInfo<IdentityField<Guid?>> DelegateAltTimeApproverIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.DelegateAltTimeApproverId);
        public static readonly PropertyInfo<Boolean> TimeApprovalDelegatedProperty = RegisterProperty<Boolean>(p => p.TimeApprovalDelegated);
        public static readonly PropertyInfo<Boolean> AltTimeApproverDelegatedProperty = RegisterProperty<Boolean>(p => p.AltTimeApproverDelegated);
        public static readonly PropertyInfo<IdentityField<Guid>> WorkPerformedForProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkPerformedFor);
        public static readonly PropertyInfo<String> UserMetaTagsProperty = RegisterProperty<String>(p => p.UserMetaTags);
        public static readonly PropertyInfo<String> SystemMetaTagsProperty = RegisterProperty<String>(p => p.SystemMetaTags);
        public static readonly PropertyInfo<Boolean> AvailToGuestProperty = RegisterProperty<Boolean>(p => p.AvailToGuest);
        /// <summary>
        /// RevTentExp, RevRecExp, RevAdjTime and RevAdjExp are nullable Decimals stored
        /// independently of RevTent, RevRec and RevAdj above. Nothing here sums or splits one set
        /// into the other.
        /// </summary>
        public static readonly PropertyInfo<Decimal?> RevTentExpProperty = RegisterProperty<Decimal?>(p => p.RevTentExp);
        public static readonly PropertyInfo<Decimal?> RevRecExpProperty = RegisterProperty<Decimal?>(p => p.RevRecExp);
        public static readonly PropertyInfo<Decimal?> RevAdjTimeProperty = RegisterProperty<Decimal?>(p => p.RevAdjTime);
        public static readonly PropertyInfo<Decimal?> RevAdjExpProperty = RegisterProperty<Decimal?>(p => p.RevAdjExp);
        /// <summary>
        /// The rollup forecast dates use SmartDate, so they can be empty. The remaining hours, days
        /// and FTE that follow are nullable Decimals, in the same shape as the baseline and actual
        /// trios.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> RollupForecastStartProperty = RegisterProperty<SmartDate>(p => p.RollupForecastStart);
        public static readonly PropertyInfo<SmartDate> RollupForecastFinishProperty = RegisterProperty<SmartDate>(p => p.RollupForecastFinish);
        public static readonly PropertyInfo<Decimal?> RollupRemainingHoursProperty = RegisterProperty<Decimal?>(p => p.RollupRemainingHours);
        public static readonly PropertyInfo<Decimal?> RollupRemainingDaysProperty = RegisterProperty<Decimal?>(p => p.RollupRemainingDays);
        public static readonly PropertyInfo<Decimal?> RollupRemainingFteProperty = RegisterProperty<Decimal?>(p => p.RollupRemainingFTE);
        public static readonly PropertyInfo<IdentityField<Guid?>> OpportunityIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.OpportunityId);
        public static readonly PropertyInfo<Boolean> AllowTaskExpensesProperty = RegisterProperty<Boolean>(p => p.AllowTaskExpenses);
        /// <summary>
        /// Phase and ProposedPhase, registered a few fields apart, are both nullable
        /// IdentityField&lt;Guid?&gt; values. Either can be null independently of the other.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> PhaseProperty = RegisterProperty<IdentityField<Guid?>>(p => p.Phase);
        public static readonly PropertyInfo<Boolean> MSpUpdateStatusProperty = RegisterProperty<Boolean>(p => p.MSPUpdateStatus);
        public static readonly PropertyInfo<SmartDate> RollupLastDateProperty = RegisterProperty<SmartDate>(p => p.RollupLastDate);
        public static readonly PropertyInfo<SmartDate> RollupFiscalPeriodLastDateProperty = RegisterProperty<SmartDate>(p => p.RollupFiscalPeriodLastDate);
        public static readonly PropertyInfo<Boolean> ProjectAllocationProperty = RegisterProperty<Boolean>(p => p.ProjectAllocation);
        public static readonly PropertyInfo<IdentityField<Guid?>> ProposedPhaseProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ProposedPhase);
        /// <summary>
        /// The three CoMgr flags and the three SumMgr flags after them are six independent
        /// Booleans. Each permission is stored on its own, and none implies another.
        /// </summary>
        public static readonly PropertyInfo<Boolean> CoMgrAssignSumTaskProperty = RegisterProperty<Boolean>(p => p.CoMgrAssignSumTask);
        public static readonly PropertyInfo<Boolean> CoMgrAddNewTaskProperty = RegisterProperty<Boolean>(p => p.CoMgrAddNewTask);
        public static readonly PropertyInfo<Boolean> CoMgrDeleteTaskProperty = RegisterProperty<Boolean>(p => p.CoMgrDeleteTask);
        public static readonly PropertyInfo<Boolean> SumMgrEditTaskProperty = RegisterProperty<Boolean>(p => p.SumMgrEditTask);
        public static readonly PropertyInfo<Boolean> SumMgrAddNewTaskProperty = RegisterProperty<Boolean>(p => p.SumMgrAddNewTask);
        public static readonly PropertyInfo<Boolean> SumMgrDeleteTaskProperty = RegisterProperty<Boolean>(p => p.SumMgrDeleteTask);
        /// <summary>
        /// CostCenterId wraps a non-nullable Guid, so it can't hold null, unlike OpportunityId and
        /// the other Guid? identity fields.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CostCenterIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CostCenterId);
        public static readonly PropertyInfo<Boolean> AllowCreateSubProjectProperty = RegisterProperty<Boolean>(p => p.AllowCreateSubProject);
        public static readonly PropertyInfo<Boolean> DisplaySubProjectProperty = RegisterProperty<Boolean>(p => p.DisplaySubProject);
        public static readonly PropertyInfo<Boolean> IncludePlannedInRollupProperty = RegisterProperty<Boolean>(p => p.IncludePlannedInRollup);
        public static readonly PropertyInfo<Boolean> InheritProjectManagerProperty = RegisterProperty<Boolean>(p => p.InheritProjectManager);
        public static readonly PropertyInfo<Boolean> MSpNonWorkingDayNotSyncProperty = RegisterProperty<Boolean>(p => p.MSPNonWorkingDayNotSync);
        /// <summary>
        /// MSpStartDate is a SmartDate, so it can be empty. It sits between Boolean flags that are
        /// stored separately from it.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> MSpStartDateProperty = RegisterProperty<SmartDate>(p => p.MSPStartDate);
        public static readonly PropertyInfo<Boolean> SystemNonWorkingDayChangedProperty = RegisterProperty<Boolean>(p => p.SystemNonWorkingDayChanged);
        public static readonly PropertyInfo<Boolean> DisableRequestRestrictionProperty = RegisterProperty<Boolean>(p => p.DisableRequestRestriction);
        public static readonly PropertyInfo<String> MSpcomAddinVersionProperty = RegisterProperty<String>(p => p.MSPCOMAddinVersion);
        /// <summary>
        /// BaselineID is a bare nullable Guid, neither wrapped in IdentityField nor non-nullable.
        /// Callers can test it for null directly.
        /// </summary>
        public static readonly PropertyInfo<Guid?> BaselineIdProperty = RegisterProperty<Guid?>(p => p.BaselineID);
        public static readonly PropertyInfo<Boolean> AllowCoMgrSaveBaselinesProperty = RegisterProperty<Boolean>(p => p.AllowCoMgrSaveBaselines);
        public static readonly PropertyInfo<Boolean> AllowSumMgrSaveBaselinesProperty = RegisterProperty<Boolean>(p => p.AllowSumMgrSaveBaselines);
        public static readonly PropertyInfo<Boolean> AllowSblwoUppTskProperty = RegisterProperty<Boolean>(p => p.AllowSBLWOUppTSK);
        /// <summary>
        /// EngagementStatus and EngagementBillable are registered on the project as their own
        /// properties, separate from ProjectStatus and Billable above.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<String>> EngagementStatusProperty = RegisterProperty<IdentityField<String>>(p => p.EngagementStatus);
        public static readonly PropertyInfo<Boolean> EngagementBillableProperty = RegisterProperty<Boolean>(p => p.EngagementBillable);
        public static readonly PropertyInfo<Boolean> AllowPrjMgrBillContactProperty = RegisterProperty<Boolean>(p => p.AllowPrjMgrBillContact);
        public static readonly PropertyInfo<Boolean> AllowProjectOverrideProperty = RegisterProperty<Boolean>(p => p.AllowProjectOverride);
        /// <summary>
        /// ManagerId wraps a non-nullable Guid.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ManagerIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ManagerId);
        public static readonly PropertyInfo<String> FPBillingOfficeDescriptionProperty = RegisterProperty<String>(p => p.FPBillingOfficeDescription);
        /// <summary>
        /// FPBillingOfficeId and AwardedToCompetitorId are bare non-nullable Guids, so they can
        /// never be null. The billing office description is a separate string.
        /// </summary>
        public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(p => p.FPBillingOfficeId);
        public static readonly PropertyInfo<Guid> AwardedToCompetitorIdProperty = RegisterProperty<Guid>(p => p.AwardedToCompetitorId);
        public static readonly PropertyInfo<Boolean> EnableProjectTimeApprovalProperty = RegisterProperty<Boolean>(p => p.EnableProjectTimeApproval);
        public static readonly PropertyInfo<Boolean> RequestAccessProperty = RegisterProperty<Boolean>(p => p.RequestAccess);
        public static readonly PropertyInfo<Boolean> EngAvailOnRequestProperty = RegisterProperty<Boolean>(p => p.EngAvailOnRequest);
        /// <summary>
        /// UseAddress is an Int32. It is followed by three address blocks (Business, Home and
        /// Other) that share one shape: three address lines, a city string, a province as
        /// IdentityField&lt;Guid&gt;, a country as IdentityField&lt;String&gt;, and a postal
        /// string.
        /// </summary>
        public static readonly PropertyInfo<Int32> UseAddressProperty = RegisterProperty<Int32>(p => p.UseAddress);
        public static readonly PropertyInfo<String> BusinessAddressProperty = RegisterProperty<String>(p => p.BusinessAddress);
        public static readonly PropertyInfo<String> BusinessAddressLine2Property = RegisterProperty<String>(p => p.BusinessAddressLine2);
        public static readonly PropertyInfo<String> BusinessAddressLine3Property = RegisterProperty<String>(p => p.BusinessAddressLine3);
        public static readonly PropertyInfo<String> BusinessCityProperty = RegisterProperty<String>(p => p.BusinessCity);
        public static readonly PropertyInfo<IdentityField<Guid>> BusinessProvinceProperty = RegisterProperty<IdentityField<Guid>>(p => p.BusinessProvince);
        public static readonly PropertyInfo<IdentityField<String>> BusinessCountryIdProperty = RegisterProperty<IdentityField<String>>(p => p.BusinessCountryId);
        public static readonly PropertyInfo<String> BusinessPostalProperty = RegisterProperty<String>(p => p.BusinessPostal);
        /// <summary>
        /// The Home block repeats the Business block's field types one for one.
        /// </summary>
        public static readonly PropertyInfo<String> HomeAddressProperty = RegisterProperty<String>(p => p.HomeAddress);
        public static readonly PropertyInfo<String> HomeAddressLine2Property = RegisterProperty<String>(p => p.HomeAddressLine2);
        public static readonly PropertyInfo<String> HomeAddressLine3Property = RegisterProperty<String>(p => p.HomeAddressLine3);
        public static readonly PropertyInfo<String> HomeCityProperty = RegisterProperty<String>(p => p.HomeCity);
        public static readonly PropertyInfo<IdentityField<Guid>> HomeProvinceProperty = RegisterProperty<IdentityField<Guid>>(p => p.HomeProvince);
        public static readonly PropertyInfo<IdentityField<String>> HomeCountryIdProperty = RegisterProperty<IdentityField<String>>(p => p.HomeCountryId);
        public static readonly PropertyInfo<String> HomePostalProperty = RegisterProperty<String>(p => p.HomePostal);
        /// <summary>
        /// The Other block repeats the same field types as the Business and Home blocks.
        /// </summary>
        public static readonly PropertyInfo<String> OtherAddressProperty = RegisterProperty<String>(p => p.OtherAddress);
        public static readonly PropertyInfo<String> OtherAddressLine2Property = RegisterProperty<String>(p => p.OtherAddressLine2);
        public static readonly PropertyInfo<String> OtherAddressLine3Property = RegisterProperty<String>(p => p.OtherAddressLine3);
        public static readonly PropertyInfo<String> OtherCityProperty = RegisterProperty<String>(p => p.OtherCity);
        public static readonly PropertyInfo<IdentityField<Guid>> OtherProvinceProperty = RegisterProperty<IdentityField<Guid>>(p => p.OtherProvince);
        public static readonly PropertyInfo<IdentityField<String>> OtherCountryIdProperty = RegisterProperty<IdentityField<String>>(p => p.OtherCountryId);
        public static readonly PropertyInfo<String> OtherPostalProperty = RegisterProperty<String>(p => p.OtherPostal);
        /// <summary>
        /// BudgetId and BudgetCreatedBy are bare non-nullable Guids, unlike CreatedBy, which is
        /// wrapped in IdentityField.
        /// </summary>
        public static readonly PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(p => p.BudgetId);
        public static readonly PropertyInfo<Boolean> AllowEditToAllProperty = RegisterProperty<Boolean>(p => p.AllowEditToAll);
        public static readonly PropertyInfo<Boolean> AvailableToAllProperty = RegisterProperty<Boolean>(p => p.AvailableToAll);
        public static readonly PropertyInfo<Guid> BudgetCreatedByProperty = RegisterProperty<Guid>(p => p.BudgetCreatedBy);
        /// <summary>
        /// RequestId, ParentTaskTaskAssignmentId and, further down, SessionRequestId are
        /// non-nullable Guids, so none of them can hold null.
        /// </summary>
        public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(p => p.RequestId);
        public static readonly PropertyInfo<Guid> ParentTaskTaskAssignmentIdProperty = RegisterProperty<Guid>(p => p.ParentTaskTaskAssignmentId);
        /// <summary>
        /// The flags from here through UpdateInheritManager are independent Booleans. Each one is
        /// stored separately from the property whose name it echoes, such as
        /// UpdateDisplaySubProject alongside DisplaySubProject.
        /// </summary>
        public static readonly PropertyInfo<Boolean> ChangeAllChildrenForStatusingProperty = RegisterProperty<Boolean>(p => p.ChangeAllChildrenForStatusing);
        public static readonly PropertyInfo<Boolean> UpdateDisplaySubProjectProperty = RegisterProperty<Boolean>(p => p.UpdateDisplaySubProject);
        public static readonly PropertyInfo<Boolean> LockedTasksProperty = RegisterProperty<Boolean>(p => p.LockedTasks);
        /// <summary>
        /// The registered type is Boolean, so this property accepts and returns only true or false.
        /// </summary>
        public static readonly PropertyInfo<Boolean> TaskBillableChangedDateProperty = RegisterProperty<Boolean>(p => p.TaskBillableChangedDate);
        public static readonly PropertyInfo<Boolean> UpdateIncludePlannedProperty = RegisterProperty<Boolean>(p => p.UpdateIncludePlanned);
        public static readonly PropertyInfo<Boolean> UpdateAllowSblwoUppTskProperty = RegisterProperty<Boolean>(p => p.UpdateAllowSBLWOUppTSK);
        public static readonly PropertyInfo<Boolean> UpdateInheritManagerProperty = RegisterProperty<Boolean>(p => p.UpdateInheritManager);
        public static readonly PropertyInfo<Boolean> IgnoreProductProperty = RegisterProperty<Boolean>(p => p.IgnoreProduct);
        public static readonly PropertyInfo<Boolean> CriticalPathProperty = RegisterProperty<Boolean>(p => p.CriticalPath);
        public static readonly PropertyInfo<Boolean> ForceProjectStatusProperty = RegisterProperty<Boolean>(p => p.ForceProjectStatus);
        /// <summary>
        /// Each XML-named property is registered as a plain String. The registration neither parses
        /// nor checks the text, so any string, including null, can be stored.
        /// </summary>
        public static readonly PropertyInfo<String> ExpenseResourceXmlProperty = RegisterProperty<String>(p => p.ExpenseResourceXML);
        public static readonly PropertyInfo<String> ObjectivesXmlProperty = RegisterProperty<String>(p => p.ObjectivesXML);
        public static readonly PropertyInfo<String> ViewersXmlProperty = RegisterProperty<String>(p => p.ViewersXML);
        public static readonly PropertyInfo<String> EditorsXmlProperty = RegisterProperty<String>(p => p.EditorsXML);
        public static readonly PropertyInfo<String> ProjectTeamXmlProperty = RegisterProperty<String>(p => p.ProjectTeamXML);
        public static readonly PropertyInfo<String> QualificationXmlProperty = RegisterProperty<String>(p => p.QualificationXML);
        public static readonly PropertyInfo<Guid> SessionRequestIdProperty = RegisterProperty<Guid>(p => p.SessionRequestId);
        /// <summary>
        /// The six Restrict flags cover three levels (time, task and task assignment) crossed with
        /// two aspects (planned dates and planned efforts). Each combination is its own Boolean.
        /// </summary>
        public static readonly PropertyInfo<Boolean> RestrictTimePlannedDatesProperty = RegisterProperty<Boolean>(p => p.RestrictTimePlannedDates);
        public static readonly PropertyInfo<Boolean> RestrictTimePlannedEffortsProperty = RegisterProperty<Boolean>(p => p.RestrictTimePlannedEfforts);
        public static readonly PropertyInfo<Boolean> RestrictTaskPlannedDatesProperty = RegisterProperty<Boolean>(p => p.RestrictTaskPlannedDates);
        public static readonly PropertyInfo<Boolean> RestrictTaskPlannedEffortsProperty = RegisterProperty<Boolean>(p => p.RestrictTaskPlannedEfforts);
        public static readonly PropertyInfo<Boolean> RestrictTaskAssignmentPlannedDatesProperty = RegisterProperty<Boolean>(p => p.RestrictTaskAssignmentPlannedDates);
        public static readonly PropertyInfo<Boolean> RestrictTaskAssignmentPlannedEffortsProperty = RegisterProperty<Boolean>(p => p.RestrictTaskAssignmentPlannedEfforts);
        /// <summary>
        /// The attribute marks only the next field as not CLS-compliant. CLS-compliance checks and
        /// guarantees for that member are set aside, and the other registrations are unaffected.
        /// </summary>
        [CLSCompliant(false)]
        public static readonly PropertyInfo<Boolean> EngagementSplitBillingProperty = RegisterProperty<Boolean>(p => p.EngagementSplitBilling);
        public static readonly PropertyInfo<Boolean> ServiceSchedulerEnabledProperty = RegisterProperty<Boolean>(p => p.ServiceSchedulerEnabled);
        /// <summary>
        /// OriginalServiceSchedulerEnabled is a separate Boolean from ServiceSchedulerEnabled, and
        /// nothing in this registration copies one into the other.
        /// </summary>
        public static readonly PropertyInfo<Boolean> OriginalServiceSchedulerEnabledProperty = RegisterProperty<Boolean>(p => p.OriginalServiceSchedulerEnabled);
        public static readonly PropertyInfo<Int32> WorkingDaysProperty = RegisterProperty<Int32>(p => p.WorkingDays);
        /// <summary>
        /// WorkingDays is an Int32 and ConversionToDay a non-nullable Decimal. Both default to 0
        /// until loaded or set.
        /// </summary>
        public static readonly PropertyInfo<Decimal> ConversionToDayProperty = RegisterProperty<Decimal>(p => p.ConversionToDay);
        public static readonly PropertyInfo<Boolean> ProjectTeamEnabledProperty = RegisterProperty<Boolean>(p => p.ProjectTeamEnabled);
        
        /// <summary>
        /// The collection-valued registrations start here. Each field stores a reference to the
        /// whole list object under one property, so the property reads or replaces the list as a
        /// unit.
        /// </summary>
        public static readonly PropertyInfo<ProjectAvailableToEntityList> ProjectAvailableToProperty = RegisterProperty<ProjectAvailableToEntityList>(p => p.ProjectAvailableTo);
        
        public static readonly PropertyInfo<ProjectObjectiveEntityList> ProjectObjectivesProperty = RegisterProperty<ProjectObjectiveEntityList>(p => p.ProjectObjectives);
        
        public static readonly PropertyInfo<ProjectTeamEntityList> ProjectTeamsProperty = RegisterProperty<ProjectTeamEntityList>(p => p.ProjectTeams);
        
        public static readonly PropertyInfo<ProjectExpenseResourceEntityList> ProjectExpenseResourcesProperty = RegisterProperty<ProjectExpenseResourceEntityList>(p => p.ProjectExpenseResources);
        
        public static readonly PropertyInfo<ProductAssociateEntityList> ProductAssociatesProperty = RegisterProperty<ProductAssociateEntityList>(p => p.ProductAssociates);
        
        /// <summary>
        /// These lists are registered the same way as the entity lists above. Their type names
        /// differ, but the registration treats them no differently.
        /// </summary>
        public static readonly PropertyInfo<PortfolioMemberInfoList> PortfolioMembersProperty = RegisterProperty<PortfolioMemberInfoList>(p => p.PortfolioMembers);
        
        public static readonly PropertyInfo<MaterialInfoList> MaterialsProperty = RegisterProperty<MaterialInfoList>(p => p.Materials);
        
        public static readonly PropertyInfo<KnowledgeManagementAttachmentList> KnowledgeManagementAttachmentsProperty = RegisterProperty<KnowledgeManagementAttachmentList>(p => p.KnowledgeManagementAttachments);
        
        /// <summary>
        /// CoManageMembers and OriginatingRequests follow the same whole-list registration as the
        /// collections before them.
        /// </summary>
        public static readonly PropertyInfo<ProjectCoManageMemberEntityList> CoManageMembersProperty = RegisterProperty<ProjectCoManageMemberEntityList>(p => p.CoManageMembers);
        
        public static readonly PropertyInfo<OriginatingRequestInfoList> OriginatingRequestsProperty = RegisterProperty<OriginatingRequestInfoList>(p => p.OriginatingRequests);
        
        /// <summary>
        /// This is the only child here typed as a single entity rather than a list. The Project.
        /// qualifier resolves through the enclosing Albezo.BusinessServices namespace to this same
        /// Project namespace.
        /// </summary>
        public static readonly PropertyInfo<Project.ProjectTaxationEntity> ProjectTaxationProperty = RegisterProperty<Project.ProjectTaxationEntity>(p => p.ProjectTaxation);

        public static readonly PropertyInfo<ProjectDependencyInfoList> DependenciesProperty = RegisterProperty<ProjectDependencyInfoList>(p => p.Dependencies);

        /// <summary>
        /// The archived lists are registered as ordinary properties of their list types, the same
        /// way as the other collections.
        /// </summary>
        public static readonly PropertyInfo<ProjectAndParentArchivedList> ProjectAndParentArchivedProperty = RegisterProperty<ProjectAndParentArchivedList>(p => p.ProjectAndParentArchived);

        public static readonly PropertyInfo<SubProjectArchivedList> SubProjectArchivedProperty = RegisterProperty<SubProjectArchivedList>(p => p.SubProjectArchived);

        public static readonly PropertyInfo<TeamFolderEntityList> TeamFoldersProperty = RegisterProperty<TeamFolderEntityList>(p => p.TeamFolders);

        /// <summary>
        /// The lambda parameter is named c rather than p. The name has no effect, because only the
        /// member access inside the lambda determines the registered property.
        /// </summary>
        public static readonly PropertyInfo<ProjectSplitBillOverrideEntityList> SplitBillOverridesProperty = RegisterProperty<ProjectSplitBillOverrideEntityList>(c => c.SplitBillOverrides);
        #endregion
    }
}
