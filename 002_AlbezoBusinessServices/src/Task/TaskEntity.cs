/*
 * Models one project task as a CSLA child business object whose values live in managed properties,
 * filled either from a data reader row by Fetch or from fixed and project defaults by the
 * Child_Create overloads. Both paths end in SetupPropertyTracking, which snapshots a dozen values
 * into OriginalValues. The nested rule classes and SerializeItem compare current values with that
 * snapshot, so it must exist before rules run or the task is saved. Child lists such as
 * assignments and dependencies load lazily on first read. PropertyHasChanged pushes task flags
 * down to assignments, and saving writes the task as an XML element that its child lists then
 * extend.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.Shared;
using Csla;
using Csla.Core;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using System.Xml;
using Albezo.BusinessServices.Resource;
using System.Linq;
using Albezo.CommonServices.Shared.CommandObjects;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using System.Globalization;
using SmartDate = Csla.SmartDate;
using Albezo.BusinessServices.ConfigurableFields.DataController;

namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Marked Serializable, as CSLA business objects must be for its data portal. IMetadata is met
    /// by the MetaData property, and IReset by Reset, which only calls MarkClean.
    /// </summary>
    [Serializable]
    public class TaskEntity : CPBusinessBase<TaskEntity>, IMetadata, IReset
    {
        #region Business Property definition

        /// <summary>
        /// Each PropertyInfo registered here is the key that ReadProperty, LoadProperty and
        /// SetProperty use. The lambda only names the public property so CSLA can take its name.
        /// PropertyHasChanged later matches that name as a string, such as "Locked" or "WorkCode",
        /// so renaming a property also changes what its switch sees.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CustomerProperty = RegisterProperty<IdentityField<Guid>>(p => p.Customer);
        public static readonly PropertyInfo<IdentityField<Guid>> EngagementProperty = RegisterProperty<IdentityField<Guid>>(p => p.Engagement);
        public static readonly PropertyInfo<IdentityField<Guid>> ProjectProperty = RegisterProperty<IdentityField<Guid>>(p => p.Project);
        public static readonly PropertyInfo<int> IdProperty = RegisterProperty<int>(p => p.Id);
        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
        public static readonly PropertyInfo<IdentityField<Guid?>> FixedFeeIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.FixedFeeId);
        public static readonly PropertyInfo<IdentityField<Guid?>> PhaseProperty = RegisterProperty<IdentityField<Guid?>>(p => p.Phase);
        public static readonly PropertyInfo<IdentityField<Guid?>> BillingRoleProperty = RegisterProperty<IdentityField<Guid?>>(p => p.BillingRole);
        public static readonly PropertyInfo<IdentityField<Guid?>> FunctionProperty = RegisterProperty<IdentityField<Guid?>>(p => p.Function);
        public static readonly PropertyInfo<IdentityField<Guid?>> PredecessorTaskProperty = RegisterProperty<IdentityField<Guid?>>(p => p.PredecessorTask);
        public static readonly PropertyInfo<SmartDate> BaselineStartProperty = RegisterProperty<SmartDate>(p => p.BaselineStart);
        public static readonly PropertyInfo<SmartDate> BaselineFinishProperty = RegisterProperty<SmartDate>(p => p.BaselineFinish);
        public static readonly PropertyInfo<bool> OpenTaskProperty = RegisterProperty<bool>(p => p.OpenTask);
        public static readonly PropertyInfo<bool> BillableProperty = RegisterProperty<bool>(p => p.Billable);
        public static readonly PropertyInfo<bool> InitialBillableProperty = RegisterProperty<bool>(p => p.InitialBillable);
        public static readonly PropertyInfo<bool> AffectUtilizationProperty = RegisterProperty<bool>(p => p.AffectUtilization);
        public static readonly PropertyInfo<bool> FixedFeeProperty = RegisterProperty<bool>(p => p.FixedFee);
        public static readonly PropertyInfo<bool> LockedProperty = RegisterProperty<bool>(p => p.Locked);
        public static readonly PropertyInfo<bool> UpdateAvailabilityProperty = RegisterProperty<bool>(p => p.UpdateAvailability);
        public static readonly PropertyInfo<bool> ProductReadyToInvoiceProperty = RegisterProperty<bool>(p => p.ProductReadyToInvoice);
        public static readonly PropertyInfo<bool> IsProductReadyToInvoiceProperty = RegisterProperty<bool>(p => p.IsProductReadyToInvoice);
        public static readonly PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(p => p.Capital);
        public static readonly PropertyInfo<bool> MilestoneProperty = RegisterProperty<bool>(p => p.Milestone);
        public static readonly PropertyInfo<bool> CompletedProperty = RegisterProperty<bool>(p => p.Completed);
        public static readonly PropertyInfo<bool> AllowAsgLocationOverrideProperty = RegisterProperty<bool>(p => p.AllowAsgLocationOverride);
        public static readonly PropertyInfo<bool> AllowAsgWorkCodeOverrideProperty = RegisterProperty<bool>(p => p.AllowAsgWorkCodeOverride);
        public static readonly PropertyInfo<SmartDate> PlannedStartProperty = RegisterProperty<SmartDate>(p => p.PlannedStart);
        public static readonly PropertyInfo<SmartDate> PlannedFinishProperty = RegisterProperty<SmartDate>(p => p.PlannedFinish);
        /// <summary>
        /// The rollup actual dates are nullable SmartDates that neither Fetch nor any create path
        /// fills. SerializeItem writes an empty attribute both when the nullable has no value and
        /// when the SmartDate inside it is empty.
        /// </summary>
        public static readonly PropertyInfo<SmartDate?> RollupActualStartProperty = RegisterProperty<SmartDate?>(p => p.RollupActualStart);
        public static readonly PropertyInfo<SmartDate?> RollupActualFinishProperty = RegisterProperty<SmartDate?>(p => p.RollupActualFinish);
        public static readonly PropertyInfo<short> DurationProperty = RegisterProperty<short>(p => p.Duration);
        public static readonly PropertyInfo<int> PositionProperty = RegisterProperty<int>(p => p.Position);
        public static readonly PropertyInfo<int> WbsOrderProperty = RegisterProperty<int>(p => p.WBSOrder);
        public static readonly PropertyInfo<string> WbsProperty = RegisterProperty<string>(p => p.WBS);

        public static readonly PropertyInfo<decimal> PlannedHoursProperty = RegisterProperty<decimal>(p => p.PlannedHours);
        public static readonly PropertyInfo<decimal> PlannedDaysProperty = RegisterProperty<decimal>(p => p.PlannedDays);
        public static readonly PropertyInfo<decimal> PlannedFtesProperty = RegisterProperty<decimal>(p => p.PlannedFTEs);
        /// <summary>
        /// Assignment planned hours are non-nullable, while the assignment day and FTE totals are
        /// nullable. ValidatePlannedInfoRule compares them with upper limits, and a comparison
        /// involving a null decimal? is false in C#, so a null total never raises that rule's
        /// error.
        /// </summary>
        public static readonly PropertyInfo<decimal> AssignmentPlannedHoursProperty = RegisterProperty<decimal>(p => p.AssignmentPlannedHours);
        public static readonly PropertyInfo<decimal?> AssignmentPlannedDaysProperty = RegisterProperty<decimal?>(p => p.AssignmentPlannedDays);
        public static readonly PropertyInfo<decimal?> AssignmentPlannedFtesProperty = RegisterProperty<decimal?>(p => p.AssignmentPlannedFTEs);

        public static readonly PropertyInfo<decimal?> BaselineHoursProperty = RegisterProperty<decimal?>(p => p.BaselineHours);
        public static readonly PropertyInfo<decimal?> BaselineDaysProperty = RegisterProperty<decimal?>(p => p.BaselineDays);
        public static readonly PropertyInfo<decimal?> BaselineFtesProperty = RegisterProperty<decimal?>(p => p.BaselineFTEs);

        public static readonly PropertyInfo<bool> RestrictOpenTasksProperty = RegisterProperty<bool>(p => p.RestrictOpenTasks);
        public static readonly PropertyInfo<bool> IncludeChildWorkgroupsProperty = RegisterProperty<bool>(p => p.IncludeChildWorkgroups);
        public static readonly PropertyInfo<bool> IncludeInRdProperty = RegisterProperty<bool>(p => p.IncludeInRD);
        public static readonly PropertyInfo<bool> IncludePlannedInRollupProperty = RegisterProperty<bool>(p => p.IncludePlannedInRollup);
        public static readonly PropertyInfo<int> TaskIdentityProperty = RegisterProperty<int>(p => p.TaskIdentity);
        public static readonly PropertyInfo<decimal> ConversionToDayProperty = RegisterProperty<decimal>(p => p.ConversionToDay);
        public static readonly PropertyInfo<int> WorkingDaysProperty = RegisterProperty<int>(p => p.WorkingDays);
        public static readonly PropertyInfo<IdentityField<Guid?>> ParentTaskProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ParentTask);
        public static readonly PropertyInfo<string> UdfXmlProperty = RegisterProperty<string>(p => p.UDFXml);
        public static readonly PropertyInfo<ProjectType> ProjectTypeProperty = RegisterProperty<ProjectType>(p => p.ProjectType);
        public static readonly PropertyInfo<BillingType> EngBillingTypeProperty = RegisterProperty<BillingType>(p => p.EngBillingType);
        public static readonly PropertyInfo<IdentityField<Guid>> EngDefaultBillingRoleProperty = RegisterProperty<IdentityField<Guid>>(p => p.EngDefaultBillingRole);
        public static readonly PropertyInfo<IdentityField<Guid>> EngBillingOfficeProperty = RegisterProperty<IdentityField<Guid>>(p => p.EngBillingOffice);
        public static readonly PropertyInfo<IdentityField<Guid>> EngStaffingWorkgroupProperty = RegisterProperty<IdentityField<Guid>>(p => p.EngStaffingWorkgroup);
        public static readonly PropertyInfo<IdentityField<Guid?>> FpBillingOfficeProperty = RegisterProperty<IdentityField<Guid?>>(p => p.FPBillingOffice);
        public static readonly PropertyInfo<IdentityField<Guid>> MainEngagementProperty = RegisterProperty<IdentityField<Guid>>(p => p.MainEngagement);
        public static readonly PropertyInfo<IdentityField<Guid?>> RequestProperty = RegisterProperty<IdentityField<Guid?>>(p => p.Request);
        public static readonly PropertyInfo<SmartDate> CurrentFpStartProperty = RegisterProperty<SmartDate>(p => p.CurrentFPStart);
        public static readonly PropertyInfo<SmartDate> PredecessorMinPlannedStartProperty = RegisterProperty<SmartDate>(p => p.PredecessorMinPlannedStart);
        public static readonly PropertyInfo<SmartDate> SuccessorMinPlannedStartProperty = RegisterProperty<SmartDate>(p => p.SuccessorMinPlannedStart);
        public static readonly PropertyInfo<string> CoMgrandSumMgrFlagProperty = RegisterProperty<string>(p => p.CoMgrandSumMgrFlag);
        public static readonly PropertyInfo<bool> ProjectBillableProperty = RegisterProperty<bool>(p => p.ProjectBillable);
        public static readonly PropertyInfo<bool> EngBillableProperty = RegisterProperty<bool>(p => p.EngBillable);
        public static readonly PropertyInfo<bool> ForceFixedFeeSelectionProperty = RegisterProperty<bool>(p => p.ForceFixedFeeSelection);
        public static readonly PropertyInfo<bool> AllowProjectOverrideProperty = RegisterProperty<bool>(p => p.AllowProjectOverride);
        public static readonly PropertyInfo<bool> SplitBillingProperty = RegisterProperty<bool>(p => p.SplitBilling);
        public static readonly PropertyInfo<bool> AutoTaskProperty = RegisterProperty<bool>(p => p.AutoTask);
        public static readonly PropertyInfo<bool> WriteHistoryProperty = RegisterProperty<bool>(p => p.WriteHistory);
        public static readonly PropertyInfo<bool> ClearHistoryProperty = RegisterProperty<bool>(p => p.ClearHistory);
        public static readonly PropertyInfo<bool> IsPredecessorTaskProperty = RegisterProperty<bool>(p => p.IsPredecessorTask);
        public static readonly PropertyInfo<SmartDate> FpStartDateProperty = RegisterProperty<SmartDate>(p => p.FPStartDate);
        public static readonly PropertyInfo<SmartDate> FpEndDateProperty = RegisterProperty<SmartDate>(p => p.FPEndDate);
        public static readonly PropertyInfo<int> PlannedStartDiffProperty = RegisterProperty<int>(p => p.PlannedStartDiff);
        public static readonly PropertyInfo<int> PlannedFinishDiffProperty = RegisterProperty<int>(p => p.PlannedFinishDiff);
        public static readonly PropertyInfo<byte> IsProjectManagerProperty = RegisterProperty<byte>(p => p.IsProjectManager);
        public static readonly PropertyInfo<int> UnAccessDependencyTaskProperty = RegisterProperty<int>(p => p.UnAccessDependencyTask);
        public static readonly PropertyInfo<bool> TaskRestrictionChangedProperty = RegisterProperty<bool>(p => p.TaskRestrictionChanged);
        public static readonly PropertyInfo<int> MspTaskUniqueIdProperty = RegisterProperty<int>(p => p.MSPTaskUniqueID);
        public static readonly PropertyInfo<bool> UpdateTaskDependencyProperty = RegisterProperty<bool>(p => p.UpdateTaskDependency);
        public static readonly PropertyInfo<bool> AsgIncludeInRdProperty = RegisterProperty<bool>(p => p.AsgIncludeInRD);
        public static readonly PropertyInfo<bool> AsgExcludeInRdProperty = RegisterProperty<bool>(p => p.AsgExcludeInRD);
        public static readonly PropertyInfo<bool> StatusNotRequiredProperty = RegisterProperty<bool>(p => p.StatusNotRequired);
        public static readonly PropertyInfo<IdentityField<Guid?>> WorkLocationProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkLocation);
        public static readonly PropertyInfo<IdentityField<Guid?>> WorkCodeProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkCode);
        public static readonly PropertyInfo<IdentityField<Guid?>> WorkLocationGroupProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkLocationGroup);
        public static readonly PropertyInfo<IdentityField<Guid?>> WorkCodeCategoryProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkCodeCategory);
        public static readonly PropertyInfo<SmartDate> AppliedDateProperty = RegisterProperty<SmartDate>(p => p.AppliedDate);
        public static readonly PropertyInfo<bool> DraftProperty = RegisterProperty<bool>(p => p.Draft);
        public static readonly PropertyInfo<bool> ActivateProperty = RegisterProperty<bool>(p => p.Activate);
        public static readonly PropertyInfo<bool> EdittaskProperty = RegisterProperty<bool>(p=>p.EditTask);
        public static readonly PropertyInfo<bool> AllowassignsumtaskProperty = RegisterProperty<bool>(p=> p.AllowAssignSumTask);
        public static readonly PropertyInfo<bool> DeletetaskProperty = RegisterProperty<bool>(p=>p.DeleteTask);
        /// <summary>
        /// Holds rule results supplied from outside the object. Because it is a managed property,
        /// assigning a new list through the internal setter goes through SetProperty and reruns
        /// ValidateErrorOrWarning, which is registered with this property as its primary property.
        /// </summary>
        public static readonly PropertyInfo<List<ValidationRule>> ValidationBrokenRulesProperty = RegisterProperty<List<ValidationRule>>(t => t.ValidationBrokenRules);

        //Feature#62088 to Enforce Task-Assignment Date and effort Restriction start:
        public static readonly PropertyInfo<bool> RestrictTimePlannedDatesProperty = RegisterProperty<bool>(p => p.RestrictTimePlannedDates);
        /// <summary>
        /// These four restriction flags are loaded by Fetch and written back as attributes by
        /// SerializeItem. No rule or handler in this class reads them otherwise.
        /// </summary>
        public static readonly PropertyInfo<bool> RestrictTimePlannedEffortsProperty = RegisterProperty<bool>(p => p.RestrictTimePlannedEfforts);
        public static readonly PropertyInfo<bool> RestrictTaskAssignmentPlannedDatesProperty = RegisterProperty<bool>(p => p.RestrictTaskAssignmentPlannedDates);
        public static readonly PropertyInfo<bool> RestrictTaskAssignmentPlannedEffortsProperty = RegisterProperty<bool>(p => p.RestrictTaskAssignmentPlannedEfforts);
        //Feature#62088 to Enforce Task-Assignment Date and effort Restriction Ends

        #endregion

        #region Business properties

        public IdentityField<Guid> Customer
        {
            // Wrappers like this one read through ReadProperty and write through SetProperty.
            // SetProperty marks the object dirty and calls PropertyHasChanged only when the value
            // differs. Fetch and the create paths use LoadProperty instead, which does neither, so
            // loading never looks like an edit.
            get { return ReadProperty(CustomerProperty); }
            set { SetProperty(CustomerProperty, value); }
        }
        public IdentityField<Guid> Engagement
        {
            get { return ReadProperty(EngagementProperty); }
            set { SetProperty(EngagementProperty, value); }
        }
        public IdentityField<Guid> Project
        {
            get { return ReadProperty(ProjectProperty); }
            set { SetProperty(ProjectProperty, value); }
        }
        /// <summary>
        /// Id has no setter. It is assigned only by LoadProperty in the constructors, the
        /// Child_Create overloads (0 or the criteria value) and Fetch. ValidateId rejects negative
        /// values.
        /// </summary>
        public int Id
        {
            get { return ReadProperty(IdProperty); }
        }

        /// <summary>
        /// The task's Guid key is held in a plain field rather than a managed property, so it takes
        /// no part in dirty tracking. It is set only by the Child_Create overloads (a new Guid, or
        /// criteria.TaskId) and by Fetch. It serves as the record lock key, the XML taskid
        /// attribute and the owner id that the child-list rules filter on.
        /// </summary>
        private Guid _taskId;
        /// <summary>
        /// Filled from the task default on create or from the reader on fetch.
        /// ValidateCompletedFlagChanged compares it, upper-cased, with "C".
        /// </summary>
        private string _projectStatus;

        public Guid TaskId
        {
            get { return _taskId; }
        }

        public string Name
        {
            get { return ReadProperty(NameProperty); }
            set { SetProperty(NameProperty, value); }
        }

        public SmartDate CreatedOn
        {
            get { return ReadProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }

        public IdentityField<Guid> CreatedBy
        {
            get { return ReadProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }

        public SmartDate UpdatedOn
        {
            get { return ReadProperty(UpdatedOnProperty); }
            set { SetProperty(UpdatedOnProperty, value); }
        }

        public IdentityField<Guid?> UpdatedBy
        {
            get { return ReadProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }

        public string Description
        {
            get { return ReadProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        public IdentityField<Guid?> FixedFeeId
        {
            get { return ReadProperty(FixedFeeIdProperty); }
            set { SetProperty(FixedFeeIdProperty, value); }
        }

        public IdentityField<Guid?> Phase
        {
            get { return ReadProperty(PhaseProperty); }
            set { SetProperty(PhaseProperty, value); }
        }
        
        public IdentityField<Guid?> BillingRole
        {
            get { return ReadProperty(BillingRoleProperty); }
            set { SetProperty(BillingRoleProperty, value); }
        }
        public IdentityField<Guid?> Function
        {
            get { return ReadProperty(FunctionProperty); }
            set { SetProperty(FunctionProperty, value); }
        }
        public IdentityField<Guid?> PredecessorTask
        {
            get { return ReadProperty(PredecessorTaskProperty); }
            set { SetProperty(PredecessorTaskProperty, value); }
        }

        public SmartDate BaselineStart
        {
            get { return ReadProperty(BaselineStartProperty); }
            set { SetProperty(BaselineStartProperty, value); }
        }

        public SmartDate BaselineFinish
        {
            get { return ReadProperty(BaselineFinishProperty); }
            set { SetProperty(BaselineFinishProperty, value); }
        }

        public bool OpenTask
        {
            get { return ReadProperty(OpenTaskProperty); }
            set { SetProperty(OpenTaskProperty, value); }
        }

        public bool Billable
        {
            get { return ReadProperty(BillableProperty); }
            set { SetProperty(BillableProperty, value); }
        }

        public bool InitialBillable
        {
            get { return ReadProperty(InitialBillableProperty); }
            set { SetProperty(InitialBillableProperty, value); }
        }

        public bool AffectUtilization
        {
            get { return ReadProperty(AffectUtilizationProperty); }
            set { SetProperty(AffectUtilizationProperty, value); }
        }

        public bool FixedFee
        {
            get { return ReadProperty(FixedFeeProperty); }
            set { SetProperty(FixedFeeProperty, value); }
        }

        public bool Locked
        {
            get { return ReadProperty(LockedProperty); }
            set { SetProperty(LockedProperty, value); }
        }

        public bool UpdateAvailability
        {
            get { return ReadProperty(UpdateAvailabilityProperty); }
            set { SetProperty(UpdateAvailabilityProperty, value); }
        }

        public bool ProductReadyToInvoice
        {
            get { return ReadProperty(ProductReadyToInvoiceProperty); }
            set { SetProperty(ProductReadyToInvoiceProperty, value); }
        }

        public bool IsProductReadyToInvoice
        {
            get { return ReadProperty(IsProductReadyToInvoiceProperty); }
            set { SetProperty(IsProductReadyToInvoiceProperty, value); }
        }

        public bool Capital
        {
            get { return ReadProperty(CapitalProperty); }
            set { SetProperty(CapitalProperty, value); }
        }
        public bool Milestone
        {
            get { return ReadProperty(MilestoneProperty); }
            set { SetProperty(MilestoneProperty, value); }
        }
        public bool Completed
        {
            get { return ReadProperty(CompletedProperty); }
            set { SetProperty(CompletedProperty, value); }
        }
        public bool AllowAsgLocationOverride
        {
            get { return ReadProperty(AllowAsgLocationOverrideProperty); }
            set { SetProperty(AllowAsgLocationOverrideProperty, value); }
        }
        public bool AllowAsgWorkCodeOverride
        {
            get { return ReadProperty(AllowAsgWorkCodeOverrideProperty); }
            set { SetProperty(AllowAsgWorkCodeOverrideProperty, value); }
        }
        public SmartDate PlannedStart
        {
            get { return ReadProperty(PlannedStartProperty); }
            set
            {
                SetProperty(PlannedStartProperty, value);
            }
        }
        public SmartDate PlannedFinish
        {
            get { return ReadProperty(PlannedFinishProperty); }
            set { SetProperty(PlannedFinishProperty, value); }
        }
        public SmartDate? RollupActualStart
        {
            get { return ReadProperty(RollupActualStartProperty); }
            set { SetProperty(RollupActualStartProperty, value); }
        }
        public SmartDate? RollupActualFinish
        {
            get { return ReadProperty(RollupActualFinishProperty); }
            set { SetProperty(RollupActualFinishProperty, value); }
        }
        public short Duration
        {
            get { return ReadProperty(DurationProperty); }
            set { SetProperty(DurationProperty, value); }
        }
        public int Position
        {
            get { return ReadProperty(PositionProperty); }
            set { SetProperty(PositionProperty, value); }
        }
        public int WBSOrder
        {
            get { return ReadProperty(WbsOrderProperty); }
            set { SetProperty(WbsOrderProperty, value); }
        }
        public string WBS
        {
            get { return ReadProperty(WbsProperty); }
            set { SetProperty(WbsProperty, value); }
        }
        public decimal PlannedHours
        {
            get { return (ReadProperty(PlannedHoursProperty)); }
            set { SetProperty(PlannedHoursProperty, value); }
        }
        public decimal PlannedDays
        {
            get { return (ReadProperty(PlannedDaysProperty)); }
            set { SetProperty(PlannedDaysProperty, value); }
        }
        public decimal PlannedFTEs
        {
            get { return (ReadProperty(PlannedFtesProperty)); }
            set { SetProperty(PlannedFtesProperty, value); }
        }

        public decimal AssignmentPlannedHours
        {
            get { return (ReadProperty(AssignmentPlannedHoursProperty)); }
            set { SetProperty(AssignmentPlannedHoursProperty, value); }
        }
        public decimal? AssignmentPlannedDays
        {
            get { return (ReadProperty(AssignmentPlannedDaysProperty)); }
            set { SetProperty(AssignmentPlannedDaysProperty, value); }
        }
        public decimal? AssignmentPlannedFTEs
        {
            get { return (ReadProperty(AssignmentPlannedFtesProperty)); }
            set { SetProperty(AssignmentPlannedFtesProperty, value); }
        }

        public decimal? BaselineHours
        {
            get { return (ReadProperty(BaselineHoursProperty)); }
            set { SetProperty(BaselineHoursProperty, value); }
        }
        public decimal? BaselineDays
        {
            get { return (ReadProperty(BaselineDaysProperty)); }
            set { SetProperty(BaselineDaysProperty, value); }
        }
        public decimal? BaselineFTEs
        {
            get { return (ReadProperty(BaselineFtesProperty)); }
            set { SetProperty(BaselineFtesProperty, value); }
        }

        public bool RestrictOpenTasks
        {
            get { return ReadProperty(RestrictOpenTasksProperty); }
            set { SetProperty(RestrictOpenTasksProperty, value); }
        }

        public bool IncludeChildWorkgroups
        {
            get { return ReadProperty(IncludeChildWorkgroupsProperty); }
            set { SetProperty(IncludeChildWorkgroupsProperty, value); }
        }
        public bool IncludeInRD
        {
            get { return ReadProperty(IncludeInRdProperty); }
            set { SetProperty(IncludeInRdProperty, value); }
        }
        public bool IncludePlannedInRollup
        {
            get { return ReadProperty(IncludePlannedInRollupProperty); }
            set { SetProperty(IncludePlannedInRollupProperty, value); }
        }

        /// <summary>
        /// Read-only and loaded only by Fetch, so a task built by Child_Create keeps the default 0.
        /// </summary>
        public int TaskIdentity
        {
            get { return ReadProperty(TaskIdentityProperty); }
        }

        /// <summary>
        /// Read-only factor taken from the task default or the reader. ValidatePlannedInfoRule uses
        /// it to turn days into hours, as hours = days × ConversionToDay. For example, with 8, a
        /// value of 2 days becomes 16 hours. SerializeItem writes it with invariant formatting.
        /// </summary>
        public decimal ConversionToDay
        {
            get { return ReadProperty(ConversionToDayProperty); }
        }

        /// <summary>
        /// ValidatePlannedInfoRule overwrites this whenever it gets past its date checks: from
        /// Duration in the work inbox, otherwise from a working-days command. Any value set earlier
        /// is replaced on the next rule run.
        /// </summary>
        public int WorkingDays
        {
            get { return ReadProperty(WorkingDaysProperty); }
            set { SetProperty(WorkingDaysProperty, value); }
        }
        public IdentityField<Guid?> ParentTask
        {
            get { return ReadProperty(ParentTaskProperty); }
            set { SetProperty(ParentTaskProperty, value); }
        }
        public string UDFXml
        {
            get { return ReadProperty(UdfXmlProperty); }
            set { SetProperty(UdfXmlProperty, value); }
        }
        public ProjectType ProjectType
        {
            get { return ReadProperty(ProjectTypeProperty); }
            set { SetProperty(ProjectTypeProperty, value); }
        }
        public BillingType EngBillingType
        {
            get { return ReadProperty(EngBillingTypeProperty); }
            set { SetProperty(EngBillingTypeProperty, value); }
        }
        public IdentityField<Guid> EngDefaultBillingRole
        {
            get { return ReadProperty(EngDefaultBillingRoleProperty); }
            set { SetProperty(EngDefaultBillingRoleProperty, value); }
        }
        public IdentityField<Guid> EngBillingOffice
        {
            get { return ReadProperty(EngBillingOfficeProperty); }
            set { SetProperty(EngBillingOfficeProperty, value); }
        }
        public IdentityField<Guid> EngStaffingWorkgroup
        {
            get { return ReadProperty(EngStaffingWorkgroupProperty); }
            set { SetProperty(EngStaffingWorkgroupProperty, value); }
        }
        public IdentityField<Guid?> FPBillingOffice
        {
            get { return ReadProperty(FpBillingOfficeProperty); }
            set { SetProperty(FpBillingOfficeProperty, value); }
        }
        public IdentityField<Guid> MainEngagement
        {
            get { return ReadProperty(MainEngagementProperty); }
            set { SetProperty(MainEngagementProperty, value); }
        }
        public IdentityField<Guid?> Request
        {
            get { return ReadProperty(RequestProperty); }
            set { SetProperty(RequestProperty, value); }
        }
        public SmartDate CurrentFPStart
        {
            get { return ReadProperty(CurrentFpStartProperty); }
            set { SetProperty(CurrentFpStartProperty, value); }
        }
        public SmartDate PredecessorMinPlannedStart
        {
            get { return ReadProperty(PredecessorMinPlannedStartProperty); }
            set { SetProperty(PredecessorMinPlannedStartProperty, value); }
        }
        public SmartDate SuccessorMinPlannedStart
        {
            get { return ReadProperty(SuccessorMinPlannedStartProperty); }
            set { SetProperty(SuccessorMinPlannedStartProperty, value); }
        }
        /// <summary>
        /// Read-only. Loaded only by Fetch from the reader, and not read anywhere else in this
        /// class.
        /// </summary>
        public string CoMgrandSumMgrFlag
        {
            get { return ReadProperty(CoMgrandSumMgrFlagProperty); }
        }
        public bool ProjectBillable
        {
            get { return ReadProperty(ProjectBillableProperty); }
            set { SetProperty(ProjectBillableProperty, value); }
        }
        public bool EngBillable
        {
            get { return ReadProperty(EngBillableProperty); }
            set { SetProperty(EngBillableProperty, value); }
        }
        public bool ForceFixedFeeSelection
        {
            get { return ReadProperty(ForceFixedFeeSelectionProperty); }
            set { SetProperty(ForceFixedFeeSelectionProperty, value); }
        }
        public bool AllowProjectOverride
        {
            get { return ReadProperty(AllowProjectOverrideProperty); }
            set { SetProperty(AllowProjectOverrideProperty, value); }
        }
        public bool SplitBilling
        {
            get { return ReadProperty(SplitBillingProperty); }
            set { SetProperty(SplitBillingProperty, value); }
        }
        public bool AutoTask
        {
            get { return ReadProperty(AutoTaskProperty); }
            set { SetProperty(AutoTaskProperty, value); }
        }
        public bool WriteHistory
        {
            get { return ReadProperty(WriteHistoryProperty); }
            set { SetProperty(WriteHistoryProperty, value); }
        }
        public bool ClearHistory
        {
            get { return ReadProperty(ClearHistoryProperty); }
            set { SetProperty(ClearHistoryProperty, value); }
        }
        public bool IsPredecessorTask
        {
            get { return ReadProperty(IsPredecessorTaskProperty); }
            set { SetProperty(IsPredecessorTaskProperty, value); }
        }
        public SmartDate FPStartDate
        {
            get { return ReadProperty(FpStartDateProperty); }
            set { SetProperty(FpStartDateProperty, value); }
        }
        public SmartDate FPEndDate
        {
            get { return ReadProperty(FpEndDateProperty); }
            set { SetProperty(FpEndDateProperty, value); }
        }
        public int PlannedStartDiff
        {
            get { return ReadProperty(PlannedStartDiffProperty); }
            set { SetProperty(PlannedStartDiffProperty, value); }
        }
        public int PlannedFinishDiff
        {
            get { return ReadProperty(PlannedFinishDiffProperty); }
            set { SetProperty(PlannedFinishDiffProperty, value); }
        }

        /// <summary>
        /// Loaded by Fetch from the "ProjectManager" column as a byte rather than a bool. Nothing
        /// in this class interprets it.
        /// </summary>
        public byte IsProjectManager
        {
            get { return ReadProperty(IsProjectManagerProperty); }
            set { SetProperty(IsProjectManagerProperty, value); }
        }
        public int UnAccessDependencyTask
        {
            get { return ReadProperty(UnAccessDependencyTaskProperty); }
            set { SetProperty(UnAccessDependencyTaskProperty, value); }
        }

        public bool TaskRestrictionChanged
        {
            get { return ReadProperty(TaskRestrictionChangedProperty); }
            set { SetProperty(TaskRestrictionChangedProperty, value); }
        }
        /// <summary>
        /// Read-only. Loaded from the task default's MSPProjectId on create or from a nullable
        /// reader column on fetch. ValidateMSPTask acts only when it is greater than zero.
        /// </summary>
        public int MSPTaskUniqueID
        {
            get { return ReadProperty(MspTaskUniqueIdProperty); }
        }

        public bool UpdateTaskDependency
        {
            get { return ReadProperty(UpdateTaskDependencyProperty); }
            set { SetProperty(UpdateTaskDependencyProperty, value); }
        }

        public bool AsgIncludeInRD
        {
            get { return ReadProperty(AsgIncludeInRdProperty); }
            set { SetProperty(AsgIncludeInRdProperty, value); }
        }

        public bool AsgExcludeInRD
        {
            get { return ReadProperty(AsgExcludeInRdProperty); }
            set { SetProperty(AsgExcludeInRdProperty, value); }
        }

        public bool StatusNotRequired
        {
            get { return ReadProperty(StatusNotRequiredProperty); }
            set { SetProperty(StatusNotRequiredProperty, value); }
        }

        public IdentityField<Guid?> WorkLocation
        {
            get { return ReadProperty(WorkLocationProperty); }
            set { SetProperty(WorkLocationProperty, value); }
        }
        public IdentityField<Guid?> WorkCode
        {
            get { return ReadProperty(WorkCodeProperty); }
            set { SetProperty(WorkCodeProperty, value); }
        }
        /// <summary>
        /// Read-only. Besides create and fetch, it changes only inside PropertyHasChanged when
        /// WorkLocation is set. That path uses LoadProperty, so the change raises no notification
        /// and does not mark the object dirty by itself.
        /// </summary>
        public IdentityField<Guid?> WorkLocationGroup
        {
            get
            {
                return ReadProperty(WorkLocationGroupProperty); 
            }
        }
        /// <summary>
        /// Read-only. Like WorkLocationGroup, it is refreshed by LoadProperty in
        /// PropertyHasChanged, here when WorkCode changes.
        /// </summary>
        public IdentityField<Guid?> WorkCodeCategory
        {
            get
            {
                return ReadProperty(WorkCodeCategoryProperty); 
            }
        }

        /// <summary>
        /// No load path here fills AppliedDate, so it holds only what callers set.
        /// CreateTraceHistoryRecord and ValidateBillableChanged both test it against
        /// DateTime.MinValue to decide whether a date was supplied.
        /// </summary>
        public SmartDate AppliedDate
        {
            get { return ReadProperty(AppliedDateProperty); }
            set { SetProperty(AppliedDateProperty, value); }
        }

        public bool Draft
        {
            get { return ReadProperty(DraftProperty); }
            set { SetProperty(DraftProperty, value); }
        }
        /// <summary>
        /// Never loaded by Fetch or the create paths. It is only written to the XML element by
        /// SerializeItem.
        /// </summary>
        public bool Activate
        {
            get { return ReadProperty(ActivateProperty); }
            set { SetProperty(ActivateProperty, value); }
        }

        /// <summary>
        /// EditTask, AllowAssignSumTask and DeleteTask have no setters. They are loaded only from
        /// the reader in Fetch, so new tasks report false.
        /// </summary>
        public bool EditTask
        {
            get { return ReadProperty(EdittaskProperty); }
        }

        public bool AllowAssignSumTask
        {
            get{return ReadProperty(AllowassignsumtaskProperty);}
        }

        public bool DeleteTask
        {
            get { return ReadProperty(DeletetaskProperty); }
        }

        /// <summary>
        /// Private wrapper over _projectStatus. It is not a managed property, so setting it neither
        /// dirties the object nor triggers rules.
        /// </summary>
        private string ProjectStatus
        {
            get { return _projectStatus; }
            set { _projectStatus = value; }
        }

        /// <summary>
        /// Internal so only this assembly can feed results in. The constructors seed an empty list,
        /// so ValidateErrorOrWarning normally iterates an empty list rather than meeting null.
        /// </summary>
        internal List<ValidationRule> ValidationBrokenRules
        {
            get { return ReadProperty(ValidationBrokenRulesProperty); }
            set { SetProperty(ValidationBrokenRulesProperty, value); }
        }

        /// <summary>
        /// Walks two levels up the graph. The task's Parent is its TaskEntityList, and that list's
        /// Parent is cast to TaskTreeEntity, whose UserInterface is returned. Without both levels,
        /// as for a task standing alone, the result is WorkPlan. If the grandparent is some other
        /// type, the cast throws InvalidCastException. Many rules branch on WorkInbox, so
        /// validation depends on where the task sits.
        /// </summary>
        internal UserInterface UserInterface
        {
            get
            {
                if (Parent == null || Parent.Parent == null)
                {
                    return UserInterface.WorkPlan;
                }
                var tskTreeTmp = (TaskTreeEntity) Parent.Parent;
                return tskTreeTmp.UserInterface;
            }
        }

        //Feature#62088 to Enforce Task-Assignment Date and effort Restriction start:
        public bool RestrictTimePlannedDates
        {
            get { return ReadProperty(RestrictTimePlannedDatesProperty); }
            set { SetProperty(RestrictTimePlannedDatesProperty, value); }
        }
        public bool RestrictTimePlannedEfforts
        {
            get { return ReadProperty(RestrictTimePlannedEffortsProperty); }
            set { SetProperty(RestrictTimePlannedEffortsProperty, value); }
        }
        public bool RestrictTaskAssignmentPlannedDates
        {
            get { return ReadProperty(RestrictTaskAssignmentPlannedDatesProperty); }
            set { SetProperty(RestrictTaskAssignmentPlannedDatesProperty, value); }
        }
        public bool RestrictTaskAssignmentPlannedEfforts
        {
            get { return ReadProperty(RestrictTaskAssignmentPlannedEffortsProperty); }
            set { SetProperty(RestrictTaskAssignmentPlannedEffortsProperty, value); }
        }
        //Feature#62088 to Enforce Task-Assignment Date and effort Restriction Ends

        #endregion

        #region Child Objects

        public static readonly PropertyInfo<AssignmentEntityList> AssignmentsProperty = RegisterProperty<AssignmentEntityList>(c => c.AssignmentEntityItems);

        /// <summary>
        /// The first read fetches the list through LoadAssignmentsList. After that FieldExists is
        /// true and the stored list is returned. Loops in PropertyHasChanged and LockedFlagChanged
        /// read this property, so they can trigger that fetch. Rules that must not fetch test
        /// IsAssignmentsLoaded first.
        /// </summary>
        public AssignmentEntityList AssignmentEntityItems
        {
            get
            {
                if (!this.IsAssignmentsLoaded)
                    LoadAssignmentsList();

                return ReadProperty(AssignmentsProperty);
            }
        }

        public bool IsAssignmentsLoaded
        {
            // FieldExists reports whether a value was ever loaded for the property, not whether
            // the list has items. A task from InitializeLists therefore counts as loaded with an
            // empty list.
            get { return FieldManager.FieldExists(AssignmentsProperty); }
        }

        public static readonly PropertyInfo<DependencyEntityList> DependenciesProperty = RegisterProperty<DependencyEntityList>(c => c.DependencyItems);

        public DependencyEntityList DependencyItems
        {
            get
            {
                if (!this.IsDependenciesLoaded)
                {
                    // LoadProperty raises no change notification, so OnPropertyChanged is called
                    // by hand after the lazy fetch to tell bound listeners the list now exists.
                    LoadProperty(DependenciesProperty, DependencyEntityList.GetList(this));
                    OnPropertyChanged(DependenciesProperty);
                }

                return ReadProperty(DependenciesProperty);
            }
        }

        public bool IsDependenciesLoaded
        {
            get { return FieldManager.FieldExists(DependenciesProperty); }
        }

        /// <summary>
        /// Loaded only by Fetch and not read elsewhere here. It is separate from both the Locked
        /// flag and the RecordLock entity.
        /// </summary>
        public static readonly PropertyInfo<bool> LockedForEditProperty = RegisterProperty<bool>(p => p.LockedForEdit);

        public bool LockedForEdit
        {
            get { return ReadProperty(LockedForEditProperty); }
        }

        public static readonly PropertyInfo<ProductAssociateEntityList> ProductAssociatesProperty = RegisterProperty<ProductAssociateEntityList>(c => c.ProductAssociateItems);

        public ProductAssociateEntityList ProductAssociateItems
        {
            get
            {
                // Same lazy pattern as the dependencies: fetch on first read, then notify.
                // ValidateProductMandatoryRule reads this property without the loaded check, so
                // running that rule can itself cause the fetch.
                if (!IsProductAssociateItemsLoaded)
                {
                    LoadProperty(ProductAssociatesProperty, ProductAssociateEntityList.GetList(this));
                    OnPropertyChanged(ProductAssociatesProperty);
                }

                return ReadProperty(ProductAssociatesProperty);
            }
        }

        public bool IsProductAssociateItemsLoaded
        {
            get { return FieldManager.FieldExists(ProductAssociatesProperty); }
        }

        public static readonly PropertyInfo<TaskEngagementProductEntityList> TaskEngagementProductsProperty = RegisterProperty<TaskEngagementProductEntityList>(c => c.TaskEngagementProductItems);

        public TaskEngagementProductEntityList TaskEngagementProductItems
        {
            get
            {
                // Same lazy pattern. ValidateEngagementProductMandatoryRule reads the items
                // directly, so a dirty task fetches this list when its rules run.
                if (!IsTaskEngagementProductItemsLoaded)
                {
                    LoadProperty(TaskEngagementProductsProperty, TaskEngagementProductEntityList.GetList(this));
                    OnPropertyChanged(TaskEngagementProductsProperty);
                }

                return ReadProperty(TaskEngagementProductsProperty);
            }
        }

        public bool IsTaskEngagementProductItemsLoaded
        {
            get { return FieldManager.FieldExists(TaskEngagementProductsProperty); }
        }

        public static readonly PropertyInfo<OpenTaskAccessEntityList> OpenTaskAccessProperty = RegisterProperty<OpenTaskAccessEntityList>(c => c.OpenTaskAccessItems);

        public OpenTaskAccessEntityList OpenTaskAccessItems
        {
            get
            {
                // Same lazy pattern. SerializeItem also reads this property when it decides
                // whether to clear access entries, so saving can trigger the fetch.
                if (!IsOpenTaskAccessItemsLoaded)
                {
                    LoadProperty(OpenTaskAccessProperty, OpenTaskAccessEntityList.GetList(this));
                    OnPropertyChanged(OpenTaskAccessProperty);
                }

                return ReadProperty(OpenTaskAccessProperty);
            }
        }

        public bool IsOpenTaskAccessItemsLoaded
        {
            get { return FieldManager.FieldExists(OpenTaskAccessProperty); }
        }

        public static readonly PropertyInfo<TaskHistoryEntityList> TaskHistoryEntitiesProperty = RegisterProperty<TaskHistoryEntityList>(c => c.TaskHistoryEntityItems);

        public TaskHistoryEntityList TaskHistoryEntityItems
        {
            get
            {
                // Same lazy pattern. MakeHistoryRecord adds to or clears this list, so the first
                // history change on a fetched task loads the existing entries first.
                if (!IsTaskHistoryEntityItemsLoaded)
                {
                    LoadProperty(TaskHistoryEntitiesProperty, TaskHistoryEntityList.GetList(this));
                    OnPropertyChanged(TaskHistoryEntitiesProperty);
                }

                return ReadProperty(TaskHistoryEntitiesProperty);
            }
        }

        public bool IsTaskHistoryEntityItemsLoaded
        {
            get { return FieldManager.FieldExists(TaskHistoryEntitiesProperty); }
        }

        #endregion

        #region IMetadata Members

        public Albezo.CommonServices.MetaDataV2.MetaDataEntityList MetaData
        {
            get
            {
                // Builds a new MetadataCache on every read and asks it for the "TaskEntity"
                // entries. Rules index the result with keys such as "Task|Product", so each such
                // check repeats this lookup.
                return new Albezo.CommonServices.MetaDataV2.MetadataCache().Get("TaskEntity");
            }
        }

        #endregion

        #region Overrides

        /// <summary>
        /// CSLA calls this when it sets up rules for the type. The base class adds its rules first.
        /// Then the listed global rule sets are requested for "TaskEntity" through
        /// BusinessRulesLoaderCommand, and the returned page content and metadata go to AddRules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            //Get Global rules
            MobileList<string> globalRuleSetNames = new MobileList<string>();
            // Each string is a rule set name passed to the loader as is. Adding or removing one
            // changes which rule sets the loader is asked for.
            globalRuleSetNames.Add("99999");
            globalRuleSetNames.Add("99998");
            globalRuleSetNames.Add("90833");
            globalRuleSetNames.Add("90834");
            globalRuleSetNames.Add("64233");
            globalRuleSetNames.Add("99082");
            globalRuleSetNames.Add("94334");
            globalRuleSetNames.Add("98272");
            globalRuleSetNames.Add("61783");
            globalRuleSetNames.Add("61784");
            globalRuleSetNames.Add("96951");
            globalRuleSetNames.Add("99180");
            globalRuleSetNames.Add("99930");
            globalRuleSetNames.Add("96880");

            // The loader runs as a command object. Its PageContent and MetaData results are handed
            // on unchanged to AddRules.
            var brLoaderCommand = Albezo.CommonServices.BO.Rules.BusinessRulesLoaderCommand.Execute(globalRuleSetNames, "TaskEntity");
            AddRules(brLoaderCommand.PageContent, brLoaderCommand.MetaData);
        }

        /// <summary>
        /// Used to Map Metadata and Page Content of task Ruleset and so that RuleEngine can call every rule one by one.
        /// </summary>
        /// <param name="pc">PageContentNameValueList</param>
        /// <param name="metaData">Metadata list of task</param>
        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            // Metadata-driven rules are registered first, and only when metadata came back; the
            // null-conditional call skips them for a null list. The fixed rules follow in this
            // order. Most have no primary property, so CSLA treats them as object-level rules that
            // run on a full CheckRules, not when a single property changes.
            metaData?.AddMetaDataRules(BusinessRules, FieldManager);

            BusinessRules.AddRule(new ValidateId());
            BusinessRules.AddRule(new ValidateWBS());
            BusinessRules.AddRule(new ValidateDraft());
            BusinessRules.AddRule(new ValidateProductPrimaryRule());
            BusinessRules.AddRule(new ValidateProductMandatoryRule());
            BusinessRules.AddRule(new ValidateDuplicateProductRule());
            BusinessRules.AddRule(new ValidateBillableChanged());
            BusinessRules.AddRule(new ValidatePlannedInfoRule());
            BusinessRules.AddRule(new ValidateFixedFee());
            // This rule, and the FixedFee and ValidationBrokenRules rules below, are tied to a
            // primary property. They therefore also run when that property is set, and they attach
            // their results to it.
            BusinessRules.AddRule(new ValidateCompletedFlagChanged(CompletedProperty, String.Empty, String.Empty));
            BusinessRules.AddRule(new ValidateDuplicateEngagementProductRule());
            BusinessRules.AddRule(new ValidateEngagementProductMandatoryRule());
            BusinessRules.AddRule(new ValidateDuplicateOpenTaskAccessRule());
            BusinessRules.AddRule(new ValidateLocked());
            BusinessRules.AddRule(new ValidateDuplicateAssignments());
            BusinessRules.AddRule(new ValidateFixedFeeFlagChanged(FixedFeeProperty, String.Empty, String.Empty));
            BusinessRules.AddRule(new ValidateErrorOrWarning(ValidationBrokenRulesProperty, String.Empty, String.Empty));
            BusinessRules.AddRule(new ValidateMSPTask());
            BusinessRules.AddRule(new ValidateIfChangeIsAllowed());
        }

        /// <summary>
        /// Decides whether the task has subtasks, combining in-memory siblings with stored data.
        /// With a parent list, any sibling whose ParentTask id equals this TaskId makes it a
        /// summary task at once. Otherwise a new task is never a summary. For stored tasks, the
        /// stored subtask ids are fetched and reduced by every id in the current list and every
        /// deleted id, and any id left means true.
        /// </summary>
        internal static bool IsSummaryTask(TaskEntity obj)
        {
            var addedIds = new List<Guid>();
            var deletedIds = new List<Guid>();

            if (obj.Parent != null)
            {
                TaskEntityList taskList = (TaskEntityList)obj.Parent;

                // The in-memory check comes first, so a child just added or re-parented under this
                // task in the list counts before anything is read from storage.
                if (taskList.Where(task => (task.ParentTask.Id == obj.TaskId)).Select(task => task.TaskId).Count() > 0)
                {
                    return true;
                }

                // A new task that has no in-memory children cannot have stored subtasks, so the
                // storage query is skipped.
                if (obj.IsNew)
                {
                    return false;
                }

                // addedIds holds every task in the current list, not only new ones. Their
                // parentage was already judged from memory by the first check. Removing them from
                // the stored result means a child moved to another parent in memory no longer
                // counts.
                addedIds = taskList.Select(task => task.TaskId).ToList();
                deletedIds = taskList.GetDeletedTasks().Select(task => task.TaskId).ToList();
            }

            if (obj.IsNew)
            {
                return false;
            }

            // Reached for stored tasks, with or without a parent list. A null TaskList from the
            // command means false.
            var ids = TaskCommand.GetSubTasksIds(obj.TaskId).TaskList;
            if (ids == null)
            {
                return false;
            }

            // Example: storage lists subtasks A and B, the current list still holds A, and B is in
            // the deleted list. Both removals leave nothing, so the result is false even though
            // storage still shows two children.
            ids = ids.Except(addedIds).ToList();
            ids = ids.Except(deletedIds).ToList();

            if (ids.Count() > 0)
            {
                return true;
            }

            return false;
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Marks the object as a CSLA child, so it is saved through its parent rather than on its
        /// own. The short id is widened to int for IdProperty. The broken-rules list starts empty,
        /// as in the public constructor.
        /// </summary>
        private TaskEntity(short id)
        {
            MarkAsChild();
            LoadProperty(IdProperty, (int)id);

            LoadProperty(ValidationBrokenRulesProperty, new List<ValidationRule>());
        }

        /// <summary>
        /// Child marking and an empty broken-rules list are the only setup here. Everything else
        /// waits for a Child_Create overload or Child_Fetch.
        /// </summary>
        public TaskEntity()
        {
            MarkAsChild();
            LoadProperty(ValidationBrokenRulesProperty, new List<ValidationRule>());
        }

        #endregion

        protected void InitializeReferenceTypeProperties()
        {
            // Delegates to the base class's InitializeIdentityFields. Every create and fetch path
            // calls this first, before any property is loaded.
            InitializeIdentityFields();
        }

        internal void LoadNewAssignmnetList()
        {
            // Installs an empty assignment list without fetching. IsAssignmentsLoaded becomes
            // true, so AssignmentEntityItems will not query for stored assignments afterwards.
            LoadProperty(AssignmentsProperty, AssignmentEntityList.NewAssignmentEntityList());
        }

        internal void LoadAssignmentsList()
        {
            // Replaces the assignment list with the stored assignments for this task and raises a
            // change notification, since LoadProperty does not.
            LoadProperty(AssignmentsProperty, AssignmentEntityList.GetAssignmentList(this));
            OnPropertyChanged(AssignmentsProperty);
        }

        internal void LoadNewDependencyItems()
        {
            // Installs an empty dependency list, which also stops DependencyItems from fetching
            // stored dependencies on its next read.
            LoadProperty(DependenciesProperty, DependencyEntityList.NewList());
        }

        protected void InitializeLists()
        {
            // Gives a new task empty instances of all six child lists. Every lazy getter then sees
            // its field as existing and never queries storage for a task that was never saved.
            LoadProperty(AssignmentsProperty, AssignmentEntityList.NewAssignmentEntityList());
            LoadProperty(TaskHistoryEntitiesProperty, TaskHistoryEntityList.NewList());
            LoadProperty(OpenTaskAccessProperty, OpenTaskAccessEntityList.NewList());
            LoadProperty(TaskEngagementProductsProperty, TaskEngagementProductEntityList.NewList());
            LoadProperty(ProductAssociatesProperty, ProductAssociateEntityList.NewList());
            LoadProperty(DependenciesProperty, DependencyEntityList.NewList());
        }

        protected void Child_Update(XElement parentNode)
        {
            // Insert, update and self-delete all reach the same SerializeItem. SerializeItem
            // decides the database action from IsDeleted and IsNew itself, so the three entry
            // points differ only in which one CSLA calls.
            SerializeItem(parentNode);
        }

        protected void Child_Insert(XElement parentNode)
        {
            SerializeItem(parentNode);
        }

        protected void Child_DeleteSelf(XElement parentNode)
        {
            SerializeItem(parentNode);
        }

        /// <summary>
        /// Called by Csla.BusinessListBase when creating a new item to be added to the list.
        /// </summary>
        [RunLocal()]
        protected override void Child_Create()
        {
            // Used when a parent list adds an item with no criteria. It runs the same steps as the
            // criteria overloads but loads no project defaults, so customer, engagement and
            // project stay uninitialised beyond what InitializeReferenceTypeProperties sets.
            InitializeReferenceTypeProperties();
            InitializeLists();
            // A fresh Guid becomes the task key. It also keys record locks and the taskid
            // attribute in the saved XML.
            _taskId = Guid.NewGuid();

            LoadProperty(IdProperty, 0);
            // A new task spans today to tomorrow in local time: created on day D, it gets
            // PlannedStart D and PlannedFinish D+1. That passes the start-not-after-finish check
            // in ValidatePlannedInfoRule.
            LoadProperty(PlannedStartProperty, new SmartDate(DateTime.Today));
            LoadProperty(PlannedFinishProperty, new SmartDate(DateTime.Today.AddDays(1)));

            LoadProperty(DurationProperty, (short)0);
            LoadProperty(PlannedHoursProperty, 0.00m);
            LoadProperty(IncludeInRdProperty, true);
            LoadProperty(AffectUtilizationProperty, true);

            // The snapshot is taken after all defaults are loaded. Rules and SerializeItem that
            // compare with OriginalValues therefore treat these defaults as the starting point
            // rather than as edits.
            SetupPropertyTracking();

            // Running every rule now gives the new task its initial broken-rule state.
            // Object-level rules such as ValidatePlannedInfoRule may also write derived values
            // like WorkingDays during this call.
            BusinessRules.CheckRules();

        } // protected override void Child_Create()
        
        /// <summary>
        /// RunLocal makes CSLA's data portal run this create on the calling side instead of sending
        /// the request to a server.
        /// </summary>
        [RunLocal()]
        protected void Child_Create(CriteriaNewItem criteria)
        {
            InitializeReferenceTypeProperties();
            InitializeLists();
            _taskId = Guid.NewGuid();

            LoadProperty(IdProperty, 0);
            LoadProperty(PlannedStartProperty, new SmartDate(DateTime.Today));
            LoadProperty(PlannedFinishProperty, new SmartDate(DateTime.Today.AddDays(1)));

            LoadProperty(DurationProperty, (short)0);
            LoadProperty(PlannedHoursProperty, 0.00m);
            LoadProperty(IncludeInRdProperty, true);
            LoadProperty(AffectUtilizationProperty, true);

            // Project defaults are applied after the fixed defaults but touch none of the same
            // properties. They load through LoadProperty, so the new task is not marked changed by
            // them.
            LoadDefaultPropertiesByProject(criteria.TaskDefault);

            SetupPropertyTracking();

            // Only a true BypassValidation is copied. A false value leaves SuppressRuleCheck as it
            // was. The assignment happens before CheckRules is called.
            if (criteria.BypassValidation)
                SuppressRuleCheck = criteria.BypassValidation;

            BusinessRules.CheckRules();
        }

        [RunLocal()]
        protected void Child_Create(CriteriaNewItemWithId criteria)
        {
            InitializeReferenceTypeProperties();
            InitializeLists();
            _taskId = Guid.NewGuid();

            // Same as the criteria overload above, except the caller supplies the numeric Id
            // instead of 0.
            LoadProperty(IdProperty, criteria.Id);
            LoadProperty(PlannedStartProperty, new SmartDate(DateTime.Today));
            LoadProperty(PlannedFinishProperty, new SmartDate(DateTime.Today.AddDays(1)));

            LoadProperty(DurationProperty, (short)0);
            LoadProperty(PlannedHoursProperty, 0.00m);
            LoadProperty(IncludeInRdProperty, true);
            LoadProperty(AffectUtilizationProperty, true);

            LoadDefaultPropertiesByProject(criteria.TaskDefault);

            SetupPropertyTracking();

            if (criteria.BypassValidation)
                SuppressRuleCheck = criteria.BypassValidation;

            BusinessRules.CheckRules();
        }

        [RunLocal()]
        protected void Child_Create(CriteriaNewItemWithTaskIdAndId criteria)
        {
            InitializeReferenceTypeProperties();
            InitializeLists();
            // Unlike the other overloads, the task key comes from the caller, so this path can
            // create a task whose Guid is already known elsewhere.
            _taskId = criteria.TaskId;

            LoadProperty(IdProperty, criteria.Id);
            LoadProperty(PlannedStartProperty, new SmartDate(DateTime.Today));
            LoadProperty(PlannedFinishProperty, new SmartDate(DateTime.Today.AddDays(1)));

            LoadProperty(DurationProperty, (short)0);
            LoadProperty(PlannedHoursProperty, 0.00m);
            LoadProperty(IncludeInRdProperty, true);
            LoadProperty(AffectUtilizationProperty, true);

            LoadDefaultPropertiesByProject(criteria.TaskDefault);

            SetupPropertyTracking();

            if (criteria.BypassValidation)
                SuppressRuleCheck = criteria.BypassValidation;

            BusinessRules.CheckRules();
        }

        #region Criteria
        /// <summary>
        /// Criteria classes carry the create arguments through the data portal. Their setters use
        /// LoadProperty, so filling them never triggers rules or change tracking.
        /// </summary>
        [Serializable]
        protected internal class CriteriaNewItem : CPCriteriaBase<CriteriaNewItem>
        {
            internal CriteriaNewItem(TaskDefaultEntity taskDefault, bool bypassValidation)
            {
                TaskDefault = taskDefault;
                BypassValidation = bypassValidation;
            }

            public static readonly PropertyInfo<TaskDefaultEntity> TaskDefaultProperty = RegisterProperty<TaskDefaultEntity>(c => c.TaskDefault);
            internal TaskDefaultEntity TaskDefault
            {
                get { return ReadProperty(TaskDefaultProperty); }
                set { LoadProperty(TaskDefaultProperty, value); }
            }

            public static readonly PropertyInfo<bool> BypassValidationProperty = RegisterProperty<bool>(c => c.BypassValidation);
            internal bool BypassValidation
            {
                get { return ReadProperty(BypassValidationProperty); }
                set { LoadProperty(BypassValidationProperty, value); }
            }
        }

        [Serializable]
        protected internal class CriteriaNewItemWithId : CPCriteriaBase<CriteriaNewItemWithId>
        {
            internal CriteriaNewItemWithId(TaskDefaultEntity taskDefault, int id, bool bypassValidation)
            {
                TaskDefault = taskDefault;
                Id = id;
                BypassValidation = bypassValidation;
            }

            public static readonly PropertyInfo<TaskDefaultEntity> TaskDefaultProperty = RegisterProperty<TaskDefaultEntity>(c => c.TaskDefault);
            internal TaskDefaultEntity TaskDefault
            {
                get { return ReadProperty(TaskDefaultProperty); }
                set { LoadProperty(TaskDefaultProperty, value); }
            }

            public static readonly PropertyInfo<int> IdProperty = RegisterProperty<int>(c => c.Id);
            internal int Id
            {
                get { return ReadProperty(IdProperty); }
                set { LoadProperty(IdProperty, value); }
            }

            public static readonly PropertyInfo<bool> BypassValidationProperty = RegisterProperty<bool>(c => c.BypassValidation);
            internal bool BypassValidation
            {
                get { return ReadProperty(BypassValidationProperty); }
                set { LoadProperty(BypassValidationProperty, value); }
            }
        }

        [Serializable]
        protected internal class CriteriaNewItemWithTaskIdAndId : CPCriteriaBase<CriteriaNewItemWithTaskIdAndId>
        {
            internal CriteriaNewItemWithTaskIdAndId(TaskDefaultEntity taskDefault, Guid taskId, int id, bool bypassValidation)
            {
                TaskDefault = taskDefault;
                TaskId = taskId;
                Id = id;
                BypassValidation = bypassValidation;
            }

            public static readonly PropertyInfo<TaskDefaultEntity> TaskDefaultProperty = RegisterProperty<TaskDefaultEntity>(c => c.TaskDefault);
            internal TaskDefaultEntity TaskDefault
            {
                get { return ReadProperty(TaskDefaultProperty); }
                set { LoadProperty(TaskDefaultProperty, value); }
            }

            public static readonly PropertyInfo<Guid> TaskIdProperty = RegisterProperty<Guid>(c => c.TaskId);
            internal Guid TaskId
            {
                get { return ReadProperty(TaskIdProperty); }
                set { LoadProperty(TaskIdProperty, value); }
            }

            public static readonly PropertyInfo<int> IdProperty = RegisterProperty<int>(c => c.Id);
            internal int Id
            {
                get { return ReadProperty(IdProperty); }
                set { LoadProperty(IdProperty, value); }
            }

            public static readonly PropertyInfo<bool> BypassValidationProperty = RegisterProperty<bool>(c => c.BypassValidation);
            internal bool BypassValidation
            {
                get { return ReadProperty(BypassValidationProperty); }
                set { LoadProperty(BypassValidationProperty, value); }
            }
        }
        #endregion

        private void LoadDefaultPropertiesByProject(TaskDefaultEntity taskDefault)
        {
            // A null default leaves every project-related property as
            // InitializeReferenceTypeProperties left it; no exception is raised.
            if (taskDefault != null)
            {
                LoadProperty(CustomerProperty, taskDefault.Customer);
                LoadProperty(EngagementProperty, taskDefault.Engagement);
                LoadProperty(ProjectProperty, taskDefault.Project);
                LoadProperty(BillableProperty, taskDefault.Billable);
                LoadProperty(AllowProjectOverrideProperty, taskDefault.AllowProjectOverride);
                // Kept for ValidateCompletedFlagChanged, which needs the project's status to
                // decide whether un-completing is allowed.
                this.ProjectStatus = taskDefault.ProjectStatus;

                //Start Workcode/Worklocation
                LoadProperty(WorkCodeProperty, taskDefault.WorkCode);
                LoadProperty(WorkCodeCategoryProperty, taskDefault.WorkCodeCategory);
                LoadProperty(WorkLocationProperty, taskDefault.WorkLocation);
                LoadProperty(WorkLocationGroupProperty, taskDefault.WorkLocationGroup);
                //End Workcode/Worklocation
                LoadProperty(EngStaffingWorkgroupProperty, taskDefault.StaffingWorkgroup);
                LoadProperty(ConversionToDayProperty, taskDefault.ConversionToDay);
                // The default's MSPProjectId is stored as the task's MSPTaskUniqueID. If it is
                // positive, ValidateMSPTask reports an error for this new task once it sits in a
                // task tree.
                LoadProperty(MspTaskUniqueIdProperty, taskDefault.MSPProjectId);
                LoadProperty(ForceFixedFeeSelectionProperty, taskDefault.ForceFixedFeeSelection);
            }
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Reference fields are prepared before Fetch loads the row. The snapshot is taken only
            // afterwards, so OriginalValues holds the stored values and every later comparison
            // measures edits against them.
            InitializeReferenceTypeProperties();
            Fetch(reader);

            SetupPropertyTracking();
        }

        private void Fetch(CPSafeDataReader reader)
        {
            // Identity fields combine an id column with name columns. The four-name form reads the
            // id and three display variants, and the two-name form used further down reads the id
            // and one description.
            LoadProperty(CustomerProperty, reader.GetIdentityField("CustomerId", "CustomerName", "CustomerAltName", "CustomerFullName"));
            LoadProperty(EngagementProperty, reader.GetIdentityField("EngagementId", "EngagementName", "EngagementAltName", "EngagementFullName"));
            LoadProperty(ProjectProperty, reader.GetIdentityField("ProjectId", "ProjectName", "ProjectAltName", "ProjectFullName"));

            // The plain key field is read straight from the row and bypasses LoadProperty, since
            // it is not a managed property.
            _taskId = reader.GetGuid("TaskId");
            LoadProperty(IdProperty, reader.GetInt32("Id"));
            LoadProperty(NameProperty, reader.GetString("Name"));
            LoadProperty(StatusNotRequiredProperty, reader.GetBoolean("StatusNotRequired"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAltName", "CreatedByFullName"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAltName", "UpdatedByFullName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(PositionProperty, reader.GetInt32("Position"));
            LoadProperty(WbsOrderProperty, reader.GetInt32("WBSOrder"));
            LoadProperty(WbsProperty, reader.GetString("WBS"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(OpenTaskProperty, reader.GetBoolean("OpenTask"));
            LoadProperty(BillableProperty, reader.GetBoolean("Billable"));
            LoadProperty(AffectUtilizationProperty, reader.GetBoolean("AffectUtilization"));
            LoadProperty(FixedFeeProperty, reader.GetBoolean("FixedFee"));
            LoadProperty(PlannedStartProperty, reader.GetSmartDate("PlannedStart"));
            LoadProperty(PlannedFinishProperty, reader.GetSmartDate("PlannedFinish"));
            LoadProperty(DurationProperty, reader.GetInt16("Duration"));
            LoadProperty(PlannedHoursProperty, reader.GetDecimal("PlannedHours"));
            LoadProperty(PlannedDaysProperty, reader.GetDecimal("PlannedDays"));
            LoadProperty(PlannedFtesProperty, reader.GetDecimal("PlannedFTE"));
            LoadProperty(AssignmentPlannedHoursProperty, reader.GetDecimal("AssignmentPlannedHours"));
            LoadProperty(AssignmentPlannedDaysProperty, reader.GetDecimal("AssignmentPlannedDays"));
            LoadProperty(AssignmentPlannedFtesProperty, reader.GetDecimal("AssignmentPlannedFTE"));
            LoadProperty(LockedProperty, reader.GetBoolean("Locked"));
            LoadProperty(FixedFeeIdProperty, reader.GetNullableIdentityField("FixedFeeId", "FixedFeeName"));
            LoadProperty(UpdateAvailabilityProperty, reader.GetBoolean("UpdateAvailability"));
            LoadProperty(CapitalProperty, reader.GetBoolean("Capital"));
            LoadProperty(PhaseProperty, reader.GetNullableIdentityField("Phase", "PhaseDesc"));
            LoadProperty(BaselineStartProperty, reader.GetSmartDate("BaselineStart"));
            LoadProperty(BaselineFinishProperty, reader.GetSmartDate("BaselineFinish"));
            LoadProperty(BaselineHoursProperty, reader.GetNullableDecimal("BaselineHours"));
            LoadProperty(BaselineDaysProperty, reader.GetNullableDecimal("BaselineDays"));
            LoadProperty(BaselineFtesProperty, reader.GetNullableDecimal("BaselineFTE"));

            // Project type code "SR" maps to Service. Every other value, including null or empty,
            // maps to Standard.
            if (reader.GetString("ProjectType") == "SR")
                LoadProperty(ProjectTypeProperty, ProjectType.Service);
            else
                LoadProperty(ProjectTypeProperty, ProjectType.Standard);

            LoadProperty(ProjectBillableProperty, reader.GetBoolean("ProjectBillable"));
            LoadProperty(EngBillableProperty, reader.GetBoolean("EngagementBillable"));

            // Billing type codes map one to one: "D" Daily, "F" Fixed, "H" Hourly, "MD"
            // MilestoneDaily, "MH" MilestoneHourly. Any other value, including null since a C#
            // string switch sends null to default, becomes BillingType.Default.
            switch (reader.GetString("BillingType"))
            {
                case "D":
                    LoadProperty(EngBillingTypeProperty, BillingType.Daily);
                    break;
                case "F":
                    LoadProperty(EngBillingTypeProperty, BillingType.Fixed);
                    break;
                case "H":
                    LoadProperty(EngBillingTypeProperty, BillingType.Hourly);
                    break;
                case "MD":
                    LoadProperty(EngBillingTypeProperty, BillingType.MilestoneDaily);
                    break;
                case "MH":
                    LoadProperty(EngBillingTypeProperty, BillingType.MilestoneHourly);
                    break;
                default:
                    LoadProperty(EngBillingTypeProperty, BillingType.Default);
                    break;
            }
            LoadProperty(DraftProperty, reader.GetBoolean("Draft"));
            LoadProperty(EdittaskProperty,reader.GetBoolean("EditTask"));
            LoadProperty(AllowassignsumtaskProperty,reader.GetBoolean("AllowAssignSumTask"));
            LoadProperty(DeletetaskProperty,reader.GetBoolean("DeleteTask"));            

            LoadProperty(EngDefaultBillingRoleProperty, reader.GetIdentityField("DefaultBillingRole", "DefaultBillingRoleDesc"));
            LoadProperty(EngBillingOfficeProperty, reader.GetIdentityField("BillingOfficeId", "BillingOfficeDesc"));
            LoadProperty(ForceFixedFeeSelectionProperty, reader.GetBoolean("ForceFixedFeeSelection"));
            LoadProperty(AllowProjectOverrideProperty, reader.GetBoolean("AllowProjectOveride"));
            LoadProperty(SplitBillingProperty, reader.GetBoolean("SplitBilling"));
            LoadProperty(MainEngagementProperty, reader.GetIdentityField("MainEngagementId", "MainEngFullName"));
            // Request and several later identity fields use the nullable reader call, so a null
            // column leaves an identity field whose Id is null.
            LoadProperty(RequestProperty, reader.GetNullableIdentityField("Requestid", "RequestNum"));

            LoadProperty(MilestoneProperty, reader.GetBoolean("Milestone"));
            LoadProperty(CompletedProperty, reader.GetBoolean("Completed"));
            LoadProperty(BillingRoleProperty, reader.GetNullableIdentityField("BillingRole", "BillingRoleDescription"));
            LoadProperty(FunctionProperty, reader.GetNullableIdentityField("FunctionId", "FunctionName"));
            LoadProperty(AllowAsgLocationOverrideProperty, reader.GetBoolean("AllowAsgLocationOverride"));
            LoadProperty(AllowAsgWorkCodeOverrideProperty, reader.GetBoolean("AllowAsgWorkCodeOverride"));
            LoadProperty(CurrentFpStartProperty, reader.GetSmartDate("CurrentFPStart"));
            LoadProperty(SuccessorMinPlannedStartProperty, reader.GetSmartDate("SuccessorMinPlannedStart"));
            LoadProperty(PredecessorMinPlannedStartProperty, reader.GetSmartDate("PredecessorMinPlannedStart"));
            LoadProperty(MspTaskUniqueIdProperty, reader.GetNullableInt32("MSPTaskUniqueID"));
            LoadProperty(CoMgrandSumMgrFlagProperty, reader.GetString("CoMgrandSumMgrFlag"));
            LoadProperty(IsProjectManagerProperty, reader.GetByte("ProjectManager"));
            LoadProperty(UnAccessDependencyTaskProperty, reader.GetInt32("UnAccessDependencyTask"));
            LoadProperty(RestrictOpenTasksProperty, reader.GetBoolean("RestrictOpenTasks"));
            LoadProperty(IncludeChildWorkgroupsProperty, reader.GetBoolean("IncludeChildWorkgroups"));
            LoadProperty(IncludeInRdProperty, reader.GetBoolean("IncludeInRD"));
            LoadProperty(IncludePlannedInRollupProperty, reader.GetBoolean("IncludePlannedInRollup"));
            LoadProperty(TaskIdentityProperty, reader.GetInt32("TaskIdentity"));
            LoadProperty(AsgIncludeInRdProperty, reader.GetBoolean("AsgIncludeInRD"));
            LoadProperty(AsgExcludeInRdProperty, reader.GetBoolean("AsgExcludeInRD"));
            LoadProperty(ProductReadyToInvoiceProperty, reader.GetBoolean("ProductReadyToInvoice"));
            LoadProperty(IsProductReadyToInvoiceProperty, reader.GetBoolean("IsProductReadyToInvoice"));
            LoadProperty(FpBillingOfficeProperty, reader.GetNullableIdentityField("FPBillingOfficeId", "FPBillingOfficeDesc"));
            LoadProperty(ParentTaskProperty, reader.GetNullableIdentityField("ParentTaskId", "ParentTaskName"));
            LoadProperty(WorkLocationGroupProperty, reader.GetNullableIdentityField("WorkLocationGroupId", "WorkLocationGroupName"));
            LoadProperty(WorkLocationProperty, reader.GetNullableIdentityField("WorkLocationId", "WorkLocationName"));
            LoadProperty(WorkCodeCategoryProperty, reader.GetNullableIdentityField("WorkCodecategoryId", "WorkCodeCategoryName"));
            LoadProperty(WorkCodeProperty, reader.GetNullableIdentityField("WorkcodeId", "WorkCodeName"));
            LoadProperty(FpStartDateProperty, reader.GetSmartDate("FPStartDate"));
            LoadProperty(FpEndDateProperty, reader.GetSmartDate("FPEndDate"));
            LoadProperty(AutoTaskProperty, reader.GetBoolean("AutoTask"));
            // The staffing workgroup id is what ValidatePlannedInfoRule passes to the working-days
            // command, so it affects the WorkingDays that rule computes.
            LoadProperty(EngStaffingWorkgroupProperty, reader.GetIdentityField("StaffingWorkgroupId", "StaffingWorkgroupName"));
            LoadProperty(ConversionToDayProperty, reader.GetDecimal("ConversionToDay"));
            LoadProperty(WorkingDaysProperty, reader.GetInt32("WorkingDays"));
            LoadProperty(LockedForEditProperty, reader.GetBoolean("LockedForEdit"));
            //Feature#62088 to Enforce Task-Assignment Date and effort Restriction start:
            LoadProperty(RestrictTimePlannedDatesProperty, reader.GetBoolean("RestrictTimePlannedDates"));
            LoadProperty(RestrictTimePlannedEffortsProperty, reader.GetBoolean("RestrictTimePlannedEfforts"));
            LoadProperty(RestrictTaskAssignmentPlannedDatesProperty, reader.GetBoolean("RestrictTaskAssignmentPlannedDates"));
            LoadProperty(RestrictTaskAssignmentPlannedEffortsProperty, reader.GetBoolean("RestrictTaskAssignmentPlannedEfforts"));
            //Feature#62088 to Enforce Task-Assignment Date and effort Restriction Ends
            ProjectStatus = reader.GetString("ProjectStatus");
        }

        #region PropertyChanged methods

        /// <summary>
        /// Stores the values of properties at the time when they are initially loaded.
        /// </summary>
        public MobileDictionary<string, Albezo.CommonServices.Shared.IDataField> OriginalValues { get; set; }

        public void SetupPropertyTracking()
        {
            // A new dictionary replaces any earlier one. Calling this again therefore rebases
            // every change comparison on the current values, in effect accepting pending edits as
            // the new starting point.
            OriginalValues = new MobileDictionary<string, Albezo.CommonServices.Shared.IDataField>();

            DataField<Csla.SmartDate>
                appliedDate = new DataField<Csla.SmartDate>
                (
                    ReadProperty(AppliedDateProperty));
            // Each entry wraps a current value in a DataField under a fixed string key. Rules and
            // SerializeItem read these keys directly, so a removed or renamed key makes those
            // lookups throw KeyNotFoundException.
            OriginalValues.Add("AppliedDate", appliedDate);

            DataField<bool>
                billable = new DataField<bool>
                (
                    ReadProperty(BillableProperty));
            // The Billable snapshot drives both ValidateBillableChanged and the history record
            // SerializeItem creates when the flag differs.
            OriginalValues.Add("Billable", billable);

            DataField<bool>
                completed = new DataField<bool>
                (
                    ReadProperty(CompletedProperty));
            OriginalValues.Add("Completed", completed);

            DataField<int>
                position = new DataField<int>
                (
                    ReadProperty(PositionProperty));
            OriginalValues.Add("Position", position);

            DataField<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>
                parentTaskId = new DataField<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>
                (
                    ReadProperty(ParentTaskProperty));
            // The key is "ParentTaskId", not the property name "ParentTask". SerializeItem casts
            // this entry back to IdentityField<Guid?> to set isparenttaskidchanged.
            OriginalValues.Add("ParentTaskId", parentTaskId);

            DataField<Csla.SmartDate>
                plannedStart = new DataField<Csla.SmartDate>
                (
                    ReadProperty(PlannedStartProperty));
            // PlannedStart, PlannedFinish and PlannedHours snapshots are what
            // ValidateIfChangeIsAllowed compares to detect edited schedule or effort.
            OriginalValues.Add("PlannedStart", plannedStart);

            DataField<Csla.SmartDate>
                plannedFinish = new DataField<Csla.SmartDate>
                (
                    ReadProperty(PlannedFinishProperty));
            OriginalValues.Add("PlannedFinish", plannedFinish);

            DataField<decimal>
                plannedHours = new DataField<decimal>
                (
                    ReadProperty(PlannedHoursProperty));
            OriginalValues.Add("PlannedHours", plannedHours);

            DataField<bool>
                fixedFee = new DataField<bool>
                (
                    ReadProperty(FixedFeeProperty));
            OriginalValues.Add("FixedFee", fixedFee);

            DataField<int>
                wbsOrder = new DataField<int>
                (
                    ReadProperty(WbsOrderProperty));

            // The WBS order and WBS text snapshots let ValidateWBS refuse changes to either
            // outside the work inbox.
            OriginalValues.Add("WBSOrder", wbsOrder);

            DataField<string>
                wbs = new DataField<string>
                (
                    ReadProperty(WbsProperty));

            OriginalValues.Add("WBS", wbs);

            DataField<bool>
                draft = new DataField<bool>
                (
                    ReadProperty(DraftProperty)
                );
            // Draft is snapshotted so ValidateDraft can refuse a changed Draft flag outside the
            // work inbox.
            OriginalValues.Add("Draft", draft);
        }

        private void MakeHistoryRecord(int action)
        {
            // Action 1 adds a history entry, and any other value clears the whole history list.
            if (action == 1)
            {
                //adding
                TaskHistoryEntity obj = TaskHistoryEntityItems.NewItem();
                obj.AppliedDate = this.AppliedDate;
                // The logged-in user is read from CSLA's GlobalContext and parsed as a Guid. The
                // entry must hold a Guid string, or the Guid constructor throws FormatException.
                obj.ChangedBy = new IdentityField<Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                // This runs only when Billable differs from its snapshot. A bool has two values,
                // so the opposite of the current flag equals the snapshot value. Example: snapshot
                // true, now false, so the record stores true.
                obj.Billable = !(this.Billable); //opposite of Billable flag;
                TaskHistoryEntityItems.Add(obj);
            }
            else
            {
                //clearing
                TaskHistoryEntityItems.Clear();
            }

        }
        private void CreateTraceHistoryRecord()
        {
            // New tasks get no history. For stored tasks an AppliedDate equal to DateTime.MinValue
            // clears the history, and any other date adds an entry.
            if (!IsNew)
            {
                if (AppliedDate == DateTime.MinValue)
                {
                    MakeHistoryRecord(2); //clear
                }
                else
                {
                    MakeHistoryRecord(1); //add
                }
            }
        }

        /// <summary>
        /// Called from PropertyHasChanged after Locked is set. It keeps IncludeInRD and the
        /// assignments consistent with the lock.
        /// </summary>
        private void LockedFlagChanged()
        {
            // Unless metadata makes IncludeInRD mandatory, it becomes the inverse of Locked.
            // Setting it through its setter reenters PropertyHasChanged, which runs
            // IncludeInRDFlagChanged and pushes that value down to each assignment.
            if (!this.MetaData["Task|IncludeInRD"].IsFieldMandatory())
            {
                IncludeInRD = !Locked;
            }

            // Only assignments whose Locked differs are written, which avoids needless property
            // changes on the ones already in step.
            foreach (AssignmentEntity obj in AssignmentEntityItems.Where(a => a.Locked != Locked))
            {
                obj.Locked = this.Locked;
            }

            // Once the first loop has copied the lock flag, this pass aligns each assignment's
            // IncludeInRD. Locked assignments that still include it are set to false, and unlocked
            // assignments that exclude it are set to true. Assignments already consistent are left
            // alone.
            foreach (AssignmentEntity obj in AssignmentEntityItems)
            {
                if (Locked && obj.Locked && obj.IncludeInRD)
                {
                    obj.IncludeInRD = false;
                }
                else if (!this.Locked && !obj.Locked && !obj.IncludeInRD)
                {
                    obj.IncludeInRD = true;
                }
            }
        }

        private void IncludeInRDFlagChanged()
        {
            // Copies the task's IncludeInRD onto each assignment that differs. Reading
            // AssignmentEntityItems may fetch the list first.
            foreach (AssignmentEntity obj in AssignmentEntityItems.Where(a => a.IncludeInRD != IncludeInRD))
            {
                obj.IncludeInRD = this.IncludeInRD;
            }
        }

        /// <summary>
        /// Builds this task's XML element, adds it under parentNode, and lets the child lists write
        /// their own elements beneath it. Preconditions: SetupPropertyTracking has run, because the
        /// snapshot is read, and Name and Description are non-null, because ToString is called on
        /// them. A null parentNode produces nothing at all.
        /// </summary>
        private void SerializeItem(XElement parentNode)
        {
            XElement selfElement = null;
            if (parentNode != null)
            {
                // A deleted task needs only its key, the delete action and the self-dirty flag.
                // The dbaction value is the DatabaseAction enum cast to int and written as text.
                if (IsDeleted)
                {
                    selfElement = new XElement("task",
                        new XAttribute("taskid", this.TaskId.ToString()),
                        new XAttribute("dbaction", ((int)DatabaseAction.Delete).ToString()),
                        new XAttribute("isselfdirty", this.IsSelfDirty ? "1" : "0")
                    );
                }
                else if (this.IsSelfDirty)
                {
                    // A self-dirty task writes every persisted field. Booleans come out as "True"
                    // or "False" from bool.ToString. A nullable Id with no value writes an empty
                    // string, since Nullable ToString does. Dates use XmlConvert in Unspecified
                    // mode, so no time-zone offset is appended.
                    selfElement = new XElement("task",
                        new XAttribute("taskid", this.TaskId.ToString()),
                        new XAttribute("id", ReadProperty(IdProperty).ToString()),
                        new XAttribute("dbaction", IsNew ? ((int)DatabaseAction.Insert).ToString() : ((int)DatabaseAction.Update).ToString()),
                        new XAttribute("customerid", ReadProperty(CustomerProperty).Id.ToString()),
                        new XAttribute("engagementid", ReadProperty(EngagementProperty).Id.ToString()),
                        new XAttribute("projectid", ReadProperty(ProjectProperty).Id.ToString()),
                        new XAttribute("name", ReadProperty(NameProperty).ToString()),
                        new XAttribute("description", ReadProperty(DescriptionProperty).ToString()),
                        new XAttribute("opentask", ReadProperty(OpenTaskProperty).ToString()),
                        new XAttribute("billable", ReadProperty(BillableProperty).ToString()),
                        new XAttribute("fixedfee", ReadProperty(FixedFeeProperty).ToString()),
                        new XAttribute("affectutilization", ReadProperty(AffectUtilizationProperty).ToString()),
                        new XAttribute("plannedstart",
                            XmlConvert.ToString(ReadProperty(PlannedStartProperty).Date,
                                XmlDateTimeSerializationMode.Unspecified)),
                        new XAttribute("plannedfinish",
                            XmlConvert.ToString(ReadProperty(PlannedFinishProperty).Date,
                                XmlDateTimeSerializationMode.Unspecified)),
                        new XAttribute("rollupactualstart",
                            ReadProperty(RollupActualStartProperty).HasValue
                                ? ReadProperty(RollupActualStartProperty).Value.IsEmpty
                                    ? ""
                                    : XmlConvert.ToString(ReadProperty(RollupActualStartProperty).Value.Date,
                                        XmlDateTimeSerializationMode.Unspecified)
                                : ""),
                        new XAttribute("rollupactualfinish",
                            ReadProperty(RollupActualFinishProperty).HasValue
                                ? ReadProperty(RollupActualFinishProperty).Value.IsEmpty
                                    ? ""
                                    : XmlConvert.ToString(ReadProperty(RollupActualFinishProperty).Value.Date,
                                        XmlDateTimeSerializationMode.Unspecified)
                                : ""),
                        new XAttribute("duration", ReadProperty(DurationProperty).ToString()),
                        new XAttribute("plannedhours",
                            ReadProperty(PlannedHoursProperty).ToString(NumberFormatInfo.InvariantInfo)),
                        new XAttribute("planneddays",
                            ReadProperty(PlannedDaysProperty).ToString(NumberFormatInfo.InvariantInfo)),
                        new XAttribute("plannedftes",
                            ReadProperty(PlannedFtesProperty).ToString(NumberFormatInfo.InvariantInfo)),
                        new XAttribute("locked", ReadProperty(LockedProperty).ToString()),
                        new XAttribute("position", ReadProperty(PositionProperty).ToString()),
                        new XAttribute("fixedfeeid", ReadProperty(FixedFeeIdProperty).Id.ToString()),
                        new XAttribute("updateavailability", ReadProperty(UpdateAvailabilityProperty).ToString()),
                        new XAttribute("assignmentplannedhours",
                            ReadProperty(AssignmentPlannedHoursProperty).ToString(
                                NumberFormatInfo.InvariantInfo)),
                        new XAttribute("phase", ReadProperty(PhaseProperty).Id.ToString()),
                        new XAttribute("capital", ReadProperty(CapitalProperty).ToString()),
                        new XAttribute("billingroleid", ReadProperty(BillingRoleProperty).Id.ToString()),
                        new XAttribute("functionid", ReadProperty(FunctionProperty).Id.ToString()),
                        new XAttribute("allowlocationoverride",
                            ReadProperty(AllowAsgLocationOverrideProperty).ToString()),
                        new XAttribute("allowworkcodeoverride",
                            ReadProperty(AllowAsgWorkCodeOverrideProperty).ToString()),
                        new XAttribute("milestone", ReadProperty(MilestoneProperty).ToString()),
                        new XAttribute("completed", ReadProperty(CompletedProperty).ToString()),
                        new XAttribute("restrictopentasks", ReadProperty(RestrictOpenTasksProperty).ToString()),
                        new XAttribute("includechildworkgroups", ReadProperty(IncludeChildWorkgroupsProperty).ToString()),
                        new XAttribute("includeinrd", ReadProperty(IncludeInRdProperty).ToString()),
                        new XAttribute("statusnotrequired", ReadProperty(StatusNotRequiredProperty).ToString()),
                        new XAttribute("conversiontoday",
                            ConversionToDay.ToString(NumberFormatInfo.InvariantInfo)),
                        new XAttribute("workingdays", ReadProperty(WorkingDaysProperty).ToString()),
                        new XAttribute("productreadytoinvoice", ReadProperty(ProductReadyToInvoiceProperty).ToString()),
                        new XAttribute("requestid", ReadProperty(RequestProperty).Id.ToString()),
                        new XAttribute("worklocationgroupid", ReadProperty(WorkLocationGroupProperty).Id.ToString()),
                        new XAttribute("worklocationid", ReadProperty(WorkLocationProperty).Id.ToString()),
                        new XAttribute("workcodecategoryid", ReadProperty(WorkCodeCategoryProperty).Id.ToString()),
                        new XAttribute("workcodeid", ReadProperty(WorkCodeProperty).Id.ToString()),
                        new XAttribute("parenttaskid", ReadProperty(ParentTaskProperty).Id.ToString()),
                        new XAttribute("ispositionchanged",
                            (ReadProperty(PositionProperty).Equals((int)OriginalValues["Position"].Value)
                                ? "0"
                                : "1")),
                        new XAttribute("isparenttaskidchanged",
                            (ReadProperty(ParentTaskProperty).Id
                                .Equals(
                                    ((IdentityField<Guid?>)OriginalValues["ParentTaskId"]
                                        .Value)?.Id)
                                ? "0"
                                : "1")),
                        new XAttribute("isselfdirty", this.IsSelfDirty ? "1" : "0"),
                        new XAttribute("draft", ReadProperty(DraftProperty).ToString()),
                        new XAttribute("activate", ReadProperty(ActivateProperty).ToString()),
                        new XAttribute("wbsorder", ReadProperty(WbsOrderProperty).ToString()),
                        new XAttribute("wbs", ReadProperty(WbsProperty).ToString()),
                        //Feature#62088 to Enforce Task-Assignment Date and effort Restriction start:
                        new XAttribute("restricttimeplanneddates", ReadProperty(RestrictTimePlannedDatesProperty).ToString()),
                        new XAttribute("restricttimeplannedefforts", ReadProperty(RestrictTimePlannedEffortsProperty).ToString()),
                        new XAttribute("restricttaskassignmentplanneddates", ReadProperty(RestrictTaskAssignmentPlannedDatesProperty).ToString()),
                        new XAttribute("restricttaskassignmentplannedefforts", ReadProperty(RestrictTaskAssignmentPlannedEffortsProperty).ToString())
                        //Feature#62088 to Enforce Task-Assignment Date and effort Restriction Ends
                    );
                }
                else
                {
                    // A task that is not self-dirty still gets a short element with its key,
                    // project and insert or update action. Its child lists then have a parent node
                    // to write changed children under.
                    selfElement = new XElement("task",
                        new XAttribute("taskid", this.TaskId.ToString()),
                        new XAttribute("projectid", ReadProperty(ProjectProperty).Id.ToString()),
                        new XAttribute("dbaction",
                            IsNew ? ((int)DatabaseAction.Insert).ToString() : ((int)DatabaseAction.Update).ToString()),
                        new XAttribute("isselfdirty", this.IsSelfDirty ? "1" : "0")
                    );
                }

                // History and open-task access changes are made before UpdateChildren, so the
                // entry added or the list just cleared is written beneath this element in the same
                // save.
                if ((bool)OriginalValues["Billable"].Value != Billable)
                    CreateTraceHistoryRecord();

                // Access entries are kept only for an open task that restricts access. If either
                // flag is off, any loaded or fetched entries are cleared, and reading
                // OpenTaskAccessItems can fetch them first.
                if (!OpenTask || !RestrictOpenTasks)
                    if (OpenTaskAccessItems.Any())
                        OpenTaskAccessItems.Clear();

                // CSLA's field manager calls each loaded child object's update with selfElement.
                // Child lists that were never loaded are not visited.
                FieldManager.UpdateChildren(selfElement);
                parentNode.Add(selfElement);
            }
        }
        
        /// <summary>
        /// Runs after a managed property is changed through SetProperty. It cascades certain task
        /// changes to assignments and refreshes derived work code and location parents. The switch
        /// matches the registered property names, so it reacts only to the names listed.
        /// </summary>
        protected override void PropertyHasChanged(Csla.Core.IPropertyInfo property)
        {
            // Completing a task sets each assignment to 100 percent with 0 remaining hours.
            // Un-completing sets 99 percent and 1 remaining hour, so the assignment no longer
            // reads as finished.
            int COMPLETEPERCENTAGE = 100;
            int INCOMPLETEPERCENTAGE = 99;
            // A change to SuppressRuleCheck returns before the base class runs, so toggling that
            // flag neither triggers rules nor any of the cascades below.
            if (property.Name.Equals("SuppressRuleCheck"))
                return;

            // The base class handles the change first; the cascades below run after it.
            base.PropertyHasChanged(property);

            switch (property.Name)
            {
                case "Locked":
                    LockedFlagChanged();
                    break;
                case "IncludeInRD":
                    IncludeInRDFlagChanged();
                    break;
                case "WorkLocation":
                    // The location's parent group is looked up with the "wl" selector and stored
                    // with LoadProperty, so the group follows the location without raising its own
                    // change. The "WorkCode" case does the same with "wc" for the category.
                    LoadProperty(WorkLocationGroupProperty, TaskCommand.GetWorkCodeWorkLocationParent(WorkLocation.Id, "wl").WorkParentId);

                    // Each assignment receives a new IdentityField holding only the task's
                    // location id, whether or not its value already matched.
                    foreach (AssignmentEntity asg in AssignmentEntityItems)
                    {
                        asg.WorkLocation = new IdentityField<Guid?>(WorkLocation.Id);
                    }
                    break;
                case "WorkCode":
                    LoadProperty(WorkCodeCategoryProperty, TaskCommand.GetWorkCodeWorkLocationParent(WorkCode.Id, "wc").WorkParentId);

                    foreach (AssignmentEntity asg in AssignmentEntityItems)
                    {
                        asg.WorkCode = new IdentityField<Guid?>(WorkCode.Id);
                    }
                    break;
                case "AllowAsgLocationOverride":
                    foreach (AssignmentEntity obj in AssignmentEntityItems.Where(a => a.AllowAsgLocationOverride != AllowAsgLocationOverride))
                    {
                        obj.AllowAsgLocationOverride = this.AllowAsgLocationOverride;
                    }
                    break;
                case "AllowAsgWorkCodeOverride":
                    foreach (AssignmentEntity obj in AssignmentEntityItems.Where(a => a.AllowAsgWorkCodeOverride != AllowAsgWorkCodeOverride))
                    {
                        obj.AllowAsgWorkCodeOverride = this.AllowAsgWorkCodeOverride;
                    }
                    break;
                case "StatusNotRequired":
                    foreach (AssignmentEntity obj in AssignmentEntityItems.Where(a => a.StatusNotRequired != StatusNotRequired))
                    {
                        obj.StatusNotRequired = this.StatusNotRequired;
                    }
                    break;
                case "Completed":
                    // Completion is not cascaded when the task sits in the work inbox. There the
                    // assignments keep their own percent, remaining hours and status.
                    if (UserInterface != UserInterface.WorkInbox)
                    {
                        foreach (AssignmentEntity obj in AssignmentEntityItems)
                        {
                            if (Completed == true)
                            {
                                obj.PercentComplete = COMPLETEPERCENTAGE;
                                obj.RemainingHours = 0;
                                obj.Status = AssignmentStatus.Completed;
                            }
                            else
                            {
                                obj.PercentComplete = INCOMPLETEPERCENTAGE;
                                obj.RemainingHours = 1;
                                obj.Status = AssignmentStatus.NotStarted;
                            }
                        }
                    }
                    break;
            }
        }

        #endregion

        #region Locking

        /// <summary>
        /// The lock entity is loaded only by AcquireLock, ReadLock or ReleaseLock. Until one of
        /// them runs, RecordLock is null.
        /// </summary>
        public static readonly PropertyInfo<RecordLockEntity> RecordLockProperty = RegisterProperty<RecordLockEntity>(p => p.RecordLock);

        public RecordLockEntity RecordLock
        {
            get { return ReadProperty(RecordLockProperty); }
        }

        /// <summary>
        /// Returns an empty string unless the task sits under a list and a tree. Only then does the
        /// tree supply a lock origin for the current UserInterface.
        /// </summary>
        private string GetLockedFrom()
        {
            string lockedFrom = string.Empty;
            if (Parent != null && Parent.Parent != null)
            {
                lockedFrom = TaskTreeEntity.GetLockedFrom(this.UserInterface);
            }
            return lockedFrom;
        }

        /// <summary>
        /// Locks the record under type "TSK" with the TaskId and Name, adding the origin when there
        /// is one. The resulting lock entity replaces RecordLock.
        /// </summary>
        public void AcquireLock()
        {
            string lockedFrom = GetLockedFrom();
            if (lockedFrom.Length > 0)
            {
                LoadProperty(RecordLockProperty, RecordLockEntity.LockRecord("TSK", TaskId, Name, lockedFrom));
                return;
            }
            LoadProperty(RecordLockProperty, RecordLockEntity.LockRecord("TSK", TaskId, Name));
        }

        /// <summary>
        /// Reads the current lock state for this task without requesting a lock. ValidateLocked
        /// calls this to refresh RecordLock before judging it.
        /// </summary>
        public void ReadLock()
        {
            string lockedFrom = GetLockedFrom();
            if (lockedFrom.Length > 0)
            {
                LoadProperty(RecordLockProperty, RecordLockEntity.GetRecordLock("TSK", TaskId, lockedFrom));
                return;
            }
            LoadProperty(RecordLockProperty, RecordLockEntity.GetRecordLock("TSK", TaskId));
        }

        /// <summary>
        /// Unlocks with the origin when there is one, or with an empty string otherwise. It then
        /// rereads, so RecordLock reflects the state after the release.
        /// </summary>
        public void ReleaseLock()
        {
            string lockedFrom = GetLockedFrom();
            if (lockedFrom.Length > 0)
            {
                RecordLockEntity.UnLockRecord("TSK", TaskId, lockedFrom, false);
            }
            else
            {
                RecordLockEntity.UnLockRecord("TSK", TaskId, "", false);
            }
            ReadLock();
        }

        #endregion

        #region IReset Members

        /// <summary>
        /// Marks the task clean without touching OriginalValues. Later comparisons still measure
        /// against the snapshot taken at load or create.
        /// </summary>
        public void Reset()
        {
            MarkClean();
        }

        #endregion

        #region Rules.

        /// <summary>
        /// Handles validating that the Id is non-negative on a Task.
        /// </summary>
        private class ValidateId : CPBusinessRule
        {
            /// <summary>
            /// Every rule here passes its owning exception source to CPBusinessRule. Rules with a
            /// null primary property are object-level. Messages come from page content keys, and
            /// AppendCodeToMessage attaches a numeric code to each text.
            /// </summary>
            public ValidateId()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }

            /// <summary>
            /// Only self-dirty tasks outside the work inbox are checked, and the only failure is a
            /// negative Id. Example: Id -1 gives one error, while 0 passes.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                if (!obj.IsSelfDirty)
                {
                    return;
                }
                if (obj.UserInterface == UserInterface.WorkInbox)
                {
                    return;
                }

                var pcValues = PageContentNameValueList.GetStrings(new string[] { "56737", "56738" });
                //"Task - Id must be a non-negative numeric value."
                //"Task - Id must be unique."

                if (obj.Id < 0)
                {
                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(pcValues.GetPageContentValue("56737"), 568));
                }

                if (obj.UserInterface == UserInterface.WorkInbox)
                {
                    if (obj.Parent != null && ((TaskEntityList)obj.Parent).Count(x => x.Id == obj.Id) > 1)
                    {
                        context.AddErrorResult(CPUtilities.AppendCodeToMessage(pcValues.GetPageContentValue("56738"), 569));
                    }
                }

            }
        }  // private class ValidateId : CPBusinessRule

        /// <summary>
        /// Handles validating that the WBS is not Empty/NULL on a Task when it is new and 
        /// ensure WBS and WBS OrderNo cannot be changed for non new tasks
        /// </summary>
        private class ValidateWBS : CPBusinessRule
        {
            /// <summary>
            /// Inside the work inbox, the WBS must be present and well formed and the order must be
            /// positive. Elsewhere, both WBS and WBS order must equal their snapshot values, so
            /// they can be set on create but not edited later.
            /// </summary>
            public ValidateWBS()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                if (!obj.IsSelfDirty)
                {
                    return;
                }

                var pageContentValues = PageContentNameValueList.GetStrings(new string[] { "56739", "56740", "56741", "56742", "56743", "56744", "56745" });

                if (obj.UserInterface == UserInterface.WorkInbox)
                {
                    if (string.IsNullOrEmpty(obj.WBS))
                    {
                        context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56739"), 570));
                    }
                    else
                    {
                        // Accepts dot-separated digit groups. "1", "3.2" and "1.10.4" match, while
                        // "", "1.", ".1", "1..2" and "A.1" do not. In .NET, \d also matches other
                        // Unicode decimal digits.
                        Regex wbsRegex = new Regex(@"^\d+(\.\d+)*$");
                        if (!wbsRegex.IsMatch(obj.WBS))
                        {
                            context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56740"), 571));
                        }
                    }

                    // An order of 0 or below is rejected, so a WBS order of 1 is the smallest
                    // valid value.
                    if (obj.WBSOrder < 1)
                    {
                        context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56741"), 572));
                    }
                }
                else
                {
                    // The snapshot cast to string must match exactly. A change in any character,
                    // including a trailing space, raises the error.
                    if (obj.WBS != (string)obj.OriginalValues["WBS"].Value)
                    {
                        context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56744"), 575));
                    }

                    if (obj.WBSOrder != (int)obj.OriginalValues["WBSOrder"].Value)
                    {
                        context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56745"), 576));
                    }
                }
            }
        }// private class ValidateWBS : CPBusinessRule

        /// <summary>
        /// make sure only new tasks in the invbox can be saved as draft
        /// </summary>
        private class ValidateDraft : CPBusinessRule
        {
            public ValidateDraft()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;
                if (!obj.IsSelfDirty)
                {
                    return;
                }

                var pageContentValues = PageContentNameValueList.GetStrings(new string[] { "56746" });

                if (obj.UserInterface != UserInterface.WorkInbox)
                {
                    // Outside the work inbox, any difference from the snapshot is an error, so
                    // Draft can only be changed from the work inbox.
                    if (obj.Draft != (bool)obj.OriginalValues["Draft"].Value)
                    {
                        context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56746"), 577));
                    }
                }
            }
        }// private class ValidateDraft : CPBusinessRule

        private class ValidateProductPrimaryRule : CPBusinessRule
        {
            public ValidateProductPrimaryRule()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                // Returns quietly unless the task is dirty, its product list is loaded and not
                // empty, and more than one product for this task is marked primary. Example: two
                // primaries give an error, while one or none pass.
                if (!obj.IsDirty || !obj.IsProductAssociateItemsLoaded || !obj.ProductAssociateItems.Any() || obj.ProductAssociateItems.Count(item => item.PrimaryItem && item.EntityId == obj.TaskId) <= 1)
                {
                    return;
                }

                // The message template is filled with the singular caption for "Product", so the
                // text follows the configured name.
                var generatedMessage = PageContentNameValueList.GetStrings(new[] { "56747" })
                    .GetPageContentValue("56747", new [] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Product").Description });

                context.AddErrorResult(CPUtilities.AppendCodeToMessage(generatedMessage, 578));

            }
        }

        private class ValidateProductMandatoryRule : CPBusinessRule
        {
            public ValidateProductMandatoryRule()
                : base(null, String.Empty, String.Empty,
                    (int) ClientMessageCode.ExceptionSource.TaskBLLException)
            {}

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity) context.Target;

                // The check applies only when metadata marks "Task|Product" mandatory, and it runs
                // even on clean tasks. It then fails when the product list, fetched if needed, has
                // no items.
                if (!obj.MetaData["Task|Product"].IsFieldMandatory()) return;

                if (obj.ProductAssociateItems.Any()) return;
                
                var generatedMessage =
                    PageContentNameValueList.GetStrings(new[] { "56734" }).GetPageContentValue("56734",
                        new[] {GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Product").Description});

                context.AddErrorResult(CPUtilities.AppendCodeToMessage(generatedMessage, 565));
            }
        }
        private class ValidateMSPTask : CPBusinessRule
        {
            public ValidateMSPTask()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                // Acts only for tasks inside a task tree with a positive MSPTaskUniqueID. New ones
                // get one error and changed stored ones another, while unchanged stored ones pass.
                if (obj.Parent == null || obj.Parent.Parent == null || obj.MSPTaskUniqueID <= 0)
                {
                    return;
                }

                var generatedMessage = PageContentNameValueList.GetStrings(new[] { "56735", "56736" });

                if (obj.IsNew)
                {
                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(generatedMessage.GetPageContentValue("56735"), 566));
                }
                else if (obj.IsDirty)
                {
                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(generatedMessage.GetPageContentValue("56736"), 567));
                }
            }

        }

        /// <summary>
        /// Does not allow duplicate products to be saved against a task.
        /// </summary>
        private class ValidateDuplicateProductRule : CPBusinessRule
        {
            public ValidateDuplicateProductRule()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                if (!obj.IsDirty || !obj.IsProductAssociateItemsLoaded || !obj.ProductAssociateItems.Any())
                {
                    return;
                }

                // Compares the number of distinct product ids for this task with the list size.
                // Example: products P1, P1, P2 give 2 distinct against 3 items, which is an error.
                // P1, P2 give 2 against 2 and pass.
                if (obj.ProductAssociateItems.Where(item => item.EntityId == obj.TaskId).Select(item => item.ProductId.Id).Distinct().Count() == obj.ProductAssociateItems.Count)
                {
                    return;
                }

                var generatedMessage = PageContentNameValueList.GetStrings(new[] { "56748" })
                    .GetPageContentValue("56748", new[] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Product").Description });

                context.AddErrorResult(CPUtilities.AppendCodeToMessage(generatedMessage, 579));
            }
        }

        private class ValidateEngagementProductMandatoryRule : CPBusinessRule
        {
            public ValidateEngagementProductMandatoryRule()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                if (!obj.IsDirty)
                {
                    return;
                }

                var pageContentValues = PageContentNameValueList.GetStrings(new[] {"56749"});

                 // Reading TaskEngagementProductItems fetches the list if needed. The error names
                 // both the engagement and product captions.
                 if (obj.MetaData["Task|EngagementProduct"].IsFieldMandatory() && !obj.TaskEngagementProductItems.Any())
                {
                    var message = pageContentValues.GetPageContentValue("56749", new string[] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Product").Description });
                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(message, 580));
                }
            }
        }

        /// <summary>
        /// Does not allow duplicate engagement products to be saved against a task.
        /// </summary>
        private class ValidateDuplicateEngagementProductRule : CPBusinessRule
        {
            public ValidateDuplicateEngagementProductRule()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                if (!obj.IsDirty || !obj.IsTaskEngagementProductItemsLoaded || !obj.TaskEngagementProductItems.Any())
                {
                    return;
                }

                // Same distinct-count test as products, keyed on the engagement product id.
                // Example: E1, E1 give 1 distinct against 2 items, which is an error.
                if (obj.TaskEngagementProductItems.Where(item => item.TaskId == obj.TaskId).Select(item => item.EngagementProductId.Id).Distinct().Count()
                    == obj.TaskEngagementProductItems.Count)
                {
                    return;
                }

                var generatedMessage = PageContentNameValueList.GetStrings(new[] { "56750" })
                     .GetPageContentValue("56750", new[] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Product").Description });

                context.AddErrorResult(CPUtilities.AppendCodeToMessage(generatedMessage, 581));
            }
        }

        /// <summary>
        /// Does not allow duplicate user access to be saved against a restricted open task.
        /// </summary>
        private class ValidateDuplicateOpenTaskAccessRule : CPBusinessRule
        {
            public ValidateDuplicateOpenTaskAccessRule()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                if (!obj.IsDirty || !obj.IsOpenTaskAccessItemsLoaded || !obj.OpenTaskAccessItems.Any())
                {
                    return;
                }

                // Same distinct-count test, keyed on the user access id. Example: one user listed
                // twice gives 1 distinct against 2 entries.
                if (obj.OpenTaskAccessItems.Where(item => item.TaskId == obj.TaskId).Select(item => item.UserAccessId.Id).Distinct().Count()
                    == obj.OpenTaskAccessItems.Count)
                {
                    return;
                }

                var pageContentValues = PageContentNameValueList.GetStrings(new[] { "56751" });
                context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56751"), 582));
            }
        }
        /// <summary>
        /// Checks for duplicate same Resources
        /// </summary>
        private class ValidateDuplicateAssignments : CPBusinessRule
        {
            public ValidateDuplicateAssignments()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                if (!obj.IsDirty || !obj.IsAssignmentsLoaded)
                {
                    return;
                }

                // Ignores assignments with an empty resource id, groups the rest by resource and
                // takes the largest group size. FirstOrDefault yields 0 when nothing is left.
                // Example: R1, R1, R2 give sizes 2 and 1, so the result is 2.
                var strOccurences = obj.AssignmentEntityItems
                                                .Where(asg => asg.Resource.Id != Guid.Empty)
                                                .GroupBy(asg => asg.Resource.Id)
                                                .OrderByDescending(g => g.Count())
                                                .Select(g => g.Count())
                                                .FirstOrDefault();

                // A largest group of 0 or 1 means every named resource appears once. Anything
                // above 1 raises the duplicate error.
                if (strOccurences.CompareTo(1) <= 0)
                {
                    return;
                }
                else
                {
                    var pageContentValues = PageContentNameValueList.GetStrings(new[] { "56725" });
                    //"Each Resource may only be added once to this Task/Workplan. Please remove duplicate Resources."
                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56725"), 550));
                }

                
            }
        }

        /// <summary>
        /// Validate if the record is Locked and not accessible for updates
        /// </summary>
        private class ValidateLocked : CPBusinessRule
        {
            public ValidateLocked()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                if (obj.UserInterface == UserInterface.WorkInbox)
                {
                    return;
                }

                // No check is needed for new tasks, clean tasks, or when a held lock is already
                // known. The rest of the rule runs only for changed stored tasks without a known
                // lock.
                if (obj.IsNew || !obj.IsDirty || (obj.RecordLock != null && obj.RecordLock.LockStatus == LockStatus.LockAcquired))
                {
                    return;
                }

                // The lock state is refreshed before judging. A lock the user still holds passes,
                // while any other state reports the record as locked.
                obj.ReadLock();

                if (obj.RecordLock.LockStatus == LockStatus.LockAcquired)
                {
                    return;
                }

                var pageContentValues = PageContentNameValueList.GetStrings(new[] { "56726" });
                //"The record has been locked and can not be updated."
                context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56726"), 551));
            }
        }

        private class ValidateCompletedFlagChanged : CPBusinessRule
        {
            public ValidateCompletedFlagChanged(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption1)
                :
                    base(primaryProperty, fieldCaption, fieldCaption1,
                        (int) ClientMessageCode.ExceptionSource.TaskBLLException)
            {
                // Declaring Completed as an input property makes its value available to the rule
                // context when CSLA runs this rule for that property.
                InputProperties = new List<Csla.Core.IPropertyInfo>
                {primaryProperty};
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity) context.Target;

                if (!obj.IsSelfDirty)
                {
                    return;
                }

                // Fails only when the project status, upper-cased with null treated as empty, is
                // "C", Completed is now false, and the snapshot had it true. Completing a task, or
                // un-completing one in any other project, passes.
                if ((obj.ProjectStatus ?? string.Empty).ToUpper() == "C" && !obj.Completed && (bool)obj.OriginalValues["Completed"].Value)
                {
                    var pageContentValues = PageContentNameValueList.GetStrings(new[] { "96880" });
                    //"You are uncompleting a task belonging to a completed project."
                    context.AddErrorResult(PrimaryProperty, CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("96880"), 552));

                }

            }// protected override void Execute(Csla.Rules.IRuleContext context)

        }// private class ValidateCompletedFlagChanged : CPBusinessRule

        private class ValidateFixedFeeFlagChanged : CPBusinessRule
        {

            public ValidateFixedFeeFlagChanged(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption1)
                :
                base(primaryProperty, fieldCaption, fieldCaption1,
                    (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo>
                {primaryProperty};
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity) context.Target;

                if (!obj.IsSelfDirty)
                {
                    return;
                }

                // C# parses this as (SplitBilling || main engagement set) ? "TS" : "T". The
                // command query therefore widens to "TS" whenever either condition holds. It runs
                // on every rule pass while the task is self-dirty.
                var command = TaskCommand.EngHasNonCommitedInvoice(obj.TaskId, obj.SplitBilling || obj.MainEngagement.Id != Guid.Empty ? "TS" : "T");
                var pageContentValues = PageContentNameValueList.GetStrings(new[] { "56727", "60074" });

                // With a non-committed invoice found, split billing or a master engagement blocks
                // the change with an error on FixedFee.
                if (command.ReturnBoolean)
                {
                    //enable/disable the following condition in case if we need to prevent user from change engagement billable pramater when there is Engagement that is split billing or has MainEngagementId
                    if (obj.SplitBilling || obj.MainEngagement.Id != Guid.Empty)
                    {
                        //"This Engagement has Split Billing or has a Master Engagement and cannot be changed without clearing the Split Billing flag and Master Engagement value (if applicable).";
                        context.AddErrorResult(PrimaryProperty, CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56727"), 553));
                    }
                }

                // The warning applies only when FixedFee went from false in the snapshot to true
                // now, and a non-committed invoice exists. Turning it off raises no warning here.
                if ((command.ReturnBoolean) && !((bool)obj.OriginalValues["FixedFee"].Value).Equals(obj.FixedFee) && obj.FixedFee)
                {
                    //non-committed bills require Tasks to be tagged for recalculation from BP Amount
                    context.AddWarningResult(PrimaryProperty, CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("60074"), 554));
                }

            }// protected override void Execute(Csla.Rules.IRuleContext context)

        }// private class ValidateFixedFeeFlagChanged : CPBusinessRule
        
        private class ValidateFixedFee : CPBusinessRule
        {
            public ValidateFixedFee()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                if (!obj.IsSelfDirty)
                {
                    return;
                }

                if (obj.FixedFee && obj.ForceFixedFeeSelection)
                {
                    // When fixed fee is on and selection is forced, a fixed fee id that is null or
                    // Guid.Empty is an error.
                    if (obj.FixedFeeId.Id == null || obj.FixedFeeId.Id == Guid.Empty)
                    {
                        var generatedMessage = PageContentNameValueList.GetStrings(new[] { "56728" })
                        .GetPageContentValue("56728");

                        context.AddErrorResult(CPUtilities.AppendCodeToMessage(generatedMessage, 555));
                    }
                }
            }
        }

        /// <summary>
        /// Validate the Planned info
        /// </summary>
        private class ValidatePlannedInfoRule : CPBusinessRule
        {
            /// <summary>
            /// This rule validates the dates, then derives WorkingDays, hours, days and FTEs and
            /// fiscal period dates, writing them through setters. Running it therefore changes the
            /// task. Later steps depend on earlier results, such as WorkingDays feeding the FTE
            /// math, so the step order matters.
            /// </summary>
            public ValidatePlannedInfoRule()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                if (!obj.IsSelfDirty)
                {
                    return;
                }

                var pageContentValues = PageContentNameValueList.GetStrings(new[] { "90833", "90834", "64233", "56729", "56730", "56731", "56732", "99930", "56733" });

                // Empty start and finish each raise their own error. The rest of the rule runs
                // only when both are set and start is not after finish.
                if (obj.PlannedStart.IsEmpty)
                {
                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("90833"), 556));
                }
                if (obj.PlannedFinish.IsEmpty)
                {
                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("90834"), 557));
                }
                if (!obj.PlannedStart.IsEmpty && !obj.PlannedFinish.IsEmpty)
                {
                    if (obj.PlannedStart > obj.PlannedFinish)
                    {
                        context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("64233"), 558));
                    }
                    else
                    {
                        //calculate number of working days.
                        if (obj.UserInterface == UserInterface.WorkInbox)
                        {
                            // Inside the work inbox, the working-day count is taken from Duration
                            // as is. Elsewhere it comes from a command using the dates and the
                            // staffing workgroup.
                            obj.WorkingDays = obj.Duration;
                        }
                        else
                        {
                            var command = TaskCommand.GetNumberOfWorkingDays(obj.PlannedStart, obj.PlannedFinish, false, obj.EngStaffingWorkgroup.Id);
                            obj.WorkingDays = (int)command.NumberWorkingDays;
                        }

                        // Zero working days is only a warning, and milestones are exempt from it.
                        if (obj.WorkingDays == 0 && !obj.Milestone)
                        {
                            context.AddWarningResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56729"), 559));
                        }

                        // minHours is the larger limit and is checked against the task's own
                        // totals, while maxHours is checked against the assignment totals. Both
                        // start as hour limits and are rescaled below for the day and FTE units.
                        var minHours = 9999999.999M;
                        var maxHours = 99999.999M;

                        // A task outside a tree stops here. Its hours, days and FTEs are then
                        // neither checked against limits nor converted, and no fiscal period
                        // checks run.
                        if (obj.Parent == null || obj.Parent.Parent == null)
                        {
                            return;
                        }
                        var tskTree = (TaskTreeEntity)obj.Parent.Parent;
                        if (tskTree == null)
                        {
                            return;
                        }

                        switch (tskTree.PNDUnit)
                        {
                            case PNDUnit.Day:
                                // In days, the limits are divided by ConversionToDay. Example with
                                // 8: maxHours becomes 12499.999875 and minHours becomes
                                // 1249999.999875. A ConversionToDay of 0 or below keeps the hour
                                // limits.
                                if (obj.ConversionToDay > 0)
                                {
                                    maxHours = maxHours / obj.ConversionToDay;
                                    minHours = minHours / obj.ConversionToDay;
                                }
                                if (obj.AssignmentPlannedDays > maxHours)
                                {
                                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56730"), 560));
                                }
                                if (obj.PlannedDays > minHours)
                                {
                                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56730"), 560));
                                }
                                else
                                {
                                    // Hours are derived from days, and FTEs are derived from days
                                    // per working day. Example: 5 days with factor 8 and 10
                                    // working days give 40 hours and 0.5 FTEs. With no working
                                    // days, FTEs become 0.
                                    obj.PlannedHours = obj.PlannedDays * obj.ConversionToDay;
                                    if (obj.WorkingDays > 0)
                                    {
                                        obj.PlannedFTEs = obj.PlannedDays / obj.WorkingDays;
                                    }
                                    else
                                    {
                                        obj.PlannedFTEs = 0;
                                    }
                                }
                                break;
                            case PNDUnit.FTE:
                                // In FTEs, both limits are divided by working days ×
                                // ConversionToDay. Example: 10 × 8 = 80 gives maxHours
                                // 1249.9999875 and minHours 124999.9999875. If either factor is 0,
                                // the hour limits stay.
                                if (obj.WorkingDays > 0 && obj.ConversionToDay > 0)
                                {
                                    maxHours = maxHours / (obj.WorkingDays * obj.ConversionToDay);
                                    minHours = minHours / (obj.WorkingDays * obj.ConversionToDay);
                                }
                                if (obj.AssignmentPlannedFTEs > maxHours)
                                {
                                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56731"), 561));
                                }
                                if (obj.PlannedFTEs > minHours)
                                {
                                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56731"), 561));
                                }
                                else
                                {
                                    // FTEs drive days and then hours. Example: 0.5 FTEs over 10
                                    // working days give 5 days, and with factor 8 that is 40
                                    // hours.
                                    obj.PlannedDays = obj.PlannedFTEs * obj.WorkingDays;
                                    obj.PlannedHours = obj.PlannedDays * obj.ConversionToDay;
                                }
                                break;
                            case PNDUnit.Hours:
                                // In hours, the limits are used unscaled: 99999.999 for assignment
                                // hours and 9999999.999 for the task's own hours.
                                if (obj.AssignmentPlannedHours > maxHours)
                                {
                                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56732"), 562));
                                }
                                if (obj.PlannedHours > minHours)
                                {
                                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56732"), 562));
                                }
                                else
                                {
                                    // Example: 40 hours with factor 8 gives 5 days, and over 10
                                    // working days that is 0.5 FTEs. A factor or working-day count
                                    // of 0 zeroes the derived value instead of dividing.
                                    if (obj.ConversionToDay > 0)
                                        obj.PlannedDays = obj.PlannedHours / obj.ConversionToDay;
                                    else
                                        obj.PlannedDays = 0;
                                    if (obj.WorkingDays > 0)
                                    {
                                        obj.PlannedFTEs = obj.PlannedDays / obj.WorkingDays;
                                    }
                                    else
                                    {
                                        obj.PlannedFTEs = 0;
                                    }
                                }
                                break;
                        }

                        //CurrentFPStart is current fiscal period start date
                        if (obj.IsNew && !obj.Project.IsEmpty)
                        {
                            // Only new tasks with a project fetch the fiscal dates. Stored tasks
                            // keep the CurrentFPStart, FPStartDate and FPEndDate read by Fetch.
                            var command = TaskCommand.GetMinMaxFiscalDays(obj.Project.Id);
                            obj.FPStartDate = command.StartDate;
                            obj.FPEndDate = command.EndDate;
                            obj.CurrentFPStart = command.FPcurrentDate;

                        }
                        if (obj.UserInterface != UserInterface.WorkInbox)
                        {
                            // The past-period error applies only outside the work inbox, for new
                            // tasks in a tree without EditPastFeature, with a known current period
                            // start and no assignments.
                            if (!tskTree.EditPastFeature && obj.IsNew)
                            {
                                if (!obj.CurrentFPStart.IsEmpty && obj.AssignmentEntityItems.Count == 0)
                                {
                                    // Either date falling before the current period start is an
                                    // error. Example: a start one day before that date fails even
                                    // if the finish is later.
                                    if (obj.PlannedStart < obj.CurrentFPStart || obj.PlannedFinish < obj.CurrentFPStart)
                                    {
                                        context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("99930"), 563));
                                    }
                                }
                            }
                        }

                        // A warning, not an error, when the plan reaches outside the project's
                        // fiscal range. It is skipped if either range date is empty.
                        if (!obj.FPStartDate.IsEmpty && !obj.FPEndDate.IsEmpty)
                        {
                            if (obj.PlannedStart < obj.FPStartDate || obj.PlannedFinish > obj.FPEndDate)
                            {
                                context.AddWarningResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56733"), 564));
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Checks if the Task is Re-Billable
        /// </summary>
        private class ValidateBillableChanged : CPBusinessRule
        {
            public ValidateBillableChanged()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                if (!obj.IsSelfDirty)
                {
                    return;
                }
                var pageContentValues = PageContentNameValueList.GetStrings(new[] {"96132", "56752", "91395"});

                //Validation 5 - Can not Change Billable flag when applied/billed Time or Expense or non-committed project invoice is assigned to the Task
                if(!obj.IsNew && !obj.Draft)
                {
                    // Runs only for stored, non-draft tasks whose Billable differs from the
                    // snapshot. New and draft tasks may change the flag freely here.
                    if ((bool)obj.OriginalValues["Billable"].Value != obj.Billable)
                    {
                        bool bAllowToContinue = true;
                        // Only switching billable off checks for non-committed invoices. A hit
                        // raises the error and skips the applied-date check.
                        if (!obj.Billable)
                        {
                            var command = TaskCommand.EngHasNonCommitedInvoice(obj.TaskId, obj.SplitBilling || obj.MainEngagement.Id != Guid.Empty ? "TS" : "T");
                            if (command.ReturnBoolean)
                            {
                                //Non-committed invoice has been assigned to this task. Change of Re-Billable flag cannot be saved.
                                context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("96132"), 583));

                                bAllowToContinue = false;
                            }
                        }
                        // Reached when billable is turned on, or turned off with no pending
                        // invoice.
                        if (bAllowToContinue)
                        {
                            var command = TaskCommand.GetEffectiveAndAppInvoicedTimeDate(obj.TaskId);
                            // Both dates must be set, meaning neither equals DateTime.MinValue,
                            // before they are compared. A task without AppliedDate skips the
                            // check.
                            if (command.AppliedDate != DateTime.MinValue && obj.AppliedDate != DateTime.MinValue)
                            {
                                // An applied date on or after the task's AppliedDate fails.
                                // Example: equal dates satisfy >= and raise the error, so the
                                // stored date must be strictly earlier.
                                if (command.AppliedDate >= obj.AppliedDate)
                                {       //Applied Time or Expense Effective Date ({0}) must be before the Billable Marker Apply On Date ({1}).

                                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56752",
                                        new string[] { (string)command.AppliedDate, pageContentValues.GetPageContentValue("91395").Replace(":","") } ),586));
                                }
                            }
                        }


                    }//end if
                }

            }
        }

        /// <summary>
        /// Reports the validation results passed in through ValidationBrokenRules.
        /// </summary>
        private class ValidateErrorOrWarning : CPBusinessRule
        {

            /// <summary>
            /// Turns the externally supplied ValidationBrokenRules list into CSLA results on that
            /// property. Only dirty tasks are checked, and entries with ErrorCode 0 are skipped.
            /// </summary>
            public ValidateErrorOrWarning(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption1)
                : base(primaryProperty, fieldCaption, fieldCaption1, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo>
                {primaryProperty};
            }


            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;
                string errMessage = string.Empty;

                if (!obj.IsDirty)
                {
                    return;
                }

                if (obj.ValidationBrokenRules == null)
                {
                    return;
                }

                foreach (var broken in obj.ValidationBrokenRules)
                {
                    if (broken.ErrorCode != 0)
                    {
                        var pageContent = PageContentNameValueList.GetStrings(new[] { broken.PageContentId.ToString() });

                        // An entry's own message wins. Failing that, a non-zero PageContentId
                        // supplies page content filled with the "Resource" caption. Failing both,
                        // the switch below formats default text with the code.
                        if (!string.IsNullOrEmpty(broken.ErrorMessage))
                        {
                            errMessage = broken.ErrorMessage;
                        }
                        else
                        {
                            if (broken.PageContentId != 0)
                            {
                                pageContent = PageContentNameValueList.GetStrings(new[] { broken.PageContentId.ToString() });
                                errMessage = pageContent.GetPageContentValue(broken.PageContentId.ToString(),
                                    new [] {GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description}); 
                            }
                            
                        }

                        var pageContentValues = PageContentNameValueList.GetStrings(new[] { "56754", "56755", "56756" });
                       
                        // Error, Warning and Information map to the matching CSLA result kind.
                        // Example: an Error entry with code 42 and no text becomes the default
                        // error text plus "(Error code: 42)". A type outside these three adds
                        // nothing.
                        switch (broken.Type)
                        {
                            case ValidationRule.ErrorType.Error:
                                if (string.IsNullOrEmpty(errMessage))
                                    errMessage = String.Format("{0} (Error code: {1})",
                                        pageContentValues.GetPageContentValue("56754"),
                                        broken.ErrorCode);
                                context.AddErrorResult(PrimaryProperty, CPUtilities.AppendCodeToMessage(errMessage, 587));
                                break;
                            case ValidationRule.ErrorType.Warning:
                                if (string.IsNullOrEmpty(errMessage))
                                    errMessage = String.Format("{0} (Warning code: {1})",
                                        pageContentValues.GetPageContentValue("56755"),
                                        broken.ErrorCode);
                                context.AddWarningResult(PrimaryProperty, CPUtilities.AppendCodeToMessage(errMessage, 588));
                                break;
                            case ValidationRule.ErrorType.Information:
                                if (string.IsNullOrEmpty(errMessage))
                                    errMessage = String.Format("{0} (Information code: {1})",
                                        pageContentValues.GetPageContentValue("56756"),
                                        broken.ErrorCode);
                                context.AddInformationResult(PrimaryProperty, CPUtilities.AppendCodeToMessage(errMessage, 589));
                                break;
                        }
                    }
                }


            }
        }

        private class ValidateIfChangeIsAllowed : CPBusinessRule
        {
            public ValidateIfChangeIsAllowed()
                : base(null, String.Empty, String.Empty, (int)ClientMessageCode.ExceptionSource.TaskBLLException)
            { }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var obj = (TaskEntity)context.Target;

                // Skipped for clean tasks and for tasks in the work inbox.
                if (!obj.IsSelfDirty || obj.UserInterface == UserInterface.WorkInbox)
                {
                    return;
                }
                var pageContentValues = PageContentNameValueList.GetStrings(new[] { "56757", "56758", "56759", "56760" });

                // Reading DependencyItems fetches the dependencies if needed. With any dependency,
                // a moved PlannedStart is a warning for new tasks and an error for stored ones.
                if (obj.DependencyItems.Any() && (SmartDate)obj.OriginalValues["PlannedStart"].Value != obj.PlannedStart)
                {
                    if (obj.IsNew)
                    {
                        context.AddWarningResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56757"), 590));
                    }
                    else
                    {
                        var message = pageContentValues.GetPageContentValue("56758");
                        context.AddErrorResult(CPUtilities.AppendCodeToMessage(message, 591));
                    }
                }

                // For non-open tasks, any change to planned start, finish or hours is checked
                // against IsSummaryTask. On a summary task this gives a warning when new and an
                // error when stored.
                if (!obj.OpenTask)
                {
                    if ((SmartDate)obj.OriginalValues["PlannedStart"].Value != obj.PlannedStart ||
                        (SmartDate)obj.OriginalValues["PlannedFinish"].Value != obj.PlannedFinish ||
                        (decimal)obj.OriginalValues["PlannedHours"].Value != obj.PlannedHours)
                    {
                        if (IsSummaryTask(obj))
                        {
                            if (obj.IsNew)
                            {
                                context.AddWarningResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56759"), 592));
                            }
                            else
                            {
                                context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentValues.GetPageContentValue("56760"), 593));
                            }
                        }
                    }
                }
               
            }
        }

        #endregion 

    }


}
