using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SqlClient;
using Albezo.CommonServices;
using System.Transactions;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Security;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.DbCache;
using System.Linq;
using System.Security;

namespace Albezo.BusinessServices.Timesheet
{
	/// <summary>
	/// Command class to get data and attributes
	/// </summary>
	[Serializable()]
	public partial class TimesheetCommand : CPCommandBase<TimesheetCommand>
	{
		/// <summary>
		/// The metadata entity of the time rules, named after the time entity as the time entries load it.
		/// </summary>
		public const string TIMEENTITY_META_DATA_KEY = "TimeEntity";

		#region DataMembers

		/// <summary>
		/// Generic parameter slots reused by every command. Their meaning depends on _commandType,
		/// e.g. _param1Guid is a time ID in GetTimeHistory, a resource ID in AddDefaultTask and a
		/// task ID in DeleteTaskAssignmentForOpenTaskTime, so check the factory method before
		/// reading a slot.
		/// </summary>
		private string _commandType;
		private Guid _param1Guid;
		private Guid _param2Guid;
		private Guid _param3Guid;
		private Guid _param4Guid;
		private string _param1String;
		private DateTime _param1DateTime;
		private DateTime _param2DateTime;
		private DateTime _param3DateTime;
		private decimal _param1Decimal;
		private decimal _param2Decimal;
		private bool _param1Boolean;
		private bool _param2Boolean;
		private int _param1Int32;
		private int _param2Int32;
		private long _param1Int64;
		private TimeType _param1TimeType;
		/// <summary>
		/// Kept apart from _param1String because SaveTimesheetStatus already uses that slot for the
		/// task status.
		/// </summary>
		private string _resourceComment;

		#endregion
		#region Properties

		/// <summary>
		/// outputfield
		/// </summary>
		public string OutputField
		{
			// LoadProperty and ReadProperty are the CSLA calls that skip authorization and
			// business rules, so every output here is set and read as-is, with no validation on
			// assignment.
			get { return ReadProperty(OutputFieldProperty); }
			set { LoadProperty(OutputFieldProperty, value); }
		}
		/// <summary>
		/// boolean output
		/// </summary>
		public bool OutputBoolean
		{
			get { return ReadProperty(OutputBooleanProperty); }
			set { LoadProperty(OutputBooleanProperty, value); }
		}
		/// <summary>
		/// guid output
		/// </summary>
		public Guid OutputGuid
		{
			get { return ReadProperty(OutputGuidProperty); }
			set { LoadProperty(OutputGuidProperty, value); }
		}
		/// <summary>
		/// flag
		/// </summary>
		public bool Found
		{
			get { return ReadProperty(FoundProperty); }
			set { LoadProperty(FoundProperty, value); }
		}
		/// <summary>
		/// Timesheet Field
		/// </summary>
		public int OutputNumeric
		{
			get { return ReadProperty(OutputNumericProperty); }
			set { LoadProperty(OutputNumericProperty, value); }
		}
		/// <summary>
		/// decimal field
		/// </summary>
		public decimal OutputDecimal
		{
			get { return ReadProperty(OutputDecimalProperty); }
			set { LoadProperty(OutputDecimalProperty, value); }
		}
		/// <summary>
		/// smart date output
		/// </summary>
		public SmartDate OutputDate
		{
			get { return ReadProperty(OutputDateProperty); }
			set { LoadProperty(OutputDateProperty, value); }
		}
		/// <summary>
		/// Cutoff dates Input
		/// </summary>
		public string CutOffDatesArray
		{
			get { return ReadProperty(CutOffDatesArrayProperty); }
			set { LoadProperty(CutOffDatesArrayProperty, value); }
		}
		/// <summary>
		/// Cutoff Billingoffices Input
		/// </summary>
		public List<Guid> CutOffBillingOffices
		{
			get { return ReadProperty(CutOffBillingOfficesProperty); }
			set { LoadProperty(CutOffBillingOfficesProperty, value); }
		}
		/// <summary>
		/// Codes details Input
		/// </summary>
		public string CodeDetailsArray
		{
			get { return ReadProperty(CodeDetailsArrayProperty); }
			set { LoadProperty(CodeDetailsArrayProperty, value); }
		}


