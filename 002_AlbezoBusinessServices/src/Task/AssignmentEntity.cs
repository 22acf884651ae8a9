/*
 * Represents one resource assignment of a task as a CSLA child business object. It loads from a
 * data reader or from its parent TaskEntity's defaults, keeps planned, remaining, percent-complete
 * and status figures in step inside PropertyHasChanged, validates them with nested rule classes,
 * and writes itself as an assignment XML element under a node its parent supplies. The effort unit
 * and interface mode come from ancestors two and four levels up. PropertyHasChanged and
 * ValidateRemainingEffortRule share the _enableOnPropertyChange flag to stop their own sets from
 * recursing. OriginalValues, refilled after each create or fetch, is the baseline the
 * change-detecting rules compare against.
 */
using Albezo.BusinessServices.ConfigurableFields.DataController;
namespace Albezo.BusinessServices.Task
{
    using System;
    using Csla;
    using Csla.Core;
    using System.Xml.Linq;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using System.Data;
    using System.Transactions;
    using Albezo.CommonServices.BO.DataTypes;
    using Albezo.CommonServices.MetaDataV2;
    using System.Data.SqlClient;
    using System.Xml;
    using System.Collections.Generic;
    using System.Linq;
    using Albezo.CommonServices.Shared.CommandObjects;
    using Albezo.CommonServices.BO.Rules;
    using Albezo.CommonServices.Shared;
    using Albezo.CommonServices.BO.Globalization;

    /// <summary>
    /// Business object class for TaskAssignmentEntity
    /// </summary>
    [Serializable()]
    public class AssignmentEntity : CPBusinessBase<AssignmentEntity>, IMetadata, IReset
    {
        /// <summary>
        /// Is Enable On Property Change
        /// </summary>
        private bool _enableOnPropertyChange = true;

        #region Properties

        #region Public Properties

        /// <summary>
        /// Gets TaskId
        /// </summary>
        public System.Guid TaskId
        {
            // Read-only to callers. It is loaded from the parent task in
            // LoadDefalutPropertiesByTask or from the TaskId column in Fetch.
            // ValidateBillingRoleChange passes it to TaskCommand.GetLastBillingRoleEffectiveDate,
            // so an assignment without it cannot look up its billing history.
            get { return this.ReadProperty(TaskIdProperty); }
        }

        /// <summary>
        /// TaskCreationDate.
        /// </summary>
        public SmartDate CreatedOn
        {
            get { return this.ReadProperty(CreatedOnProperty); }
            set { this.SetProperty(CreatedOnProperty, value); }
        }

        /// <summary>
        /// TaskCreatedBy.
        /// </summary>
        public IdentityField<System.Guid> CreatedBy
        {
            get { return this.ReadProperty(CreatedByProperty); }
            set { this.SetProperty(CreatedByProperty, value); }
        }
        
        /// <summary>
        /// TaskUpdatedOn.
        /// </summary>
        public SmartDate UpdatedOn
        {
            get { return this.ReadProperty(UpdatedOnProperty); }
            set { this.SetProperty(UpdatedOnProperty, value); }
        }

        /// <summary>
        /// TaskUpdated By.
        /// </summary>
        public IdentityField<System.Guid?> UpdatedBy
        {
            get { return this.ReadProperty(UpdatedByProperty); }
            set { this.SetProperty(UpdatedByProperty, value); }
        }

        /// <summary>
        /// Gets TaskGWG.
        /// </summary>
        public IdentityField<System.Guid> GlobalWorkgroup
        {
            // Read-only, and only Fetch loads it, from the GlobalWorkGroupId and
            // GlobalWorkgroupName columns. A newly created assignment keeps the type's default
            // here because LoadDefalutPropertiesByTask does not copy it from the task.
            get { return this.ReadProperty(GlobalWorkgroupProperty); }
        }

        /// <summary>
        /// Gets TaskWorkgroup.
        /// </summary>
        public IdentityField<System.Guid> Workgroup
        {
            // Loaded only in Fetch from the WorkGroupId and WorkgroupName columns. It has no
            // setter, so callers cannot move an assignment to another workgroup through this
            // object.
            get { return this.ReadProperty(WorkgroupProperty); }
        }

        /// <summary>
        /// Gets or Sets TaskAssignedResource.
        /// </summary>
        public IdentityField<System.Guid> Resource
        {
            // The resource id feeds the working-day counts in ValidatePlannedInfoRule and
            // ValidateRemainingEffortRule and is serialized as resourceid. On an existing
            // assignment, ValidateResourceIdChangedRule rejects a new resource whenever the
            // fetched resource was non-empty.
            get { return this.ReadProperty(ResourceProperty); }
            set { this.SetProperty(ResourceProperty, value); }
        }

        /// <summary>
        /// Gets or Sets TaskBillingRole'.
        /// </summary>
        public IdentityField<System.Guid?> BillingRole
        {
            // On an existing assignment in the WorkManager interface, changing this requires a
            // later BillingRoleEffectiveDate (see ValidateBillingRoleChange). SerializeItem then
            // adds an assignmenthistory element that carries the previous role taken from
            // OriginalValues.
            get { return this.ReadProperty(BillingRoleProperty); }
            set { this.SetProperty(BillingRoleProperty, value); }
        }

        /// <summary>
        /// Gets or Sets TaskStatus.
        /// </summary>
        public AssignmentStatus Status
        {
            // Setting this through the setter runs the Status branch of PropertyHasChanged. That
            // branch forces PercentComplete and RemainingHours to 100/0 or 99/1 and may switch the
            // parent task's Completed flag.
            get { return this.ReadProperty(StatusProperty); }
            set { this.SetProperty(StatusProperty, value); }
        }

        /// <summary>
        /// Gets ResourceType.
        /// </summary>
        public string ResourceType
        {
            // Loaded only by Fetch from the ResourceType column. It is a plain string and is not
            // checked against any list here.
            get { return this.ReadProperty(ResourceTypeProperty); }
        }

        /// <summary>
        /// Gets TimeExist.
        /// </summary>
        public bool TimeExists
        {
            get { return this.ReadProperty(TimeExistsProperty); }
        }

        /// <summary>
        /// Gets ExpenseExist.
        /// </summary>
        public bool ExpenseExists
        {
            get { return this.ReadProperty(ExpenseExistsProperty); }
        }

        /// <summary>
        /// Gets TaskUpdateWAFlag.
        /// </summary>
        public bool AutoTask
        {
            // Read-only flag filled from the AutoTask column in Fetch. New assignments keep the
            // default because the task defaults do not include it.
            get { return this.ReadProperty(AutoTaskProperty); }
        }

        /// <summary>
        /// Gets AccessibleResource.
        /// </summary>
        public bool AccessibleResource
        {
            get { return this.ReadProperty(AccessibleResourceProperty); }
        }

        /// <summary>
        /// Gets or Sets AllowAsgWorkCodeOverride.
        /// </summary>
        public bool AllowAsgWorkCodeOverride
        {
            get { return this.ReadProperty(AllowAsgWorkCodeOverrideProperty); }
            set { this.SetProperty(AllowAsgWorkCodeOverrideProperty, value); }
        }

        /// <summary>
        /// Gets or Sets AllowAsgLocationOverride.
        /// </summary>
        public bool AllowAsgLocationOverride
        {
            get { return this.ReadProperty(AllowAsgLocationOverrideProperty); }
            set { this.SetProperty(AllowAsgLocationOverrideProperty, value); }
        }

        /// <summary>
        /// Gets PlannedResource.
        /// </summary>
        public bool PlannedResource
        {
            get { return this.ReadProperty(PlannedResourceProperty); }
        }

        /// <summary>
        /// Gets or Sets Locked.
        /// </summary>
        public bool Locked
        {
            // Seeded from the task's Locked value on create and from the Locked column on fetch.
            // It is serialized back as the locked attribute in its Boolean string form.
            get { return this.ReadProperty(LockedProperty); }
            set { this.SetProperty(LockedProperty, value); }
        }

        /// <summary>
        /// Gets or Sets ActualStart.
        /// </summary>
        public System.Nullable<SmartDate> ActualStart
        {
            // A null value and an empty SmartDate both count as no date. SerializeItem writes an
            // empty actualstart attribute for either case, and ValidateForecastDate compares this
            // date with ForecastFinish only when it is set and is not DateTime.MinValue.
            get { return this.ReadProperty(ActualStartProperty); }
            set { this.SetProperty(ActualStartProperty, value); }
        }

        /// <summary>
        /// Gets or Sets ActualFinish.
        /// </summary>
        public System.Nullable<SmartDate> ActualFinish
        {
            get { return this.ReadProperty(ActualFinishProperty); }
            set { this.SetProperty(ActualFinishProperty, value); }
        }

        /// <summary>
        /// Gets ActualHours.
        /// </summary>
        public System.Nullable<decimal> ActualHours
        {
            // Loaded only by Fetch. A null counts as zero in the recalculations. The
            // PercentComplete branch of PropertyHasChanged tests ActualHours > 0 to choose its
            // formula even when the tree's unit is days or FTEs; only the actual amount it uses in
            // the arithmetic follows the unit.
            get { return this.ReadProperty(ActualHoursProperty); }
        }

        /// <summary>
        /// Gets ActualDays.
        /// </summary>
        public System.Nullable<decimal> ActualDays
        {
            get { return this.ReadProperty(ActualDaysProperty); }
        }

        /// <summary>
        /// Gets ActualFTEs.
        /// </summary>
        public System.Nullable<decimal> ActualFTEs
        {
            get { return this.ReadProperty(ActualFtEsProperty); }
        }

        /// <summary>
        /// Gets or Sets ForecastStart.
        /// </summary>
        public SmartDate ForecastStart
        {
            // Changing it makes CSLA re-run the rules attached to ForecastFinish through the
            // Dependency rule added in AddRules. New assignments start with the same value as
            // PlannedStart.
            get { return this.ReadProperty(ForecastStartProperty); }
            set { this.SetProperty(ForecastStartProperty, value); }
        }

        /// <summary>
        /// Gets or Sets ForecastFinish.
        /// </summary>
        public SmartDate ForecastFinish
        {
            // ValidateForecastDate and ValidateIsForcastFieldsUpdatable compare it against its
            // OriginalValues snapshot. Only edits made after the last SetupPropertyTracking call
            // count as changes.
            get { return this.ReadProperty(ForecastFinishProperty); }
            set { this.SetProperty(ForecastFinishProperty, value); }
        }

        /// <summary>
        /// Gets or Sets PercentComplete.
        /// </summary>
        public System.Nullable<decimal> PercentComplete
        {
            // Setting it runs the PercentComplete branch of PropertyHasChanged. Outside
            // WorkManager that branch recomputes the remaining effort in the tree's unit, and in
            // every interface it moves Status to or from Completed.
            get { return this.ReadProperty(PercentCompleteProperty); }
            set { this.SetProperty(PercentCompleteProperty, value); }
        }

        /// <summary>
        /// Gets or Sets RemainingHours.
        /// </summary>
        public decimal RemainingHours
        {
            // Unlike RemainingDays and RemainingFTEs, this one is not nullable. Setting it
            // recalculates PercentComplete. When the tree uses days or FTEs,
            // ValidateRemainingEffortRule overwrites it from those figures, so in those modes it
            // mirrors them.
            get { return this.ReadProperty(RemainingHoursProperty); }
            set { this.SetProperty(RemainingHoursProperty, value); }
        }

        /// <summary>
        /// Gets or Sets RemainingDays.
        /// </summary>
        public System.Nullable<decimal> RemainingDays
        {
            // When the tree's unit is days, PropertyHasChanged and ValidateRemainingEffortRule
            // read it with .Value. It is expected to hold a value in that mode.
            get { return this.ReadProperty(RemainingDaysProperty); }
            set { this.SetProperty(RemainingDaysProperty, value); }
        }

        /// <summary>
        /// Gets or Sets RemainingFTEs.
        /// </summary>
        public System.Nullable<decimal> RemainingFTEs
        {
            // Used only when the unit is FTEs. ValidateRemainingEffortRule multiplies it by the
            // remaining working days and hours per day to refresh RemainingHours.
            get { return this.ReadProperty(RemainingFtEsProperty); }
            set { this.SetProperty(RemainingFtEsProperty, value); }
        }

        /// <summary>
        /// Gets or Sets ChangeDate.
        /// </summary>
        public System.Nullable<SmartDate> ChangeDateProperty
        {
            // The names are swapped compared with every other property here: the static
            // PropertyInfo is named ChangeDate, and this CLR property is named ChangeDateProperty.
            get { return this.ReadProperty(ChangeDate); }
            set { this.SetProperty(ChangeDate, value); }
        }

        /// <summary>
        /// Gets or Sets Priority.
        /// </summary>
        public System.Nullable<decimal> Priority
        {
            get { return this.ReadProperty(PriorityProperty); }
            set { this.SetProperty(PriorityProperty, value); }
        }

        /// <summary>
        /// Gets or Sets ManagerComment.
        /// </summary>
        public string ManagerComment
        {
            get { return this.ReadProperty(ManagerCommentProperty); }
            set { this.SetProperty(ManagerCommentProperty, value); }
        }

        /// <summary>
        /// Gets or Sets ResourceComment.
        /// </summary>
        public string UserComment
        {
            // Backed by the registered field ResourceCommentProperty, not by one named after
            // UserComment. Code that refers to the field must use that name.
            get { return this.ReadProperty(ResourceCommentProperty); }
            set { this.SetProperty(ResourceCommentProperty, value); }
        }

        /// <summary>
        /// Gets or Sets Statused.
        /// </summary>
        public bool Statused
        {
            get { return this.ReadProperty(StatusedProperty); }
            set { this.SetProperty(StatusedProperty, value); }
        }

        /// <summary>
        /// Gets or Sets StatusDate.
        /// </summary>
        public SmartDate StatusDate
        {
            get { return this.ReadProperty(StatusDateProperty); }
            set { this.SetProperty(StatusDateProperty, value); }
        }

        /// <summary>
        /// Gets or Sets DefaultTask.
        /// </summary>
        public bool DefaultTask
        {
            get { return this.ReadProperty(DefaultTaskProperty); }
            set { this.SetProperty(DefaultTaskProperty, value); }
        }

        /// <summary>
        /// Gets or Sets MSPProjectID.
        /// </summary>
        public System.Nullable<int> MSPProjectId
        {
            get { return this.ReadProperty(MspProjectIdProperty); }
            set { this.SetProperty(MspProjectIdProperty, value); }
        }

        /// <summary>
        /// Gets or Sets MSPAssignmentUniqueID.
        /// </summary>
        public System.Nullable<int> MSPAssignmentUniqueId
        {
            get { return this.ReadProperty(MspAssignmentUniqueIdProperty); }
            set { this.SetProperty(MspAssignmentUniqueIdProperty, value); }
        }

        /// <summary>
        /// Gets or Sets PlannedHours.
        /// </summary>
        public decimal PlannedHours
        {
            // For a new, attached assignment, setting any planned figure copies the planned value
            // of the tree's unit into the matching remaining figure. ValidatePlannedInfoRule also
            // derives this value from PlannedDays or PlannedFTEs when the tree uses those units.
            get { return this.ReadProperty(PlannedHoursProperty); }
            set { this.SetProperty(PlannedHoursProperty, value); }
        }

