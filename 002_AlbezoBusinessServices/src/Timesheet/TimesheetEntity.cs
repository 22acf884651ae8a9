/*
 * Holds one resource's timesheet for a period: five child time lists plus the status and figures
 * that a submission returns. GetTimesheet checks who may open the sheet, then DataPortal_Fetch
 * loads the lists from one stored procedure and runs the registered rules. NewTimesheet goes
 * through DataPortal_Create instead. The submit rules added in AddRules each ask TimesheetCommand
 * about the resource and period and turn what it finds into page-content error messages. Saving a
 * new object runs DataPortal_Insert, which calls COM_SubmitTime, maps its return code onto
 * SubmissionStatus and then saves the children. Saving a fetched object runs DataPortal_Update,
 * which only saves the children.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Csla;
using Csla.Core;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Rules;
using System.Collections.Generic;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Shared;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Diagnostics.CodeAnalysis;
using System.Security.Cryptography;
namespace Albezo.BusinessServices.Timesheet
{
    #region Object Declaration

    [Serializable()]
    public partial class TimesheetEntity : CPBusinessBase<TimesheetEntity>, IMetadata
    {
        #region       Enumerations

        public enum SubmissionStatus
        {
            SubmitSuccess = 0,
            TimeAlreadySubmitBetweenStartEndDate = 1,
            TimeBookingNotSubmittedBeforePeriod = 2,
            HasNotBookedTimeMoreThan1Week = 3,
            TotalHrsNotMeetCertHours = 4,
            FailedNonWorkingDaysValidation = 5,
            TimeEntriesBeyondPayrollLag = 6,
            NoTimeBookingForWeek = 7,
            TimeRecordsInClosePeriods = 8,
            FailedTimesheetRestrictionValidation = 9,
            TotalHrsNotMeetMonthEndCertHours = 10,
            // Statuses the API's SubmitTimes maps to its own error codes.
            TimeMissing = 11,
            TimeRejected = 12,
            NonTimeRejected = 13,
            NonTimeMissing = 14,
            NonTimeReservation = 15,
            NonTimePaidTimeOff = 16,
            InEditMustPostOrReset = 17,
            TimeApprovedAndLocked = 18,
            HardLockBoundaryExceeded = 19,
        }

        #endregion

        #region "Properties"

        /// <summary>
        /// DataPortal_Create loads this from its criteria value; DataPortal_Fetch does not set it.
        /// </summary>
        public static readonly PropertyInfo<Guid> TimesheetIdProperty = RegisterProperty<Guid>(p => p.TimesheetId);
        public Guid TimesheetId
        {
            get { return GetProperty(TimesheetIdProperty); }
            set { SetProperty(TimesheetIdProperty, value); }
        }

        /// <summary>
        /// CreatedOn, CreatedBy, UpdatedOn and UpdatedBy have getters only. They can change only
        /// through LoadProperty inside the class.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
        }

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
        }

        public static readonly PropertyInfo<Guid> ResourceIDProperty = RegisterProperty<Guid>(c => c.ResourceID);
        public Guid ResourceID
        {
            get { return GetProperty(ResourceIDProperty); }
            set { SetProperty(ResourceIDProperty, value); }
        }

        /// <summary>
        /// Every submit rule and DataPortal_Insert use StartDate as the first day of the period.
        /// They use it to derive an end date when none was given.
        /// </summary>
        public static readonly PropertyInfo<DateTime> StartDateProperty = RegisterProperty<DateTime>(c => c.StartDate);
        public DateTime StartDate
        {
            get
            {
                return GetProperty(StartDateProperty);
            }
            set
            {
                SetProperty(StartDateProperty, value);
            }
        }

        /// <summary>
        /// A value equal to DateTime.MinValue, the default of an unset DateTime, counts as no end
        /// date. The rules and DataPortal_Insert then derive the end from StartDate instead.
        /// </summary>
        public static readonly PropertyInfo<DateTime> EndDateProperty = RegisterProperty<DateTime>(c => c.EndDate);
        public DateTime EndDate
        {
            get { return GetProperty(EndDateProperty); }
            set { SetProperty(EndDateProperty, value); }
        }

        public static readonly PropertyInfo<SubmissionStatus> ReturnCodeProperty = RegisterProperty<SubmissionStatus>(c => c.ReturnCode);
        public SubmissionStatus ReturnCode
        {
            get { return GetProperty(ReturnCodeProperty); }
            set { SetProperty(ReturnCodeProperty, value); }
        }


        public static readonly PropertyInfo<string> CertificationCycleProperty = RegisterProperty<string>(c => c.CertificationCycle);
        public string CertificationCycle
        {
            get { return GetProperty(CertificationCycleProperty); }
            set { SetProperty(CertificationCycleProperty, value); }
        }


        /// <summary>
        /// Loaded for return codes 4 and 10 and on success. The procedure returns a double output,
        /// which is converted to decimal here.
        /// </summary>
        public static readonly PropertyInfo<decimal> CertificationValuesProperty = RegisterProperty<decimal>(c => c.CertificationValues);
        public decimal CertificationValues
        {
            get { return GetProperty(CertificationValuesProperty); }
            set { SetProperty(CertificationValuesProperty, value); }
        }

        public static readonly PropertyInfo<DateTime> SubmissionDateProperty = RegisterProperty<DateTime>(c => c.SubmissionDate);
        public DateTime SubmissionDate
        {
            get { return GetProperty(SubmissionDateProperty); }
            set { SetProperty(SubmissionDateProperty, value); }
        }


        public static readonly PropertyInfo<decimal> SubmissionValuesProperty = RegisterProperty<decimal>(c => c.SubmissionValues);
        public decimal SubmissionValues
        {
            get { return GetProperty(SubmissionValuesProperty); }
            set { SetProperty(SubmissionValuesProperty, value); }
        }

        public static readonly PropertyInfo<DateTime> LastPaydateProperty = RegisterProperty<DateTime>(c => c.LastPaydate);
        public DateTime LastPaydate
        {
            get { return GetProperty(LastPaydateProperty); }
            set { SetProperty(LastPaydateProperty, value); }
        }

        public static readonly PropertyInfo<bool> ApproverExistsProperty = RegisterProperty<bool>(c => c.ApproverExists);
        public bool ApproverExists
        {
            get { return GetProperty(ApproverExistsProperty); }
            set { SetProperty(ApproverExistsProperty, value); }
        }

        public static readonly PropertyInfo<string> ProjectIDProperty = RegisterProperty<string>(c => c.ProjectID);
        public string ProjectID
        {
            get { return GetProperty(ProjectIDProperty); }
            set { SetProperty(ProjectIDProperty, value); }
        }


        public static readonly PropertyInfo<DateTime> OpenDateProperty = RegisterProperty<DateTime>(c => c.OpenDate);
        public DateTime OpenDate
        {
            get { return GetProperty(OpenDateProperty); }
            set { SetProperty(OpenDateProperty, value); }
        }


        /// <summary>
        /// The five child lists have getters only. InitializeLists fills them with empty lists,
        /// then DataPortal_Fetch replaces them with lists read from the reader's result sets, in
        /// the same order as they are declared here.
        /// </summary>
        public static readonly PropertyInfo<TimeEntityList> TimesProperty = RegisterProperty<TimeEntityList>(c => c.Times);
        public TimeEntityList Times
        {
            get { return GetProperty(TimesProperty); }
        }

        public static readonly PropertyInfo<StandardTimeEntityList> StandardTimesProperty = RegisterProperty<StandardTimeEntityList>(c => c.StandardTimes);
        public StandardTimeEntityList StandardTimes
        {
            get { return GetProperty(StandardTimesProperty); }
        }

        public static readonly PropertyInfo<RequestTimeEntityList> RequestTimesProperty = RegisterProperty<RequestTimeEntityList>(c => c.RequestTimes);
        public RequestTimeEntityList RequestTimes
        {
            get { return GetProperty(RequestTimesProperty); }
        }
        public static readonly PropertyInfo<TaskTimeEntityList> TaskTimesProperty = RegisterProperty<TaskTimeEntityList>(c => c.TaskTimes);
        public TaskTimeEntityList TaskTimes
        {
            get { return GetProperty(TaskTimesProperty); }
        }
        public static readonly PropertyInfo<TaskStandardTimeEntityList> TaskStandardTimesProperty = RegisterProperty<TaskStandardTimeEntityList>(c => c.TaskStandardTimes);
        public TaskStandardTimeEntityList TaskStandardTimes
        {
            get { return GetProperty(TaskStandardTimesProperty); }
        }

        /// <summary>
        /// Builds a new MetadataCache on every read and asks it for the "TimeEntity" entry, so each
        /// read goes through a fresh cache object.
        /// </summary>
        public MetaDataEntityList MetaData
        {
            get
            {
                return new MetadataCache().Get("TimeEntity");
            }
        }
        #endregion

        #region BusinessRules

        /// <summary>
        /// One command call loads page content for the three ids and the metadata for this type,
        /// and AddRules receives both. CSLA runs this once per type, so the rules registered here
        /// apply to every TimesheetEntity instance.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            MobileList<string> pageContentIds = new MobileList<string> { "70948", "96500", "95408" };

            var businessRules = BusinessRulesLoaderCommand.Execute(pageContentIds, nameof(TimesheetEntity));

            AddRules(businessRules.PageContent, businessRules.MetaData);
        }

        /// <summary>
        /// Metadata field rules are added whenever metadata came back. The six submit checks are
        /// added only when page content was returned, so a null page-content list leaves just the
        /// field rules. Each negative number is passed to its rule as the API error code.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)//For Metadata Fields
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }

            if (pc != null)
            {
                // The checks are registered in this order. The restriction rule sets its own error
                // code in its constructor, so it takes no arguments here.
                BusinessRules.AddRule(new TimesheetEntity.ValidateLockedTasksBeforeSubmit(null, string.Empty, -540));
                BusinessRules.AddRule(new TimesheetEntity.ValidateProjectsBeforeSubmit(null, string.Empty, -541));
                BusinessRules.AddRule(new TimesheetEntity.ValidateAllowToSubmitRequestTime(null, string.Empty, -577));
                BusinessRules.AddRule(new TimesheetEntity.ValidateAllowToSubmitTimesheet(null, string.Empty, -548));
                BusinessRules.AddRule(new TimesheetEntity.ValidateSubmitTimesheetRestrictionRule());
                BusinessRules.AddRule(new TimesheetEntity.ValidateTimeAdjustmentsBeforeSubmit(null, string.Empty, -589));
            }
        }

        private class ValidateSubmitTime : CPBusinessRule
        {

            public ValidateSubmitTime(IPropertyInfo primaryProperty)
                : base(primaryProperty, string.Empty, string.Empty, 0)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
            }
        }

        /// <summary>
        /// Reports an error when locked tasks are found for the submitted timesheet period.
        /// </summary>
        private class ValidateLockedTasksBeforeSubmit : CPBusinessRule
        {
            public ValidateLockedTasksBeforeSubmit(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) :
                base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
            }
            /// <summary>
            /// Runs only when ResourceID is not empty, so a newly created timesheet skips the
            /// database check. The locked-task command returns the task names it found in
            /// OutputField, and those names are inserted into the message for page content 96500.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                TimesheetEntity target = (TimesheetEntity)context.Target;

                if (target.ResourceID != null && target.ResourceID != Guid.Empty)
                {

                    PageContentNameValueList pc = PageContentNameValueList.GetStrings("96500");

                    System.DateTime endDate = target.EndDate;
                    if (endDate.CompareTo(System.DateTime.MinValue) == 0)
                    {
                        // Fallback period end: StartDate's day plus 6 days at 23:59:59. For
                        // example, a Monday start ends on the following Sunday at 23:59:59, and
                        // any time of day on StartDate is dropped by .Date first.
                        endDate = target.StartDate.Date.AddDays(6).AddHours(23).AddMinutes(59).AddSeconds(59);
                    }
                    var checkLockedTasks = TimesheetCommand.CheckLockedTasksBeforeSubmit(target.ResourceID, target.StartDate, endDate);
                    string lockedtasksname = checkLockedTasks.OutputField;

                    if (checkLockedTasks.Found)
                    {
                        context.AddErrorResult(pc.GetPageContentValue("96500", lockedtasksname));
                    }
                }
            }
        }

        /// <summary>
        /// Reports an error when the project check finds a problem for the submitted timesheet period.
        /// </summary>
        private class ValidateProjectsBeforeSubmit : CPBusinessRule
        {
            public ValidateProjectsBeforeSubmit(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) :
                base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
            }
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                TimesheetEntity target = (TimesheetEntity)context.Target;

                if (target.ResourceID != null && target.ResourceID != Guid.Empty)
                {
                    PageContentNameValueList pc = PageContentNameValueList.GetStrings("95408");

                    System.DateTime endDate = target.EndDate;
                    if (endDate.CompareTo(System.DateTime.MinValue) == 0)
                    {
                        endDate = target.StartDate.Date.AddDays(6).AddHours(23).AddMinutes(59).AddSeconds(59);
                    }

                    // Same period handling as the locked-task check. The project command's
                    // OutputField is inserted into the message for page content 95408.
                    var output = TimesheetCommand.CheckProjectsBeforeSubmit(target.ResourceID, target.StartDate, endDate);
                    if (output.Found)
                    {
                        context.AddErrorResult(pc.GetPageContentValue("95408", output.OutputField));
                    }
                }
            }
        }

        /// <summary>
        /// Reports an error when request time in the submitted period may not be submitted.
        /// </summary>
        private class ValidateAllowToSubmitRequestTime : CPBusinessRule
        {

            public ValidateAllowToSubmitRequestTime(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) :
                base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {

            }
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                TimesheetEntity target = (TimesheetEntity)context.Target;

                if (target.ResourceID != null && target.ResourceID != Guid.Empty)
                {
                    PageContentNameValueList pc = PageContentNameValueList.GetStrings("70948");

                    System.DateTime endDate = target.EndDate;
                    if (endDate.CompareTo(System.DateTime.MinValue) == 0)
                    {
                        endDate = target.StartDate.Date.AddDays(6).AddHours(23).AddMinutes(59).AddSeconds(59);
                    }

                    // The request-time command's OutputField is inserted into the message for page
                    // content 70948 when Found is set.
                    var output = TimesheetCommand.AllowToSubmitRequestTime(target.ResourceID, target.StartDate, endDate);
                    if (output.Found)
                    {
                        context.AddErrorResult(pc.GetPageContentValue("70948", output.OutputField));
                    }
                }
            }
        }

        /// <summary>
        /// Only the resource itself, an external client or a user with the CTA feature may submit the timesheet.
        /// </summary>
        private class ValidateAllowToSubmitTimesheet : CPBusinessRule
        {
            public ValidateAllowToSubmitTimesheet(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) :
                base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {

            }
            /// <summary>
            /// Unlike the other submit checks, this one makes no TimesheetCommand call. It compares
            /// the resource with the logged-in user and checks their features.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                TimesheetEntity target = (TimesheetEntity)context.Target;

                if (target.ResourceID != null && target.ResourceID != Guid.Empty)
                {
                    // The logged-in user id comes from GlobalContext as a string. A value that is
                    // not a Guid string makes the Guid constructor throw instead of adding a rule
                    // error.
                    var loggedInUserId = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());
                    // The resource's own submission and an external client pass straight through.
                    // Anyone else needs the CTA feature through CPFeatures, or a fixed English
                    // error is added.
                    if (target.ResourceID != loggedInUserId && !target.ExternalClient)
                    {
                        if (!CPFeatures.CheckFeature(loggedInUserId, "CTA", false, true))
                        {
                            context.AddErrorResult("You are not authorized to submit time for this resource.");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// If there is any adjustments on the timesheet, it should not allow to submit the timesheet
        /// </summary>
        private class ValidateTimeAdjustmentsBeforeSubmit : CPBusinessRule
        {
            public ValidateTimeAdjustmentsBeforeSubmit(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) :
                base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {

            }
            /// <summary>
            /// Uses the same derived period as the other submit checks and adds an error when the
            /// adjustment command reports Found.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                TimesheetEntity target = (TimesheetEntity)context.Target;

                if (target.ResourceID != null && target.ResourceID != Guid.Empty)
                {
                    // Reads page content 78292 on its own here rather than through the ids loaded
                    // in AddBusinessRules.
                    PageContentNameValueList pc = PageContentNameValueList.GetStrings("78292");

                    System.DateTime endDate = target.EndDate;
                    if (endDate.CompareTo(System.DateTime.MinValue) == 0)
                    {
                        endDate = target.StartDate.Date.AddDays(6).AddHours(23).AddMinutes(59).AddSeconds(59);
                    }

                    var output = TimesheetCommand.CheckTimeAdjustmentsBeforeSubmit(target.ResourceID, target.StartDate, endDate);
                    if (output.Found)
                    {
                        // The message takes no argument, so the command's output fields do not
                        // appear in it.
                        context.AddErrorResult(pc.GetPageContentValue("78292"));
                    }
                }
            }
        }

        private class IsValidResourceId : CPBusinessRule
        {

            public IsValidResourceId(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) :
                base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {

            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                TimesheetEntity target = (TimesheetEntity)context.Target;

                if (target.ResourceID == Guid.Empty)
                {
                    context.AddErrorResult("ResourceId is not valid.");
                }

            }
        }

        /// <summary>
        /// Reports every non-empty error returned by the submit time restriction check, when time entry restrictions are enabled.
        /// </summary>
        private class ValidateSubmitTimesheetRestrictionRule : CPBusinessRule
        {
            public ValidateSubmitTimesheetRestrictionRule() :
                base(null, string.Empty, string.Empty, -587)
            { }
            /// <summary>
            /// The server setting is read before anything else. When restrictions are off, the rule
            /// returns without touching the resource or the database.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                ServerSettingsInfo serverInfo = ServerSettingsInfo.GetServerSettingsInfo();
                if (!serverInfo.TimeEntryRestrictionsEnabled)
                {
                    return;//if Timesheet restriction is not enable, no need to execute the procedure.
                }
                else
                {

                    TimesheetEntity target = (TimesheetEntity)context.Target;

                    if (target.ResourceID == Guid.Empty)
                    {
                        return;
                    }

                    // All six messages are loaded in one call, since any subset of them may be
                    // needed below.
                    PageContentNameValueList pc = PageContentNameValueList.GetStrings(new int[] {
                77115, 77116, 77117,
 77118, 77119, 77120,
                       });


                    System.DateTime endDate = target.EndDate;
                    if (endDate.CompareTo(System.DateTime.MinValue) == 0)
                    {
                        endDate = target.StartDate.Date.AddDays(6).AddHours(23).AddMinutes(59).AddSeconds(59);
                    }

                    var output = TimesheetCommand.GetSubmitTimeRestriction(target.ResourceID, target.StartDate, endDate);


                    // The error list is read by position, so it must hold at least six entries.
                    // Each non-empty entry is paired with a message: index 4 with 77115, 5 with
                    // 77118, 2 with 77116, 3 with 77119, 0 with 77117 and 1 with 77120. Errors are
                    // added in that order, not in index order, and empty or null entries add
                    // nothing.
                    var strErrors1 = output.TimesheetSubmitRestrictionErrors[0];
                    var strErrors2 = output.TimesheetSubmitRestrictionErrors[1];
                    var strErrors3 = output.TimesheetSubmitRestrictionErrors[2];
                    var strErrors4 = output.TimesheetSubmitRestrictionErrors[3];
                    var strErrors5 = output.TimesheetSubmitRestrictionErrors[4];
                    var strErrors6 = output.TimesheetSubmitRestrictionErrors[5];
                    if (!string.IsNullOrEmpty(strErrors5))
                    {
                        context.AddErrorResult(pc.GetPageContentValue(77115, strErrors5));
                    }
                    if (!string.IsNullOrEmpty(strErrors6))
                    {
                        context.AddErrorResult(pc.GetPageContentValue(77118, strErrors6));
                    }
                    if (!string.IsNullOrEmpty(strErrors3))
                    {
                        context.AddErrorResult(pc.GetPageContentValue(77116, strErrors3));
                    }
                    if (!string.IsNullOrEmpty(strErrors4))
                    {
                        context.AddErrorResult(pc.GetPageContentValue(77119, strErrors4));
                    }
                    if (!string.IsNullOrEmpty(strErrors1))
                    {
                        context.AddErrorResult(pc.GetPageContentValue(77117, strErrors1));
                    }
                    if (!string.IsNullOrEmpty(strErrors2))
                    {
                        context.AddErrorResult(pc.GetPageContentValue(77120, strErrors2));
                    }
                }
            }
        }

        #endregion

        #region "Factory Methods"

        /// <summary>
        /// Turns off CSLA's IEditableObject support, so data binding's BeginEdit and CancelEdit do
        /// not snapshot or roll back this object.
        /// </summary>
        public TimesheetEntity()
        {
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Creates through the data portal with a fresh Guid, which DataPortal_Create stores as
        /// TimesheetId. The overload below takes the id from the caller instead.
        /// </summary>
        public static TimesheetEntity NewTimesheet()
        {
            return DataPortal.Create<TimesheetEntity>(new SingleCriteria<TimesheetEntity, Guid>(Guid.NewGuid()));
        }

        public static TimesheetEntity NewTimesheet(Guid newTimesheetEntityId)
        {
            return DataPortal.Create<TimesheetEntity>(new SingleCriteria<TimesheetEntity, Guid>(newTimesheetEntityId));
        }

        /// <summary>
        /// Only the resource, an external client or a user with the CTA feature may fetch. Anyone
        /// else gets a SecurityException whose message is "-548", the same code that
        /// ValidateAllowToSubmitTimesheet carries.
        /// </summary>
        public static TimesheetEntity GetTimesheet(Guid resourceId, DateTime startDate, DateTime endDate, Guid timeid, bool externalClient = false, bool suppressRuleCheck = false)
        {
            // Must be either CTA or their own timesheet
            Guid loggedInUserId = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            if (resourceId != loggedInUserId && !externalClient)
            {
                if (!CPFeatures.CheckFeature(loggedInUserId, "CTA", false, true))
                {
                    throw new System.Security.SecurityException("-548");
                }
            }

            // suppressRuleCheck travels in the criteria to the first three child lists loaded in
            // DataPortal_Fetch.
            return DataPortal.Fetch<TimesheetEntity>(new CriteriaGetTimesheet(resourceId, startDate, endDate, timeid, suppressRuleCheck));
        }

        #endregion

        #region "Static Methods"

        /// <summary>
        /// Returns 0 when the request time was deleted or updated. Otherwise it returns the first
        /// non-zero OutputNumeric, from either the access check or the unsubmitted check, and no
        /// later step runs.
        /// </summary>
        public static int DeleteRequestTime(Guid timeId, bool externalClient = false)
        {
            int status = 0;

            // Check we have access
            status = TimesheetCommand.AccessCheckTime(timeId, TimesheetCommand.TimeType.RequestTime, externalClient).OutputNumeric;

            if (status == 0)
            {
                // Check it is the last submission of time.
                status = TimesheetCommand.IsUnsubmittedRequestTime(timeId).OutputNumeric;
                if (status == 0)
                {
                    // When this finds a match, the record is kept and UpdateRequestTime is called
                    // with the logged-in user; only when nothing is found is the request time
                    // deleted.
                    var item = TimesheetCommand.AllowDeleteRequestTime(timeId);

                    if (!item.Found)
                    {
                        DataPortal.Delete<RequestTimeEntity>(new RequestTimeEntity.CriteriaDeleteRequest(timeId));
                    }
                    else
                    {
                        TimesheetCommand.UpdateRequestTime(timeId, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    }

                }
            }

            return status;

        }

        /// <summary>
        /// Uses the same two status checks as DeleteRequestTime. A standard time that passes both
        /// is deleted outright, with no update path.
        /// </summary>
        public static int DeleteStandardTime(Guid timeId, bool externalClient = false)
        {
            int status = 0;

            // Check we have access
            status = TimesheetCommand.AccessCheckTime(timeId, TimesheetCommand.TimeType.StandardTime, externalClient).OutputNumeric;

            if (status == 0)
            {
                // Check it is the last submission of time.
                status = TimesheetCommand.IsUnsubmittedStandardTime(timeId).OutputNumeric;
                if (status == 0)
                {
                    DataPortal.Delete<StandardTimeEntity>(new StandardTimeEntity.CriteriaDeleteStandardTime(timeId));
                }
            }

            return status;

        }

        /// <summary>
        /// Returns TimeEntity.DeleteTime's status unchanged.
        /// </summary>
        public static int DeleteTime(Guid timeId, bool externalClient = false)
        {
            return TimeEntity.DeleteTime(timeId, externalClient);
        }

        #endregion

        #region "Private/Protected Methods"

        /// <summary>
        /// Gives all five child properties empty lists, so the lists exist before rules run in
        /// DataPortal_Create and before DataPortal_Fetch replaces them.
        /// </summary>
        protected void InitializeLists()
        {
            LoadProperty(TimesProperty, TimeEntityList.NewList());
            LoadProperty(StandardTimesProperty, StandardTimeEntityList.NewList());
            LoadProperty(RequestTimesProperty, RequestTimeEntityList.NewList());
            LoadProperty(TaskTimesProperty, TaskTimeEntityList.NewList());
            LoadProperty(TaskStandardTimesProperty, TaskStandardTimeEntityList.NewList());
        }

        #endregion

        #region "Data Access"

        /// <summary>
        /// Identity fields and lists are set up before the id is loaded and the rules are checked.
        /// ResourceID is empty at this point, so the resource-based rules return at once, although
        /// the restriction rule still reads the server settings first.
        /// </summary>
        protected void DataPortal_Create(SingleCriteria<TimesheetEntity, Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(TimesheetIdProperty, criteria.Value);

            BusinessRules.CheckRules();
        }


        /// <summary>
        /// Lists and identity fields are reset first, then filled from the stored procedure, and
        /// the rules are checked last.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetTimesheet criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            SqlDatabase cpdb = CPUtilities.CreateDatabase();

            using (var stp = CPUtilities.GetStoredProcCommand(cpdb, "daTimesheetEdit_GetPK"))
            {
                cpdb.AddInParameter(stp, "@ResourceID", System.Data.DbType.Guid, criteria.ResourceId);
                cpdb.AddInParameter(stp, "@StartDate", System.Data.DbType.DateTime, criteria.StartDate);
                cpdb.AddInParameter(stp, "@EndDate", System.Data.DbType.DateTime, criteria.EndDate);
                cpdb.AddInParameter(stp, "@TimeID", System.Data.DbType.Guid, criteria.TimeID);
                // The logged-in user is sent as the time booker, along with the resource, the
                // period and the time id from the criteria.
                cpdb.AddInParameter(stp, "@TimeBookerId", System.Data.DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                // The procedure returns five result sets: times, standard times, request times,
                // task times, then task standard times. NextResult moves from one to the next, so
                // this order must match the procedure's output.
                using (var dr = new CPSafeDataReader(cpdb.ExecuteReader(stp)))
                {
                    LoadProperty(TimesProperty, TimeEntityList.GetList(dr, criteria.SuppressRuleCheck));
                    dr.NextResult();
                    LoadProperty(StandardTimesProperty, StandardTimeEntityList.GetList(dr, criteria.SuppressRuleCheck));
                    dr.NextResult();
                    LoadProperty(RequestTimesProperty, RequestTimeEntityList.GetList(dr, criteria.SuppressRuleCheck));
                    dr.NextResult();

                    // The two task lists are read without the SuppressRuleCheck flag.
                    LoadProperty(TaskTimesProperty, TaskTimeEntityList.GetList(dr));
                    dr.NextResult();
                    LoadProperty(TaskStandardTimesProperty, TaskStandardTimeEntityList.GetList(dr));
                }
            }

            // Runs after the lists are loaded, so every registered submit check is evaluated for
            // the fetched resource and period. Each check makes its own TimesheetCommand call.
            BusinessRules.CheckRules();
        }

        protected void Fetch(CPSafeDataReader reader)
        {

        }

        /// <summary>
        /// Runs when a new timesheet is saved and performs the submission itself. Any exception is
        /// rethrown, and the connection is released by the using block.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // Unlike the rules, this default keeps StartDate's time of day. A midnight start ends
            // 6 days later at 23:59:59, but a start at 08:00 ends 7 days later at 07:59:59.
            if (this.ReadProperty(EndDateProperty).CompareTo(System.DateTime.MinValue) == 0)
            {
                LoadProperty(EndDateProperty, this.ReadProperty(StartDateProperty).AddDays(6).AddHours(23).AddMinutes(59).AddSeconds(59));
            }

            // ResourceInformation supplies the first payroll date, cycle and lag days that
            // AdjustPayroll needs. The cast requires OutputDate to hold a DateTime.
            var resInfo = ResourceInformation.GetResourceInformation(this.ReadProperty(ResourceIDProperty));

            //calculate and manually set the last payday date that is used to store in the db.
            var lastpaydate = (DateTime)TimesheetCommand.AdjustPayroll(this.ReadProperty(ResourceIDProperty), resInfo.FirstPayroll.Date, resInfo.PayrollCycle, resInfo.PayrollLagDays).OutputDate;
            // Loaded before the procedure runs, so that the stored value can be sent as
            // @LastPaydate.
            LoadProperty(LastPaydateProperty, lastpaydate);

            SqlDatabase cpdb = CPUtilities.CreateDatabase();
            using (SqlConnection cn = (SqlConnection)cpdb.CreateConnection())
            {
                cn.Open();
                try
                {
                    Guid resourceId = ReadProperty(ResourceIDProperty);
                    // The resource id is read once and reused for the cache key after the
                    // submission. All output parameters are read only after ExecuteNonQuery.
                    using (var stp = CPUtilities.GetStoredProcCommand(cpdb, "COM_SubmitTime"))
                    {
                        stp.Connection = cn;
                        cpdb.AddInParameter(stp, "@ResourceId", System.Data.DbType.Guid, resourceId);
                        cpdb.AddInParameter(stp, "@StartDate", System.Data.DbType.DateTime, this.ReadProperty(StartDateProperty));
                        cpdb.AddInParameter(stp, "@EndDate", System.Data.DbType.DateTime, this.ReadProperty(EndDateProperty));
                        cpdb.AddInParameter(stp, "@UpdatedBy", System.Data.DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
                        cpdb.AddOutParameter(stp, "@ReturnCode", System.Data.DbType.Int32, 4);
                        cpdb.AddOutParameter(stp, "@CertificationCycle", System.Data.DbType.String, 1000);
                        cpdb.AddOutParameter(stp, "@CertificationValue", System.Data.DbType.Double, 1000);
                        cpdb.AddOutParameter(stp, "@SubmissionDate", System.Data.DbType.DateTime, 100);
                        cpdb.AddOutParameter(stp, "@SubmissionValue", System.Data.DbType.Double, 1000);
                        cpdb.AddInParameter(stp, "@LastPaydate", System.Data.DbType.DateTime, ReadProperty(LastPaydateProperty));
                        cpdb.AddOutParameter(stp, "@noApprover", System.Data.DbType.Boolean, 1);
                        cpdb.AddOutParameter(stp, "@sProjectId", System.Data.DbType.String, Int32.MaxValue);
                        cpdb.AddOutParameter(stp, "@OpenDate", System.Data.DbType.DateTime, 100);
                        stp.ExecuteNonQuery();
                        this.LoadProperty<DateTime>(OpenDateProperty, Convert.ToDateTime(cpdb.GetParameterValue(stp, "@OpenDate")));

                        // Each listed code loads the status of the same number, and any code not
                        // listed, 0 included, is treated as success.
                        switch (Convert.ToInt32(cpdb.GetParameterValue(stp, "@ReturnCode")))
                        {
                            //Just do a hard coded LoadProperty as we are insert and have no data anyway
                            case 1:
                                // Codes 1, 5, 6, 7 and 9 load only the status. Codes 2 and 3 also
                                // load the submission date.
                                this.LoadProperty<SubmissionStatus>(ReturnCodeProperty, SubmissionStatus.TimeAlreadySubmitBetweenStartEndDate);
                                break;
                            case 2:
                                this.LoadProperty<SubmissionStatus>(ReturnCodeProperty, SubmissionStatus.TimeBookingNotSubmittedBeforePeriod);
                                this.LoadProperty<DateTime>(SubmissionDateProperty, Convert.ToDateTime(cpdb.GetParameterValue(stp, "@SubmissionDate")));
                                break;
                            case 3:
                                this.LoadProperty<SubmissionStatus>(ReturnCodeProperty, SubmissionStatus.HasNotBookedTimeMoreThan1Week);
                                this.LoadProperty<DateTime>(SubmissionDateProperty, Convert.ToDateTime(cpdb.GetParameterValue(stp, "@SubmissionDate")));
                                break;
                            // Codes 4 and 10 also load the submission date, the submitted value,
                            // and the certification cycle and value, so a caller can report both
                            // figures.
                            case 4:
                                this.LoadProperty<SubmissionStatus>(ReturnCodeProperty, SubmissionStatus.TotalHrsNotMeetCertHours);
                                this.LoadProperty<DateTime>(SubmissionDateProperty, Convert.ToDateTime(cpdb.GetParameterValue(stp, "@SubmissionDate")));
                                this.LoadProperty<decimal>(SubmissionValuesProperty, Convert.ToDecimal(cpdb.GetParameterValue(stp, "@SubmissionValue")));
                                this.LoadProperty<string>(CertificationCycleProperty, Convert.ToString(cpdb.GetParameterValue(stp, "@CertificationCycle")));
                                this.LoadProperty<decimal>(CertificationValuesProperty, Convert.ToDecimal(cpdb.GetParameterValue(stp, "@CertificationValue")));
                                break;
                            case 5:
                                this.LoadProperty<SubmissionStatus>(ReturnCodeProperty, SubmissionStatus.FailedNonWorkingDaysValidation);
                                break;
                            case 6:
                                this.LoadProperty<SubmissionStatus>(ReturnCodeProperty, SubmissionStatus.TimeEntriesBeyondPayrollLag);
                                break;
                            case 7:
                                this.LoadProperty<SubmissionStatus>(ReturnCodeProperty, SubmissionStatus.NoTimeBookingForWeek);
                                break;
                            // Code 8 also loads the @noApprover and @sProjectId outputs.
                            case 8:
                                this.LoadProperty<SubmissionStatus>(ReturnCodeProperty, SubmissionStatus.TimeRecordsInClosePeriods);
                                this.LoadProperty<bool>(ApproverExistsProperty, Convert.ToBoolean(cpdb.GetParameterValue(stp, "@noApprover")));
                                this.LoadProperty<string>(ProjectIDProperty, Convert.ToString(cpdb.GetParameterValue(stp, "@sProjectId")));
                                break;
                            case 9:
                                this.LoadProperty<SubmissionStatus>(ReturnCodeProperty, SubmissionStatus.FailedTimesheetRestrictionValidation);
                                break;
                            case 10:
                                this.LoadProperty<SubmissionStatus>(ReturnCodeProperty, SubmissionStatus.TotalHrsNotMeetMonthEndCertHours);
                                this.LoadProperty<DateTime>(SubmissionDateProperty, Convert.ToDateTime(cpdb.GetParameterValue(stp, "@SubmissionDate")));
                                this.LoadProperty<decimal>(SubmissionValuesProperty, Convert.ToDecimal(cpdb.GetParameterValue(stp, "@SubmissionValue")));
                                this.LoadProperty<string>(CertificationCycleProperty, Convert.ToString(cpdb.GetParameterValue(stp, "@CertificationCycle")));
                                this.LoadProperty<decimal>(CertificationValuesProperty, Convert.ToDecimal(cpdb.GetParameterValue(stp, "@CertificationValue")));
                                break;
                            // Success, or any unlisted code, loads the certification figures and
                            // the same two outputs as code 8.
                            default:
                                this.LoadProperty<SubmissionStatus>(ReturnCodeProperty, SubmissionStatus.SubmitSuccess);
                                this.LoadProperty<string>(CertificationCycleProperty, Convert.ToString(cpdb.GetParameterValue(stp, "@CertificationCycle")));
                                this.LoadProperty<decimal>(CertificationValuesProperty, Convert.ToDecimal(cpdb.GetParameterValue(stp, "@CertificationValue")));
                                this.LoadProperty<bool>(ApproverExistsProperty, Convert.ToBoolean(cpdb.GetParameterValue(stp, "@noApprover")));
                                this.LoadProperty<string>(ProjectIDProperty, Convert.ToString(cpdb.GetParameterValue(stp, "@sProjectId")));
                                break;
                        }
                    }

                    //CHILDREN UPDATES 
                    FieldManager.UpdateChildren();

                    // By this point the children have been saved even when the return code is not
                    // success, since no case stops the method. The cached resource information is
                    // then dropped so that the next read reloads it.
                    MemCache.CacheRemove($"{CacheKeys.ResInfo}{resourceId}", CacheRegion.ResInfo);

                }
                catch (Exception)
                {
                    throw;
                }
                cn.Close();
            }
        }

        /// <summary>
        /// Runs when a fetched timesheet is saved. It saves only the child lists, passes them the
        /// open connection, and does not call COM_SubmitTime.
        /// </summary>
        protected override void DataPortal_Update()
        {
            SqlDatabase cpdb = CPUtilities.CreateDatabase();
            using (SqlConnection cn = (SqlConnection)cpdb.CreateConnection())
            {
                cn.Open();

                //CHILDREN UPDATES 
                FieldManager.UpdateChildren(cn);

                cn.Close();
            }
        }

        #endregion
    }

    #endregion
}