		/// <summary>
		/// Gets or sets the work location group ID.
		/// </summary>
		/// <value>
		/// The work location group ID.
		/// </value>
		public IdentityField<Guid?> WorkLocationGroupID
		{
			get { return ReadProperty(WorkLocationGroupIDProperty); }
			set { LoadProperty(WorkLocationGroupIDProperty, value); }
		}

		/// <summary>
		/// Gets or sets the work location ID.
		/// </summary>
		/// <value>
		/// The work location ID.
		/// </value>
		public IdentityField<Guid?> WorkLocationID
		{
			get { return ReadProperty(WorkLocationIDProperty); }
			set { LoadProperty(WorkLocationIDProperty, value); }
		}

		/// <summary>
		/// Gets or sets the work code category ID.
		/// </summary>
		/// <value>
		/// The work code category ID.
		/// </value>
		public IdentityField<Guid?> WorkCodeCategoryID
		{
			get { return ReadProperty(WorkCodeCategoryIDProperty); }
			set { LoadProperty(WorkCodeCategoryIDProperty, value); }
		}

		/// <summary>
		/// Gets or sets the work code ID.
		/// </summary>
		/// <value>
		/// The work code ID.
		/// </value>
		public IdentityField<Guid?> WorkCodeID
		{
			get { return ReadProperty(WorkCodeIDProperty); }
			set { LoadProperty(WorkCodeIDProperty, value); }
		}

		/// <summary>
		/// Gets or sets a value indicating whether [allow time loc override].
		/// </summary>
		/// <value>
		/// <c>true</c> if [allow time loc override]; otherwise, <c>false</c>.
		/// </value>
		public bool AllowTimeLocOverride
		{
			get { return ReadProperty(AllowLocOverrideProperty); }
			set { LoadProperty(AllowLocOverrideProperty, value); }
		}

		/// <summary>
		/// Gets or sets a value indicating whether [allow time work override].
		/// </summary>
		/// <value>
		/// <c>true</c> if [allow time work override]; otherwise, <c>false</c>.
		/// </value>
		public bool AllowTimeWorkOverride
		{
			get { return ReadProperty(AllowTimeWorkOverrideProperty); }
			set { LoadProperty(AllowTimeWorkOverrideProperty, value); }
		}

		/// <summary>
		/// Gets or sets a value indicating whether [allow task assignment override].
		/// </summary>
		/// <value>
		/// <c>true</c> if [allow task assignment override]; otherwise, <c>false</c>.
		/// </value>
		public bool AllowTaskAssignmentOverride
		{
			get { return ReadProperty(AllowTaskAssignmentOverrideProperty); }
			set { LoadProperty(AllowTaskAssignmentOverrideProperty, value); }
		}

		/// <summary>
		/// Output for project ID, Used in TimesheetCommand
		/// </summary>
		public IdentityField<Guid?> ProjectID
		{
			get { return ReadProperty(ProjectIDProperty); }
			set { LoadProperty(ProjectIDProperty, value); }
		}

		/// <summary>
		/// Gets or sets the task ID.
		/// </summary>
		/// <value>
		/// The task ID.
		/// </value>
		public IdentityField<Guid?> TaskID
		{
			get { return ReadProperty(TaskIDProperty); }
			set { LoadProperty(TaskIDProperty, value); }
		}

		/// <summary>
		/// Gets or sets a value indicating whether [allow task assignment code override].
		/// </summary>
		/// <value>
		/// <c>true</c> if [allow task assignment code override]; otherwise, <c>false</c>.
		/// </value>
		public bool AllowTaskAssignmentCodeOverride
		{
			get { return ReadProperty(AllowTaskAssignmentCodeOverrideProperty); }
			set { LoadProperty(AllowTaskAssignmentCodeOverrideProperty, value); }
		}

		/// <summary>
		/// Gets or sets a value indicating whether [fed audit].
		/// </summary>
		/// <value>
		/// <c>true</c> if [fed audit]; otherwise, <c>false</c>.
		/// </value>
		public bool FedAudit
		{
			get { return ReadProperty(FedAuditProperty); }
			set { LoadProperty(FedAuditProperty, value); }
		}