        /// <summary>
        /// Gets or Sets Deleted.
        /// </summary>
        public bool Deleted
        {
            // A stored flag that is separate from CSLA's IsDeleted. On create it takes the task's
            // Draft value. It is serialized as the deleted attribute, and it makes
            // ValidateBillingRoleChange and the billing-history output skip the assignment.
            get { return this.ReadProperty(DeletedProperty); }
            set { this.SetProperty(DeletedProperty, value); }
        }

        /// <summary>
        /// Gets or Sets TaskAssignmentId.
        /// </summary>
        public Guid TaskAssignmentId { get; set; }

        /// <summary>
        /// Gets or Sets CostToDate.
        /// </summary>
        public System.Nullable<decimal> CostToDate
        {
            get { return this.ReadProperty(CostToDateProperty); }
            set { this.SetProperty(CostToDateProperty, value); }
        }

        /// <summary>
        /// Gets or Sets DisplayCurrency.
        /// </summary>
        public IdentityField<string> CostCurrency
        {
            get { return ReadProperty(CostCurrencyProperty); }
            set { SetProperty(CostCurrencyProperty, value); }
        }

        /// <summary>
        /// Gets or Sets CRUpdatedOn.
        /// </summary>
        public SmartDate CRUpdatedOn
        {
            get { return this.ReadProperty(CrUpdatedOnProperty); }
            set { this.SetProperty(CrUpdatedOnProperty, value); }
        }

        /// <summary>
        /// Task Function
        /// </summary>
        public IdentityField<System.Guid?> Function
        {
            get { return this.ReadProperty(FunctionProperty); }
            set { this.SetProperty(FunctionProperty, value); }
        }

        /// <summary>
        /// Gets or Sets ResPlanningUpdated.
        /// </summary>
        public bool ResPlanningUpdated
        {
            get { return this.ReadProperty(ResPlanningUpdatedProperty); }
            set { this.SetProperty(ResPlanningUpdatedProperty, value); }
        }

        /// <summary>
        /// Gets or Sets IncludeInRD.
        /// </summary>
        public bool IncludeInRD
        {
            get { return this.ReadProperty(IncludeInRdProperty); }
            set { this.SetProperty(IncludeInRdProperty, value); }
        }

        /// <summary>
        /// Gets or Sets MSPUpdateStatus.
        /// </summary>
        public bool MSPUpdateStatus
        {
            get { return this.ReadProperty(MspUpdateStatusProperty); }
            set { this.SetProperty(MspUpdateStatusProperty, value); }
        }

        /// <summary>
        /// Gets or Sets LoadingMethod.
        /// </summary>
        public LoadingMethod LoadingMethod
        {
            // Fetch reads it from a byte column, and SerializeItem writes it back as its integer
            // value. The values CalculateDuration, SetLevelToWork, SetLoadToWork and
            // SetDurationToTime change which date checks ValidatePlannedInfoRule applies.
            get { return this.ReadProperty(LoadingMethodProperty); }
            set { this.SetProperty(LoadingMethodProperty, value); }
        }

        /// <summary>
        /// Gets or Sets SoftBooked.
        /// </summary>
        public bool SoftBooked
        {
            get { return this.ReadProperty(SoftBookedProperty); }
            set { this.SetProperty(SoftBookedProperty, value); }
        }

        /// <summary>
        /// Gets or Sets Request.
        /// </summary>
        public IdentityField<System.Guid?> Request
        {
            get { return this.ReadProperty(RequestProperty); }
            set { this.SetProperty(RequestProperty, value); }
        }

        /// <summary>
        /// Gets or Sets OpenTaskSelfAssigned.
        /// </summary>
        public bool OpenTaskSelfAssigned
        {
            get { return this.ReadProperty(OpenTaskSelfAssignedProperty); }
            set { this.SetProperty(OpenTaskSelfAssignedProperty, value); }
        }

        /// <summary>
        /// Gets or Sets PlannedStart.
        /// </summary>
        public SmartDate PlannedStart
        {
            get { return this.ReadProperty(PlannedStartProperty); }
            set { this.SetProperty(PlannedStartProperty, value); }
        }

        /// <summary>
        /// Gets or Sets PlannedFinish.
        /// </summary>
        public SmartDate PlannedFinish
        {
            get { return this.ReadProperty(PlannedFinishProperty); }
            set { this.SetProperty(PlannedFinishProperty, value); }
        }

        /// <summary>
        /// Gets or Sets Duration.
        /// </summary>
        public Int16 Duration
        {
            // In the WorkManager interface, ValidatePlannedInfoRule copies this value into
            // WorkingDays instead of asking TaskCommand to count working days between the planned
            // dates.
            get { return this.ReadProperty(DurationProperty); }
            set { this.SetProperty(DurationProperty, value); }
        }

        /// <summary>
        /// Gets or Sets ImpactedByNonWorkingDay.
        /// </summary>
        public bool ImpactedByNonWorkingDay
        {
            get { return this.ReadProperty(ImpactedByNonWorkingDayProperty); }
            set { this.SetProperty(ImpactedByNonWorkingDayProperty, value); }
        }

        /// <summary>
        /// Gets or Sets StatusNotRequired.
        /// </summary>
        public bool StatusNotRequired
        {
            // When true, ValidateIsForcastFieldsUpdatable rejects a forecast-date edit on an
            // existing assignment unless the matching planned date was changed as well.
            get { return this.ReadProperty(StatusNotRequiredProperty); }
            set { this.SetProperty(StatusNotRequiredProperty, value); }
        }

        /// <summary>
        /// Gets or Sets WorkDuration.
        /// </summary>
        public int WorkDuration
        {
            get { return this.ReadProperty(WorkDurationProperty); }
            set { this.SetProperty(WorkDurationProperty, value); }
        }

        /// <summary>
        /// Gets or Sets WorkPercentage.
        /// </summary>
        public decimal WorkPercentage
        {
            get { return this.ReadProperty(WorkPercentageProperty); }
            set { this.SetProperty(WorkPercentageProperty, value); }
        }

        /// <summary>
        /// Gets or Sets Level.
        /// </summary>
        public bool Level
        {
            get { return this.ReadProperty(LevelProperty); }
            set { this.SetProperty(LevelProperty, value); }
        }

        /// <summary>
        /// Gets or Sets Baseline.
        /// </summary>
        public IdentityField<System.Guid?> Baseline
        {
            get { return this.ReadProperty(BaselineProperty); }
            set { this.SetProperty(BaselineProperty, value); }
        }

        /// <summary>
        /// Gets or Sets BaselineStart.
        /// </summary>
        public SmartDate BaselineStart
        {
            get { return this.ReadProperty(BaselineStartProperty); }
            set { this.SetProperty(BaselineStartProperty, value); }
        }

        /// <summary>
        /// Gets or Sets BaselineFinish.
        /// </summary>
        public SmartDate BaselineFinish
        {
            get { return this.ReadProperty(BaselineFinishProperty); }
            set { this.SetProperty(BaselineFinishProperty, value); }
        }

        /// <summary>
        /// Gets or Sets BaselineHours.
        /// </summary>
        public decimal BaselineHours
        {
            get { return this.ReadProperty(BaselineHoursProperty); }
            set { this.SetProperty(BaselineHoursProperty, value); }
        }

        /// <summary>
        /// Gets or Sets BaselineResourceAssigned.
        /// </summary>
        public IdentityField<System.Guid?> BaselineResourceAssigned
        {
            get { return this.ReadProperty(BaselineResourceAssignedProperty); }
            set { this.SetProperty(BaselineResourceAssignedProperty, value); }
        }

        /// <summary>
        /// Gets or Sets CPRowId.
        /// </summary>
        public long CPRowId
        {
            get { return this.ReadProperty(CpRowIdProperty); }
            set { this.SetProperty(CpRowIdProperty, value); }
        }

        /// <summary>
        /// Gets or Sets ConversionToDay.
        /// </summary>
        public decimal ConversionToDay
        {
            // Hours per day, used to turn days and FTEs into hours. A value of zero or less leaves
            // the 99999.999 ceilings unscaled in both planned and remaining validation, and it
            // makes the derived hours zero.
            get { return this.ReadProperty(ConversionToDayProperty); }
            set { this.SetProperty(ConversionToDayProperty, value); }
        }

        /// <summary>
        /// Gets or Sets WorkingDays.
        /// </summary>
        public int WorkingDays
        {
            // ValidatePlannedInfoRule recomputes this each time it runs with both planned dates
            // set. The FTE conversion multiplies by this count, so a stale value gives wrong
            // planned days.
            get { return this.ReadProperty(WorkingDaysProperty); }
            set { this.SetProperty(WorkingDaysProperty, value); }
        }

        /// <summary>
        /// Gets WorkingDaysRemaining.
        /// </summary>
        private int _workingDaysRemaining;
        /// <summary>
        /// Backed by a plain field rather than a registered property, so changing it neither marks
        /// the object dirty nor raises notifications. Child_Create, Fetch and
        /// ValidateRemainingEffortRule assign it, and SerializeItem writes it as
        /// workingdaysremaining.
        /// </summary>
        public int WorkingDaysRemaining
        {
            get { return _workingDaysRemaining; }
        }

        /// <summary>
        /// Gets or Sets BaselineDays.
        /// </summary>
        public System.Nullable<decimal> BaselineDays
        {
            get { return this.ReadProperty(BaselineDaysProperty); }
            set { this.SetProperty(BaselineDaysProperty, value); }
        }

        /// <summary>
        /// Gets or Sets BaselineFTEs.
        /// </summary>
        public System.Nullable<decimal> BaselineFTEs
        {
            get { return this.ReadProperty(BaselineFtEsProperty); }
            set { this.SetProperty(BaselineFtEsProperty, value); }
        }

        /// <summary>
        /// Gets or Sets PlannedRemainingHours.
        /// </summary>
        public decimal PlannedRemainingHours
        {
            get { return this.ReadProperty(PlannedRemainingHoursProperty); }
            set { this.SetProperty(PlannedRemainingHoursProperty, value); }
        }

        /// <summary>
        /// Gets or Sets PlannedRemainingDays.
        /// </summary>
        public decimal PlannedRemainingDays
        {
            get { return this.ReadProperty(PlannedRemainingDaysProperty); }
            set { this.SetProperty(PlannedRemainingDaysProperty, value); }
        }

        /// <summary>
        /// Gets or Sets PlannedRemainingFTEs.
        /// </summary>
        public decimal PlannedRemainingFTEs
        {
            get { return this.ReadProperty(PlannedRemainingFtEsProperty); }
            set { this.SetProperty(PlannedRemainingFtEsProperty, value); }
        }

        /// <summary>
        /// Gets or Sets PlannedDays.
        /// </summary>
        public decimal PlannedDays
        {
            get { return this.ReadProperty(PlannedDaysProperty); }
            set { this.SetProperty(PlannedDaysProperty, value); }
        }

        /// <summary>
        /// Gets or Sets PlannedFTEs.
        /// </summary>
        public decimal PlannedFTEs
        {
            get { return this.ReadProperty(PlannedFtEsProperty); }
            set { this.SetProperty(PlannedFtEsProperty, value); }
        }

        /// <summary>
        /// Gets or Sets WorkingDaysUpdatedOn.
        /// </summary>
        public SmartDate WorkingDaysUpdatedOn
        {
            get { return this.ReadProperty(WorkingDaysUpdatedOnProperty); }
            set { this.SetProperty(WorkingDaysUpdatedOnProperty, value); }
        }

        /// <summary>
        /// Work Location.
        /// </summary>
        public IdentityField<System.Guid?> WorkLocation
        {
            // Setting it while recalculation is enabled reloads WorkLocationGroup through
            // TaskCommand.GetWorkCodeWorkLocationParent. That branch reads WorkLocation.Id, so the
            // IdentityField itself is expected to be non-null.
            get { return this.ReadProperty(WorkLocationProperty); }
            set { this.SetProperty(WorkLocationProperty, value); }
        }

        /// <summary>
        /// Work Code.
        /// </summary>
        public IdentityField<System.Guid?> WorkCode
        {
            // Setting it while recalculation is enabled reloads WorkCodeCategory from the parent
            // lookup for the new code's id. As with WorkLocation, the IdentityField is expected to
            // be non-null.
            get { return this.ReadProperty(WorkCodeProperty); }
            set { this.SetProperty(WorkCodeProperty, value); }
        }

        /// <summary>
        /// Gets WorkLocationGroup.
        /// </summary>
        public IdentityField<System.Guid?> WorkLocationGroup
        {
            // Has no setter. It changes only through LoadProperty: from the task defaults, from
            // the reader, or from the WorkLocation branch of PropertyHasChanged.
            get { return this.ReadProperty(WorkLocationGroupProperty); }
        }

        /// <summary>
        /// Gets WorkCodeCategory.
        /// </summary>
        public IdentityField<System.Guid?> WorkCodeCategory
        {
            get { return this.ReadProperty(WorkCodeCategoryProperty); }
        }

        /// <summary>
        /// Gets or Sets BillingRoleEffectiveDate.
        /// </summary>
        public System.Nullable<SmartDate> BillingRoleEffectiveDate
        {
            // ValidateBillingRoleChange requires this date when the billing role changes, and it
            // must be later than the last applied date. It becomes the applieddate of the history
            // element. UpdateBillingRateInfo loads it only when the reader returns a non-null
            // date.
            get { return this.ReadProperty(BillingRoleEffectiveDateProperty); }
            set { this.SetProperty(BillingRoleEffectiveDateProperty, value); }
        }

        /// <summary>
        /// Read-only rate filled only by UpdateBillingRateInfo. It is not read in Fetch and is not
        /// written by SerializeItem.
        /// </summary>
        public System.Nullable<decimal> BillingRate
        {
            get { return this.ReadProperty(BillingRateProperty); }
        }

        /// <summary>
        /// Filled together with BillingRate by UpdateBillingRateInfo. It has no setter, so it
        /// changes only through that method.
        /// </summary>
        public System.Nullable<decimal> CostRate
        {
            get { return this.ReadProperty(CostRateProperty); }
        }

