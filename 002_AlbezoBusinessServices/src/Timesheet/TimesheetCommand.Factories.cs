/*
 * Static factories that each build a fresh TimesheetCommand, store a command name in _commandType
 * and copy their arguments into generic positional slots such as _param1Guid, _param2DateTime or
 * _param1Boolean, then call DataPortal_Execute on that instance before returning it. The command
 * name selects the operation, and the slots mean different things per command, so the mapping in
 * each factory is the contract the executing code relies on. Each call follows the same order:
 * construct, fill type and parameters, execute, return. DataPortal_Execute is called directly as
 * an instance method rather than through a data portal call, so it runs in the caller's process.
 * Callers read results from the returned instance, and no instance is reused between calls. Only
 * ResetCurrentWeek checks permissions here, using the "LoggedInUser" entry of the CSLA global
 * context.
 */
using System;
using Csla;
using System.Security.Principal;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;

namespace Albezo.BusinessServices.Timesheet
{
    public partial class TimesheetCommand : CPCommandBase<TimesheetCommand>
    {
        /// <summary>
        /// Resets a resource's entries between startdate and enddate. Callers may always act on
        /// their own resource id, but acting on anyone else's requires the logged-in user to pass
        /// the "CTA" feature check.
        /// </summary>
        public static TimesheetCommand ResetCurrentWeek(Guid resourceid, Guid BookedByResourceId, DateTime startdate, DateTime enddate )
        {
            // The user id is read from GlobalContext and parsed with new Guid(string) on each use.
            // A missing entry throws NullReferenceException at ToString, and a malformed value
            // throws FormatException. Because of &&, the feature check runs only when resourceid
            // differs from the logged-in user.
            if (resourceid != new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()) && 
                !Albezo.CommonServices.CPFeatures.CheckFeature(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "CTA", false, true))
            {
                // Thrown before any command is built, so nothing executes when the check fails.
                // The message text is "-548", and anything matching on the message depends on that
                // exact string.
                throw new System.Security.SecurityException("-548");
            }

            var securityCommand = new TimesheetCommand();
            // The command string must match exactly what the executing code switches on, and the
            // same holds for every factory below.
            securityCommand._commandType = "ResetCurrentWeek";
            // For this command, param1Guid is the resource whose week is reset and param2Guid is
            // the resource recorded as having booked it.
            securityCommand._param1Guid = resourceid;
            securityCommand._param2Guid = BookedByResourceId;
            securityCommand._param1DateTime = startdate;
            securityCommand._param2DateTime = enddate;
            // Runs synchronously, so on return the instance already holds whatever the operation
            // set.
            securityCommand.DataPortal_Execute();

            return securityCommand;
           
        }

        /// <summary>
        /// Sends the resource in param1Guid and the task in param2Guid.
        /// </summary>
        public static TimesheetCommand GetTaskStatus(Guid resourceid, Guid taskd)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "GetTaskStatus";
            securityCommand._param1Guid = resourceid;
            securityCommand._param2Guid = taskd;
            securityCommand.DataPortal_Execute();