		/// <summary>
		/// Customer ID output
		/// </summary>
		public IdentityField<Guid?> CustomerId
		{
			get { return ReadProperty(CustomerIdProperty); }
			set { LoadProperty(CustomerIdProperty, value); }
		}

		/// <summary>
		/// Engagement Name
		/// </summary>
		public string EngagementName
		{
			get { return ReadProperty(EngagementNameProperty); }
			set { LoadProperty(EngagementNameProperty, value); }
		}

		/// <summary>
		/// view project output
		/// </summary>
		public bool ViewProject
		{
			get { return ReadProperty(ViewProjectProperty); }
			set { LoadProperty(ViewProjectProperty, value); }
		}

		/// <summary>
		/// task billable
		/// </summary>
		public bool TaskBillable
		{
			get { return ReadProperty(TaskBillableProperty); }
			set { LoadProperty(TaskBillableProperty, value); }
		}

		/// <summary>
		/// billing office id
		/// </summary>
		public Guid? Billingofficeid
		{
			get { return ReadProperty(BillingofficeidProperty); }
			set { LoadProperty(BillingofficeidProperty, value); }
		}

		/// <summary>
		/// Remaining work
		/// </summary>
		public decimal? RemainingHours
		{
			get { return ReadProperty(RemainingHoursProperty); }
			set { LoadProperty(RemainingHoursProperty, value); }
		}

		/// <summary>
		/// Remaining Days
		/// </summary>
		public decimal? RemainingDays
		{
			get { return ReadProperty(RemainingDaysProperty); }
			set { LoadProperty(RemainingDaysProperty, value); }
		}

		/// <summary>
		/// Completed percent
		/// </summary>
		public decimal? PercentCompleted
		{
			get { return ReadProperty(PercentCompletedProperty); }
			set { LoadProperty(PercentCompletedProperty, value); }
		}

		/// <summary>
		///  Forecast start date of a task .
		/// </summary>
		public SmartDate ForecastStart
		{
			get { return ReadProperty(ForecastStartProperty); }
			set { LoadProperty(ForecastStartProperty, value); }
		}

		/// <summary>
		///  Forecast finish date of a task .
		/// </summary>
		public SmartDate ForecastFinish
		{
			get { return ReadProperty(ForecastFinishProperty); }
			set { LoadProperty(ForecastFinishProperty, value); }
		}

		/// <summary>
		///  Planned  start date of a task .
		/// </summary>
		public SmartDate PlannedStart
		{
			get { return ReadProperty(PlannedStartProperty); }
			set { LoadProperty(PlannedStartProperty, value); }
		}

		/// <summary>
		///  Planned finish date of a task .
		/// </summary>
		public SmartDate PlannedFinish
		{
			get { return ReadProperty(PlannedFinishProperty); }
			set { LoadProperty(PlannedFinishProperty, value); }
		}

		/// <summary>
		///  Planned hour available on a task .
		/// </summary>
		public decimal? PlannedHours
		{
			get { return ReadProperty(PlannedHoursProperty); }
			set { LoadProperty(PlannedHoursProperty, value); }
		}

		/// <summary>
		///  Planned days available on a task .
		/// </summary>
		public decimal? PlannedDays
		{
			get { return ReadProperty(PlannedDaysProperty); }
			set { LoadProperty(PlannedDaysProperty, value); }
		}
		/// <summary>
		///  Actual start date of a task .
		/// </summary>
		public SmartDate ActualStart
		{
			get { return ReadProperty(ActualStartProperty); }
			set { LoadProperty(ActualStartProperty, value); }
		}

		/// <summary>
		///  Actual finish date of a task .
		/// </summary>
		public SmartDate ActualFinish
		{
			get { return ReadProperty(ActualFinishProperty); }
			set { LoadProperty(ActualFinishProperty, value); }
		}

		/// <summary>
		///  Actual hours on a task .
		/// </summary>
		public decimal? ActualHours
		{
			get { return ReadProperty(ActualHoursProperty); }
			set { LoadProperty(ActualHoursProperty, value); }
		}

		/// <summary>
		///  Actual days of a task .
		/// </summary>
		public decimal? ActualDays
		{
			get { return ReadProperty(ActualDaysProperty); }
			set { LoadProperty(ActualDaysProperty, value); }
		}