        /// <summary>
        /// Gets or Sets ValidationBrokenRules.
        /// </summary>
        internal List<ValidationRule> ValidationBrokenRules
        {
            get
            {
                // The constructor loads an empty list here. Entries that other code adds are
                // turned into error, warning or information results by ValidateErrorOrWarning.
                return this.ReadProperty(ValidationBrokenRulesProperty);
            }

            set
            {
                // Replacing the list through the setter runs ValidateErrorOrWarning again, because
                // that rule is registered with this property as its primary and input property.
                // Adding to the existing list does not trigger it.
                this.SetProperty(ValidationBrokenRulesProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets RestrictTimePlannedDatesProperty.
        /// </summary>
        public bool RestrictTimePlannedDates
        {
            get
            {
                // Round-trips from the RestrictTimePlannedDates column to the
                // restricttimeplanneddates attribute written by SerializeItem.
                return this.ReadProperty(RestrictTimePlannedDatesProperty);
            }

            set
            {
                this.SetProperty(RestrictTimePlannedDatesProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets RestrictTimePlannedEfforts.
        /// </summary>
        public bool RestrictTimePlannedEfforts
        {
            get
            {
                // Round-trips from the RestrictTimePlannedEfforts column to the
                // restricttimeplannedefforts attribute.
                return this.ReadProperty(RestrictTimePlannedEffortsProperty);
            }

            set
            {
                this.SetProperty(RestrictTimePlannedEffortsProperty, value);
            }
        }

        /// <summary>
        /// Gets or Sets TaskRestriction.
        /// </summary>
        public bool TaskRestriction
        {
            get
            {
                // Loaded in Fetch from the TaskRestriction column. It is not one of the attributes
                // SerializeItem writes.
                return this.ReadProperty(TaskRestrictionProperty);
            }

            set
            {
                this.SetProperty(TaskRestrictionProperty, value);
            }
        }

        /// <summary>
        /// Gets User Interface Version
        /// </summary>
        internal UserInterface UserInterface
        {
            get
            {
                // Falls back to Classic when the assignment is not attached to a list, or the list
                // is not attached to a task. Otherwise it reads the grandparent, which must be a
                // TaskEntity or the cast throws.
                if (this.Parent == null || this.Parent.Parent == null)
                {
                    return UserInterface.Classic;
                }
                else
                {
                    return ((TaskEntity)this.Parent.Parent).UserInterface;
                }
            }
        }

        /// <summary>
        /// Gets TaskTree.
        /// </summary>
        internal TaskTreeEntity TaskTree
        {
            get
            {
                // Walks four parent levels up and returns null if any link is missing. Callers
                // that read PNDUnit through it rely on the assignment being fully attached.
                if (this.Parent == null || this.Parent.Parent == null || this.Parent.Parent.Parent == null ||
                     this.Parent.Parent.Parent.Parent == null)
                {
                    return null;
                }
                else
                {
                    return (TaskTreeEntity)this.Parent.Parent.Parent.Parent;
                }
            }
        }

        #endregion

        #region Public Method

        public MetaDataEntityList MetaData
        {
            get
            {
                // Builds a new MetadataCache on every access and asks it for the
                // TaskAssignmentEntity entry. The percent-complete and remaining-effort rules look
                // up their field settings in this list by field name.
                return new MetadataCache().Get("TaskAssignmentEntity");
            }
        }
        #endregion

        #endregion

        #region Constructor

        /// <summary>
        /// Constructor
        /// </summary>
        public AssignmentEntity()
        {
            // Marks the object as a CSLA child. It is then created, fetched and saved through its
            // parent's Child_* calls rather than through the data portal on its own.
            this.MarkAsChild();
            // Starts with an empty list rather than null, so ValidateErrorOrWarning has nothing to
            // report until entries are added.
            this.LoadProperty(ValidationBrokenRulesProperty, new List<ValidationRule>());
        }

        #endregion

        /// <summary>
        /// This function is called from others business objects
        /// </summary>
        /// <param name="reader">Safe data reader</param>
        /// <returns>Assignment object</returns>
        internal static AssignmentEntity GetAssignment(CPSafeDataReader reader)
        {
            // The CSLA data portal creates the object and invokes Child_Fetch with this reader.
            // The reader must be positioned on a row that holds every column Fetch reads.
            return DataPortal.FetchChild<AssignmentEntity>(reader);
        }

        #region Private Methods

        #region Load Business Rules

        /// <summary>
        /// Add Business Rules
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Base rules are added first, then the page-content-driven and fixed rules for this
            // type.
            base.AddBusinessRules();
            // Collects the page-content keys this class needs. The keys go as-is to
            // BusinessRulesLoaderCommand, and several reappear in the rule classes below, where
            // their text is looked up again with PageContentNameValueList.GetStrings.
            var workCodes = new MobileList<string>();
            workCodes.Add("99999");
            workCodes.Add("64233");
            workCodes.Add("90833");
            workCodes.Add("90834");
            workCodes.Add("96673");
            workCodes.Add("60064");
            workCodes.Add("61783");
            workCodes.Add("61784");
            workCodes.Add("96951");
            workCodes.Add("62056");
            workCodes.Add("60067");
            workCodes.Add("60068");
            workCodes.Add("60642");
            workCodes.Add("94205");
            workCodes.Add("99202");
            workCodes.Add("79783");
            workCodes.Add("79785");
            workCodes.Add("79786");
            workCodes.Add("98260");
            workCodes.Add("60216");

            // Loads the page content for those keys and the TaskAssignmentEntity metadata in one
            // command. AddRules turns its PageContent and MetaData results into rules.
            var pc = BusinessRulesLoaderCommand.Execute(workCodes, "TaskAssignmentEntity");
            this.AddRules(pc.PageContent, pc.MetaData);
        }

        /// <summary>
        /// add rules for AssignmentEntity object.
        /// </summary>
        /// <param name="pc">Page Content object</param>
        /// <param name="metaData">Meta DataEntity object</param>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // MetaData Rules
            if (metaData != null)
            {
                // Metadata-driven field rules are added only when metadata came back, and always
                // before the fixed rules below.
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager);
            }

            // A CSLA Dependency rule: whenever ForecastStart changes, the rules attached to
            // ForecastFinish are re-run as well.
            this.BusinessRules.AddRule(
                new Csla.Rules.CommonRules.Dependency(
                    ForecastStartProperty, ForecastFinishProperty));

            // Property rule on PercentComplete that checks the metadata settings (mandatory,
            // duplicate, minimum and maximum) of the TaskAssignmentPerComp field.
            this.BusinessRules.AddRule(new ValidatePercentCompleteRule(
                PercentCompleteProperty));

            // Percent Complete Between 0 and 100.
            this.BusinessRules.AddRule(new ValidateDecimalValueRule(
                PercentCompleteProperty, "90814", 0, 100));

            // WorkPercentage may not exceed 999.99. The rule takes the text looked up for key
            // 60216 from the loaded page content, together with key 98257.
            this.BusinessRules.AddRule(new MaxValueRule<decimal>(
                WorkPercentageProperty,
                pc.GetPageContentValue(
                    "60216"),
                "98257",
                999.99M));

            // The limit is int.MaxValue, the largest value an int property can hold. The caption
            // is the literal X-WorkDuration rather than looked-up page content.
            this.BusinessRules.AddRule(new MaxValueRule<System.Int32>(
                WorkDurationProperty, 
                "X-WorkDuration", 
                "98257",
                int.MaxValue));

            // Turns entries of ValidationBrokenRules into CSLA results. The two empty strings are
            // passed through as the base rule's captions.
            this.BusinessRules.AddRule(new ValidateErrorOrWarning(
                ValidationBrokenRulesProperty, string.Empty, string.Empty));

            // The rules from here on have no primary property and priority -9. CSLA runs such
            // object-level rules when CheckRules is called, not on each property change, and runs
            // lower priorities first.
            this.BusinessRules.AddRule(new ValidateForecastDate());

            this.BusinessRules.AddRule(new ValidatePlannedInfoRule());
            
            this.BusinessRules.AddRule(new ValidateRemainingEffortRule());

            this.BusinessRules.AddRule(new ValidateResourceIdChangedRule());

            this.BusinessRules.AddRule(new ValidateBillingRoleChange());

            this.BusinessRules.AddRule(new ValidateIsForcastFieldsUpdatable());
        }

        #endregion

        #region Child_Create

        /// <summary>
        /// Called by the parent object to create new child object.
        /// </summary>
        protected void Child_Create(SingleCriteria<AssignmentEntity, TaskEntity> criteria)
        {
            // Order matters here. Defaults are loaded with LoadProperty, which in CSLA runs no
            // rules and no PropertyHasChanged. Task defaults are laid over them, the
            // original-value snapshot is taken, and only then are the rules checked.
            this.InitializeIdentityFields();
            this.InitializeLists();

            // The id is generated here. It becomes the assignmentid attribute and is the id passed
            // to DuplicateCheckCommand and GetMinMaxAllowedDates.
            TaskAssignmentId = Guid.NewGuid();
            // A new assignment spans today to tomorrow with zero duration and zero planned effort
            // in every unit.
            this.LoadProperty(PlannedStartProperty, new SmartDate(DateTime.Today));
            this.LoadProperty(PlannedFinishProperty, new SmartDate(DateTime.Today.AddDays(1)));
            this.LoadProperty(DurationProperty, (Int16)0);
            this.LoadProperty(PlannedHoursProperty, 0M);
            this.LoadProperty(PlannedDaysProperty, 0M);
            this.LoadProperty(PlannedFtEsProperty, 0M);
            // Work percentage starts at 100.00, inside the 999.99 ceiling set in AddRules.
            this.LoadProperty(WorkPercentageProperty, 100.00M);
            // WorkingDays has not been loaded at this point, so this copies its default value of
            // 0, not a computed count.
            this._workingDaysRemaining = this.WorkingDays;
            // Forecast dates and remaining effort start as copies of the planned values just
            // loaded. A brand-new assignment therefore shows no difference between forecast and
            // plan.
            this.LoadProperty(ForecastStartProperty, this.ReadProperty(PlannedStartProperty));
            this.LoadProperty(ForecastFinishProperty, this.ReadProperty(PlannedFinishProperty));
            this.LoadProperty(RemainingHoursProperty, this.ReadProperty(PlannedHoursProperty));
            this.LoadProperty(RemainingDaysProperty, this.ReadProperty(PlannedDaysProperty));
            this.LoadProperty(RemainingFtEsProperty, this.ReadProperty(PlannedFtEsProperty));
            this.LoadProperty(WorkDurationProperty, 0);

            // Supplies TaskId, the conversion factor and the task-level fields not set above. They
            // are loaded after the generic defaults, which they do not overlap.
            this.LoadDefalutPropertiesByTask(criteria);
            
            // Must run before CheckRules. ValidateForecastDate reads
            // OriginalValues["ForecastFinish"] even for new objects, and the dictionary is null
            // until this call.
            this.SetupPropertyTracking();

            //This will skip the rule for before parent added to grand parent.
            TaskTreeEntity.SetBypassValidationForGrandChild<TaskEntity, AssignmentEntity>(criteria.Value, this);
            // Runs every rule once for the new object, including the object-level rules that
            // property changes alone do not trigger.
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Copies task-level defaults from the criteria's TaskEntity with LoadProperty. None of
        /// these loads trigger the WorkLocation or WorkCode parent lookups in PropertyHasChanged,
        /// so the group and category come straight from the task.
        /// </summary>
        private void LoadDefalutPropertiesByTask(SingleCriteria<AssignmentEntity, TaskEntity> criteria)
        {
            this.LoadProperty(TaskIdProperty, criteria.Value.TaskId);
            this.LoadProperty(ConversionToDayProperty, criteria.Value.ConversionToDay);
            this.LoadProperty(WorkLocationGroupProperty, criteria.Value.WorkLocationGroup);
            this.LoadProperty(WorkLocationProperty, criteria.Value.WorkLocation);
            this.LoadProperty(WorkCodeCategoryProperty, criteria.Value.WorkCodeCategory);
            this.LoadProperty(WorkCodeProperty, criteria.Value.WorkCode);
            this.LoadProperty(StatusNotRequiredProperty, criteria.Value.StatusNotRequired);
            this.LoadProperty(LockedProperty, criteria.Value.Locked);
            this.LoadProperty(IncludeInRdProperty, criteria.Value.IncludeInRD);
            this.LoadProperty(AllowAsgWorkCodeOverrideProperty, criteria.Value.AllowAsgWorkCodeOverride);
            this.LoadProperty(AllowAsgLocationOverrideProperty, criteria.Value.AllowAsgLocationOverride);
            this.LoadProperty(FunctionProperty, criteria.Value.Function);
            this.LoadProperty(BillingRoleProperty, criteria.Value.BillingRole);
            // The assignment's Deleted flag takes the task's Draft value.
            this.LoadProperty(DeletedProperty, criteria.Value.Draft);
        }

        /// <summary>
        /// Init List
        /// </summary>
        protected void InitializeLists()
        {
        }
        #endregion

        #region Fetch

        /// <summary>
        /// This function is called to fetch a child object.
        /// </summary>
        /// <param name="reader">Source data</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Fetch must finish before SetupPropertyTracking, so that OriginalValues holds the
            // database values that later edits are compared with.
            this.InitializeIdentityFields();
            this.Fetch(reader);
            this.SetupPropertyTracking();
        }

        /// <summary>
        /// This method used set properties for AssignmentEntity.
        /// </summary>
        /// <param name="reader">safeDataReader object.</param>
        protected void Fetch(CPSafeDataReader reader)
        {
            // Every value is loaded with LoadProperty, so fetching neither marks the object dirty
            // nor runs any branch of PropertyHasChanged.
            this.LoadProperty(TaskIdProperty, reader.GetGuid("TaskId"));
            // Resource is read as a required identity. Function, billing role, work location and
            // work code below use the nullable reader variant.
            this.LoadProperty(ResourceProperty, reader.GetIdentityField("ResourceId", "ResourceName", "ResourceAlternateName"));
            this.LoadProperty(PlannedStartProperty, reader.GetSmartDate("PlannedStart"));
            this.LoadProperty(PlannedFinishProperty, reader.GetSmartDate("PlannedFinish"));
            this.LoadProperty(DurationProperty, reader.GetInt16("Duration"));
            this.LoadProperty(PlannedHoursProperty, reader.GetDecimal("PlannedHours"));
            this.LoadProperty(PlannedDaysProperty, reader.GetDecimal("PlannedDays"));
            this.LoadProperty(PlannedFtEsProperty, reader.GetDecimal("PlannedFTE"));
            this.LoadProperty(ResourceTypeProperty, reader.GetString("ResourceType"));
            this.LoadProperty(TimeExistsProperty, reader.GetBoolean("TimeExist"));
            this.LoadProperty(ExpenseExistsProperty, reader.GetBoolean("ExpenseExist"));
            this.LoadProperty(AutoTaskProperty, reader.GetBoolean("AutoTask"));
            this.LoadProperty(PlannedResourceProperty, reader.GetBoolean("PlannedResource"));
            this.LoadProperty(AccessibleResourceProperty, reader.GetBoolean("AccessibleResource"));
            // Only A and C map to Active and Completed. Any other string, including an empty one,
            // loads as NotStarted.
            switch (reader.GetString("TaskStatus"))
            {
                case "A":
                    this.LoadProperty(StatusProperty, AssignmentStatus.Active);
                    break;
                case "C":
                    this.LoadProperty(StatusProperty, AssignmentStatus.Completed);
                    break;
                default:
                    this.LoadProperty(StatusProperty, AssignmentStatus.NotStarted);
                    break;
            }

            this.LoadProperty(ManagerCommentProperty, reader.GetString("ManagerComment"));
            this.LoadProperty(FunctionProperty, reader.GetNullableIdentityField("FunctionId", "FunctionName"));
            this.LoadProperty(BillingRoleProperty, reader.GetNullableIdentityField("BillingRoleId", "BillingRoleName"));
            this.LoadProperty(WorkLocationGroupProperty, reader.GetNullableIdentityField("WorkLocationGroupID", "WorkLocationGroup"));
            this.LoadProperty(WorkLocationProperty, reader.GetNullableIdentityField("WorkLocationID", "WorkLocation"));
            this.LoadProperty(WorkCodeCategoryProperty, reader.GetNullableIdentityField("WorkCodeCategoryID", "WorkCodeCategory"));
            this.LoadProperty(WorkCodeProperty, reader.GetNullableIdentityField("WorkCodeID", "WorkCode"));
            this.LoadProperty(GlobalWorkgroupProperty, reader.GetIdentityField("GlobalWorkGroupId", "GlobalWorkgroupName"));
            this.LoadProperty(WorkgroupProperty, reader.GetIdentityField("WorkGroupId", "WorkgroupName"));
            this.LoadProperty(StatusNotRequiredProperty, reader.GetBoolean("StatusNotRequired"));
            this.LoadProperty(LockedProperty, reader.GetBoolean("Locked"));
            this.LoadProperty(IncludeInRdProperty, reader.GetBoolean("IncludeInRD"));
            this.LoadProperty(AllowAsgWorkCodeOverrideProperty, reader.GetBoolean("AllowTAWorkCodeOverride"));
            this.LoadProperty(AllowAsgLocationOverrideProperty, reader.GetBoolean("AllowTALocOverride"));
            this.LoadProperty(SoftBookedProperty, reader.GetBoolean("SoftBooked"));
            // The request identity is built from four columns: id, number, status and current
            // status.
            this.LoadProperty(RequestProperty, reader.GetNullableIdentityField("RequestID", "RequestNumber", "RequestStatus", "RequestCurrentStatus"));      
            this.LoadProperty(ActualHoursProperty, reader.GetDecimal("ActualHours"));      
            this.LoadProperty(ActualDaysProperty, reader.GetDecimal("ActualDays"));
            this.LoadProperty(ActualFtEsProperty, reader.GetDecimal("ActualFTE"));
            this.LoadProperty(ActualStartProperty, reader.GetSmartDate("ActualStart"));
            this.LoadProperty(ActualFinishProperty, reader.GetSmartDate("ActualFinish"));
            this.LoadProperty(WorkPercentageProperty, reader.GetDecimal("WorkPercentage"));
            this.LoadProperty(ForecastStartProperty, reader.GetSmartDate("ForecastStart"));
            this.LoadProperty(ForecastFinishProperty, reader.GetSmartDate("ForecastFinish"));
            // Percent complete and remaining figures are loaded as stored. They are not
            // cross-checked against each other until a property change or rule recalculates them.
            this.LoadProperty(PercentCompleteProperty, reader.GetDecimal("PercentComplete"));
            this.LoadProperty(RemainingHoursProperty, reader.GetDecimal("RemainingHours"));
            this.LoadProperty(RemainingDaysProperty, reader.GetDecimal("RemainingDays"));
            this.LoadProperty(RemainingFtEsProperty, reader.GetDecimal("RemainingFTE"));
            // The byte column is cast directly to LoadingMethod. SerializeItem writes it back as
            // that integer.
            this.LoadProperty(LoadingMethodProperty, (LoadingMethod)reader.GetByte("LoadingMethod"));
            this.LoadProperty(LevelProperty, reader.GetBoolean("Level"));
            this.LoadProperty(WorkDurationProperty, reader.GetInt32("Workduration"));
            this.LoadProperty(ConversionToDayProperty, reader.GetDecimal("Conversiontoday"));
            // Comes from the database on fetch. ValidateRemainingEffortRule recalculates it
            // whenever it runs on a dirty, attached assignment.
            this._workingDaysRemaining = reader.GetInt32("WorkingDaysRemaining");
            this.LoadProperty(WorkingDaysProperty, reader.GetInt32("WorkingDays"));
            this.TaskAssignmentId = reader.GetGuid("TaskAssignmentID");
            this.LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
            this.LoadProperty(RestrictTimePlannedDatesProperty, reader.GetBoolean("RestrictTimePlannedDates"));
            this.LoadProperty(RestrictTimePlannedEffortsProperty, reader.GetBoolean("RestrictTimePlannedEfforts"));
            this.LoadProperty(TaskRestrictionProperty, reader.GetBoolean("TaskRestriction"));      
        }

        #endregion

        #region OnPropertyChanged

        /// <summary>
        /// PropertyHasChanged
        /// </summary>
        /// <param name="property">source property</param>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            // Fixed values used below: 100 for full completion, 99 as the nearly-complete level,
            // and 1 as the whole fraction in the remaining-effort arithmetic.
            int completeValue = 100;
            int almostCompleteValue = 99;
            int decrementValue = 1;

            // For a property named SuppressRuleCheck even the base processing is skipped, so no
            // rules run and no notification comes from here.
            if (property.Name.Equals("SuppressRuleCheck"))
            {
                return;
            }
            // The base CSLA processing runs before the flag test. Nested sets made while the flag
            // is off still mark the object dirty and run their property rules; only the
            // recalculation below is suppressed.
            base.PropertyHasChanged(property);

            // The flag is false while one of the branches below, or ValidateRemainingEffortRule,
            // is itself setting properties.
            if (!this._enableOnPropertyChange)
            {
                return;
            }

            TaskEntity taskEntityRef;

            switch (property.Name)
            {
                case "PercentComplete":
                    // Without a parent there is no task tree to supply the unit, so a detached
                    // assignment keeps its remaining values and status as they are.
                    if (this.Parent == null)
                    {
                        break;
                    }

                    // Turned off so the Remaining and Status sets below do not re-enter this
                    // recalculation. It is switched back on before leaving the case.
                    this._enableOnPropertyChange = false;
                    decimal localRemainingUnit;
                    decimal localPercentCompleteUnit;
                    decimal localActualUnit;
                    decimal localPlannedUnit;
                    
                    // In the WorkManager interface remaining effort is not derived from the
                    // percentage. Only the status adjustment further down applies.
                    if (this.UserInterface != UserInterface.WorkManager)
                    {
                        // Starts from hours and switches to days or FTEs when the tree uses those
                        // units. A null actual counts as zero.
                        localRemainingUnit = this.RemainingHours;
                        localPlannedUnit = this.PlannedHours;
                        localActualUnit = this.ActualHours ?? 0;
                        
                        switch (this.TaskTree.PNDUnit)
                        {
                            case PNDUnit.Days:
                                localPlannedUnit = this.PlannedDays;
                                localActualUnit = this.ActualDays ?? 0;
                                break;
                            case PNDUnit.FTEs:
                                localPlannedUnit = this.PlannedFTEs;
                                localActualUnit = this.ActualFTEs ?? 0;
                                break;
                        }
                        // 100 percent leaves nothing remaining, and 99 percent leaves exactly one
                        // unit, whichever unit is in use.
                        if (this.PercentComplete == completeValue)
                        {
                            localRemainingUnit = 0;
                        }
                        else if (this.PercentComplete == almostCompleteValue)
                        {
                            localRemainingUnit = 1;
                        }
                        else if (this.PercentComplete > 0 && this.PercentComplete < completeValue)
                        {
                            // With recorded actual hours, remaining effort is extrapolated from
                            // work done. For example, 30 actual at 60 percent gives 30 / 60 = 0.5
                            // per percent, times (100 - 60) = 40, so 20 remain.
                            if (this.ActualHours > 0)
                            {
                                localPercentCompleteUnit = localActualUnit / this.PercentComplete.Value;
                                // localActualUnit is reused here to hold the percentage still to
                                // go.
                                localActualUnit = completeValue - this.PercentComplete.Value;
                                localRemainingUnit = localPercentCompleteUnit * localActualUnit;
                            }
                            else
                            {
                                // Without actual hours, remaining effort is the plan scaled by the
                                // unfinished fraction. For example, 25 percent of 40 planned gives
                                // 0.25, then 1 - 0.25 = 0.75, so 30 remain.
                                localPercentCompleteUnit = this.PercentComplete.Value / completeValue;
                                localActualUnit = decrementValue - localPercentCompleteUnit;
                                localRemainingUnit = localPlannedUnit * localActualUnit;
                            }
                        }
                        else if (this.PercentComplete == 0)
                        {
                            // Zero percent resets remaining to the full planned amount. A null,
                            // negative or above-100 percentage matches no branch, so
                            // localRemainingUnit keeps the RemainingHours value read at the start.
                            localRemainingUnit = localPlannedUnit;
                        }

                        // Only the remaining figure for the tree's unit is written. The other two
                        // units are left unchanged.
                        switch (this.TaskTree.PNDUnit)
                        {
                            case PNDUnit.Hours:
                                this.RemainingHours = localRemainingUnit;
                                break;
                            case PNDUnit.Days:
                                this.RemainingDays = localRemainingUnit;
                                break;
                            case PNDUnit.FTEs:
                                this.RemainingFTEs = localRemainingUnit;
                                break;
                        }
                    }

                    // Reaching 100 marks the assignment Completed, and leaving 100 reopens a
                    // completed one as Active. Because the flag is off, this Status set does not
                    // run the Status branch, so the parent task's Completed flag is not updated
                    // from here.
                    if (this.PercentComplete == completeValue && this.Status != AssignmentStatus.Completed)
                    {
                        this.Status = AssignmentStatus.Completed;
                    }
                    else if (this.Status == AssignmentStatus.Completed && this.PercentComplete != completeValue)
                    {
                        this.Status = AssignmentStatus.Active;
                    }

                    this._enableOnPropertyChange = true;
                    break;
                case "PlannedHours":
                case "PlannedDays":
                case "PlannedFTEs":
                    // Only new, attached assignments keep remaining equal to planned. For existing
                    // ones, a planned change leaves remaining effort alone.
                    if (!this.IsNew || this.Parent == null)
                    {
                        break;
                    }

                    this._enableOnPropertyChange = false;

                    // The tree's unit decides which planned figure is copied, whichever of the
                    // three planned properties changed. For example, in Days mode a change to
                    // PlannedHours copies PlannedDays into RemainingDays.
                    switch (this.TaskTree.PNDUnit)
                    {
                        case PNDUnit.Hours:
                            this.RemainingHours = this.PlannedHours;
                            break;
                        case PNDUnit.Days:
                            this.RemainingDays = this.PlannedDays;
                            break;
                        case PNDUnit.FTEs:
                            this.RemainingFTEs = this.PlannedFTEs;
                            break;
                    }

                    this._enableOnPropertyChange = true;

                    break;
                case "RemainingHours":
                case "RemainingDays":
                case "RemainingFTEs":
                    if (this.Parent == null)
                    {
                        break;
                    }

                    this._enableOnPropertyChange = false;

                    // Values default to hours and switch to days or FTEs with the tree's unit. For
                    // those units the nullable remaining value is read with .Value, so it must be
                    // set.
                    decimal plannedValue = this.PlannedHours;
                    decimal remainingValue = this.RemainingHours;
                    decimal actualValue = this.ActualHours ?? 0;

                    switch (this.TaskTree.PNDUnit)
                    {
                        case PNDUnit.Days:
                            plannedValue = this.PlannedDays;
                            remainingValue = this.RemainingDays.Value;
                            actualValue = this.ActualDays ?? 0;
                            break;
                        case PNDUnit.FTEs:
                            plannedValue = this.PlannedFTEs;
                            remainingValue = this.RemainingFTEs.Value;
                            actualValue = this.ActualFTEs ?? 0;
                            break;
                    }
                    // Percent complete is actual over actual plus remaining. For example, 10
                    // actual and 30 remaining give 10 / 40 * 100 = 25.
                    if (this.UserInterface != UserInterface.WorkManager)
                    {
                        if (actualValue + remainingValue > 0)
                        {
                            this.PercentComplete = (actualValue / (actualValue + remainingValue)) * completeValue;
                        }

                        // With no actuals the first formula gives 0, so it is replaced by the
                        // share of the plan already used. For example, 30 remaining of 40 planned
                        // gives (1 - 0.75) * 100 = 25. Nothing remaining, or nothing at all,
                        // counts as 100.
                        if (actualValue == 0 && remainingValue > 0 && plannedValue > 0)
                        {
                            this.PercentComplete = (1 - (remainingValue / plannedValue)) * completeValue;
                        }
                        else if (remainingValue == 0 || (remainingValue + actualValue == 0))
                        {
                            this.PercentComplete = completeValue;
                        }
                    }

                    // Adding remaining work reopens a completed assignment. The PercentComplete
                    // sets above run with recalculation off, so this path never marks an
                    // assignment Completed.
                    if (remainingValue > 0 && this.Status == AssignmentStatus.Completed)
                    {
                        this.Status = AssignmentStatus.Active;
                    }

                    this._enableOnPropertyChange = true;

                    break;
                case "Status":
                    if (this.Parent == null)
                    {
                        break;
                    }

                    this._enableOnPropertyChange = false;
                    // The grandparent must be a TaskEntity. Its Completed flag is kept in step
                    // with the status of its assignments.
                    taskEntityRef = ((TaskEntity)this.Parent.Parent);
                    // Any status other than Completed forces 99 percent and one remaining hour,
                    // and reopens the parent task if it was completed. RemainingHours is set
                    // directly, whatever the tree's unit.
                    if (this.Status != AssignmentStatus.Completed)
                    {
                        this.PercentComplete = 99;
                        this.RemainingHours = 1;

                        if (taskEntityRef.Completed)
                        {
                            taskEntityRef.Completed = false;
                        }
                    }
                    else if (this.Status == AssignmentStatus.Completed)
                    {
                        // Completing sets 100 percent and zero remaining hours. The task is marked
                        // Completed only when every item in AssignmentEntityItems, this one
                        // included, is Completed: 3 of 3 qualifies, 2 of 3 does not.
                        this.PercentComplete = completeValue;
                        this.RemainingHours = 0;
                        int totalAssignments = taskEntityRef.AssignmentEntityItems.Count;

                        if (!taskEntityRef.Completed)
                        {
                            if (taskEntityRef.AssignmentEntityItems.Where(x => x.Status == AssignmentStatus.Completed).Count() == totalAssignments)
                            {
                                taskEntityRef.Completed = true;
                            } 
                        }
                    }

                    this._enableOnPropertyChange = true;

                    break;
                case "WorkLocation":
                    // The group is looked up from the new location's id and loaded with
                    // LoadProperty, so it raises no further change processing.
                    this.LoadProperty(WorkLocationGroupProperty, TaskCommand.GetWorkCodeWorkLocationParent(this.WorkLocation.Id, "wl").WorkParentId);
                    break;
                case "WorkCode":
                    // Same pattern for the work code: its category is looked up from the new
                    // code's id and loaded without further change processing.
                    this.LoadProperty(WorkCodeCategoryProperty, TaskCommand.GetWorkCodeWorkLocationParent(this.WorkCode.Id, "wc").WorkParentId);
                    break;
            }
        }

        #endregion

        #region Serialization

        /// <summary>
        /// This function is called by the parent entity object to serialize the child object.
        /// </summary>
        /// <param name="parentNode">Parent Entity NodeName</param>
        protected void Child_Update(XElement parentNode)
        {
            // Insert, update and self-delete all delegate to SerializeItem, which chooses the
            // dbaction attribute from IsDeleted and IsNew. These methods only add XML to the
            // parent's node.
            this.SerializeItem(parentNode);
        }

        /// <summary>
        /// This function is called by the parent entity object to serialize the child object.
        /// </summary>
        /// <param name="parentNode">Parent Entity NodeName</param>
        protected void Child_Insert(XElement parentNode)
        {
            // Called for new assignments; IsNew makes SerializeItem write the Create action.
            this.SerializeItem(parentNode);
        }

        /// <summary>
        /// This function is called by the parent entity object to serialize the child object.
        /// </summary>
        /// <param name="parentNode">Parent Entity NodeName</param>
        protected void Child_DeleteSelf(XElement parentNode)
        {
            // Called for deleted assignments; IsDeleted makes SerializeItem write only the id and
            // the Delete action.
            this.SerializeItem(parentNode);
        }

        /// <summary>
        /// Refreshes the rates and the function from a separate reader with LoadProperty, so dirty
        /// state and rules are not touched. The effective date is loaded only when the reader
        /// returns a non-null SmartDate, so a null keeps any date already set.
        /// </summary>
        internal void UpdateBillingRateInfo(CPSafeDataReader reader)
        {
            this.LoadProperty(BillingRateProperty, reader.GetDecimal("BillingRate"));
            this.LoadProperty(CostRateProperty, reader.GetDecimal("CostRate"));
            this.LoadProperty(FunctionProperty, reader.GetNullableIdentityField("FunctionId", "FunctionName"));

            if (reader.GetSmartDate("BillingRoleEffectiveDate") != (SmartDate)(DateTime?)null)
            {
                this.LoadProperty(BillingRoleEffectiveDateProperty, reader.GetSmartDate("BillingRoleEffectiveDate"));
            }
        }

        #endregion
        #endregion


        #region Validation Rules.

        #region ValidateResourceIdChangedRule

        /// <summary>
        /// ValidateResourceIdChangedRule
        /// </summary>
        private class ValidateResourceIdChangedRule : CPBusinessRule
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateResourceIdChangedRule" /> class.
            /// Constructor for Generic Rule.
            /// </summary>
            public ValidateResourceIdChangedRule() :
                base(null, string.Empty, string.Empty, -9)
            {
            }

            /// <summary>
            /// Execute function.
            /// </summary>
            /// <param name="context">Context for rule execution.</param>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                // Object-level rule that stops an existing assignment from switching between two
                // real resources.
                AssignmentEntity target = ((AssignmentEntity)context.Target);

                // Clean objects are not checked, and new objects skip the comparison below.
                if (!target.IsSelfDirty)
                {
                    return;
                }

                if (!target.IsNew)
                {
                    // The original resource comes from the snapshot taken by
                    // SetupPropertyTracking. An empty original (Guid.Empty) lets a resource be
                    // filled in, while replacing a non-empty one is an error.
                    IdentityField<Guid> resId = 
                        ((IdentityField<Guid>)target.OriginalValues["Resource"].Value);

                    if (resId.Id.Equals(Guid.Empty) == false)
                    {
                        if (!resId.Id.Equals(target.Resource.Id))
                        {
                            string error = PageContentNameValueList.GetStrings("56761")
                                                    .GetPageContentValue("56761");
                            context.AddErrorResult(target.AppendResourceToMessage(error).AppendCodeToMessage(594));
                        }
                    }
                }
            }
        }
        #endregion