            return securityCommand;

        }

        /// <summary>
        /// A call with exactly three arguments binds to this overload, because C# prefers the
        /// candidate that needs no default arguments. This overload leaves _param1Boolean
        /// untouched.
        /// </summary>
        public static TimesheetCommand GetResourceTotalHoursForDay(DateTime TargetDate, Guid ResourceId, Guid TimeId)
        {
            // Turns TargetDate into a whole-day window. For a TargetDate at 14:30 on some day, the
            // start is 00:00:00 and the end is 23:59:59 of that same day; the time part of the
            // input is discarded. The end bound carries no fractional seconds.
            var securityCommand = new TimesheetCommand
            {
                _commandType = "GetResourceTotalHoursForDay",
                _param1DateTime = TargetDate.Date,
                _param2DateTime = TargetDate.Date.AddHours(23).AddMinutes(59).AddSeconds(59),
                _param1Guid = ResourceId,
                _param2Guid = TimeId
            };
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        /// <summary>
        /// Reached only when a fourth argument is passed explicitly, since three-argument calls
        /// bind to the overload above. Otherwise it matches that overload, and externalClient goes
        /// into _param1Boolean.
        /// </summary>
        public static TimesheetCommand GetResourceTotalHoursForDay(DateTime TargetDate, Guid ResourceId, Guid TimeId, bool externalClient = false)
        {
            var securityCommand = new TimesheetCommand
            {
                _commandType = "GetResourceTotalHoursForDay",
                _param1DateTime = TargetDate.Date,
                _param2DateTime = TargetDate.Date.AddHours(23).AddMinutes(59).AddSeconds(59),
                _param1Guid = ResourceId,
                _param2Guid = TimeId,
                _param1Boolean = externalClient
            };
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        /// <summary>
        /// Needs only the task id, sent in param1Guid.
        /// </summary>
        public static TimesheetCommand GetTaskName(Guid taskd)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "GetTaskName";
            securityCommand._param1Guid = taskd;
            securityCommand.DataPortal_Execute();

            return securityCommand;

        }

        public static TimesheetCommand AdjustPayroll(Guid resourceid, DateTime firstpayroll, int payrollcycle, int payrolllagdays )
        {
        // firstpayroll goes in param1DateTime, payrollcycle in param1Int32 and payrolllagdays in
        // param2Int32.
        var securityCommand = new TimesheetCommand();
                securityCommand._commandType = "AdjustPayroll";
                securityCommand._param1Guid = resourceid;
                securityCommand._param1DateTime = firstpayroll;
                // DateTime.Now is captured here in local time, on the machine running the factory,
                // at the moment of the call.
                securityCommand._param2DateTime = DateTime.Now;
                securityCommand._param1Int32 = payrollcycle;
                securityCommand._param2Int32 = payrolllagdays;
                securityCommand.DataPortal_Execute();
                return securityCommand;

        }

        /// <summary>
        /// Sends dtStatusDate as the base date, the current local time in param2DateTime and
        /// periods in param1Int64, the only 64-bit slot used in these factories.
        /// </summary>
        public static TimesheetCommand GetStatusDate(DateTime dtStatusDate, long periods)
        {

            var statusdate = new TimesheetCommand();
            statusdate._commandType = "GetStatusDate";
            statusdate._param1DateTime = dtStatusDate;
            statusdate._param2DateTime = DateTime.Now;
            statusdate._param1Int64 = periods;
            statusdate.DataPortal_Execute();

            return statusdate;
        }

        public static TimesheetCommand IsFedAudit(Guid taskid)
        {

            var IsFedAudit = new TimesheetCommand();
            IsFedAudit._commandType = "IsFedAudit";
            IsFedAudit._param1Guid = taskid;
            IsFedAudit.DataPortal_Execute();

            return IsFedAudit;
        }

        /// <summary>
        /// Mapping: billing office in param1Guid, resource in param2Guid, recordtype in
        /// param1String (passed unchanged) and the date to test in param1DateTime.
        /// </summary>
        public static TimesheetCommand CheckCutoffDates(Guid billingofficeid, Guid resourceid, string recordtype, DateTime dtDate)
        {

            var CheckCutoffDate = new TimesheetCommand();
            CheckCutoffDate._commandType = "CheckCutoffDates";
            CheckCutoffDate._param1Guid = billingofficeid;
            CheckCutoffDate._param2Guid = resourceid;
            CheckCutoffDate._param1String = recordtype;
            CheckCutoffDate._param1DateTime = dtDate;
            CheckCutoffDate.DataPortal_Execute();

            return CheckCutoffDate;
        }

           

        public static TimesheetCommand GetCutOffBillingOffices(DateTime StartDate)
        {

            var cutoffBO = new TimesheetCommand();
            // The command string uses "Cutoff", unlike the method name's "CutOff". The executing
            // side keys on this exact text.
            cutoffBO._commandType = "GetCutoffBillingOffices";
            cutoffBO._param1DateTime = StartDate;
            cutoffBO.DataPortal_Execute();

            return cutoffBO;
        }

        /// <summary>
        /// The local variable shares the method's name. That is legal in C# and has no effect on
        /// behaviour.
        /// </summary>
        public static TimesheetCommand GetBillingOfficeId(Guid timeid)
        {

            var GetBillingOfficeId = new TimesheetCommand();
                GetBillingOfficeId._commandType = "GetBillingOfficeId";
                GetBillingOfficeId._param1Guid = timeid;
            
            GetBillingOfficeId.DataPortal_Execute();
            return GetBillingOfficeId;
        }

        /// <summary>
        /// The only factory here whose sole input is a string, sent as param1String.
        /// </summary>
        public static TimesheetCommand GetCodeDetails(string item)
        {
            var getCodedetails = new TimesheetCommand();
            getCodedetails._commandType = "GetCodeDetails";
            getCodedetails._param1String = item;
            getCodedetails.DataPortal_Execute();
            return getCodedetails;
        }

        /// <summary>
        /// This and the next two factories differ only in the command string. Each sends its single
        /// id in param1Guid, so the command name alone decides which kind of record is checked.
        /// </summary>
        public static TimesheetCommand IsUnsubmittedTime(Guid timeId)
        {

            var IsUnsubmittedTime = new TimesheetCommand();
            IsUnsubmittedTime._commandType = "IsUnsubmittedTime";
            IsUnsubmittedTime._param1Guid = timeId;
            IsUnsubmittedTime.DataPortal_Execute();

            return IsUnsubmittedTime;
        }

        public static TimesheetCommand IsUnsubmittedRequestTime(Guid requestTimeId)
        {

            var IsUnsubmittedRequestTime = new TimesheetCommand();
            IsUnsubmittedRequestTime._commandType = "IsUnsubmittedRequestTime";
            IsUnsubmittedRequestTime._param1Guid = requestTimeId;
            IsUnsubmittedRequestTime.DataPortal_Execute();

            return IsUnsubmittedRequestTime;
        }

        public static TimesheetCommand IsUnsubmittedStandardTime(Guid timeId)
        {

            var IsUnsubmittedStandardTime = new TimesheetCommand();
            IsUnsubmittedStandardTime._commandType = "IsUnsubmittedStandardTime";
            IsUnsubmittedStandardTime._param1Guid = timeId;
            IsUnsubmittedStandardTime.DataPortal_Execute();

            return IsUnsubmittedStandardTime;
        }

        /// <summary>
        /// Uses the most slots of any factory here. resourceid goes in param1Guid, taskid in
        /// param2Guid, type in param1String, categoryid in param3Guid, id in param4Guid and
        /// bRequestTime in param1Boolean. Keep this order in step with the executing code.
        /// </summary>
        public static TimesheetCommand ValidateWorkLocAndCodeForTime(Guid resourceid, Guid taskid, string type, Guid categoryid, Guid id, bool bRequestTime)
        {
            var ValidateWorkLoc = new TimesheetCommand();
            ValidateWorkLoc._commandType = "ValidateWorkLocAndCodeForTime";
            ValidateWorkLoc._param1Guid = resourceid;
            ValidateWorkLoc._param2Guid = taskid;
            ValidateWorkLoc._param1String = type;

            ValidateWorkLoc._param3Guid = categoryid;
            ValidateWorkLoc._param4Guid = id;
            ValidateWorkLoc._param1Boolean = bRequestTime;
            ValidateWorkLoc.DataPortal_Execute();
            
            return ValidateWorkLoc;
        }
        /// <summary>
        /// This and the next factory each send a single id in param1Guid; only the command string
        /// tells the executing code whether it is a task id or a request id.
        /// </summary>
        public static TimesheetCommand GetBillingOfficeIdByTask(Guid taskid)
        {
            var getBillingOfficeId = new TimesheetCommand();
            getBillingOfficeId._commandType = "GetBillingOfficeIdByTask";
            getBillingOfficeId._param1Guid = taskid;
            getBillingOfficeId.DataPortal_Execute();
            return getBillingOfficeId;

        }

        public static TimesheetCommand GetBillingOfficeIdByRequest(Guid requestid)
        {
            var getBillingOfficeId = new TimesheetCommand();
            getBillingOfficeId._commandType = "GetBillingOfficeIdByRequest";
            getBillingOfficeId._param1Guid = requestid;
            getBillingOfficeId.DataPortal_Execute();
            return getBillingOfficeId;

        }

        /// <summary>
        /// Same shape as IsFedAudit, but keyed by a request id through a separate command string.
        /// </summary>
        public static TimesheetCommand IsFedAuditRequestTime(Guid requestid)
        {
            var isFedAudit = new TimesheetCommand();
            isFedAudit._commandType = "IsFedAuditRequestTime";
            isFedAudit._param1Guid = requestid;
            isFedAudit.DataPortal_Execute();
            return isFedAudit;

        }

        /// <summary>
        /// timeType travels in the dedicated _param1TimeType slot. externalClient and isNewRecord
        /// both default to false and fill param1Boolean and param2Boolean in that order.
        /// </summary>
        public static TimesheetCommand AccessCheckTime(Guid timeId, TimeType timeType, bool externalClient = false, bool isNewRecord = false)
        {
            var command = new TimesheetCommand();
            command._commandType = "AccessCheckTime";
            command._param1Guid = timeId;
            command._param1TimeType = timeType;
            command._param1Boolean = externalClient;
            command._param2Boolean = isNewRecord;
            command.DataPortal_Execute();
            return command;
        }

        /// <summary>
        /// The TimeType goes in its own slot, parentEntityId in param1Guid and resourceId in
        /// param2Guid.
        /// </summary>
        public static TimesheetCommand ValidateReferentEntities(TimeType timeType, Guid parentEntityId, Guid resourceId)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "ValidateReferentEntities";
            securityCommand._param1TimeType = timeType;
            securityCommand._param1Guid = parentEntityId;
            securityCommand._param2Guid = resourceId;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        /// <summary>
        /// The task id goes first, in param1Guid, and the resource id second, in param2Guid.
        /// </summary>
        public static TimesheetCommand ValidateLockedInactiveTaskProject(Guid taskId, Guid resourceId)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "ValidateLockedInactiveTaskProject";
            securityCommand._param1Guid = taskId;
            securityCommand._param2Guid = resourceId;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        /// <summary>
        /// Same slots as AccessCheckTime but without the boolean flags.
        /// </summary>
        public static TimesheetCommand CanAdjustTime(Guid timeId, TimeType timeType)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "CanAdjustTime";
            securityCommand._param1Guid = timeId;
            securityCommand._param1TimeType = timeType;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        /// <summary>
        /// The code type string goes in param1String and the GUID to validate in param1Guid.
        /// </summary>
        public static TimesheetCommand ValidateCodeOptionsValues(string codeType, Guid value)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "ValidateCodeOptionsValues";
            securityCommand._param1String = codeType;
            securityCommand._param1Guid = value;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        /// <summary>
        /// This and the next two factories differ only by command string and id slots. The
        /// task-assignment variant also sends the resource in param2Guid.
        /// </summary>
        public static TimesheetCommand GetEnteredTimeProject(Guid projectId)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "GetEnteredTimeProject";
            securityCommand._param1Guid = projectId;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        public static TimesheetCommand GetEnteredTimeTask(Guid taskId)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "GetEnteredTimeTask";
            securityCommand._param1Guid = taskId;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        public static TimesheetCommand GetEnteredTimeTaskAssignment(Guid taskId, Guid resourceId)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "GetEnteredTimeTaskAssignment";
            securityCommand._param1Guid = taskId;
            securityCommand._param2Guid = resourceId;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        /// <summary>
        /// The date range passes through unchanged. Unlike GetResourceTotalHoursForDay, nothing
        /// trims times or widens the end to the end of its day.
        /// </summary>
        public static TimesheetCommand GetSubmitTimeRestriction(Guid resourceId, DateTime startDate, DateTime endDate)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "GetSubmitTimeRestriction";
            securityCommand._param1Guid = resourceId;
            securityCommand._param1DateTime = startDate;
            securityCommand._param2DateTime = endDate;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        /// <summary>
        /// Takes a workgroup id rather than a resource id, with the same unchanged start and end
        /// dates as the factory above.
        /// </summary>
        public static TimesheetCommand GetNonProjectTaskNWD(Guid workgroupId, DateTime startdate, DateTime enddate)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "GetNonProjectTaskNWD";
            securityCommand._param1Guid = workgroupId;
            securityCommand._param1DateTime = startdate;
            securityCommand._param2DateTime = enddate;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        /// <summary>
        /// dateBooked is sent as given, including any time part.
        /// </summary>
        public static TimesheetCommand IsExistStandardTaskTime(Guid taskId, Guid resourceId, DateTime dateBooked)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "IsExistStandardTaskTime";
            securityCommand._param1Guid = taskId;
            securityCommand._param2Guid = resourceId;
            securityCommand._param1DateTime = dateBooked;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        /// <summary>
        /// This and the next two factories take only a resource id, in param1Guid.
        /// </summary>
        public static TimesheetCommand GetLatestTimeSubmissionDateByResource(Guid resourceId) {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "GetLatestTimeSubmissionDateByResource";
            securityCommand._param1Guid = resourceId;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        public static TimesheetCommand GetResourceDailyCapacity(Guid resourceId)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "GetResourceDailyCapacity";
            securityCommand._param1Guid = resourceId;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        public static TimesheetCommand GetUnsubmittedRejectedDateNotification(Guid resourceid)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "GetUnsubmittedRejectedDateNotification";
            securityCommand._param1Guid = resourceid;
            securityCommand.DataPortal_Execute();
            return securityCommand;
        }

        /// <summary>
        /// Resource in param1Guid and task in param2Guid, the same layout as GetTaskStatus.
        /// </summary>
        public static TimesheetCommand GetTimeRestrictionInfo(Guid resourceid, Guid taskid)
        {
            var securityCommand = new TimesheetCommand();
            securityCommand._commandType = "GetTimeRestrictionInfo";
            securityCommand._param1Guid = resourceid;
            securityCommand._param2Guid = taskid;
            securityCommand.DataPortal_Execute();
            return securityCommand;

        }
    }

}