		/// <summary>
		///  Is this task the default for this user ? 
		/// </summary>
		public bool TaskDefault
		{
			get { return ReadProperty(TaskDefaultProperty); }
			set { LoadProperty(TaskDefaultProperty, value); }
		}

		/// <summary>
		/// This request ID 
		/// </summary>
		public IdentityField<Guid?> RequestID
		{
			get { return ReadProperty(RequestIDProperty); }
			set { LoadProperty(RequestIDProperty, value); }
		}

		/// <summary>
		/// Associated request type
		/// </summary>
		public string RequestType
		{
			get { return ReadProperty(RequestTypeProperty); }
			set { LoadProperty(RequestTypeProperty, value); }
		}

		/// <summary>
		/// Request availability types
		/// </summary>
		public int? ReqAvail
		{
			get { return ReadProperty(ReqAvailProperty); }
			set { LoadProperty(ReqAvailProperty, value); }
		}


		/// <summary>
		/// Associated product name
		/// </summary>
		public string ProductName
		{
			get { return ReadProperty(ProductNameProperty); }
			set { LoadProperty(ProductNameProperty, value); }
		}

		/// <summary>
		/// TaskStartdate
		/// </summary>
		public SmartDate TaskStartDate
		{
			get { return ReadProperty(TaskStartDateProperty); }
			set { LoadProperty(TaskStartDateProperty, value); }
		}

		/// <summary>
		/// ProjectType
		/// </summary>
		public string ProjectType
		{
			get { return ReadProperty(ProjectTypeProperty); }
			set { LoadProperty(ProjectTypeProperty, value); }
		}

		/// <summary>
		/// Project Status
		/// </summary>
		public string ProjectStatus
		{
			get { return ReadProperty(ProjectStatusProperty); }
			set { LoadProperty(ProjectStatusProperty, value); }
		}

		/// <summary>
		/// Task status not required
		/// </summary>
		public bool Taskstatusnotrequired
		{
			get { return ReadProperty(TaskstatusnotrequiredProperty); }
			set { LoadProperty(TaskstatusnotrequiredProperty, value); }
		}

		/// <summary>
		/// Project Deleted
		/// </summary>
		public bool ProjectDeleted
		{
			get { return ReadProperty(ProjectDeletedProperty); }
			set { LoadProperty(ProjectDeletedProperty, value); }
		}

		/// <summary>
		/// Whether Task has been deleted
		/// </summary>
		public bool TaskDeleted
		{
			get { return ReadProperty(TaskDeletedProperty); }
			set { LoadProperty(TaskDeletedProperty, value); }
		}

		/// <summary>
		/// Task status
		/// </summary>
		public string TaskStatus
		{
			get { return ReadProperty(TaskStatusProperty); }
			set { LoadProperty(TaskStatusProperty, value); }
		}

		/// <summary>
		/// Status Date
		/// </summary>
		public SmartDate StatusDate
		{
			get { return ReadProperty(StatusDateProperty); }
			set { LoadProperty(StatusDateProperty, value); }
		}

		/// <summary>
		/// Whether time is entered
		/// </summary>
		public bool IsTimeEntered
		{
			get { return ReadProperty(IsTimeEnteredProperty); }
			set { LoadProperty(IsTimeEnteredProperty, value); }
		}

		/// <summary>
		/// The task is a self-assigned Open task, returns true if a task if of workgroup 'task' and assigned to the same resource
		/// </summary>
		public bool OpenTaskSelfAssigned
		{
			get { return ReadProperty(OpenTaskSelfAssignedProperty); }
			set { LoadProperty(OpenTaskSelfAssignedProperty, value); }
		}

		/// <summary>
		/// Task assignment lock
		/// </summary>
		public bool TaskAssignmentLock
		{
			get { return ReadProperty(TaskAssignmentLockProperty); }
			set { LoadProperty(TaskAssignmentLockProperty, value); }
		}