        #region ValidatePlannedInfoRule

        /// <summary>
        /// ValidatePlannedInfoRule
        /// </summary>
        private class ValidatePlannedInfoRule : CPBusinessRule
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="ValidatePlannedInfoRule" /> class.
            /// Constructor for Generic Rule.
            /// </summary>
            public ValidatePlannedInfoRule() :
                base(null, string.Empty, string.Empty, -9)
            {
            }

            /// <summary>
            /// Execute function.
            /// </summary>
            /// <param name="context">Context for rule execution.</param>
            protected override void Execute(Csla.Rules.IRuleContext context)   
            {
                AssignmentEntity target = ((AssignmentEntity)context.Target);

                // Only runs for objects whose own properties have changed, so rules checked on a
                // clean fetched assignment report nothing here.
                if (!target.IsSelfDirty)
                {
                    return;
                }

                string code;

                // A missing start and a missing finish each produce their own error, and neither
                // stops the rest of the rule.
                if (target.PlannedStart.IsEmpty)
                {
                    code = PageContentNameValueList.GetStrings("90833")
                                        .GetPageContentValue("90833");
                    context.AddErrorResult(target.AppendResourceToMessage(code).AppendCodeToMessage(595));
                }

                if (target.PlannedFinish.IsEmpty)
                {
                    code = PageContentNameValueList.GetStrings("90834")
                                        .GetPageContentValue("90834");
                    context.AddErrorResult(target.AppendResourceToMessage(code).AppendCodeToMessage(596));
                }

                // Date order, working days and unit ceilings are only checked when both dates
                // exist.
                if (!target.PlannedStart.IsEmpty && !target.PlannedFinish.IsEmpty)
                {
                    if (target.PlannedStart > target.PlannedFinish)
                    {
                        code = PageContentNameValueList.GetStrings("64233")
                                                .GetPageContentValue("64233");
                        context.AddErrorResult(target.AppendResourceToMessage(code).AppendCodeToMessage(558));
                    }

                    // The net working days needs to be calculated always.
                    if (target.UserInterface == UserInterface.WorkManager)
                    {
                        // WorkManager uses the stored Duration as the working-day count. Other
                        // interfaces count the working days between the planned dates for this
                        // resource through TaskCommand. Either way WorkingDays is set through its
                        // setter.
                        target.WorkingDays = target.Duration;
                    }
                    else
                    {
                        target.WorkingDays = (int)TaskCommand.GetNumberOfWorkingDays(target.PlannedStart, target.PlannedFinish, false, target.Resource.Id).NumberWorkingDays;
                    }

                    // Zero working days is only a warning, but it also turns off the FTE ceiling
                    // scaling below, because that divisor would be zero.
                    if (target.WorkingDays == 0)
                    {
                        code = PageContentNameValueList.GetStrings("62056")
                                                .GetPageContentValue("62056");
                        context.AddWarningResult(target.AppendResourceToMessage(code).AppendCodeToMessage(597));
                    }

                    // Base ceiling for planned effort in hours. It is scaled down for days and
                    // FTEs so that all three limits correspond to 99999.999 hours.
                    decimal maxValue = 99999.999M;

                    if (target.Parent != null && target.Parent.Parent != null && target.Parent.Parent.Parent != null
                                                && target.Parent.Parent.Parent.Parent != null)
                    {
                        TaskTreeEntity entity = (TaskTreeEntity)target.Parent.Parent.Parent.Parent;

                        if (entity != null)
                        {
                            switch (entity.PNDUnit)
                            {
                                case PNDUnit.Days:
                                    // With 8 hours per day the days ceiling is 99999.999 / 8 =
                                    // 12499.999875, shown as 12500.000 by the 0.000 format. Within
                                    // the limit, PlannedHours is derived as days times the
                                    // conversion factor.
                                    if (target.ConversionToDay > 0)
                                    {
                                        maxValue = maxValue / target.ConversionToDay;
                                    }

                                    if (target.PlannedDays > maxValue)
                                    {
                                        PageContentNameValueList localPageContentNameValueList =
                                                PageContentNameValueList.GetStrings("61783");
                                        code = localPageContentNameValueList.GetPageContentValue(localPageContentNameValueList
                                            .GetPageContentValue("61783"), string.Format("{0:0.000}", maxValue));
                                        context.AddErrorResult(target.AppendResourceToMessage(code).AppendCodeToMessage(560));
                                    }
                                    else
                                    {
                                        // Uses the setter, so for a new attached assignment
                                        // PropertyHasChanged also copies the planned figure of the
                                        // tree's unit into remaining.
                                        target.PlannedHours = target.PlannedDays * target.ConversionToDay;
                                    }
                                    break;
                                case PNDUnit.FTEs:
                                    // For example, 20 working days at 8 hours give a divisor of
                                    // 160 and an FTE ceiling of 99999.999 / 160 = 624.99999375.
                                    if (target.WorkingDays > 0 && target.ConversionToDay > 0)
                                    {
                                        maxValue = maxValue / ((decimal)target.WorkingDays * target.ConversionToDay);
                                    }
                                    
                                    if (target.PlannedFTEs > maxValue)
                                    {
                                        PageContentNameValueList localPageContentNameValueList =
                                            PageContentNameValueList.GetStrings("61784");
                                        code = localPageContentNameValueList.GetPageContentValue(localPageContentNameValueList
                                            .GetPageContentValue("61784"), string.Format("{0:0.000}", maxValue));
                                        context.AddErrorResult(target.AppendResourceToMessage(code).AppendCodeToMessage(561));
                                    }
                                    else
                                    {
                                        // FTEs become days over the planned span and then hours.
                                        // For example, 0.5 FTE over 20 working days gives 10 days,
                                        // and at 8 hours per day 80 hours.
                                        target.PlannedDays = target.PlannedFTEs * target.WorkingDays;
                                        target.PlannedHours = target.PlannedDays * target.ConversionToDay;
                                    }
                                    break;
                                case PNDUnit.Hours:
                                default:
                                    break;
                            }

                            // Hours mode keeps the unscaled 99999.999 ceiling and checks
                            // PlannedHours against it directly.
                            if (entity.PNDUnit == PNDUnit.Hours && target.PlannedHours > maxValue)
                            {
                                PageContentNameValueList localPageContentNameValueList =
                                    PageContentNameValueList.GetStrings("96951");
                                code = localPageContentNameValueList.GetPageContentValue(localPageContentNameValueList
                                    .GetPageContentValue("96951"), string.Format("{0:0.000}", maxValue));
                                context.AddErrorResult(target.AppendResourceToMessage(code).AppendCodeToMessage(562));
                            }
                        }
                    }
                }

                // The fiscal checks run only for an attached assignment whose task has a project.
                // The grandparent is cast to TaskEntity for that.
                if (target.Parent != null && !((TaskEntity)target.Parent.Parent).Project.IsEmpty)
                {
                    TaskCommand command = TaskCommand.GetMinMaxFiscalDays(((TaskEntity)target.Parent.Parent).Project.Id);

                    // Planned dates outside the project's fiscal range give only a warning, and
                    // only when both fiscal bounds are known.
                    if (!command.StartDate.IsEmpty)
                    {
                        if (!command.EndDate.IsEmpty)
                        {
                            if (target.PlannedStart < command.StartDate || target.PlannedFinish > command.EndDate)
                            {
                                code = PageContentNameValueList.GetStrings("96673")
                                                        .GetPageContentValue("96673");
                                context.AddWarningResult(target.AppendResourceToMessage(code).AppendCodeToMessage(598));
                            }
                        }
                    }

                    bool editable = true;

                    // The cut-off is the command's FPcurrentDate, or else the fiscal end date, or
                    // else DateTime.MinValue, which means no cut-off.
                    Csla.SmartDate currentDate = (Csla.SmartDate)DateTime.MinValue;
                    if (command.FPcurrentDate != DateTime.MinValue)
                    {
                        currentDate = command.FPcurrentDate;
                    }
                    else if (command.EndDate != DateTime.MinValue)
                    {
                        currentDate = command.EndDate;
                    }
                    if (target.UserInterface != UserInterface.WorkManager)
                    {
                        // A plan that starts or ends before the cut-off is an error unless the
                        // task tree allows editing the past and the loading method is not
                        // CalculateDuration, SetLevelToWork or SetLoadToWork.
                        if (currentDate != DateTime.MinValue && (target.PlannedStart < currentDate || target.PlannedFinish < currentDate))
                        {
                            if (!((TaskTreeEntity)target.Parent.Parent.Parent.Parent).EditPastFeature)
                            {
                                editable = false;
                            }
                            else
                            {
                                if (target.LoadingMethod == LoadingMethod.CalculateDuration ||
                                    target.LoadingMethod == LoadingMethod.SetLevelToWork ||
                                    target.LoadingMethod == LoadingMethod.SetLoadToWork)
                                {
                                    editable = false;
                                }
                            }

                            if (!editable)
                            {
                                code =
                            PageContentNameValueList.GetStrings(
                                "60064").GetPageContentValue(
                                    "60064");

                                context.AddErrorResult(target.AppendResourceToMessage(code).AppendCodeToMessage(599));
                            }
                        }
                    }

                    if (target.UserInterface != UserInterface.WorkManager)
                    {
                        // For these two loading methods the planned span must cover the allowed
                        // range from GetMinMaxAllowedDates. If that range runs from day 5 to day
                        // 12, a plan starting on day 6 fails the start check, and one ending on
                        // day 11 fails the finish check.
                        if (target.LoadingMethod == LoadingMethod.CalculateDuration || target.LoadingMethod == LoadingMethod.SetDurationToTime)
                        {
                            command = TaskCommand.GetMinMaxAllowedDates(target.TaskAssignmentId);

                            if (command.StartDate != DateTime.MinValue && target.PlannedStart > command.StartDate)
                            {
                                PageContentNameValueList localPageContentNameValueList =
                                            PageContentNameValueList.GetStrings("60067");
                                // The allowed date is placed into the message as the string form
                                // of the SmartDate.
                                code = localPageContentNameValueList.GetPageContentValue(localPageContentNameValueList
                                            .GetPageContentValue("60067"), (string)command.StartDate);
                                context.AddErrorResult(target.AppendResourceToMessage(code).AppendCodeToMessage(556));
                            }

                            if (command.EndDate != DateTime.MinValue && target.PlannedFinish < command.EndDate)
                            {
                                PageContentNameValueList localPageContentNameValueList =
                                            PageContentNameValueList.GetStrings("60068");
                                code = localPageContentNameValueList.GetPageContentValue(localPageContentNameValueList
                                            .GetPageContentValue("60068"), (string)command.EndDate);
                                context.AddErrorResult(target.AppendResourceToMessage(code).AppendCodeToMessage(557));
                            }
                        }
                    }
                }
            }
        }
        #endregion

