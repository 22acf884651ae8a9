/*
 * Represents one standard-time timesheet entry as a CSLA business object and validates it against
 * resource, task, payroll and access checks before it is persisted through stored procedures.
 * Properties are registered statically and read back by the nested rule classes, which
 * AddBusinessRules wires up from loaded page content and metadata. Entries come into being through
 * the NewStandardTime or GetItem factories, which route through the data portal to
 * DataPortal_Create or Child_Fetch, and both end by running the rules. On save, Insert and
 * Child_Update first convert day values into hour values and only then read the properties into
 * stored-procedure parameters, so that conversion must stay ahead of the parameter reads.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Csla;
using System.Xml.Serialization;
using Csla.Core;
using Csla.Rules;
using Csla.Serialization;
using System.Security.Principal;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.CommandObjects;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;

namespace Albezo.BusinessServices.Timesheet
{
    /// <summary>
    /// StandardTimeEntity<br/>
    /// This is a generated <see cref="StandardTimeEntity"/> business object. This class is a root object.
    /// </summary>
    /// <remarks>
    /// The items of type StandardTimeEntity are never stored but are instead used as the 
    /// TimeEntityList items. Both TimeEntity and StandardTimeEntity share the 
    /// same general DAL for inserting and fetching items. This object exposes the 
    /// properties of StandardTimeEntity which are used when saving a Standard Time item.
    /// </remarks>
    [Serializable()]
    public class StandardTimeEntity : CPBusinessBase<StandardTimeEntity>, IPNDMetadata
    {
        #region Business Rules
        #region Helper methods for Business Rule wireups

        #endregion

        #region Private members
        /// <summary>
        /// Registers IPNDMetadata interface overriden property.
        /// </summary>
        public static readonly PropertyInfo<String> PNDUnitTypeProperty = RegisterProperty<String>(p => p.PNDUnitType);
        /// <summary>
        /// This is a virtual property at this stage for UI Metadata
        /// </summary>
        public string PNDUnitType
        {
            // Fetch fills this from the logged-in user's unit type for the "TIM" area, not from a
            // reader column, so it reflects whoever is viewing rather than the entry's own
            // resource.
            get { return GetProperty(PNDUnitTypeProperty); }
            set { SetProperty(PNDUnitTypeProperty, value); }
        }

        /// <summary>
        /// Key of the entry: every stored procedure in this class receives it, DataPortal_Create
        /// loads it from its criteria, and Fetch reads it from the TimeId column.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> TimeIdProperty = RegisterProperty<System.Guid>(p => p.TimeId);

        /// <summary>
        /// [Required]<br/>
        /// [Validate]<br/>
        /// </summary>
        /// <value>The TimeID property of the StandardTime Entity</value>
        [System.ComponentModel.DataObjectField(true, false)]
        public System.Guid TimeId
        {
            get { return GetProperty(TimeIdProperty); }
            set { SetProperty(TimeIdProperty, value); }
        }
    
        /// <summary>
        /// Loaded from the AdjApprovalStatus column; neither DataPortal_Insert nor Child_Update
        /// passes it to the database.
        /// </summary>
        public static readonly PropertyInfo<String> AdjustedApprovalStatusProperty = RegisterProperty<String>(p => p.AdjustedApprovalStatus);

        /// <summary>
        /// Approval Status of the item may be:
        /// P (Pending);
        /// A (Approved);
        /// R (Rejected).
        /// </summary>
        /// <value>The adjusted approval status for Adjusted time entry</value>
        [System.ComponentModel.DefaultValueAttribute("P")]
        public string AdjustedApprovalStatus
        {
            get { return GetProperty(AdjustedApprovalStatusProperty); }
            set { SetProperty(AdjustedApprovalStatusProperty, value); }
        }

        /// <summary>
        /// Loaded from AdjRejectReason and not sent back by insert or update.
        /// </summary>
        public static readonly PropertyInfo<String> AdjustedRejectReasonProperty = RegisterProperty<String>(p => p.AdjustedRejectReason);

        /// <summary>
        /// Reject reason of the item may be:
        /// L (Late);
        /// N (Not verifiable). Not in use
        /// </summary>
        /// <value>The RejectReason property of the StandardTime Entity</value>
        [System.ComponentModel.DefaultValueAttribute("L")]
        public string AdjustedRejectReason
        {
            get { return GetProperty(AdjustedRejectReasonProperty); }
            set { SetProperty(AdjustedRejectReasonProperty, value); }
        }

        /// <summary>
        /// Loaded from AdjDescription; saves send only the plain Description, not this one.
        /// </summary>
        public static readonly PropertyInfo<String> AdjustedDescriptionProperty = RegisterProperty<String>(p => p.AdjustedDescription);

        /// <summary>
        /// [Validate]<br/>
        /// </summary>
        /// <value>The Description property of the StandardTime Entity for Adjusted time entry</value>
        public string AdjustedDescription
        {
            get { return GetProperty(AdjustedDescriptionProperty); }
            set { SetProperty(AdjustedDescriptionProperty, value); }
        }

        /// <summary>
        /// ValidateTimeEntry treats null the same as false, so an existing non-adjustment entry
        /// whose Editable is null fails that rule.
        /// </summary>
        public static readonly PropertyInfo<Boolean?> EditableProperty = RegisterProperty<Boolean?>(p => p.Editable);

        /// <summary>
        /// Set to true if this time entry can be edited.
        /// </summary>
        public bool? Editable
        {
            get { return GetProperty(EditableProperty); }
            set { SetProperty(EditableProperty, value); }
        }

        /// <summary>
        /// Read from the CreatedOn column; nothing in this class sets it otherwise.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);

        /// <summary>
        /// The date and time  that the time was created, regardless of the day that the time is associated with.
        /// </summary>
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }

       /// <summary>
       /// Has only a getter, Fetch does not load it, and no code in this class writes it.
       /// </summary>
       public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = 
            RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);

        /// <summary>
        /// The resource that created the time entry.
        /// </summary>
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
        }


        /// <summary>
        /// When true on an existing, non-adjustment entry, ValidateTimeEntry adds an error whatever
        /// Editable holds.
        /// </summary>
        public static readonly PropertyInfo<Boolean?> CertifiedProperty = RegisterProperty<Boolean?>(p => p.Certified);

        /// <summary>
        /// Certified of the StandardTime Entity
        /// </summary>
        /// <value>The Certified property of the StandardTime Entity</value>
        [System.ComponentModel.DefaultValueAttribute(false)]
        public Boolean? Certified
        {
            get { return GetProperty(CertifiedProperty); }
            set { SetProperty(CertifiedProperty, value); }
        }

        /// <summary>
        /// Built from the TaskId and Tname columns. Rules and DataPortal_Insert dereference its Id
        /// (Id.Value or .Id) after at most a null check on the field itself, so a non-null field is
        /// expected to carry an Id.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> StandardTaskIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.StandardTaskId);

        /// <summary>
        /// [Required]<br/>
        /// </summary>
        /// <value>The StandardTask Id property of the StandardTime Entity</value>
        [System.ComponentModel.DataObjectField(true, false)]
        public IdentityField<Guid?> StandardTaskId
        {
            // SetProperty here re-runs any rules tied to this property, including the
            // GuidRequiredRule added in AddRules.
            get { return GetProperty(StandardTaskIdProperty); }
            set { SetProperty(StandardTaskIdProperty, value); }
        }

        /// <summary>
        /// Loaded from TaskDate; it is not used by the rules or sent by the save methods.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> TaskDateProperty = RegisterProperty<SmartDate>(p => p.TaskDate);

        /// <summary>
        /// TaskDate of the StandardTime Entity
        /// </summary>
        /// <value>The TaskDate property of the StandardTime Entity</value>
        [System.ComponentModel.DefaultValueAttribute("14/09/2010")]
        public SmartDate TaskDate
        {
            get { return GetProperty(TaskDateProperty); }
            set { SetProperty(TaskDateProperty, value); }
        }

        /// <summary>
        /// The field name differs from the property it registers (StandardTaskDelete); Fetch loads
        /// it from the TDeleted column.
        /// </summary>
        public static readonly PropertyInfo<Boolean?> TDeletedProperty = RegisterProperty<Boolean?>(p => p.StandardTaskDelete);

        /// <summary>
        /// Task Deleted of the StandardTime Entity
        /// </summary>
        /// <value>The StandardTaskDelete property of the StandardTime Entity</value>
        [System.ComponentModel.DefaultValueAttribute(false)]
        public Boolean? StandardTaskDelete
        {
            get { return GetProperty(TDeletedProperty); }
            set { SetProperty(TDeletedProperty, value); }
        }

        public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(p => p.Description);

        /// <summary>
        /// [Validate]<br/>
        /// </summary>
        /// <value>The Description property of the StandardTime Entity</value>
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> DateBookedProperty = RegisterProperty<SmartDate>(p => p.DateBooked);

        /// <summary>
        /// DateBooked of the StandardTime Entity
        /// </summary>
        /// <value>The DateBooked property of the StandardTime Entity</value>
        public SmartDate DateBooked
        {
            get { return GetProperty(DateBookedProperty); }
            set { SetProperty(DateBookedProperty, value); }
        }

        public static readonly PropertyInfo<Decimal?> PNDHRegularTimeProperty = RegisterProperty<Decimal?>(p => p.PNDHRegularTime);

        /// <summary>
        /// Hour's Regular Time of the StandardTime Entity
        /// </summary>
        /// <value>The PNDHRegularTime property of the StandardTime Entity</value>
        public Decimal? PNDHRegularTime
        {
            get { return GetProperty(PNDHRegularTimeProperty); }
            set { SetProperty(PNDHRegularTimeProperty, value); }
        }

        public static readonly PropertyInfo<Decimal?> PNDHOverTimeProperty = RegisterProperty<Decimal?>(p => p.PNDHOverTime);

        /// <summary>
        /// Hour's Over Time of the StandardTime Entity
        /// </summary>
        /// <value>The PNDHOverTime property of the StandardTime Entity</value>
        public Decimal? PNDHOverTime
        {
            get { return GetProperty(PNDHOverTimeProperty); }
            set { SetProperty(PNDHOverTimeProperty, value); }
        }

        /// <summary>
        /// Days value, never passed to a stored procedure directly; it reaches the database only
        /// through the conversion into PNDHRegularTime.
        /// </summary>
        public static readonly PropertyInfo<Decimal?> PNDDRegularTimeProperty = RegisterProperty<Decimal?>(p => p.PNDDRegularTime);

        /// <summary>
        /// Day's Regular Time of the StandardTime Entity
        /// </summary>
        /// <value>The PNDDRegularTime property of the StandardTime Entity</value>
        public Decimal? PNDDRegularTime
        {
            get { return GetProperty(PNDDRegularTimeProperty); }
            set { SetProperty(PNDDRegularTimeProperty, value); }
        }

        /// <summary>
        /// Days counterpart of PNDHOverTime; a null value counts as zero when converted, so a null
        /// here clears the overtime hours of a day-unit resource on save.
        /// </summary>
        public static readonly PropertyInfo<Decimal?> PNDDOverTimeProperty = RegisterProperty<Decimal?>(p => p.PNDDOverTime);

        /// <summary>
        /// Day's Over Time of the StandardTime Entity
        /// </summary>
        /// <value>The PNDDOverTime property of the StandardTime Entity</value>
        public Decimal? PNDDOverTime
        {
            get { return GetProperty(PNDDOverTimeProperty); }
            set { SetProperty(PNDDOverTimeProperty, value); }
        }

        /// <summary>
        /// Loaded from ApprovalStatus only; no rule or save method here reads it.
        /// </summary>
        public static readonly PropertyInfo<String> ApprovalStatusProperty = RegisterProperty<String>(p => p.ApprovalStatus);

        /// <summary>
        /// Approval Status of the item may be:
        /// P (Pending);
        /// A (Approved);
        /// R (Rejected).
        /// </summary>
        /// <value>The ApprovalStatus property of the StandardTime Entity</value>
        [System.ComponentModel.DefaultValueAttribute("P")]
        public string ApprovalStatus
        {
            get { return GetProperty(ApprovalStatusProperty); }
            set { SetProperty(ApprovalStatusProperty, value); }
        }

        /// <summary>
        /// Loaded from SubmittedForApproval only.
        /// </summary>
        public static readonly PropertyInfo<Boolean?> SubmittedForApprovalProperty = RegisterProperty<Boolean?>(p => p.SubmittedForApproval);

        /// <summary>
        /// SubmittedForApproval of the StandardTime Entity
        /// </summary>
        /// <value>The SubmittedForApproval property of the StandardTime Entity</value>
        [System.ComponentModel.DefaultValueAttribute(false)]
        public Boolean? SubmittedForApproval
        {
            get { return GetProperty(SubmittedForApprovalProperty); }
            set { SetProperty(SubmittedForApprovalProperty, value); }
        }
 
        public static readonly PropertyInfo<SmartDate> StartTimeProperty = RegisterProperty<SmartDate>(p => p.StartTime);

        /// <summary>
        /// StartTime of the StandardTime Entity
        /// </summary>
        /// <value>The StartTime property of the StandardTime Entity</value>
        [System.ComponentModel.DataObjectField(true, false)]
        public SmartDate StartTime
        {
            get { return GetProperty(StartTimeProperty); }
            set { SetProperty(StartTimeProperty, value); }
        }

        /// <summary>
        /// Loaded from AdjustmentTimeParent; saves use NegativeTimeParent instead.
        /// </summary>
        public static readonly PropertyInfo<Guid?> AdjustmentTimeParentProperty = RegisterProperty<Guid?>(p => p.AdjustmentTimeParent);

        /// <summary>
        /// AdjustmentTimeParent of the StandardTime Entity
        /// </summary>
        /// <value>The AdjustmentTimeParent property of the StandardTime Entity</value>
        public Guid? AdjustmentTimeParent
        {
            get { return GetProperty(AdjustmentTimeParentProperty); }
            set { SetProperty(AdjustmentTimeParentProperty, value); }
        }

        /// <summary>
        /// Chooses the save-time conversion: false or null runs AdjustPlanningInDaysRegularTime,
        /// true runs SetAdjustmentTime. It also turns several rules on or off.
        /// </summary>
        public static readonly PropertyInfo<Boolean?> AdjustmentStatusProperty = RegisterProperty<Boolean?>(p => p.AdjustmentStatus);

        /// <summary>
        /// AdjustmentStatus of the StandardTime Entity
        /// </summary>
        /// <value>The AdjustmentStatus property of the StandardTime Entity</value>
        [System.ComponentModel.DefaultValueAttribute(false)]
        public Boolean? AdjustmentStatus
        {
            // Reading code uses GetValueOrDefault or "?? false", so null behaves as false
            // throughout this class.
            get { return GetProperty(AdjustmentStatusProperty); }
            set { SetProperty(AdjustmentStatusProperty, value); }
        }

        public static readonly PropertyInfo<String> AdjustmentTimeStatusProperty = RegisterProperty<String>(p => p.AdjustmentTimeStatus);

        /// <summary>
        /// AdjustmentTimeStatus of the StandardTime Entity
        /// </summary>
        public string AdjustmentTimeStatus
        {
            // Loaded from AdjustmentTimeStatus and not sent back on save.
            get { return GetProperty(AdjustmentTimeStatusProperty); }
            set { SetProperty(AdjustmentTimeStatusProperty, value); }
        }

        public static readonly PropertyInfo<String> RejectReasonProperty = RegisterProperty<String>(p => p.RejectReason);

        /// <summary>
        /// RejectReason of the StandardTime Entity
        /// </summary>
        /// <value>The RejectReason property of the StandardTime Entity</value>
        [System.ComponentModel.DefaultValueAttribute("L")]
        public string RejectReason
        {
            // Loaded from RejectReason only.
            get { return GetProperty(RejectReasonProperty); }
            set { SetProperty(RejectReasonProperty, value); }
        }

        public static readonly PropertyInfo<Guid?> BillingOfficeIdProperty = RegisterProperty<Guid?>(p => p.BillingOfficeId);

        /// <summary>
        /// BillingOfficeId of the StandardTime Entity
        /// </summary>
        public Guid? BillingOfficeId
        {
            // Loaded from BillingOfficeId only.
            get { return GetProperty(BillingOfficeIdProperty); }
            set { SetProperty(BillingOfficeIdProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> CutoffDateProperty = RegisterProperty<SmartDate>(p => p.CutoffDate);

        /// <summary>
        /// Cutoff Date of the StandardTime Entity
        /// </summary>
        /// <value>The CutoffDate property of the StandardTime Entity</value>
        public SmartDate CutoffDate
        {
            // Loaded from CutoffDate only; the payroll lag rule computes its own cutoff rather
            // than reading this.
            get { return GetProperty(CutoffDateProperty); }
            set { SetProperty(CutoffDateProperty, value); }
        }

        /// <summary>
        /// Guid.Empty here makes most rules and both conversion helpers return early, and
        /// IsValidResourceId and the GuidRequiredRule are the rules that report it.
        /// </summary>
        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

        /// <summary>
        /// ResourceId of the StandardTime Entity
        /// </summary>
        public Guid ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> BookedByIDProperty = RegisterProperty<Guid>(c => c.BookedByID);

        /// <summary>
        /// BookedByIDof the StandardTime Entity
        /// </summary>
        public Guid BookedByID
        {
            get { return GetProperty(BookedByIDProperty); }
            set { SetProperty(BookedByIDProperty, value); }
        }

        /// <summary>
        /// On a new adjustment entry, a value other than Guid.Empty makes SetAdjustmentTime take
        /// the hours from the Adjust* fields. Fetch does not load it.
        /// </summary>
        public static readonly PropertyInfo<Guid> NegativeTimeParentProperty = RegisterProperty<Guid>(c => c.NegativeTimeParent);

        /// <summary>
        /// NegativeTimeParent of the StandardTime Entity
        /// </summary>
        public Guid NegativeTimeParent
        {
            get { return GetProperty(NegativeTimeParentProperty); }
            set { SetProperty(NegativeTimeParentProperty, value); }
        }

        public static readonly PropertyInfo<String> NegativeTimeStatusProperty = RegisterProperty<String>(c => c.NegativeTimeStatus);

        /// <summary>
        /// NegativeTimeStatus of the StandardTime Entity
        /// </summary>
        public String NegativeTimeStatus
        {
            get { return GetProperty(NegativeTimeStatusProperty); }
            set { SetProperty(NegativeTimeStatusProperty, value); }
        }

        public static readonly PropertyInfo<decimal> AdjustRegularHoursProperty = RegisterProperty<decimal>(c => c.AdjustRegularHours);

        /// <summary>
        /// AdjustRegularHours of the StandardTime Entity
        /// </summary>
        public decimal AdjustRegularHours
        {
            get { return GetProperty(AdjustRegularHoursProperty); }
            set { SetProperty(AdjustRegularHoursProperty, value); }
        }

        public static readonly PropertyInfo<decimal> AdjustOverTimeHoursProperty = RegisterProperty<decimal>(c => c.AdjustOverTimeHours);

        /// <summary>
        /// AdjustOverTimeHours of the StandardTime Entity
        /// </summary>
        public decimal AdjustOverTimeHours
        {
            get { return GetProperty(AdjustOverTimeHoursProperty); }
            set { SetProperty(AdjustOverTimeHoursProperty, value); }
        }

        /// <summary>
        /// Loaded from DefaultTask only.
        /// </summary>
        public static readonly PropertyInfo<Boolean?> DefaultTaskProperty = RegisterProperty<Boolean?>(c => c.DefaultTask);

        /// <summary>
        /// DefaultTask of the StandardTime Entity
        /// </summary>
        public Boolean? DefaultTask
        {
            get { return GetProperty(DefaultTaskProperty); }
            set { SetProperty(DefaultTaskProperty, value); }
        }

        /// <summary>
        /// Multiplied by ConversionToDay in SetAdjustmentTime for day-unit resources; null counts
        /// as zero.
        /// </summary>
        public static readonly PropertyInfo<Decimal?> AdjustRegularDaysProperty = RegisterProperty<Decimal?>(p => p.AdjustRegularDays);

        /// <summary>
        /// AdjustRegularDays of the StandardTime Entity
        /// </summary>
        public Decimal? AdjustRegularDays
        {
            get { return GetProperty(AdjustRegularDaysProperty); }
            set { SetProperty(AdjustRegularDaysProperty, value); }
        }

        /// <summary>
        /// Overtime counterpart of AdjustRegularDays, converted the same way.
        /// </summary>
        public static readonly PropertyInfo<Decimal?> AdjustOvertimeDaysProperty = RegisterProperty<Decimal?>(p => p.AdjustOvertimeDays);

        /// <summary>
        /// AdjustOvertimeDays of the StandardTime Entity
        /// </summary>
        public Decimal? AdjustOvertimeDays
        {
            get { return GetProperty(AdjustOvertimeDaysProperty); }
            set { SetProperty(AdjustOvertimeDaysProperty, value); }
        }

        /// <summary>
        /// Both save helpers recompute and set it from the resource before the parameters are read,
        /// so a value loaded by Fetch is replaced on every save with a non-empty resource.
        /// </summary>
        public static readonly PropertyInfo<Decimal?> ConversionToDayProperty = RegisterProperty<Decimal?>(p => p.ConversionToDay);

        /// <summary>
        /// ConversionToDay of the TimeEntity
        /// </summary>
        public Decimal? ConversionToDay
        {
            get { return GetProperty(ConversionToDayProperty); }
            set { SetProperty(ConversionToDayProperty, value); }
        }

        /// <inheritdoc />
        public CommonServices.MetaDataV2.MetaDataEntityList MetaData
        {
            get
            {
                // Builds a new MetadataCache on every read and looks up the same key that
                // AddBusinessRules uses, so rules and UI metadata come from one entry.
                return new CommonServices.MetaDataV2.MetadataCache().Get(TimesheetCommand.TIMEENTITY_META_DATA_KEY);
            }
        }

        /// <summary>
        /// Runs the base rules first, then loads the required-task page content together with the
        /// time-entity metadata and hands both to AddRules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            var pageContentIds = new MobileList<string> {
                    PageContentIds.REQUIRED_TASK 
            };
            //Adding Meta data validations
            var loaderResult = BusinessRulesLoaderCommand.Execute(pageContentIds, TimesheetCommand.TIMEENTITY_META_DATA_KEY);

            // The loader result carries both inputs, and either may be null; AddRules decides per
            // input what to add.
            AddRules(loaderResult.PageContent, loaderResult.MetaData);
        }

        /// <summary>
        /// Metadata rules are added only when metaData is non-null, and all fixed rules only when
        /// page content is non-null, so a missing page-content result leaves the entry without any
        /// of the rules below, including the required resource and task checks.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }
            if (pc != null)
            {
                // Negative numbers are the apiErrorCode arguments. The caption here comes from a
                // description lookup, while the task caption below comes from page content id
                // "71606".
                BusinessRules.AddRule(new GuidRequiredRule(ResourceIdProperty, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description, -62));
                BusinessRules.AddRule(new GuidRequiredRule(StandardTaskIdProperty, pc.GetPageContentValue("71606"), -64));
                // Rules with a null primary property are object-level rules in CSLA: CheckRules
                // runs them for the whole object rather than on a single property change. This one
                // and ValidateReferentEntitiesRule share code -13.
                BusinessRules.AddRule(new IsValidResourceId(null, string.Empty, -13));
                // The below rule is to check hours exceeding defined amount
                BusinessRules.AddRule(new ValidateTimeEntryValue(null, string.Empty, -544));
                // Adds errors for existing, non-adjustment entries that are certified or not
                // editable.
                BusinessRules.AddRule(new ValidateTimeEntry(null, string.Empty, -513));
                BusinessRules.AddRule(new ValidateMaxHoursPerDay(null, string.Empty, -543));
                BusinessRules.AddRule(new ValidateReferentEntitiesRule(null, string.Empty, -13));
                BusinessRules.AddRule(new ValidateFeature(null, string.Empty, -546));
                BusinessRules.AddRule(new ValidateCanAdjustTime(null, string.Empty, -583));
                // Passes "71613", which equals DEFAULT_PAGECONTENTID, with its own code -564
                // instead of the two-argument constructor's -9.
                BusinessRules.AddRule(new ValidatePayrollLagRule(null, "71613", string.Empty, -564));
            }
        }

        #region ValidateTimeEntryValue
        /// <summary>
        /// Check whether standard time entry has any hour entered.
        /// </summary>

        class ValidateTimeEntryValue : CPBusinessRule
        {
            /// <summary>
            /// Passes an empty page content id to the base; Execute chooses its messages itself.
            /// </summary>
            public ValidateTimeEntryValue(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {

            }

            /// <summary>
            /// Checks only new entries that have a resource and are not adjustments, and the check
            /// applied depends on the resource's unit type.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                var stdTimeEntry = (StandardTimeEntity)context.Target;

                if (stdTimeEntry.IsNew && stdTimeEntry.ResourceId != Guid.Empty && !stdTimeEntry.AdjustmentStatus.GetValueOrDefault())
                {
                    // Both messages are fetched up front because the day and hour branches each
                    // use one of them.
                    PageContentNameValueList pc = PageContentNameValueList.GetStrings(
                                                                                        PageContentIds.FUTURE_CLOSED_TASK,
                                                                                        PageContentIds.FUTURE_CLOSED_EXPENSE);

                    string taskName = string.Empty;

                    // Fraction-unit resources fall through with no check, and an unrecognised unit
                    // type matches no case and adds nothing.
                    switch (Shared.PlanningInDays.UserUnitType(stdTimeEntry.ResourceId, ServiceArea.Timesheet))
                    {
                        case Shared.PlanningInDays.Day:

                            // Nullable comparison: null == 0 is false, so only explicit zeros
                            // trigger the error. Example: regular 0 and overtime 0 adds the error;
                            // regular 0 and overtime null does not.
                            if (stdTimeEntry.PNDDRegularTime == 0 && stdTimeEntry.PNDDOverTime == 0)
                            {
                                // Looks up the task name only when a task is set; otherwise the
                                // empty name is passed into the message.
                                taskName = stdTimeEntry.StandardTaskId != null ? TimesheetCommand.GetTaskName(stdTimeEntry.StandardTaskId.Id.Value).OutputField : taskName;
                                // Formats the message with the StartTime short date and the task
                                // name as its arguments.
                                context.AddErrorResult(pc.GetPageContentValue(PageContentIds.FUTURE_CLOSED_TASK, stdTimeEntry.StartTime.Date.ToShortDateString(), taskName));
                            }
                            break;

                        case Shared.PlanningInDays.Fraction:

                            break;

                        case Shared.PlanningInDays.Hour:

                            // Same zero test as the day branch, applied to the hour fields, and
                            // reporting with the second fetched message.
                            if (stdTimeEntry.PNDHRegularTime == 0 && stdTimeEntry.PNDHOverTime == 0)
                            {
                                taskName = stdTimeEntry.StandardTaskId != null ? TimesheetCommand.GetTaskName(stdTimeEntry.StandardTaskId.Id.Value).OutputField : taskName;
                                context.AddErrorResult(pc.GetPageContentValue(PageContentIds.FUTURE_CLOSED_EXPENSE, stdTimeEntry.StartTime.Date.ToShortDateString(), taskName));
                            }
                            break;
                    }
                }
            }
        }
        #endregion

        #region ValidateMaxHoursPerDay
        /// <summary>
        /// Business rule that ensures the user does not exceed the maximum amount of time allowed for a workgroup.
        /// </summary>
        class ValidateMaxHoursPerDay : CPBusinessRule
        {
            #region Constructors

            /// <summary>
            /// Parameterized ctor.
            /// </summary>
            /// <param name="primaryProperty">Business Object Property.</param>
            /// <param name="fieldCaption">Business Object Property Display Name.</param>
            /// <param name="apiErrorCode">Api Error Code.</param>
            public ValidateMaxHoursPerDay(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {

            }

            #endregion

            #region Override Methods

            /// <summary>
            /// Check validation.
            /// </summary>
            /// <param name="context">ruleContext</param>
            protected override void Execute(IRuleContext context)
            {
                // Adds an error when this entry's time plus the resource's other time for the day
                // exceeds the workgroup's daily maximum.
                StandardTimeEntity stdTimeEntry = (StandardTimeEntity)context.Target;

                // Without a resource there is no workgroup or daily total to look up, so the rule
                // adds nothing.
                if (stdTimeEntry.ResourceId == System.Guid.Empty)
                {
                    return;
                }

                // Only WorkgroupId is used from the result, to find the daily maximum.
                ResourceInformation t = ResourceInformation.GetResourceInformation(stdTimeEntry.ResourceId, null, false);

                // Passes this entry's StartTime, resource and TimeId, and returns the day's total
                // booked time for the resource.
                decimal TotalTimeForDay = TimesheetCommand.GetResourceTotalHoursForDay(stdTimeEntry.StartTime, stdTimeEntry.ResourceId, stdTimeEntry.TimeId).OutputDecimal;
                decimal MaxTimePerDay = TimesheetCommand.MaxTimePerDayForTimeSheetResource(t.WorkgroupId, stdTimeEntry.ResourceId).OutputDecimal;

                PageContentNameValueList pc = PageContentNameValueList.GetStrings(
                                                                        "61262",
                                                                        "62065");

                // Uses the literal area code and unit letters where ValidateTimeEntryValue uses
                // the named constants. Null values here count as zero through GetValueOrDefault.
                switch (Shared.PlanningInDays.UserUnitType(stdTimeEntry.ResourceId, "TIM"))
                {
                    case "D":

                        // Example: regular 1.5 + overtime 0.5 + daily total 7 = 9, which exceeds a
                        // maximum of 8, so message 62065 is added with "8" as its argument. A sum
                        // exactly equal to the maximum passes.
                        if ((stdTimeEntry.PNDDRegularTime.GetValueOrDefault() + stdTimeEntry.PNDDOverTime.GetValueOrDefault() + TotalTimeForDay) > MaxTimePerDay)
                        {
                            context.AddErrorResult(pc.GetPageContentValue("62065", MaxTimePerDay.ToString()));
                        }
                        break;

                    case "F":

                        break;

                    case "H":

                        // Same comparison on the hour fields, reporting with message 61262.
                        if ((stdTimeEntry.PNDHRegularTime.GetValueOrDefault() + stdTimeEntry.PNDHOverTime.GetValueOrDefault() + TotalTimeForDay) > MaxTimePerDay)
                        {
                            context.AddErrorResult(pc.GetPageContentValue("61262", MaxTimePerDay.ToString()));
                        }
                        break;
                }
            }

            #endregion
        }
        #endregion
    
        #region Validate Referent Entities
        /// <summary>
        /// Checks the Status of the referent entities of the StandardTimeEntity.
        /// Referent entities are: task and resource
        /// </summary>
        class ValidateReferentEntitiesRule : CPBusinessRule
        {
            public ValidateReferentEntitiesRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
            }

            /// <summary>
            /// With a resource set, reports 56832 when no task is present; otherwise it asks the
            /// database whether the task and resource pass the referent check and reports 56831
            /// when Found is false.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                StandardTimeEntity stdTimeEntity = (StandardTimeEntity)context.Target;

                // The sp will check all the referent entities of the user
                if (stdTimeEntity.ResourceId == System.Guid.Empty)
                {
                    // The caption arguments "TaskId" and "ResourceId" passed below fill the
                    // fetched message templates.
                    return;
                }   

                //get the content we will need for both scenarios
                PageContentNameValueList pc = PageContentNameValueList.GetStrings(56831,
                                                                                    56832);

                //Check if the TimesheetEntry has a Task where the user is assigned
                if (stdTimeEntity.StandardTaskId != null)
                {
                    // We have a task for which we need to check the active and status.
                    if (!TimesheetCommand.ValidateReferentEntities(TimesheetCommand.TimeType.StandardTime, stdTimeEntity.StandardTaskId.Id.Value, stdTimeEntity.ResourceId).Found)
                    {
                        // the task is either inactive or closed!
                        context.AddErrorResult(pc.GetPageContentValue(56831,
                                                                                           "TaskId",
                                                                                           "ResourceId"));
                    }
                }
                else
                    context.AddErrorResult(pc.GetPageContentValue(56832, "TaskId"));

            }
        }
        #endregion

        #region Is Valid ResourceId
        /// <summary>
        /// A rule to ensure that the time entry belongs to a valid resource.
        /// </summary>
        class IsValidResourceId : CPBusinessRule
        {
            public IsValidResourceId(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {

            }

            /// <summary>
            /// Duplicates the resource check of the GuidRequiredRule but reports a fixed English
            /// message instead of page content.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                StandardTimeEntity _resource = (StandardTimeEntity)context.Target;

                if (_resource.ResourceId == System.Guid.Empty)
                {
                    context.AddErrorResult("ResourceId is not valid.");
                }
            }
        }
        #endregion

        #region Validate Feature
        /// <summary>
        /// Checks whether feature is valid or not.
        /// </summary>
        class ValidateFeature : CPBusinessRule
        {
            public ValidateFeature(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {

            }

            /// <summary>
            /// Asks the database for an access status code for this entry and maps three known
            /// codes to page-content messages.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                StandardTimeEntity stdTimeEntity = (StandardTimeEntity)context.Target;

                // External clients skip the access check entirely, although ExternalClient is
                // still passed to the command below.
                if (stdTimeEntity.ExternalClient)
                {
                    return;
                }

                var pC = PageContentNameValueList.GetStrings(CommonPageContentIds.UNAVAILABLE_REJECTED,
                                                             CommonPageContentIds.UNAVAILABLE_APPROVED,
                                                             CommonPageContentIds.SELECT_ANOTHER_TIME);

                // IsNew is passed so the check can distinguish a new entry from an existing one
                // with the same TimeId.
                int ValidateFeatureReturnValue =  TimesheetCommand.AccessCheckTime(stdTimeEntity.TimeId,
                                                                                    TimesheetCommand.TimeType.StandardTime,
                                                                                    stdTimeEntity.ExternalClient,
                                                                                    stdTimeEntity.IsNew).OutputNumeric;

                // Any code other than the three below, including success, adds no error.
                switch (ValidateFeatureReturnValue)
                {
                    case CPErrors.STD_T_REJECTED:

                        context.AddErrorResult(pC.GetPageContentValue(CommonPageContentIds.UNAVAILABLE_REJECTED));
                        break;

                    // A failed access check is reported with the "unavailable approved" text.
                    case CPErrors.ACCESS_CHECK_ON_TIME_FAILED:

                        context.AddErrorResult(pC.GetPageContentValue(CommonPageContentIds.UNAVAILABLE_APPROVED));
                        break;

                    // A locked time entry asks the user to select another time.
                    case CPErrors.TIME_LOCKED:

                        context.AddErrorResult(pC.GetPageContentValue(CommonPageContentIds.SELECT_ANOTHER_TIME));
                        break;
                }
            }
        }
        #endregion

        #region Validate CanAdjustTime
        /// <summary>
        /// Checks whether current logged in user, can adjust time or not.
        /// </summary>
        class ValidateCanAdjustTime : CPBusinessRule
        {
            public ValidateCanAdjustTime(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {

            }

            /// <summary>
            /// Applies only to adjustment entries of an internal resource whose NegativeTimeStatus
            /// is exactly "P"; the comparison is case-sensitive and null fails it.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                StandardTimeEntity stdTimeEntity = (StandardTimeEntity)context.Target;
                
                if (stdTimeEntity.ExternalClient || stdTimeEntity.ResourceId == Guid.Empty || (!(stdTimeEntity.AdjustmentStatus ?? false)) || !(stdTimeEntity.NegativeTimeStatus == "P"))
                {
                    return;
                }

                PageContentNameValueList pc = PageContentNameValueList.GetStrings(56837);
                
                // Checks the "AT" feature for the user id held in the CSLA global context under
                // "LoggedInUser".
                if (!CommonServices.CPFeatures.CheckFeature(ApplicationContext.GlobalContext["LoggedInUser"].ToString(), "AT", false, true))
                {
                    context.AddErrorResult(pc.GetPageContentValue(56837));
                }

                // Runs independently of the feature check, so when both fail the same message
                // 56837 is added twice.
                if (!TimesheetCommand.CanAdjustTime(stdTimeEntity.TimeId, TimesheetCommand.TimeType.StandardTime).Found)
                {
                    context.AddErrorResult(pc.GetPageContentValue(56837));
                }
            }
        }
        #endregion

        #region Validate TimeTentry of Certified and Editable
        /// <summary>
        /// Checks whether the time entry is certified or not editable.
        /// </summary>
        class ValidateTimeEntry : CPBusinessRule
        {
            public ValidateTimeEntry(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {

            }

            /// <summary>
            /// Skips external clients, entries without a resource, and new entries, because only
            /// stored entries carry meaningful Certified and Editable values.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                StandardTimeEntity stdTimeEntity = (StandardTimeEntity)context.Target;

                if (stdTimeEntity.ExternalClient || stdTimeEntity.ResourceId == Guid.Empty || stdTimeEntity.IsNew)
                {
                    return;
                }
                else if (!(stdTimeEntity.AdjustmentStatus ?? false))
                {
                    // Adjustment entries never reach here. Example: Certified null and Editable
                    // true passes, while Certified false and Editable null fails.
                    if ((stdTimeEntity.Certified ?? false) || !(stdTimeEntity.Editable ?? false))
                    {
                        PageContentNameValueList pc = PageContentNameValueList.GetStrings(CommonPageContentIds.INEDITABLE_TIME);
                        context.AddErrorResult(pc.GetPageContentValue(CommonPageContentIds.INEDITABLE_TIME));
                    }
                }
            }

        }
        #endregion

        #region Validate Payroll Lag

        /// <summary>
        /// Rejects entries booked on or before the resource's first open payroll date, using the
        /// page content id given to the constructor.
        /// </summary>
        class ValidatePayrollLagRule : CPBusinessRule
        {
            #region Constants

            /// <summary>
            /// Used only by the two-argument constructor; AddRules calls the four-argument one
            /// directly with the same id.
            /// </summary>
            private const string DEFAULT_PAGECONTENTID = "71613";

            #endregion

            #region Constructors

            /// <summary>
            /// Falls back to the default page content id and API code -9.
            /// </summary>
            public ValidatePayrollLagRule(IPropertyInfo primaryProperty, string fieldCaption)
                : this(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }

            public ValidatePayrollLagRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            #endregion

            #region Override Methods

            /// <summary>
            /// Skips entries without a resource, since the payroll data is looked up per resource.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                var timeEntry = (StandardTimeEntity)context.Target;
                if (timeEntry.ResourceId == Guid.Empty)
                    return;

                // SmartDate.Date yields a DateTime, and the second .Date drops the time of day so
                // the comparison is by calendar day.
                var timeDate = timeEntry.DateBooked.Date.Date;
                var resourceInfo = ResourceInformation.GetResourceInformation(timeEntry.ResourceId);
                // Combines the resource's first payroll date, cycle and lag days into a single
                // date through the command, and keeps only its date part.
                var firstPeriod = TimesheetCommand.AdjustPayroll(timeEntry.ResourceId, resourceInfo.FirstPayroll, resourceInfo.PayrollCycle, resourceInfo.PayrollLagDays).OutputDate.Date;
                // A result of 0 or less means the booked day equals or precedes firstPeriod.
                // Example: booked on the same day as firstPeriod gives an error; the following day
                // passes.
                if (DateTime.Compare(timeDate, firstPeriod) <= 0)
                {
                    // PageContentId is the value given to the constructor, so the same id supplies
                    // both the lookup and the message.
                    PageContentNameValueList pc = PageContentNameValueList.GetStrings(PageContentId);
                    var error = pc.GetPageContentValue(PageContentId);
                    context.AddErrorResult(error);
                }
            }

            #endregion
        }

        #endregion
    #endregion

        #endregion
        #region Factory Methods
        /// <summary>
        /// Creates a new <see cref="StandardTimeEntity"/> object.
        /// </summary>
        public StandardTimeEntity()
            : base()
        {
            // CSLA's IEditableObject support is turned off, so data-binding BeginEdit, CancelEdit
            // and EndEdit calls do not snapshot or restore this object.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Factory method. Creates a new <see cref="StandardTimeEntity"/> object.
        /// </summary>
        /// <returns>A reference to the created <see cref="StandardTimeEntity "/> object.</returns>
        /// <remarks>
        /// Called by <see cref="TimeEntityList"/>.CreateDetailStandardItem
        /// </remarks>
        public static StandardTimeEntity NewStandardTime()
        {
            // Generates a random TimeId and routes through the data portal to DataPortal_Create,
            // which loads it and runs the rules.
            return DataPortal.Create<StandardTimeEntity>(new SingleCriteria<StandardTimeEntity, Guid>(Guid.NewGuid()));
        }

        public static StandardTimeEntity NewStandardTime(Guid newStandardTimeEntityId)
        {
            // Same as the parameterless overload but keeps a caller-chosen TimeId.
            return DataPortal.Create<StandardTimeEntity>(new SingleCriteria<StandardTimeEntity, Guid>(newStandardTimeEntityId));
        }

        /// <summary>
        /// Gets the <see cref="StandardTimeEntity"/> into object reader.
        /// For the item for use with the read only version of the object.
        /// </summary>
        /// <returns>A readable <see cref="StandardTimeEntity"/> object.</returns>
        internal static StandardTimeEntity GetItem(CPSafeDataReader reader)
        {
            // Fetches with rules enabled.
            return GetItem(reader, false);
        }
        /// <summary>
        /// Gets the <see cref="StandardTimeEntity"/> into object reader.
        /// For the item for use with the read only version of the object.
        /// </summary>
       /// <param name="suppressRuleCheck">Set to true if should not execute business rules</param>
        /// <returns>A readable <see cref="StandardTimeEntity"/> object.</returns>
        internal static StandardTimeEntity GetItem(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            // FetchChild passes both the reader and the flag, so the two-parameter Child_Fetch
            // overload handles the call.
            return (DataPortal.FetchChild<StandardTimeEntity>(reader, suppressRuleCheck));
        }

        /// <summary>
        /// Called on every create and fetch path but currently initializes nothing.
        /// </summary>
        protected void InitializeLists()
        {

        }
        #endregion

        #region Data Access

        /// <summary>
        /// Initializes a new child <see cref="StandardTimeEntity"/> object.
        /// </summary>
        protected void Child_Create(SingleCriteria<StandardTimeEntity, TimesheetEntity> criteria)
        {
            // Unlike DataPortal_Create, this path loads no TimeId from its criteria before running
            // the rules.
            InitializeIdentityFields();
            InitializeLists();

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Initializes a new <see cref="StandardTimeEntity"/> object with the given TimeId.
        /// </summary>
        /// <param name="criteria">The TimeId of the new StandardTimeEntity.</param>
        protected void DataPortal_Create(SingleCriteria<StandardTimeEntity, Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            // LoadProperty sets the value without running property rules; the single CheckRules
            // call below then validates the whole object.
            LoadProperty(TimeIdProperty, criteria.Value);

            // A new entry is normally still missing its resource and task at this point, so the
            // required rules mark it invalid until those are set.
            BusinessRules.CheckRules();
        }


        /// <summary>
        /// Factory method. Loads a <see cref="StandardTimeEntity"/> object, based on given SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Keeps a one-parameter overload that delegates with rules enabled.
            Child_Fetch(reader, false);
        }

        /// <summary>
        /// Factory method. Loads a <see cref="StandardTimeEntity"/> object, based on given SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        /// <param name="suppressRuleCheck">Set to true if should not execute business rules</param>
        protected void Child_Fetch(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            // Rules run only after Fetch has loaded every column, so cross-property rules see a
            // complete object.
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            // Suppressing the check skips rules that would otherwise query the database for each
            // fetched row.
            if (suppressRuleCheck)
            {
                return;
            }

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Maps reader columns to properties with LoadProperty, which runs no rules. BookedByID,
        /// NegativeTimeParent, NegativeTimeStatus and CreatedBy are not read, so a fetched entry
        /// keeps their defaults.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            // Set the data of this object
            LoadProperty(TimeIdProperty, reader.GetGuid("TimeId"));
            LoadProperty(AdjustedApprovalStatusProperty, reader.GetString("AdjApprovalStatus"));
            LoadProperty(AdjustedRejectReasonProperty, reader.GetString("AdjRejectReason"));
            LoadProperty(AdjustedDescriptionProperty, reader.GetString("AdjDescription"));
            // Combines the task id and its name from two columns into one identity field that may
            // be null.
            LoadProperty(StandardTaskIdProperty, reader.GetNullableIdentityField("TaskId", "Tname"));
            LoadProperty(EditableProperty, reader.GetNullableBoolean("Editable"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CertifiedProperty, reader.GetNullableBoolean("Certified"));
            LoadProperty(TaskDateProperty, reader.GetSmartDate("TaskDate"));
            LoadProperty(TDeletedProperty, reader.GetNullableBoolean("TDeleted"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(DateBookedProperty, reader.GetSmartDate("DateBooked"));
            LoadProperty(PNDHRegularTimeProperty, reader.GetNullableDecimal("RegularHours"));
            LoadProperty(PNDHOverTimeProperty, reader.GetNullableDecimal("OvertimeHours"));
            LoadProperty(PNDDRegularTimeProperty, reader.GetNullableDecimal("RegularDays"));
            LoadProperty(PNDDOverTimeProperty, reader.GetNullableDecimal("Overtimedays"));
            LoadProperty(ApprovalStatusProperty, reader.GetString("ApprovalStatus"));
            LoadProperty(SubmittedForApprovalProperty, reader.GetNullableBoolean("SubmittedForApproval"));
            LoadProperty(StartTimeProperty, reader.GetSmartDate("StartTime"));
            LoadProperty(AdjustmentTimeParentProperty, reader.GetNullableGuid("AdjustmentTimeParent"));
            LoadProperty(AdjustmentStatusProperty, reader.GetNullableBoolean("AdjustmentStatus"));
            LoadProperty(AdjustmentTimeStatusProperty, reader.GetString("AdjustmentTimeStatus"));
            LoadProperty(RejectReasonProperty, reader.GetString("RejectReason"));
            LoadProperty(BillingOfficeIdProperty, reader.GetNullableGuid("BillingOfficeId"));
            LoadProperty(CutoffDateProperty, reader.GetSmartDate("CutoffDate"));
            LoadProperty(DefaultTaskProperty, reader.GetNullableBoolean("DefaultTask"));
            // Uses the non-nullable GetDecimal because the property is non-nullable, unlike the
            // nullable day-adjustment columns below.
            LoadProperty(AdjustRegularHoursProperty, reader.GetDecimal("AdjustedRegularhours"));
            LoadProperty(AdjustOverTimeHoursProperty, reader.GetDecimal("Adjustedovertimehours"));
            LoadProperty(ResourceIdProperty, reader.GetGuid("Resourceid"));
            LoadProperty(AdjustRegularDaysProperty, reader.GetNullableDecimal("AdjustedRegularDay"));
            LoadProperty(AdjustOvertimeDaysProperty, reader.GetNullableDecimal("AdjustedOvertimeDay"));
            LoadProperty(ConversionToDayProperty, reader.GetNullableDecimal("ConversionToDay"));
            // Parses the logged-in user id held in the global context with the Guid constructor,
            // which throws if the text is not a Guid.
            LoadProperty(PNDUnitTypeProperty, Shared.PlanningInDays.UserUnitType(new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "TIM"));
        }

        /// <summary>
        /// Inserts a new <see cref="StandardTimeEntity"/> object in the database.
        /// </summary>
        /// <exception cref="DBConcurrencyException">If the object has been changed or deleted since it was last retrieved from database.</exception>
        protected override void DataPortal_Insert()
        {
            // Opens its own connection because an insert is a root save; Child_Update and
            // Child_DeleteSelf instead use the connection passed in by the parent.
            Database db = CPUtilities.CreateDatabase();

            // Must run before the parameters are read, because both helpers rewrite PNDH* and
            // ConversionToDay. New adjustment entries use SetAdjustmentTime(true).
            if (!ReadProperty(AdjustmentStatusProperty).GetValueOrDefault())
                AdjustPlanningInDaysRegularTime();
            else
                SetAdjustmentTime(true);

            using (SqlConnection cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();

                using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "COM_AddStandardTaskTime"))
                {
                    command.Connection = cn;
                    // ReadProperty returns the raw field without authorization checks, and .Id
                    // expects StandardTaskId to be set.
                    db.AddInParameter(command, "@TaskId", DbType.Guid, ReadProperty(StandardTaskIdProperty).Id);
                    db.AddInParameter(command, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                    db.AddInParameter(command, "@BookedByResourceId", DbType.Guid, ReadProperty(BookedByIDProperty));
                    db.AddInParameter(command, "@TimeId", DbType.Guid, ReadProperty(TimeIdProperty));
                    // Insert sends DateBooked and StartTime separately; the rules use StartTime
                    // for daily totals and DateBooked for payroll lag.
                    db.AddInParameter(command, "@DateBooked", DbType.DateTime, ReadProperty(DateBookedProperty));
                    db.AddInParameter(command, "@RegHrs", DbType.Decimal, ReadProperty(PNDHRegularTimeProperty));
                    db.AddInParameter(command, "@OTHrs", DbType.Decimal, ReadProperty(PNDHOverTimeProperty));
                    db.AddInParameter(command, "@StartTime", DbType.DateTime, ReadProperty(StartTimeProperty));
                    // Sent even when it is Guid.Empty, which is what a non-negative entry carries.
                    db.AddInParameter(command, "@NegTimeParent", DbType.Guid, ReadProperty(NegativeTimeParentProperty));
                    db.AddInParameter(command, "@AdjTimeStatus", DbType.Boolean, ReadProperty(AdjustmentStatusProperty));
                    db.AddInParameter(command, "@NegTimeStatus", DbType.String, ReadProperty(NegativeTimeStatusProperty));
                    db.AddInParameter(command, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                    // Carries the ConversionToDay value just recomputed by the helper above.
                    db.AddInParameter(command, "@ConvToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));

                    // The procedure's row count is not checked, so a failed insert surfaces only
                    // as an exception from the database.
                    command.ExecuteNonQuery();
                }
                // update child object(s)
                FieldManager.UpdateChildren(cn);
            }
        }

        /// <summary>
        /// Updates in the database all changes made to the <see cref="StandardTimeEntity"/> object.
        /// </summary>
        protected void Child_Update(System.Data.SqlClient.SqlConnection connection)
        {
            // Uses the caller's connection, so this update takes part in whatever the parent has
            // already opened.
            Database db = CPUtilities.CreateDatabase();

            // Existing adjustment entries use SetAdjustmentTime(false), which fills the
            // Adjust*Hours fields sent below, while normal entries refresh their hour values from
            // days.
            if (!ReadProperty(AdjustmentStatusProperty).GetValueOrDefault())
                AdjustPlanningInDaysRegularTime();
            else
                SetAdjustmentTime(false);

            // The update procedure receives no task id, so the row is located by TimeId alone.
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "COM_UpdateStandardTimeByTimeId"))
            {
                command.Connection = connection;
                db.AddInParameter(command, "@TimeId", DbType.Guid, ReadProperty(TimeIdProperty));
                // The resource id of the entry is sent as the updater, not BookedByID or the
                // logged-in user.
                db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(ResourceIdProperty));
                db.AddInParameter(command, "@Date", DbType.DateTime, ReadProperty(DateBookedProperty));
                db.AddInParameter(command, "@RegHrs", DbType.Decimal, ReadProperty(PNDHRegularTimeProperty));
                db.AddInParameter(command, "@OTHrs", DbType.Decimal, ReadProperty(PNDHOverTimeProperty));
                db.AddInParameter(command, "@StartTime", DbType.DateTime, ReadProperty(StartTimeProperty));
                // Sent only on update; DataPortal_Insert does not pass the adjusted hours.
                db.AddInParameter(command, "@AdjRegHrs", DbType.Decimal, ReadProperty(AdjustRegularHoursProperty));
                db.AddInParameter(command, "@AdjOTHrs", DbType.Decimal, ReadProperty(AdjustOverTimeHoursProperty));
                db.AddInParameter(command, "@AdjStatus", DbType.Boolean, ReadProperty(AdjustmentStatusProperty));
                db.AddInParameter(command, "@NegTimeStatus", DbType.String, ReadProperty(NegativeTimeStatusProperty));
                db.AddInParameter(command, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                db.AddInParameter(command, "@ConvToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));

                command.ExecuteNonQuery();
            }

            // Updates child objects on the same connection after the entry itself.
            FieldManager.UpdateChildren(connection);
        }

        /// <summary>
        /// Self deletes the <see cref="StandardTimeEntity"/> object from database.
        /// </summary>
        protected void Child_DeleteSelf(System.Data.SqlClient.SqlConnection connection)
        {
            // Deletes by TimeId only, using the connection supplied by the caller.
            Database db = CPUtilities.CreateDatabase();
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db,
                                                                        "DeleteStandardTimeByTimeId"))
            {
                command.Connection = connection;
                db.AddInParameter(command, "@TimeId", DbType.Guid, ReadProperty(TimeIdProperty));
                command.ExecuteNonQuery();
            }
        }
        #endregion
        #region Criteria 

        /// <summary>
        /// Criteria for Delete Command 
        /// </summary>
        [Serializable()]
        protected internal class CriteriaDeleteStandardTime : CPCriteriaBase<CriteriaDeleteStandardTime>
        {
            /// <summary>
            /// Registered so the criteria can carry the TimeId across the data portal.
            /// </summary>
            public static readonly PropertyInfo<Guid> TimeIDProperty = RegisterProperty<Guid>(c => c.TimeID);
            internal Guid TimeID
            {
                get { return ReadProperty(TimeIDProperty); }
                set { LoadProperty(TimeIDProperty, value); }
            }

            /// <summary>
            /// Leaves TimeID at Guid.Empty; the other constructor sets it.
            /// </summary>
            internal CriteriaDeleteStandardTime()
            { /* require use of factory methods */ }
            internal CriteriaDeleteStandardTime(Guid timeid)
            {
                TimeID = timeid;
            }
        }
        #endregion
             

        #region Methods
        /// <summary>
        /// Deletes the <see cref="StandardTimeEntity"/> object from the database.
        /// </summary>
        protected void DataPortal_Delete(CriteriaDeleteStandardTime criteria)
        {
            // setting the object data that needs to be deleted...
            LoadProperty(TimeIdProperty, criteria.TimeID);

            // Opens its own connection, loads TimeId from the criteria, then reuses
            // Child_DeleteSelf so both delete paths share one procedure call.
            using (SqlConnection cn = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                cn.Open();

                Child_DeleteSelf(cn);

                // update child object(s)
                FieldManager.UpdateChildren(cn);

                // The using block would dispose the connection anyway; the explicit Close only
                // ends it a little earlier.
                cn.Close();
            }
        }

        /// <summary>
        /// Works out the hour values for an adjustment entry. New records fill PNDH* (the insert
        /// parameters), while existing records fill Adjust*Hours (the update parameters).
        /// SetProperty is used, so property rules and change notifications fire for the converted
        /// values.
        /// </summary>
        private void SetAdjustmentTime(bool isNewRecord)
        {
            var ResourceId = ReadProperty(ResourceIdProperty);

            // With no resource there is no conversion factor or unit type, so every value is left
            // as entered.
            if (ResourceId == System.Guid.Empty)
                return;

            // The conversion factor is stored on the entry so the saved row records which factor
            // produced the hours.
            decimal conversionToDay = Shared.PlanningInDays.GetConversionToDay(ResourceId);
            SetProperty(ConversionToDayProperty, conversionToDay);

            if (isNewRecord)
            {
                // A negative-time parent means the adjustment amounts are in the Adjust* fields.
                // Example: AdjustRegularDays 0.5 with factor 8 gives PNDHRegularTime 4 for a
                // day-unit resource.
                if (ReadProperty(NegativeTimeParentProperty) != System.Guid.Empty)
                {
                    if (Shared.PlanningInDays.UserUnitType(ResourceId, ServiceArea.Timesheet) == Shared.PlanningInDays.Day)
                    {
                        SetProperty(PNDHRegularTimeProperty, ReadProperty(AdjustRegularDaysProperty).GetValueOrDefault() * conversionToDay);
                        SetProperty(PNDHOverTimeProperty, ReadProperty(AdjustOvertimeDaysProperty).GetValueOrDefault() * conversionToDay);
                    }
                    else
                    {
                        // Hour-unit resources copy the adjusted hours unchanged into the fields
                        // that insert sends.
                        SetProperty(PNDHRegularTimeProperty, ReadProperty(AdjustRegularHoursProperty));
                        SetProperty(PNDHOverTimeProperty, ReadProperty(AdjustOverTimeHoursProperty));
                    }
                }
                else
                {
                    // Without a parent, day-unit resources convert their entered days as normal
                    // entries do, and hour-unit resources keep the hours as entered.
                    if (Shared.PlanningInDays.UserUnitType(ResourceId, ServiceArea.Timesheet) == Shared.PlanningInDays.Day)
                    {
                        SetProperty(PNDHRegularTimeProperty, ReadProperty(PNDDRegularTimeProperty).GetValueOrDefault() * conversionToDay);
                        SetProperty(PNDHOverTimeProperty, ReadProperty(PNDDOverTimeProperty).GetValueOrDefault() * conversionToDay);
                    }
                }
            }
            else
            {
                // On update, day-unit resources recompute adjusted hours from adjusted days; null
                // days yield 0 hours. Example: 1.25 days × 8 = 10 hours.
                if (Shared.PlanningInDays.UserUnitType(ResourceId, ServiceArea.Timesheet) == Shared.PlanningInDays.Day)
                {
                    SetProperty(AdjustRegularHoursProperty, ReadProperty(AdjustRegularDaysProperty).GetValueOrDefault() * conversionToDay);
                    SetProperty(AdjustOverTimeHoursProperty, ReadProperty(AdjustOvertimeDaysProperty).GetValueOrDefault() * conversionToDay);
                }
                else
                {
                    // Writes the current values back, so hour-unit entries keep their adjusted
                    // hours as entered.
                    SetProperty(AdjustRegularHoursProperty, ReadProperty(AdjustRegularHoursProperty));
                    SetProperty(AdjustOverTimeHoursProperty, ReadProperty(AdjustOverTimeHoursProperty));
                }
            }
        }

        /// <summary>
        /// Converts entered days into the hour fields that the save procedures receive, for
        /// non-adjustment entries of day-unit resources.
        /// </summary>
        private void AdjustPlanningInDaysRegularTime()
        {
            var ResourceId = ReadProperty(ResourceIdProperty);

            if (ResourceId == System.Guid.Empty)
                return;

            // ConversionToDay is refreshed for every resource, including external clients and
            // hour-unit resources whose hours are not converted.
            decimal conversionToDay = Shared.PlanningInDays.GetConversionToDay(ResourceId);
            SetProperty(ConversionToDayProperty, conversionToDay);

            // External clients are excluded here, unlike in SetAdjustmentTime. Example: 1.5
            // regular days with factor 7.5 becomes 11.25 regular hours; null overtime days become
            // 0 hours.
            if (!ReadProperty(ExternalClientProperty) && Shared.PlanningInDays.UserUnitType(ResourceId, ServiceArea.Timesheet) == Shared.PlanningInDays.Day)
            {
                SetProperty(PNDHRegularTimeProperty, ReadProperty(PNDDRegularTimeProperty).GetValueOrDefault() * conversionToDay);
                SetProperty(PNDHOverTimeProperty, ReadProperty(PNDDOverTimeProperty).GetValueOrDefault() * conversionToDay);
            }
        }

        #endregion
    }
}