		/// <summary>
		/// Date of first status report
		/// </summary>
		public SmartDate FirstStatus
		{
			get { return ReadProperty(FirstStatusProperty); }
			set { LoadProperty(FirstStatusProperty, value); }
		}
		/// <summary>
		/// Timesheet Submit Restriction Errors
		/// </summary>
		public List<string> TimesheetSubmitRestrictionErrors
		{
			get { return ReadProperty(TimesheetSubmitRestrictionErrorsProperty); }
			set { LoadProperty(TimesheetSubmitRestrictionErrorsProperty, value); }
		}
		/// <summary>
		/// Non project Tasks By NWD
		/// </summary>
		public List<Tuple<DateTime, Guid, string>> NonProjectTaskByNWD
		{
			get { return ReadProperty(NonProjectTaskByNWDProperty); }
			set { LoadProperty(NonProjectTaskByNWDProperty, value); }
		}
		/// <summary>
		/// Time Restriction info
		/// </summary>
		public TimeRestriction TimeRestrictionInfo
		{
			get { return ReadProperty(TimeRestrictionInfoProperty); }
			set { LoadProperty(TimeRestrictionInfoProperty, value); }
		}

		/// <summary>
		/// Gets or sets a value indicating whether [task assignment created].
		/// </summary>
		/// <value>
		/// <c>true</c> if [task assignment created]; otherwise, <c>false</c>.
		/// </value>
		public bool TaskAssignmentCreated
		{
			get { return ReadProperty(TaskAssignmentCreatedProperty); }
			set { LoadProperty(TaskAssignmentCreatedProperty, value); }
		}