        #region ValidateForecastDate

        /// <summary>
        /// ValidateForecastDate
        /// </summary>
        private class ValidateForecastDate : CPBusinessRule
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateForecastDate" /> class.
            /// Constructor for Generic Rule.
            /// </summary>
            public ValidateForecastDate() :
                base(null, string.Empty, string.Empty, -9)
            {
            }

            /// <summary>
            /// Execute function.
            /// </summary>
            /// <param name="context">Context for rule execution.</param>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                AssignmentEntity target = ((AssignmentEntity)context.Target);

                if (!target.IsSelfDirty)
                {
                    return;
                }

                // Only a forecast finish that is set and differs from its original value is
                // checked against the actual start.
                SmartDate smDate = target.ForecastFinish;

                if (!smDate.IsEmpty && ((DataField<SmartDate>)target.OriginalValues["ForecastFinish"]).Value.Equals(target.ForecastFinish) == false)
                {
                    if (target.ActualStart != null)
                    {
                        // smDate is reused to hold DateTime.MinValue, so an actual start equal to
                        // that minimum is treated the same as no actual start.
                        smDate = (Csla.SmartDate)DateTime.MinValue;

                        if (target.ActualStart != null && target.ActualStart != smDate)
                        {
                            // An actual start later than the new forecast finish is an error, and
                            // the actual start is formatted into the message.
                            if (target.ActualStart > target.ForecastFinish)
                            {
                                string error = PageContentNameValueList.GetStrings("95907")
                                                        .GetPageContentValue("95907", new[] { (string)target.ActualStart.Value });
                                context.AddErrorResult(target.AppendResourceToMessage(error).AppendCodeToMessage(600));
                            }
                        }
                    }
                }

                // Whether or not anything changed, a forecast start later than the forecast finish
                // is an error whenever both dates are set.
                smDate = target.ForecastStart;

                if (!smDate.IsEmpty)
                {
                    smDate = target.ForecastFinish;

                    if (!smDate.IsEmpty)
                    {
                        if (target.ForecastStart > target.ForecastFinish)
                        {
                            string error = PageContentNameValueList.GetStrings("91280")
                                                    .GetPageContentValue("91280");
                            context.AddErrorResult(target.AppendResourceToMessage(error).AppendCodeToMessage(601));
                        }
                    }
                }
            }
        }

        #endregion
      
        #region ValidatePercentCompleteRule

        /// <summary>
        /// ValidatePercentCompleteRule
        /// </summary>

        private class ValidatePercentCompleteRule : CPBusinessRule
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="ValidatePercentCompleteRule" /> class.
            /// </summary>
            /// <param name="primaryProperty">Pass Primary Property</param>
            public ValidatePercentCompleteRule(IPropertyInfo primaryProperty) :
                base(primaryProperty, string.Empty, string.Empty, 0)
            {
                // The rule lists PercentComplete as its only input property, and the checks below
                // read the value from the target.
                this.InputProperties = new System.Collections.Generic.List<IPropertyInfo>
                {
                    primaryProperty
                };
            }

            /// <summary>
            /// Execute function.
            /// </summary>
            /// <param name="context">Context for rule execution.</param>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                // Runs whenever PercentComplete changes, at priority 0, using the metadata row
                // named TaskAssignmentPerComp. If that row is absent, the percentage is not
                // checked here.
                var target = (AssignmentEntity)context.Target;

                decimal? value = target.PercentComplete;

                int indexOf
        
                    = target.MetaData.IndexOf("TaskAssignmentPerComp");

                MetaDataEntity fieldRef =
                    indexOf > -1 ? target.MetaData.ElementAt(indexOf) : null;


                if (fieldRef == null)
                {
                    return;
                }

                // A null percentage is an error only when the metadata marks the field as
                // mandatory.
                if (value == null && fieldRef.IsFieldMandatory())
                {
                    string message =
                       PageContentNameValueList.GetStrings("60055")
                                                .GetPageContentValue("60055", new[] { fieldRef.FieldCaption });
                    context.AddErrorResult(this.PrimaryProperty, target.AppendResourceToMessage(message).AppendCodeToMessage(602));
                }

                // A DuplicateCheck setting of "2" asks DuplicateCheckCommand whether the metadata
                // entity and field already hold this value, passing this assignment's id. A match
                // is an error that quotes the value.
                if (value != null && fieldRef.DuplicateCheck.Equals("2"))
                {
                    if (DuplicateCheckCommand.GetDuplicateCheck(
                        fieldRef.Entity, fieldRef.Field, value.Value.ToString(), target.TaskAssignmentId, false)
                        .DuplicateFound)
                    {
                        string message =
                            PageContentNameValueList.GetStrings("93356")
                                                    .GetPageContentValue("93356", new[] { fieldRef.FieldCaption, value.Value.ToString() });
                        context.AddErrorResult(this.PrimaryProperty, target.AppendResourceToMessage(message).AppendCodeToMessage(603));
                    }
                }

                decimal maximum;

                // A configured Maximum of 0 falls back to the system maximum; if that is also 0,
                // there is no upper limit. For example, Maximum 0 and SystemMaximum 100 give a
                // limit of 100.
                if (fieldRef.Maximum == 0)
                {
                    maximum = (decimal)fieldRef.SystemMaximum;
                }
                else
                {
                    maximum = fieldRef.Maximum;
                }

                if (value != null && (value > maximum) && (maximum != 0))
                {
                    string message =
                        PageContentNameValueList.GetStrings("60058")
                                                .GetPageContentValue("60058", new[] { fieldRef.FieldCaption,
                            string.Format(string.Format("{{0:{0}}}", PageContentIds.ValidationServices.AmountFormat), maximum) });
                    context.AddErrorResult(this.PrimaryProperty, target.AppendResourceToMessage(message).AppendCodeToMessage(604));
                }

                if (value != null)
                {
                    // The minimum is checked only when a minimum or maximum is configured. With
                    // both at 0, any non-null value passes.
                    if (fieldRef.Minimum != 0 || fieldRef.Maximum != 0)
                    {
                        if (value < fieldRef.Minimum)
                        {
                            string message =
                                PageContentNameValueList.GetStrings("60059")
                                                        .GetPageContentValue("60059", new[] { fieldRef.FieldCaption,
                                    string.Format(string.Format("{{0:{0}}}", PageContentIds.ValidationServices.AmountFormat), fieldRef.Minimum) });
                            context.AddErrorResult(this.PrimaryProperty, target.AppendResourceToMessage(message).AppendCodeToMessage(604));
                        }
                    }
                }
            }
        }

        #endregion

        #region ValidateIsForcastFieldsUpdatable

        /// <summary>
        /// ValidateIsForcastFieldsUpdatable
        /// </summary>
        private class ValidateIsForcastFieldsUpdatable : CPBusinessRule
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateIsForcastFieldsUpdatable" /> class.
            /// Constructor for Generic Rule.
            /// </summary>
            public ValidateIsForcastFieldsUpdatable() :
                base(null, string.Empty, string.Empty, -9)
            {
            }

            /// <summary>
            /// Execute function.
            /// </summary>
            /// <param name="context">Context for rule execution.</param>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                AssignmentEntity target = ((AssignmentEntity)context.Target);

                // Only existing, changed assignments are checked; new ones may set any forecast
                // dates.
                if (!target.IsSelfDirty || target.IsNew)
                {
                    return;
                }

                if (target.StatusNotRequired)
                {
                    string code;

                    // With StatusNotRequired, forecast start may differ from its original only if
                    // planned start changed as well. Moving the forecast start alone is an error;
                    // moving both is accepted.
                    if (((DataField<SmartDate>)target.OriginalValues["PlannedStart"]).Value.Equals(target.PlannedStart) != false &&
                                            ((DataField<SmartDate>)target.OriginalValues["ForecastStart"]).Value.Equals(target.ForecastStart) == false)
                    {
                        code = PageContentNameValueList.GetStrings("56768")
                                                .GetPageContentValue("56768");
                        context.AddErrorResult(target.AppendResourceToMessage(code).AppendCodeToMessage(605));
                    }

                    // The same pairing applies to the finish dates: forecast finish may change
                    // only together with planned finish.
                    if (((DataField<SmartDate>)target.OriginalValues["PlannedFinish"]).Value.Equals(target.PlannedFinish) != false &&
                        ((DataField<SmartDate>)target.OriginalValues["ForecastFinish"]).Value.Equals(target.ForecastFinish) == false)
                    {
                        code = PageContentNameValueList.GetStrings("56769")
                                                .GetPageContentValue("56769");
                        context.AddErrorResult(target.AppendResourceToMessage(code).AppendCodeToMessage(606));
                    }
                }
            }
        }
        #endregion

        #region ValidateBillingRoleChange

        /// <summary>
        /// ValidateBillingRoleChange
        /// </summary>
        private class ValidateBillingRoleChange : CPBusinessRule
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateBillingRoleChange" /> class.
            /// Constructor for Generic Rule.
            /// </summary>
            public ValidateBillingRoleChange() :
                base(null, string.Empty, string.Empty, -9)
            {
            }

            /// <summary>
            /// Execute function.
            /// </summary>
            /// <param name="context">Context for rule execution.</param>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                AssignmentEntity target = ((AssignmentEntity)context.Target);

                // Applies only in the WorkManager interface, to existing, changed assignments that
                // are neither deleted in CSLA nor flagged Deleted.
                if (!target.IsSelfDirty || target.IsNew || target.IsDeleted || target.Deleted  || target.UserInterface != UserInterface.WorkManager)
                {
                    return;
                }

                IdentityField<Guid?> brIdField = (IdentityField<Guid?>)target.OriginalValues["BillingRole"].Value;

                // Nothing is checked when the original role was null or empty, or when the role
                // did not change. Assigning a first role therefore needs no effective date.
                if (brIdField.Id == null || (brIdField.Id != null && brIdField.Id.Value == Guid.Empty) ||
                    brIdField.Id.Equals(target.BillingRole.Id))
                {
                    return;
                }

                // A role change without an effective date, whether null or an empty SmartDate, is
                // an error and ends the rule.
                if (target.BillingRoleEffectiveDate == null || target.BillingRoleEffectiveDate.Value == (SmartDate)(DateTime?)null)
                {
                    PageContentNameValueList strings = PageContentNameValueList.GetStrings("94334",
                                                                                "60009");

                    context.AddErrorResult(strings.GetPageContentValue("94334", 
                            strings.GetPageContentValue("60009")).AppendCodeToMessage(635));
                    return;
                }

                // The new effective date must be strictly later than the last applied date for
                // this task and resource. An effective date on the same day as the last applied
                // one is rejected.
                TaskCommand command = TaskCommand.GetLastBillingRoleEffectiveDate(target.TaskId,
                    target.Resource.Id);

                if (command.AppliedDate != (SmartDate)(DateTime?)null)
                {
                    if (command.AppliedDate >= target.BillingRoleEffectiveDate.Value)
                    {
                        PageContentNameValueList strings = PageContentNameValueList.GetStrings("56752",
                                                            "60009");

                        context.AddErrorResult(strings.GetPageContentValue("56752",
                                                (string)command.AppliedDate, strings.GetPageContentValue("60009")).AppendCodeToMessage(636));
                        return;
                    }
                }
            }
        }

        #endregion ValidateBillingRoleChange

        #region ValidateRemainingEffortRule

        /// <summary>
        /// ValidateRemainingEffortRule
        /// </summary>
        private class ValidateRemainingEffortRule : CPBusinessRule
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateRemainingEffortRule" /> class.
            /// Constructor for Generic Rule.
            /// </summary>
            public ValidateRemainingEffortRule() :
                base(null, string.Empty, string.Empty, -9)
            {
            }

            /// <summary>
            /// Execute function.
            /// </summary>
            /// <param name="context">Context for rule execution.</param>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                // -1 is the starting value of cvalue. It is kept only when the tree's unit is none
                // of Hours, Days or FTEs.
                int pnd = -1;

                AssignmentEntity target = (AssignmentEntity)context.Target;

                if (!target.IsSelfDirty)
                {
                    return;
                }

                decimal? cvalue = pnd;
                decimal maxValue = 99999.999M;
                int indexOf = target.MetaData.IndexOf("TaskAssignmentRemainHrs");
                // Today's date without time, used as the lower bound when counting the remaining
                // working days.
                SmartDate currentDate = System.DateTime.Now.Date;

                // A detached assignment is skipped before the flag is turned off. An attached one
                // must have all four ancestor levels, because the tree is cast without further
                // checks.
                if (target.Parent == null)
                {
                    return;
                }

                TaskTreeEntity entity = (TaskTreeEntity)target.Parent.Parent.Parent.Parent;

                // Recalculation is suppressed so the RemainingHours sets below do not recompute
                // PercentComplete. It is turned back on at both exits that follow.
                target._enableOnPropertyChange = false;
                // Remaining working days are 1 if the forecast has already finished or either
                // forecast date is missing. Otherwise they are the working days for this resource
                // from the later of today and ForecastStart up to ForecastFinish.
                if (target.ForecastStart != DateTime.MinValue && target.ForecastFinish != DateTime.MinValue)
                {
                    if (target.ForecastFinish.CompareTo(currentDate) < 0)
                    {
                        target._workingDaysRemaining = 1;
                    }
                    else
                    {
                        target._workingDaysRemaining = (int)TaskCommand.GetNumberOfWorkingDays(
                                                            target.ForecastStart.CompareTo(currentDate) < 0 ? currentDate : target.ForecastStart,
                                                            target.ForecastFinish, 
                                                            false, 
                                                            target.Resource.Id).NumberWorkingDays;
                    }
                }
                else
                {
                    target._workingDaysRemaining = 1;
                }

                // Picks the remaining figure and its metadata row for the tree's unit. For days
                // and FTEs it converts back to hours, so RemainingHours always mirrors the chosen
                // unit.
                if (entity.PNDUnit == PNDUnit.Hours)
                {
                    cvalue = target.RemainingHours;
                }
                else if (entity.PNDUnit == PNDUnit.Days)
                {
                    cvalue = target.RemainingDays;
                    indexOf = target.MetaData.IndexOf("TaskAssignmentRemainDays");

                    if (target.ConversionToDay > 0)
                    {
                        maxValue = maxValue / target.ConversionToDay;
                    }

                    // For example, 2.5 remaining days at 8 hours per day sets RemainingHours to
                    // 20.
                    target.RemainingHours = target.RemainingDays.Value * target.ConversionToDay;
                }
                else if (entity.PNDUnit == PNDUnit.FTEs)
                {
                    cvalue = target.RemainingFTEs;
                    indexOf = target.MetaData.IndexOf("TaskAssignmentRemainFTE");

                    if (target.WorkingDaysRemaining > 0 && target.ConversionToDay > 0)
                    {
                        // The FTE ceiling divides by remaining days times hours per day. For
                        // example, 10 days at 8 hours gives 99999.999 / 80 = 1249.9999875.
                        maxValue = maxValue / ((decimal)target.WorkingDaysRemaining * target.ConversionToDay);
                    }

                    // For example, 0.5 FTE over 10 remaining working days at 8 hours gives 0.5 *
                    // 10 * 8 = 40 hours.
                    target.RemainingHours = target.RemainingFTEs.Value * (decimal)target.WorkingDaysRemaining * target.ConversionToDay;
                }

                MetaDataEntity fieldRef =
                   indexOf > -1 ? target.MetaData.ElementAt(indexOf) : null;

                // Without a metadata row the value checks are skipped, after recalculation is
                // turned back on.
                if (fieldRef == null)
                {
                    target._enableOnPropertyChange = true;
                    return;
                }

                if (cvalue == null && fieldRef.IsFieldMandatory())
                {
                    string message =
                       PageContentNameValueList.GetStrings("60055")
                           .GetPageContentValue("60055", new[] { fieldRef.FieldCaption });
                    context.AddErrorResult(target.AppendResourceToMessage(message).AppendCodeToMessage(609));
                }

                // The duplicate check uses the value in the tree's unit as text and this
                // assignment's id, in the same way as the percent rule.
                if (cvalue != null && fieldRef.DuplicateCheck.Equals("2"))
                {
                    if (DuplicateCheckCommand.GetDuplicateCheck(
                        fieldRef.Entity, fieldRef.Field, cvalue.Value.ToString(), target.TaskAssignmentId, false)
                        .DuplicateFound)
                    {
                        string message =
                        PageContentNameValueList.GetStrings("93356")
                            .GetPageContentValue("93356", new[] { fieldRef.FieldCaption, cvalue.Value.ToString() });
                        context.AddErrorResult(target.AppendResourceToMessage(message).AppendCodeToMessage(610));
                    }
                }

                decimal maximum;

                if (fieldRef.Maximum == 0)
                {
                    maximum = (decimal)fieldRef.SystemMaximum;
                }
                else
                {
                    maximum = fieldRef.Maximum;
                }

                // Unlike the percent rule, a configured and system maximum of zero falls back to
                // the unit-scaled ceiling, so an upper limit always applies here.
                if (maximum == 0)
                {
                    maximum = maxValue;
                }

                // The maximum is shown with three decimals. For example, 1249.9999875 appears as
                // 1250.000.
                if (cvalue != null && (cvalue > maximum) && (maximum != 0))
                {
                    string message =
                        PageContentNameValueList.GetStrings("60058")
                            .GetPageContentValue("60058", new[] { fieldRef.FieldCaption, string.Format("{0:0.000}", maximum) });
                    context.AddErrorResult(target.AppendResourceToMessage(message).AppendCodeToMessage(611));
                }

                if (cvalue != null)
                {
                    // As in the percent rule, the minimum is enforced only when a minimum or
                    // maximum is configured in the metadata.
                    if (fieldRef.Minimum != 0 || fieldRef.Maximum != 0)
                    {
                        if (cvalue < fieldRef.Minimum)
                        {
                            string message =
                                PageContentNameValueList.GetStrings("60059")
                                    .GetPageContentValue("60059", new[] { fieldRef.FieldCaption, string.Format("{0:0.000}", fieldRef.Minimum) });
                            context.AddErrorResult(target.AppendResourceToMessage(message).AppendCodeToMessage(611));
                        }
                    }
                }

                target._enableOnPropertyChange = true;
            }
        }
        #endregion

        #region ValidateErrorOrWarning

        /// <summary>
        /// ValidateErrorOrWarning
        /// </summary>
        private class ValidateErrorOrWarning : CPBusinessRule
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateErrorOrWarning" /> class.
            /// </summary>
            /// <param name="primaryProperty">Pass Primary Property</param>
            /// <param name="fieldCaption">field Captaion</param>
            /// <param name="fieldCaption1">field Captaion1</param>
            public ValidateErrorOrWarning(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption1) :
                base(primaryProperty, fieldCaption, fieldCaption1, -9)
            {
                this.InputProperties = new System.Collections.Generic.List<IPropertyInfo>
                {
                    primaryProperty
                };
            }

            /// <summary>
            /// Execute function.
            /// </summary>
            /// <param name="context">Context for rule execution.</param>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                // Property rule on ValidationBrokenRules that turns externally supplied entries
                // into CSLA results for that property.
                AssignmentEntity target = ((AssignmentEntity)context.Target);
                string defaultValue = string.Empty;

                // Runs only when the object or any of its children is dirty and the list exists.
                if (!target.IsDirty || target.ValidationBrokenRules == null)
                {
                    return;
                }

                foreach (ValidationRule message in target.ValidationBrokenRules)
                {
                    // Entries with an ErrorCode of 0 are ignored.
                    if (message.ErrorCode != 0)
                    {
                        // The message text is chosen in this order: the entry's own ErrorMessage,
                        // then page content looked up by its PageContentId with the Resource
                        // singular caption as argument, then a default text chosen by the entry's
                        // type below.
                        if (!string.IsNullOrEmpty(message.ErrorMessage))
                        {
                            defaultValue = message.ErrorMessage;
                        }
                        else if (message.PageContentId != 0)
                        {
                            defaultValue =
                                PageContentNameValueList.GetStrings(message.PageContentId.ToString())
                                    .GetPageContentValue(message.PageContentId.ToString(), new[] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description });
                        }

                        // Error, Warning and Information map to the matching CSLA result kinds,
                        // and each has its own default text key and message code.
                        switch (message.Type)
                        {
                            case ValidationRule.ErrorType.Error:
                                if (string.IsNullOrEmpty(defaultValue))
                                {
                                    defaultValue = PageContentNameValueList.GetStrings("56775")
                                                                    .GetPageContentValue("56775");
                                }

                                context.AddErrorResult(this.PrimaryProperty, target.AppendResourceToMessage(defaultValue).AppendCodeToMessage(612));
                                break;
                            case ValidationRule.ErrorType.Warning:
                                if (string.IsNullOrEmpty(defaultValue))
                                {
                                    defaultValue = PageContentNameValueList.GetStrings("56776")
                                                        .GetPageContentValue("56776");
                                }

                                context.AddWarningResult(this.PrimaryProperty, target.AppendResourceToMessage(defaultValue).AppendCodeToMessage(613));
                                break;
                            case ValidationRule.ErrorType.Information:
                                if (string.IsNullOrEmpty(defaultValue))
                                {
                                    defaultValue = PageContentNameValueList.GetStrings("56777")
                                        .GetPageContentValue("56777");
                                }

                                context.AddInformationResult(this.PrimaryProperty, target.AppendResourceToMessage(defaultValue).AppendCodeToMessage(614));
                                break;
                        }
                    }
                }
            }
        }
        #endregion
        #endregion

        /// <summary>
        /// Keyed by property name. The rules and SerializeItem index it directly, so
        /// SetupPropertyTracking must fill it before any of them run.
        /// </summary>
        public Csla.Core.MobileDictionary<string, IDataField> OriginalValues { get; set; }

        public void SetupPropertyTracking()
        {
            // The dictionary is replaced as a whole, so each call sets a new baseline from the
            // values loaded at that moment.
            OriginalValues = new Csla.Core.MobileDictionary<string, IDataField>();

            // Each entry wraps the current value in a DataField. The rules read it back through
            // .Value and cast to the same type, so the key and type here must match what they
            // expect.
            var resourceDataField = new DataField<IdentityField<System.Guid>>(this.ReadProperty(ResourceProperty));
            OriginalValues.Add("Resource", resourceDataField);

            var forecastStartDataField = new DataField<SmartDate>(this.ReadProperty(ForecastStartProperty));
            OriginalValues.Add("ForecastStart", forecastStartDataField);

            var forecastFinishDataField = new DataField<SmartDate>(this.ReadProperty(ForecastFinishProperty));
            OriginalValues.Add("ForecastFinish", forecastFinishDataField);

            var percentCompleteField = new DataField<System.Nullable<decimal>>(this.ReadProperty(PercentCompleteProperty));
            OriginalValues.Add("PercentComplete", percentCompleteField);

            var remainingHoursField = new DataField<decimal>(this.ReadProperty(RemainingHoursProperty));
            OriginalValues.Add("RemainingHours", remainingHoursField);

            var billingRoleField = new DataField<IdentityField<System.Guid?>>(this.ReadProperty(BillingRoleProperty));
            OriginalValues.Add("BillingRole", billingRoleField);

            var plannedStartField = new DataField<SmartDate>(this.ReadProperty(PlannedStartProperty));
            OriginalValues.Add("PlannedStart", plannedStartField);

            var plannedFinishField = new DataField<SmartDate>(this.ReadProperty(PlannedFinishProperty));
            OriginalValues.Add("PlannedFinish", plannedFinishField);
        }

        /// <summary>
        /// This function wil serialize the child object.
        /// </summary>
        /// <param name="parentNode">Parent Entity NodeName</param>
        private void SerializeItem(XElement parentNode)
        {
            XElement localAssignment = null;
            // Invariant-culture zero, written for percentcomplete when the value is null, so that
            // attribute never depends on the server's culture.
            string decimalZero = 0M.ToString(System.Globalization.NumberFormatInfo.InvariantInfo);

            // A null parent node produces no output.
            if (parentNode != null)
            {
                // An assignment deleted in CSLA writes only its id and the Delete action.
                if (this.IsDeleted)
                {
                    localAssignment = new XElement("assignment",
                        new XAttribute("assignmentid", this.TaskAssignmentId.ToString()),
                        new XAttribute("dbaction", ((int)DatabaseAction.Delete).ToString()));

                }
                else
                {
                    // Otherwise the full row is written, with Create for new objects and Update
                    // for existing ones. Dates go through XmlConvert with unspecified kind, and
                    // decimals use invariant formatting, so 7.5 hours is always written as 7.5.
                    localAssignment = new XElement("assignment",
                        new XAttribute("assignmentid", this.TaskAssignmentId.ToString()),
                        new XAttribute("dbaction", ((int)(this.IsNew ? DatabaseAction.Create : DatabaseAction.Update))
                            .ToString()),
                        new XAttribute("resourceid", this.ReadProperty(ResourceProperty).Id.ToString()),
                        new XAttribute("plannedstart", XmlConvert.ToString(this.ReadProperty(PlannedStartProperty).Date,
                            XmlDateTimeSerializationMode.Unspecified)),
                        new XAttribute("plannedfinish", XmlConvert.ToString(this.ReadProperty(PlannedFinishProperty).Date,
                            XmlDateTimeSerializationMode.Unspecified)),
                        new XAttribute("actualstart", (this.ReadProperty(ActualStartProperty) == null) ||
                                                        this.ReadProperty(ActualStartProperty).Value.IsEmpty == true
                            ? string.Empty : XmlConvert.ToString(this.ReadProperty(ActualStartProperty).Value.Date,
                            XmlDateTimeSerializationMode.Unspecified)),
                        new XAttribute("actualfinish", (this.ReadProperty(ActualFinishProperty) == null) ||
                                        this.ReadProperty(ActualFinishProperty).Value.IsEmpty == true
                            ? string.Empty : XmlConvert.ToString(this.ReadProperty(ActualFinishProperty).Value.Date,
                            XmlDateTimeSerializationMode.Unspecified)),
                        new XAttribute("duration", this.ReadProperty(DurationProperty).ToString()),
                        new XAttribute("plannedhours", this.ReadProperty(PlannedHoursProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("planneddays", this.ReadProperty(PlannedDaysProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("plannedftes", this.ReadProperty(PlannedFtEsProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("billingroleid", this.ReadProperty(BillingRoleProperty).Id.ToString()),
                        new XAttribute("functionid", this.ReadProperty(FunctionProperty).Id.ToString()),
                        new XAttribute("locked", this.ReadProperty(LockedProperty).ToString()),
                        new XAttribute("softbooked", this.ReadProperty(SoftBookedProperty).ToString()),
                        new XAttribute("forecaststart", XmlConvert.ToString(this.ReadProperty(ForecastStartProperty).Date,
                            XmlDateTimeSerializationMode.Unspecified)),
                        new XAttribute("forecastfinish", XmlConvert.ToString(this.ReadProperty(ForecastFinishProperty).Date,
                            XmlDateTimeSerializationMode.Unspecified)),
                        new XAttribute("remaininghours", this.ReadProperty(RemainingHoursProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("percentcomplete", this.ReadProperty(PercentCompleteProperty) != null
                            ? this.ReadProperty(PercentCompleteProperty).Value.ToString(System.Globalization.NumberFormatInfo.InvariantInfo)
                            : decimalZero),
                        new XAttribute("managercomment", this.ReadProperty(ManagerCommentProperty)),
                        new XAttribute("includeinrd", this.ReadProperty(IncludeInRdProperty).ToString()),
                        new XAttribute("statusnotrequired", this.ReadProperty(StatusNotRequiredProperty).ToString()),
                        new XAttribute("loadingmethod", ((int)this.ReadProperty(LoadingMethodProperty)).ToString()),
                        new XAttribute("level", this.ReadProperty(LevelProperty).ToString()),
                        new XAttribute("workduration", this.ReadProperty(WorkDurationProperty).ToString()),
                        new XAttribute("workpercentage", this.ReadProperty(WorkPercentageProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("workingdays", this.ReadProperty(WorkingDaysProperty).ToString()),
                        new XAttribute("conversiontoday", this.ReadProperty(ConversionToDayProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("workingdaysremaining", this._workingDaysRemaining.ToString()),
                        new XAttribute("allowlocationoverride", this.ReadProperty(AllowAsgLocationOverrideProperty).ToString()),
                        new XAttribute("allowworkcodeoverride", this.ReadProperty(AllowAsgWorkCodeOverrideProperty).ToString()),
                        new XAttribute("worklocationgroupid", this.ReadProperty(WorkLocationGroupProperty).Id.ToString()),
                        new XAttribute("worklocationid", this.ReadProperty(WorkLocationProperty).Id.ToString()),
                        new XAttribute("workcodecategoryid", this.ReadProperty(WorkCodeCategoryProperty).Id.ToString()),
                        new XAttribute("workcodeid", this.ReadProperty(WorkCodeProperty).Id.ToString()),
                        new XAttribute("deleted", this.ReadProperty(DeletedProperty).ToString()),
                        new XAttribute("restricttimeplanneddates", this.ReadProperty(RestrictTimePlannedDatesProperty).ToString()),
                        new XAttribute("restricttimeplannedefforts", this.ReadProperty(RestrictTimePlannedEffortsProperty).ToString())
                    );
                }

                // A billing-role history element is nested only for an existing, undeleted
                // assignment that has an effective date and whose original billing role was
                // non-empty and differs from the current one.
                if (localAssignment != null)
                {
                    if (!this.IsDeleted && !this.IsNew && this.Deleted == false && this.BillingRoleEffectiveDate != null 
                            && ((IdentityField<System.Guid?>)this.OriginalValues["BillingRole"].Value).Id != null 
                            && ((IdentityField<System.Guid?>)this.OriginalValues["BillingRole"].Value).Id != Guid.Empty 
                            && ((IdentityField<System.Guid?>)this.OriginalValues["BillingRole"].Value).Id.Equals(this.BillingRole.Id) == false)
                    {
                        // The history element records the previous role's string form, the
                        // effective date as applieddate, and a Create action.
                        XElement history = new XElement("assignmenthistory",
                            new XAttribute("billingroleid", this.OriginalValues["BillingRole"].Value.ToString()),
                            new XAttribute("applieddate", 
                                XmlConvert.ToString((DateTime)this.ReadProperty(BillingRoleEffectiveDateProperty).Value,
                                XmlDateTimeSerializationMode.Unspecified)),
                            new XAttribute("dbaction", ((int)DatabaseAction.Create).ToString())
                            );
                        localAssignment.Add(history);
                    }
                    // The assignment is appended to the parent's node only after any history
                    // element has been nested inside it.
                    parentNode.Add(localAssignment);
                }
            }
        }

        /// <summary>
        /// Clears CSLA's dirty state without saving. OriginalValues is left as it was, so the
        /// change-detecting rules keep comparing against the earlier snapshot.
        /// </summary>
        public void Reset()
        {
            this.MarkClean();
        }

        #region Help Methods
        /// <summary>
        /// Adds the resource name in parentheses: message M with resource R becomes "M (R)". An
        /// empty message or an empty resource name returns the message unchanged. Resource itself
        /// must not be null, because its Name is read.
        /// </summary>
        private string AppendResourceToMessage(string message)
        {
            if (string.IsNullOrEmpty(message) || string.IsNullOrEmpty(this.Resource.Name))
            {
                return message;
            }
            else
            {
                return string.Format("{0} ({1})", message, this.Resource.Name);
            }
        }

        #endregion

        #region Registered Properties

        /// <summary>
        /// TaskId Property.
        /// </summary>
        public readonly static PropertyInfo<System.Guid> TaskIdProperty = RegisterProperty<System.Guid>(p => p.TaskId);

        /// <summary>
        /// TaskCreationDate Property.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);

        /// <summary>
        /// TaskCreatedBy Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid>> CreatedByProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CreatedBy);

        /// <summary>
        /// TaskUpdatedOn Property.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);

        /// <summary>
        /// TaskUpdated By Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.UpdatedBy);

        /// <summary>
        /// TaskGWG Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid>> GlobalWorkgroupProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.GlobalWorkgroup);

        /// <summary>
        /// TaskWorkgroup Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid>> WorkgroupProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.Workgroup);

        /// <summary>
        /// TaskAssignedResource Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid>> ResourceProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.Resource);

        /// <summary>
        /// TaskBillingRole Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid?>> BillingRoleProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.BillingRole);

        /// <summary>
        /// TaskStatus Property.
        /// </summary>
        public readonly static PropertyInfo<AssignmentStatus> StatusProperty = RegisterProperty<AssignmentStatus>(p => p.Status);

        /// <summary>
        /// TaskResourceType Property.
        /// </summary>
        public readonly static PropertyInfo<string> ResourceTypeProperty = RegisterProperty<string>(p => p.ResourceType);

        /// <summary>
        /// TaskTimeExist Property.
        /// </summary>
        public readonly static PropertyInfo<bool> TimeExistsProperty = RegisterProperty<bool>(p => p.TimeExists);

        /// <summary>
        /// TaskExpenseExist Property.
        /// </summary>
        public readonly static PropertyInfo<bool> ExpenseExistsProperty = RegisterProperty<bool>(p => p.ExpenseExists);

        /// <summary>
        /// TaskAutoAssignCreate Property.
        /// </summary>
        public readonly static PropertyInfo<bool> AutoTaskProperty = RegisterProperty<bool>(p => p.AutoTask);

        /// <summary>
        /// TaskAccessibleResource Property.
        /// </summary>
        public readonly static PropertyInfo<bool> AccessibleResourceProperty = RegisterProperty<bool>(p => p.AccessibleResource);

        /// <summary>
        /// TaskAllowWorkCodeOverride Property.
        /// </summary>
        public readonly static PropertyInfo<bool> AllowAsgWorkCodeOverrideProperty = RegisterProperty<bool>(p => p.AllowAsgWorkCodeOverride);

        /// <summary>
        /// TaskAllowLocationOverride Property.
        /// </summary>
        public readonly static PropertyInfo<bool> AllowAsgLocationOverrideProperty = RegisterProperty<bool>(p => p.AllowAsgLocationOverride);

        /// <summary>
        /// TaskPlannedResource Property.
        /// </summary>
        public readonly static PropertyInfo<bool> PlannedResourceProperty = RegisterProperty<bool>(p => p.PlannedResource);

        /// <summary>
        /// TaskLocked Property.
        /// </summary>
        public readonly static PropertyInfo<bool> LockedProperty = RegisterProperty<bool>(p => p.Locked);

        /// <summary>
        /// TaskActualStart Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<SmartDate>> ActualStartProperty = RegisterProperty<System.Nullable<SmartDate>>(p => p.ActualStart);

        /// <summary>
        /// TaskActualFinish Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<SmartDate>> ActualFinishProperty = RegisterProperty<System.Nullable<SmartDate>>(p => p.ActualFinish);

        /// <summary>
        /// TaskActualHours Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<decimal>> ActualHoursProperty = RegisterProperty<System.Nullable<decimal>>(p => p.ActualHours);

        /// <summary>
        /// TaskForecastStart Property.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> ForecastStartProperty = RegisterProperty<SmartDate>(p => p.ForecastStart);

        /// <summary>
        /// TaskForecastFinish Property.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> ForecastFinishProperty = RegisterProperty<SmartDate>(p => p.ForecastFinish);

        /// <summary>
        /// TaskPercentComplete Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<decimal>> PercentCompleteProperty = RegisterProperty<System.Nullable<decimal>>(p => p.PercentComplete);

        /// <summary>
        /// TaskRemainingHours Property.
        /// </summary>
        public readonly static PropertyInfo<decimal> RemainingHoursProperty = RegisterProperty<decimal>(p => p.RemainingHours);

        /// <summary>
        /// TaskChangeDate Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<SmartDate>> ChangeDate = RegisterProperty<System.Nullable<SmartDate>>(p => p.ChangeDateProperty);

        /// <summary>
        /// TaskPriority Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<decimal>> PriorityProperty = RegisterProperty<System.Nullable<decimal>>(p => p.Priority);

        /// <summary>
        /// TaskManagerComment Property.
        /// </summary>
        public readonly static PropertyInfo<string> ManagerCommentProperty = RegisterProperty<string>(p => p.ManagerComment);

        /// <summary>
        /// TaskResourceComment Property.
        /// </summary>
        public readonly static PropertyInfo<string> ResourceCommentProperty = RegisterProperty<string>(p => p.UserComment);

        /// <summary>
        /// TaskStatused Property.
        /// </summary>
        public readonly static PropertyInfo<bool> StatusedProperty = RegisterProperty<bool>(p => p.Statused);

        /// <summary>
        /// TaskStatusDate Property.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> StatusDateProperty = RegisterProperty<SmartDate>(p => p.StatusDate);

        /// <summary>
        /// TaskDefaultTask Property.
        /// </summary>
        public readonly static PropertyInfo<bool> DefaultTaskProperty = RegisterProperty<bool>(p => p.DefaultTask);

        /// <summary>
        /// TaskMSPProjectID Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<int>> MspProjectIdProperty = RegisterProperty<System.Nullable<int>>(p => p.MSPProjectId);

        /// <summary>
        /// TaskMSPAssignmentUniqueID Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<int>> MspAssignmentUniqueIdProperty = RegisterProperty<System.Nullable<int>>(p => p.MSPAssignmentUniqueId);

        /// <summary>
        /// TaskPlannedHours Property.
        /// </summary>
        public readonly static PropertyInfo<decimal> PlannedHoursProperty = RegisterProperty<decimal>(p => p.PlannedHours);

        /// <summary>
        /// Deleted Property.
        /// </summary>
        public readonly static PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);

        /// <summary>
        /// TaskAssignmentCostToDate Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<decimal>> CostToDateProperty = RegisterProperty<System.Nullable<decimal>>(p => p.CostToDate);

        /// <summary>
        /// TaskDisplayCurrency Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<string>> CostCurrencyProperty = RegisterProperty<IdentityField<string>>(p => p.CostCurrency);

        /// <summary>
        /// TaskCRUpdatedOn Property.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> CrUpdatedOnProperty = RegisterProperty<SmartDate>(p => p.CRUpdatedOn);

        /// <summary>
        /// Task Function
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid?>> FunctionProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.Function);

        /// <summary>
        /// TaskResPlanningUpdated Property.
        /// </summary>
        public readonly static PropertyInfo<bool> ResPlanningUpdatedProperty = RegisterProperty<bool>(p => p.ResPlanningUpdated);

        /// <summary>
        /// TaskIncludeInRD Property.
        /// </summary>
        public readonly static PropertyInfo<bool> IncludeInRdProperty = RegisterProperty<bool>(p => p.IncludeInRD);

        /// <summary>
        /// TaskMSPUpdateStatus Property.
        /// </summary>
        public readonly static PropertyInfo<bool> MspUpdateStatusProperty = RegisterProperty<bool>(p => p.MSPUpdateStatus);

        /// <summary>
        /// TaskLoadingMethod Property.
        /// </summary>
        public readonly static PropertyInfo<LoadingMethod> LoadingMethodProperty = RegisterProperty<LoadingMethod>(p => p.LoadingMethod);

        /// <summary>
        /// TaskSoftBooked Property.
        /// </summary>
        public readonly static PropertyInfo<bool> SoftBookedProperty = RegisterProperty<bool>(p => p.SoftBooked);

        /// <summary>
        /// TaskRequest Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid?>> RequestProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.Request);

        /// <summary>
        /// TaskOpenTaskSelfAssignedProperty Property.
        /// </summary>
        public readonly static PropertyInfo<bool> OpenTaskSelfAssignedProperty = RegisterProperty<bool>(p => p.OpenTaskSelfAssigned);

        /// <summary>
        /// PlannedStart Property.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> PlannedStartProperty = RegisterProperty<SmartDate>(p => p.PlannedStart);

        /// <summary>
        /// PlannedFinish Property.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> PlannedFinishProperty = RegisterProperty<SmartDate>(p => p.PlannedFinish);

        /// <summary>
        /// Duration Property.
        /// </summary>
        public readonly static PropertyInfo<Int16> DurationProperty = RegisterProperty<Int16>(p => p.Duration);

        /// <summary>
        /// ImpactedByNonWorkingDay Property.
        /// </summary>
        public readonly static PropertyInfo<bool> ImpactedByNonWorkingDayProperty = RegisterProperty<bool>(p => p.ImpactedByNonWorkingDay);

        /// <summary>
        /// StatusNotRequired Property.
        /// </summary>
        public readonly static PropertyInfo<bool> StatusNotRequiredProperty = RegisterProperty<bool>(p => p.StatusNotRequired);

        /// <summary>
        /// WorkDuration Property.
        /// </summary>
        public readonly static PropertyInfo<int> WorkDurationProperty = RegisterProperty<int>(p => p.WorkDuration);

        /// <summary>
        /// WorkPercentage Property.
        /// </summary>
        public readonly static PropertyInfo<decimal> WorkPercentageProperty = RegisterProperty<decimal>(p => p.WorkPercentage);

        /// <summary>
        /// Level Property.
        /// </summary>
        public readonly static PropertyInfo<bool> LevelProperty = RegisterProperty<bool>(p => p.Level);

        /// <summary>
        /// Baseline Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid?>> BaselineProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.Baseline);

        /// <summary>
        /// BaselineStart Property.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> BaselineStartProperty = RegisterProperty<SmartDate>(p => p.BaselineStart);

        /// <summary>
        /// BaselineFinish Property.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> BaselineFinishProperty = RegisterProperty<SmartDate>(p => p.BaselineFinish);

        /// <summary>
        /// BaselineHours Property.
        /// </summary>
        public readonly static PropertyInfo<decimal> BaselineHoursProperty = RegisterProperty<decimal>(p => p.BaselineHours);

        /// <summary>
        /// BaselineResourceAssigned Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid?>> BaselineResourceAssignedProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.BaselineResourceAssigned);

        /// <summary>
        /// CpRowId Property.
        /// </summary>
        public readonly static PropertyInfo<long> CpRowIdProperty = RegisterProperty<long>(p => p.CPRowId);

        /// <summary>
        /// ConversionToDay Property.
        /// </summary>
        public readonly static PropertyInfo<decimal> ConversionToDayProperty = RegisterProperty<decimal>(p => p.ConversionToDay);

        /// <summary>
        /// WorkingDays Property.
        /// </summary>
        public readonly static PropertyInfo<int> WorkingDaysProperty = RegisterProperty<int>(p => p.WorkingDays);

        /// <summary>
        /// BaselineDays Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<decimal>> BaselineDaysProperty = RegisterProperty<System.Nullable<decimal>>(p => p.BaselineDays);

        /// <summary>
        /// BaselineFTEs Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<decimal>> BaselineFtEsProperty = RegisterProperty<System.Nullable<decimal>>(p => p.BaselineFTEs);

        /// <summary>
        /// PlannedRemainingHours Property.
        /// </summary>
        public readonly static PropertyInfo<decimal> PlannedRemainingHoursProperty = RegisterProperty<decimal>(p => p.PlannedRemainingHours);

        /// <summary>
        /// PlannedRemainingDays Property.
        /// </summary>
        public readonly static PropertyInfo<decimal> PlannedRemainingDaysProperty = RegisterProperty<decimal>(p => p.PlannedRemainingDays);

        /// <summary>
        /// PlannedRemainingFTEs Property.
        /// </summary>
        public readonly static PropertyInfo<decimal> PlannedRemainingFtEsProperty = RegisterProperty<decimal>(p => p.PlannedRemainingFTEs);

        /// <summary>
        /// ActualDays Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<decimal>> ActualDaysProperty = RegisterProperty<System.Nullable<decimal>>(p => p.ActualDays);

        /// <summary>
        /// ActualFTE Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<decimal>> ActualFtEsProperty = RegisterProperty<System.Nullable<decimal>>(p => p.ActualFTEs);

        /// <summary>
        /// RemainingDays Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<decimal>> RemainingDaysProperty = RegisterProperty<System.Nullable<decimal>>(p => p.RemainingDays);

        /// <summary>
        /// RemainingFTEs Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<decimal>> RemainingFtEsProperty = RegisterProperty<System.Nullable<decimal>>(p => p.RemainingFTEs);

        /// <summary>
        /// PlannedDays Property.
        /// </summary>
        public readonly static PropertyInfo<decimal> PlannedDaysProperty = RegisterProperty<decimal>(p => p.PlannedDays);

        /// <summary>
        /// AssignedPlannedFTEs Property.
        /// </summary>
        public readonly static PropertyInfo<decimal> PlannedFtEsProperty = RegisterProperty<decimal>(p => p.PlannedFTEs);

        /// <summary>
        /// WorkingDaysUpdatedOn Property.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> WorkingDaysUpdatedOnProperty = RegisterProperty<SmartDate>(p => p.WorkingDaysUpdatedOn);

        /// <summary>
        /// Work Location Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid?>> WorkLocationProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.WorkLocation);

        /// <summary>
        /// Work Code Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid?>> WorkCodeProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.WorkCode);

        /// <summary>
        /// Work Location Group Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid?>> WorkLocationGroupProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.WorkLocationGroup);

        /// <summary>
        /// Work Code Category Property.
        /// </summary>
        public readonly static PropertyInfo<IdentityField<System.Guid?>> WorkCodeCategoryProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.WorkCodeCategory);

        /// <summary>
        /// BillingRoleEffectiveDate Property.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<SmartDate>> BillingRoleEffectiveDateProperty = RegisterProperty<System.Nullable<SmartDate>>(p => p.BillingRoleEffectiveDate);

        /// <summary>
        /// Registered for a property with no setter. Values arrive only through LoadProperty in
        /// UpdateBillingRateInfo.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<decimal>> BillingRateProperty = RegisterProperty<System.Nullable<decimal>>(p => p.BillingRate);

        /// <summary>
        /// Registered like BillingRateProperty and filled by the same method.
        /// </summary>
        public readonly static PropertyInfo<System.Nullable<decimal>> CostRateProperty = RegisterProperty<System.Nullable<decimal>>(p => p.CostRate);

        /// <summary>
        /// ValidationBrokenRules Property.
        /// </summary>
        public readonly static PropertyInfo<List<ValidationRule>> ValidationBrokenRulesProperty = RegisterProperty<List<ValidationRule>>(t => t.ValidationBrokenRules);

        /// <summary>
        /// Registration for the RestrictTimePlannedDates flag, which Fetch loads and SerializeItem
        /// writes.
        /// </summary>
        public readonly static PropertyInfo<bool> RestrictTimePlannedDatesProperty = RegisterProperty<bool>(p => p.RestrictTimePlannedDates);

        /// <summary>
        /// Registration for the RestrictTimePlannedEfforts flag, which Fetch loads and
        /// SerializeItem writes.
        /// </summary>
        public readonly static PropertyInfo<bool> RestrictTimePlannedEffortsProperty = RegisterProperty<bool>(p => p.RestrictTimePlannedEfforts);

        /// <summary>
        /// Registration for the TaskRestriction flag, which only Fetch loads.
        /// </summary>
        public readonly static PropertyInfo<bool> TaskRestrictionProperty = RegisterProperty<bool>(p => p.TaskRestriction);

        #endregion
    }
}