		/// <summary>
		/// Gets the time history.
		/// </summary>
		/// <param name="timeid">The timeid.</param>
		/// <param name="caption">The caption.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand GetTimeHistory(Guid timeid, string caption)
		{
			// The command type string picks the server-side action, so it must match the name the
			// execute method looks for exactly; a misspelt name does not select this action.
			var c = new TimesheetCommand { _commandType = "GetTimeHistory", _param1Guid = timeid, _param1String = caption };
			// DataPortal_Execute is called directly on the new instance, so the action runs in the
			// current process and its outputs are read from the same object that is returned.
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Deletes the adjusted time.
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="startdate">The startdate.</param>
		/// <param name="enddate">The enddate.</param>
		/// <param name="featurecode">The featurecode.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand DeleteAdjustedTime(Guid resourceid, DateTime startdate, DateTime enddate, short featurecode)
		{
			// The logged-in user is read from the CSLA global context and parsed as a Guid, so a
			// call outside a signed-in context, or with a value not in Guid format, throws before
			// any check runs. The CTA feature is looked up for that user, not for resourceid.
			var _iscta = CPFeatures.CheckFeature(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "CTA", false, true);
			// Access rule shared by the default-task methods below: callers may always change
			// their own resource's time, and may change another resource's only when they hold the
			// CTA feature.
			if (resourceid != new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()) && !_iscta)
			{
				// The check runs before the command is built, so a refused caller gets a
				// SecurityException carrying the code "-548" and no server-side action is started.
				throw new SecurityException("-548");
			}
			// featurecode is a short, widened into the Int32 slot; any short value fits, so
			// nothing is lost.
			var c = new TimesheetCommand { _commandType = "DeleteAdjustedTime", _param1Guid = resourceid, _param1DateTime = startdate, _param2DateTime = enddate, _param1Int32 = featurecode };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Copies the time booking within period.
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="fromdate">The fromdate.</param>
		/// <param name="todate">The todate.</param>
		/// <param name="bookedby">The bookedby.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand CopyTimeBookingWithinPeriod(Guid resourceid, DateTime fromdate, DateTime todate, Guid bookedby)
		{
			// The booking user goes in _param2Guid, which other commands use for a task or request
			// ID.
			var c = new TimesheetCommand { _commandType = "CopyTimeBookingWithinPeriod", _param1Guid = resourceid, _param1DateTime = fromdate, _param2DateTime = todate, _param2Guid = bookedby };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Adds the default non task.
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="standardtaskid">The standardtaskid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand AddDefaultNonTask(Guid resourceid, Guid standardtaskid)
		{
			// Same own-resource-or-CTA rule as DeleteAdjustedTime, with the context value parsed
			// twice in one condition; the second parse runs only when resourceid is not the
			// logged-in user.
			if (resourceid != new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()) && !CPFeatures.CheckFeature(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "CTA", false, true))
			{
				throw new SecurityException("-548");
			}
			var c = new TimesheetCommand { _commandType = "AddDefaultNonTask", _param1Guid = resourceid, _param2Guid = standardtaskid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Removes the default non task.
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="standardtaskid">The standardtaskid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand RemoveDefaultNonTask(Guid resourceid, Guid standardtaskid)
		{
			// Same own-resource-or-CTA rule; a refused call throws before any default is removed.
			if (resourceid != new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()) && !CPFeatures.CheckFeature(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "CTA", false, true))
			{
				throw new SecurityException("-548");
			}
			var c = new TimesheetCommand { _commandType = "RemoveDefaultNonTask", _param1Guid = resourceid, _param2Guid = standardtaskid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Removes the default task.
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="taskid">The taskid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand RemoveDefaultTask(Guid resourceid, Guid taskid)
		{
			// Same own-resource-or-CTA rule as the other default-task changes.
			if (resourceid != new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()) && !CPFeatures.CheckFeature(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "CTA", false, true))
			{
				throw new SecurityException("-548");
			}
			var c = new TimesheetCommand { _commandType = "RemoveDefaultTask", _param1Guid = resourceid, _param2Guid = taskid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// get default work group 
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="taskid">The taskid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand GetDefaultTimeWorkGroup(Guid resourceid, Guid taskid)
		{
			var c = new TimesheetCommand { _commandType = "GetDefaultTimeWorkGroup", _param1Guid = resourceid, _param2Guid = taskid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Add open task without assignment to time sheet
		/// </summary>
		/// <param name="resourceid">The resource id.</param>
		/// <param name="taskid">The task id.</param>
		/// <param name="checkworkgroup">The check workgroup.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand AddOpenTaskWithoutAssignmentToTimesheet(Guid resourceid, Guid taskid, bool checkworkgroup)
		{
			// The resource and task IDs are passed on, with checkworkgroup in _param1Boolean.
			var c = new TimesheetCommand { _commandType = "AddOpenTaskWithoutAssignmentToTimesheet", _param1Guid = resourceid, _param2Guid = taskid, _param1Boolean = checkworkgroup };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// The add standard task to timesheet.
		/// </summary>
		/// <param name="resourceid">The resource id.</param>
		/// <param name="taskid">The task id.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand AddStandardTaskToTimesheet(Guid resourceid, Guid taskid)
		{
			var c = new TimesheetCommand { _commandType = "AddStandardTaskToTimesheet", _param1Guid = resourceid, _param2Guid = taskid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Add a request to time sheet
		/// </summary>
		/// <param name="resourceid">The resource id.</param>
		/// <param name="requestid">The request id.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand AddRequestToTimesheet(Guid resourceid, Guid requestid)
		{
			var c = new TimesheetCommand { _commandType = "AddRequestToTimesheet", _param1Guid = resourceid, _param2Guid = requestid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Adds the default task.
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="taskid">The taskid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand AddDefaultTask(Guid resourceid, Guid taskid)
		{
			// Same own-resource-or-CTA rule; must stay in step with RemoveDefaultTask so a user
			// who can add a default can also remove it.
			if (resourceid != new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()) && !CPFeatures.CheckFeature(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "CTA", false, true))
			{
				throw new SecurityException("-548");
			}
			var c = new TimesheetCommand { _commandType = "AddDefaultTask", _param1Guid = resourceid, _param2Guid = taskid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Gets the default non task.
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="standardtaskid">The standardtaskid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand GetDefaultNonTask(Guid resourceid, Guid standardtaskid)
		{
			var c = new TimesheetCommand { _commandType = "GetDefaultNonTask", _param1Guid = resourceid, _param2Guid = standardtaskid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Gets the default task.
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="standardtaskid">The standardtaskid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand GetDefaultTask(Guid resourceid, Guid standardtaskid)
		{
			var c = new TimesheetCommand { _commandType = "GetDefaultTask", _param1Guid = resourceid, _param2Guid = standardtaskid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Allows to submit request time.
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="startdate">The startdate.</param>
		/// <param name="enddate">The enddate.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand AllowToSubmitRequestTime(Guid resourceid, DateTime startdate, DateTime enddate)
		{
			// The period is passed as start date in _param1DateTime and end date in
			// _param2DateTime; the other pre-submit checks below use the same layout.
			var c = new TimesheetCommand { _commandType = "AllowToSubmitRequestTime", _param1Guid = resourceid, _param1DateTime = startdate, _param2DateTime = enddate };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Checks the locked tasks before submit.
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="startdate">The startdate.</param>
		/// <param name="enddate">The enddate.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand CheckLockedTasksBeforeSubmit(Guid resourceid, DateTime startdate, DateTime enddate)
		{
			var c = new TimesheetCommand { _commandType = "CheckLockedTasksBeforeSubmit", _param1Guid = resourceid, _param1DateTime = startdate, _param2DateTime = enddate };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Checks the projects before submit.
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="startdate">The startdate.</param>
		/// <param name="enddate">The enddate.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand CheckProjectsBeforeSubmit(Guid resourceid, DateTime startdate, DateTime enddate)
		{
			var c = new TimesheetCommand { _commandType = "CheckProjectsBeforeSubmit", _param1Guid = resourceid, _param1DateTime = startdate, _param2DateTime = enddate };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Checks the time adjustments before submit.
		/// </summary>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="startdate">The startdate.</param>
		/// <param name="enddate">The enddate.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand CheckTimeAdjustmentsBeforeSubmit(Guid resourceid, DateTime startdate, DateTime enddate)
		{
			var c = new TimesheetCommand { _commandType = "CheckTimeAdjustmentsBeforeSubmit", _param1Guid = resourceid, _param1DateTime = startdate, _param2DateTime = enddate };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Times the audit exists.
		/// </summary>
		/// <param name="timeid">The timeid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand TimeAuditExists(Guid timeid)
		{
			// Single-Guid command; the time ID is the only input, and the answer is read from the
			// returned command's outputs.
			var c = new TimesheetCommand { _commandType = "TimeAuditExists", _param1Guid = timeid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Allows to delete a time.
		/// </summary>
		/// <param name="timeid">The timeid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand AllowDeleteTime(Guid timeid)
		{
			var c = new TimesheetCommand { _commandType = "AllowDeleteTime", _param1Guid = timeid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Allows to delete a time associated with request.
		/// </summary>
		/// <param name="timeid">The timeid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand AllowDeleteRequestTime(Guid timeid)
		{
			var c = new TimesheetCommand { _commandType = "AllowDeleteRequestTime", _param1Guid = timeid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Delete Self Assigned Open Task assignment, current resource assignment to an time open open task.
		/// </summary>
		/// <param name="taskid">The taskid.</param>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="timeresourceid">The timeresourceid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand DeleteTaskAssignmentForOpenTaskTime(Guid taskid, Guid resourceid,
			Guid timeresourceid)
		{
			// Order differs from most commands here: the task goes in _param1Guid and the resource
			// in _param2Guid, with the time resource in _param3Guid.
			var c = new TimesheetCommand { _commandType = "DeleteTaskAssignmentForOpenTaskTime", _param1Guid = taskid, _param2Guid = resourceid, _param3Guid = timeresourceid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Updates the time.
		/// </summary>
		/// <param name="timeid">The timeid.</param>
		/// <param name="resourceid">The resourceid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand UpdateTime(Guid timeid, Guid resourceid)
		{
			var c = new TimesheetCommand { _commandType = "UpdateTime", _param1Guid = timeid, _param2Guid = resourceid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Updates the request time.
		/// </summary>
		/// <param name="timeid">The timeid.</param>
		/// <param name="resourceid">The resourceid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand UpdateRequestTime(Guid timeid, Guid resourceid)
		{
			var c = new TimesheetCommand { _commandType = "UpdateRequestTime", _param1Guid = timeid, _param2Guid = resourceid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Copies the time booking by time ID.
		/// </summary>
		/// <param name="timeid">The timeid.</param>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="fromdate">The fromdate.</param>
		/// <param name="todate">The todate.</param>
		/// <param name="bookedby">The bookedby.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand CopyTimeBookingByTimeID(Guid timeid, Guid resourceid, DateTime fromdate, DateTime todate, Guid bookedby)
		{
			// Here _param1Guid holds the time ID and the resource moves to _param2Guid, unlike
			// CopyTimeBookingWithinPeriod, where the resource is in _param1Guid; the booking user
			// is in _param3Guid.
			var c = new TimesheetCommand { _commandType = "CopyTimeBookingByTimeID", _param1Guid = timeid, _param2Guid = resourceid, _param1DateTime = fromdate, _param2DateTime = todate, _param3Guid = bookedby };
			c.DataPortal_Execute();
			return c;

		}
		/// <summary>
		/// Save the task status for the resource and the task
		/// </summary>
		/// <param name="remainingHours">remaining hours</param>
		/// <param name="percentComplete">percentage completed</param>
		/// <param name="forecastFinish">forecast finish date</param>
		/// <param name="actualFinish">actual finish</param>
		/// <param name="taskStatus">task status</param>
		/// <param name="updatedBy">update by resource</param>
		/// <param name="taskId">task id</param>
		/// <param name="resourceId">resource id</param>
		/// <param name="resourceComment">the comment by resource for status</param>
		/// <param name="forecastStart">the forecast start for the task if more of than one resource is working</param>
		/// <returns></returns>
		public static TimesheetCommand SaveTimesheetStatus(decimal remainingHours, decimal percentComplete, DateTime forecastFinish, DateTime actualFinish, string taskStatus, Guid updatedBy, Guid taskId, Guid resourceId, string resourceComment, DateTime forecastStart)
		{
			// Slot mapping for this command: decimals hold remaining hours then percent complete;
			// dates hold forecast finish, actual finish, then forecast start; Guids hold
			// updated-by, task, then resource. Keep this order in step with the execute method.
			var c = new TimesheetCommand { _commandType = "SaveTimesheetStatus", _param1Decimal = remainingHours, _param2Decimal = percentComplete, _param1DateTime = forecastFinish, _param2DateTime = actualFinish, _param1String = taskStatus, _param1Guid = updatedBy, _param2Guid = taskId, _param3Guid = resourceId, _resourceComment = resourceComment, _param3DateTime = forecastStart };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Gets the hour percision.
		/// </summary>
		/// <param name="workgroupid">The workgroupid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand GetHourPercision(Guid workgroupid)
		{
			// Only the workgroup ID is sent; the result comes back on the returned command's
			// output properties.
			var c = new TimesheetCommand { _commandType = "GetHourPercision", _param1Guid = workgroupid };
			c.DataPortal_Execute();
			return c;
		}
		/// <summary>
		/// Gets the Max time per day for Worggroup.
		/// </summary>
		/// <param name="workgroupid">The workgroupid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand MaxTimePerDay(Guid workgroupid)
		{
			// Takes only the workgroup, unlike MaxTimePerDayForTimeSheetResource, which also
			// passes a resource ID in _param2Guid.
			var c = new TimesheetCommand { _commandType = "MaxTimePerDay", _param1Guid = workgroupid };
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Gets the Max time per day for Timesheet Resource.
		/// </summary>
		/// <param name="workgroupid">The workgroupid.</param>
		/// <param name="resourceid">The resourceid.</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand MaxTimePerDayForTimeSheetResource(Guid workgroupid, Guid resourceid)
		{
			// _param2Boolean is left at its default of false, so this overload behaves like the
			// external-client one called with externalClient false.
			var c = new TimesheetCommand { _commandType = "MaxTimePerDayForTimeSheetResource", _param1Guid = workgroupid, _param2Guid = resourceid};
			c.DataPortal_Execute();
			return c;
		}

		/// <summary>
		/// Gets the Max time per day for Timesheet Resource.
		/// </summary>
		/// <param name="workgroupid">The workgroupid.</param>
		/// <param name="resourceid">The resourceid.</param>
		/// <param name="externalClient">is the request from external client?</param>
		/// <returns>CommandObject</returns>
		public static TimesheetCommand MaxTimePerDayForTimeSheetResource(Guid workgroupid, Guid resourceid, bool externalClient = false)
		{
			// The external-client flag travels in _param2Boolean; _param1Boolean is not set by
			// this command.
			var c = new TimesheetCommand { _commandType = "MaxTimePerDayForTimeSheetResource", _param1Guid = workgroupid, _param2Guid = resourceid, _param2Boolean = externalClient };
			c.DataPortal_Execute();
			return c;
		}
		#endregion
	}
}
