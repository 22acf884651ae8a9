/*
 * Defines a CSLA business object for one timesheet time entry: it registers the entry's extra
 * properties, attaches a large set of validation rules, and implements create, fetch, insert,
 * update and delete through stored procedures. Factory methods go through the DataPortal to the
 * DataPortal_ and Child_ methods. Those methods either initialize a new entry or copy one database
 * row into properties and private caches through Fetch. The rules read the same private caches
 * (the FedAudit flag, plan-date and plan-hour restriction data, time-code settings) and fill them
 * lazily from TimesheetCommand calls. PropertyHasChanged clears some of these caches so they are
 * re-read after the task changes. Before an insert or update, day values are converted into the
 * hour fields, because the stored procedures receive hour values and a conversion factor rather
 * than day values.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Rules;
using Csla.Serialization;
using FluentValidation.Internal;
using FluentValidation.Results;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Shared;
using CommandObjects = Albezo.CommonServices.Shared.CommandObjects;
using Albezo.CommonServices.BO.Globalization;
using Albezo.BusinessServices.Shared;

namespace Albezo.BusinessServices.Timesheet
{
	/// <summary>
	/// TimeEntity (implementation of CPEditableChild) .
	/// </summary>
	[Serializable()]
	public class TimeEntity : BaseTimeEntity<TimeEntity>, ITime, IPNDMetadata
	{

		/// <summary>
		/// Cached result of TimesheetCommand.IsFedAudit for the current task; null means not yet
		/// known, so ValidateFedAuditRule queries it on demand. Fetch preloads it from the FedAudit
		/// column, and PropertyHasChanged clears it whenever TaskId changes.
		/// </summary>
		private bool? isFedAudit = null;
		/// <summary>
		/// Plan-date restriction flags at task assignment, task and project level.
		/// ValidateRestrictionsRule treats a null taskRestrictPDEnabled as the signal to reload
		/// every restriction field in one GetTimeRestrictionInfo call, so this group is filled
		/// together, either there or in Fetch.
		/// </summary>
		private bool? taRestrictPDEnabled = null;
		private bool? taskRestrictPDEnabled = null;
		private bool? projectRestrictPDEnabled = null;

		/// <summary>
		/// Plan-hour restriction flags at the same three levels; if any one of them is true,
		/// ValidateRestrictionsRule computes this entry's change in hours and compares it with
		/// running totals.
		/// </summary>
		private bool? taRestrictPHEnabled = null;
		private bool? taskRestrictPHEnabled = null;
		private bool? projectRestrictPHEnabled = null;

		/// <summary>
		/// Planned start and finish dates that bound TimeDate when the matching plan-date flag is
		/// on; the comparisons use &lt; and &gt;, so a TimeDate equal to either end passes.
		/// </summary>
		private SmartDate? taPlannedStart = null;
		private SmartDate? taPlannedFinish = null;
		private SmartDate? taskPlannedStart = null;
		private SmartDate? taskPlannedFinish = null;
		private SmartDate? projectPlannedStart = null;
		private SmartDate? projectPlannedFinish = null;

		/// <summary>
		/// Planned hour ceilings; each is compared with the time already entered plus this entry's
		/// change in hours.
		/// </summary>
		private decimal? taPlannedHours = null;
		private decimal? taskPlannedhours = null;
		private decimal? projectPlannedHours = null;

		/// <summary>
		/// The ITime parent id is this entry's own TimeId, read from the property store.
		/// </summary>
		Guid ITime.ParentId { get { return this.GetProperty(TimeIdProperty); } }

		/// <summary>
		/// Time-code settings as pairs of code name and a delimited detail string. It is set from
		/// the list passed to Child_Fetch, or filled from GetTimeCodes the first time
		/// ValidateCodeDetailsRule runs while it is null.
		/// </summary>
		private List<KeyValuePair<string, string>> timecodes { get; set; }

		#region Business Properties

		/*Changes for PND - Jira - 8179*/
		public static readonly PropertyInfo<string> PNDUnitTypeProperty = RegisterProperty<string>(p => p.PNDUnitType);

		/// <summary>
		/// Gets and sets the PND unit type
		/// </summary>
		public string PNDUnitType
		{
			// Fetch loads this value from the logged-in user's unit type for "TIM", not from the
			// resource on the row.
			get { return GetProperty(PNDUnitTypeProperty); }
			set { SetProperty(PNDUnitTypeProperty, value); }
		}

		/// <summary>
		/// Invoice Status
		/// </summary>
		public static readonly PropertyInfo<int> InvoiceStatusProperty = RegisterProperty<int>(p => p.InvoiceStatus);

		/// <summary>
		/// Invoice Status
		/// </summary>
		public int InvoiceStatus
		{
			get { return GetProperty(InvoiceStatusProperty); }
			set { SetProperty(InvoiceStatusProperty, value); }
		}


		/// <summary>
		/// Time Id
		/// </summary>
		public static readonly PropertyInfo<Guid> TimeIdProperty = RegisterProperty<Guid>(p => p.TimeId);

		/// <summary>
		/// Time Id
		/// </summary>
		public Guid TimeId
		{
			// Key of the row; it is sent as @TimeId by insert, update and delete, and used by
			// GetTimeById and the access checks.
			get { return GetProperty(TimeIdProperty); }
			set { SetProperty(TimeIdProperty, value); }
		}

		/// <summary>
		/// Project Deleted
		/// </summary>
		public static readonly PropertyInfo<bool?> ProjectDeletedProperty = RegisterProperty<bool?>(p => p.ProjectDeleted);

		/// <summary>
		/// Project Deleted
		/// </summary>
		public bool? ProjectDeleted
		{
			get { return GetProperty(ProjectDeletedProperty); }
			set { SetProperty(ProjectDeletedProperty, value); }
		}

		/// <summary>
		/// Project Status
		/// </summary>
		public static readonly PropertyInfo<string> ProjectStatusProperty = RegisterProperty<string>(p => p.ProjectStatus);

		/// <summary>
		/// Project Status
		/// </summary>
		public string ProjectStatus
		{
			get { return GetProperty(ProjectStatusProperty); }
			set { SetProperty(ProjectStatusProperty, value); }
		}

		/// <summary>
		/// Task Deleted
		/// </summary>
		public static readonly PropertyInfo<bool?> TaskDeletedProperty = RegisterProperty<bool?>(p => p.TaskDeleted);

		/// <summary>
		/// Task Deleted
		/// </summary>
		public bool? TaskDeleted
		{
			get { return GetProperty(TaskDeletedProperty); }
			set { SetProperty(TaskDeletedProperty, value); }
		}

		/// <summary>
		/// Open Task
		/// </summary>
		public static readonly PropertyInfo<bool?> OpenTaskProperty = RegisterProperty<bool?>(p => p.OpenTask);

		/// <summary>
		/// Open Task
		/// </summary>
		public bool? OpenTask
		{
			get { return GetProperty(OpenTaskProperty); }
			set { SetProperty(OpenTaskProperty, value); }
		}

		/// <summary>
		/// Task Status
		/// </summary>
		public static readonly PropertyInfo<string> TaskStatusProperty = RegisterProperty<string>(p => p.TaskStatus);

		/// <summary>
		/// Task Status
		/// </summary>
		public string TaskStatus
		{
			get { return GetProperty(TaskStatusProperty); }
			set { SetProperty(TaskStatusProperty, value); }
		}

		/// <summary>
		/// Time Date
		/// </summary>
		public static readonly PropertyInfo<SmartDate> TimeDateProperty = RegisterProperty<SmartDate>(p => p.TimeDate);

		/// <summary>
		/// Time Date
		/// </summary>
		public SmartDate TimeDate
		{
			// The payroll-lag, cutoff-date, max-hours and plan-date rules all read this date.
			get { return GetProperty(TimeDateProperty); }
			set { SetProperty(TimeDateProperty, value); }
		}

		/// <summary>
		/// Task Lock
		/// </summary>
		public static readonly PropertyInfo<bool?> TaskLockProperty = RegisterProperty<bool?>(p => p.TaskLock);

		/// <summary>
		/// Task Lock
		/// </summary>
		public bool? TaskLock
		{
			get { return GetProperty(TaskLockProperty); }
			set { SetProperty(TaskLockProperty, value); }
		}

		/// <summary>
		/// Task Assignment Deleted
		/// </summary>
		public static readonly PropertyInfo<bool?> TaskAssignmentDeletedProperty = RegisterProperty<bool?>(p => p.TaskAssignmentDeleted);

		/// <summary>
		/// Task Assignment Deleted
		/// </summary>
		public bool? TaskAssignmentDeleted
		{
			get { return GetProperty(TaskAssignmentDeletedProperty); }
			set { SetProperty(TaskAssignmentDeletedProperty, value); }
		}

		/// <summary>
		/// Task Assignment Lock
		/// </summary>
		public static readonly PropertyInfo<bool?> TaskAssignmentLockProperty = RegisterProperty<bool?>(p => p.TaskAssignmentLock);

		/// <summary>
		/// Task Assignment Lock
		/// </summary>
		public bool? TaskAssignmentLock
		{
			get { return GetProperty(TaskAssignmentLockProperty); }
			set { SetProperty(TaskAssignmentLockProperty, value); }
		}

		/// <summary>
		/// Status Date
		/// </summary>
		public static readonly PropertyInfo<SmartDate> StatusDateProperty = RegisterProperty<SmartDate>(p => p.StatusDate);

		/// <summary>
		/// Status Date
		/// </summary>
		public SmartDate StatusDate
		{
			get { return GetProperty(StatusDateProperty); }
			set { SetProperty(StatusDateProperty, value); }
		}

		/// <summary>
		/// Stat Used
		/// </summary>
		public static readonly PropertyInfo<bool?> StatUsedProperty = RegisterProperty<bool?>(p => p.StatUsed);

		/// <summary>
		/// Stat Used
		/// </summary>
		public bool? StatUsed
		{
			get { return GetProperty(StatUsedProperty); }
			set { SetProperty(StatUsedProperty, value); }
		}

		/// <summary>
		/// Status Frequency
		/// </summary>
		public static readonly PropertyInfo<short?> StatusFrequencyProperty = RegisterProperty<short?>(p => p.StatusFrequency);

		/// <summary>
		/// Status Frequency
		/// </summary>
		public short? StatusFrequency
		{
			get { return GetProperty(StatusFrequencyProperty); }
			set { SetProperty(StatusFrequencyProperty, value); }
		}

		/// <summary>
		/// First Status
		/// </summary>
		public static readonly PropertyInfo<SmartDate> FirstStatusProperty = RegisterProperty<SmartDate>(p => p.FirstStatus);

		/// <summary>
		/// First Status
		/// </summary>
		public SmartDate FirstStatus
		{
			get { return GetProperty(FirstStatusProperty); }
			set { SetProperty(FirstStatusProperty, value); }
		}

		/// <summary>
		/// Billable
		/// </summary>
		public static readonly PropertyInfo<bool?> BillableProperty = RegisterProperty<bool?>(p => p.Billable);

		/// <summary>
		/// Billable
		/// </summary>
		public bool? Billable
		{
			get { return GetProperty(BillableProperty); }
			set { SetProperty(BillableProperty, value); }
		}

		/// <summary>
		/// Task StatusNot Required
		/// </summary>
		public static readonly PropertyInfo<bool?> TaskStatusNotRequiredProperty = RegisterProperty<bool?>(p => p.TaskStatusNotRequired);

		/// <summary>
		/// Task StatusNot Required
		/// </summary>
		public bool? TaskStatusNotRequired
		{
			get { return GetProperty(TaskStatusNotRequiredProperty); }
			set { SetProperty(TaskStatusNotRequiredProperty, value); }
		}

		/// <summary>
		/// Remaining Hours
		/// </summary>
		public static readonly PropertyInfo<decimal?> RemainingHoursProperty = RegisterProperty<decimal?>(p => p.RemainingHours);

		/// <summary>
		/// Remaining Hours
		/// </summary>
		public decimal? RemainingHours
		{
			get { return GetProperty(RemainingHoursProperty); }
			set { SetProperty(RemainingHoursProperty, value); }
		}

		/// <summary>
		/// Remaining Days
		/// </summary>
		public static readonly PropertyInfo<decimal?> RemainingDaysProperty = RegisterProperty<decimal?>(p => p.RemainingDays);

		/// <summary>
		/// Remaining Days
		/// </summary>
		public decimal? RemainingDays
		{
			get { return GetProperty(RemainingDaysProperty); }
			set { SetProperty(RemainingDaysProperty, value); }
		}

		/// <summary>
		/// Percent Complete
		/// </summary>
		public static readonly PropertyInfo<decimal?> PercentCompleteProperty = RegisterProperty<decimal?>(p => p.PercentComplete);

		/// <summary>
		/// Percent Complete
		/// </summary>
		public decimal? PercentComplete
		{
			get { return GetProperty(PercentCompleteProperty); }
			set { SetProperty(PercentCompleteProperty, value); }
		}

		/// <summary>
		/// Forecast Start
		/// </summary>
		public static readonly PropertyInfo<SmartDate> ForecastStartProperty = RegisterProperty<SmartDate>(p => p.ForecastStart);

		/// <summary>
		/// Forecast Start
		/// </summary>
		public SmartDate ForecastStart
		{
			get { return GetProperty(ForecastStartProperty); }
			set { SetProperty(ForecastStartProperty, value); }
		}

		/// <summary>
		/// Forecast Finish
		/// </summary>
		public static readonly PropertyInfo<SmartDate> ForecastFinishProperty = RegisterProperty<SmartDate>(p => p.ForecastFinish);

		/// <summary>
		/// Forecast Finish
		/// </summary>
		public SmartDate ForecastFinish
		{
			get { return GetProperty(ForecastFinishProperty); }
			set { SetProperty(ForecastFinishProperty, value); }
		}

		/// <summary>
		/// Project Type
		/// </summary>
		public static readonly PropertyInfo<string> ProjectTypeProperty = RegisterProperty<string>(p => p.ProjectType);

		/// <summary>
		/// Project Type
		/// </summary>
		public string ProjectType
		{
			get { return GetProperty(ProjectTypeProperty); }
			set { SetProperty(ProjectTypeProperty, value); }
		}

		/// <summary>
		/// Planned Finish
		/// </summary>
		public static readonly PropertyInfo<SmartDate> PlannedFinishProperty = RegisterProperty<SmartDate>(p => p.PlannedFinish);

		/// <summary>
		/// Planned Finish
		/// </summary>
		public SmartDate PlannedFinish
		{
			get { return GetProperty(PlannedFinishProperty); }
			set { SetProperty(PlannedFinishProperty, value); }
		}

		/// <summary>
		/// View Project
		/// </summary>
		public static readonly PropertyInfo<int?> ViewProjectProperty = RegisterProperty<int?>(p => p.ViewProject);

		/// <summary>
		/// View Project
		/// </summary>
		public int? ViewProject
		{
			get { return GetProperty(ViewProjectProperty); }
			set { SetProperty(ViewProjectProperty, value); }
		}

		/// <summary>
		/// Planned Start
		/// </summary>
		public static readonly PropertyInfo<SmartDate> PlannedStartProperty = RegisterProperty<SmartDate>(p => p.PlannedStart);

		/// <summary>
		/// Planned Start
		/// </summary>
		public SmartDate PlannedStart
		{
			get { return GetProperty(PlannedStartProperty); }
			set { SetProperty(PlannedStartProperty, value); }
		}

		/// <summary>
		/// Planned Hours
		/// </summary>
		public static readonly PropertyInfo<decimal?> PlannedHoursProperty = RegisterProperty<decimal?>(p => p.PlannedHours);

		/// <summary>
		/// Planned Hours
		/// </summary>
		public decimal? PlannedHours
		{
			get { return GetProperty(PlannedHoursProperty); }
			set { SetProperty(PlannedHoursProperty, value); }
		}

		/// <summary>
		/// Planned Days
		/// </summary>
		public static readonly PropertyInfo<decimal?> PlannedDaysProperty = RegisterProperty<decimal?>(p => p.PlannedDays);

		/// <summary>
		/// Planned Days
		/// </summary>
		public decimal? PlannedDays
		{
			get { return GetProperty(PlannedDaysProperty); }
			set { SetProperty(PlannedDaysProperty, value); }
		}

		/// <summary>
		/// Actual Start
		/// </summary>
		public static readonly PropertyInfo<SmartDate> ActualStartProperty = RegisterProperty<SmartDate>(p => p.ActualStart);

		/// <summary>
		/// Actual Start
		/// </summary>
		public SmartDate ActualStart
		{
			get { return GetProperty(ActualStartProperty); }
			set { SetProperty(ActualStartProperty, value); }
		}

		/// <summary>
		/// Actual Finish
		/// </summary>
		public static readonly PropertyInfo<SmartDate> ActualFinishProperty = RegisterProperty<SmartDate>(p => p.ActualFinish);

		/// <summary>
		/// Actual Finish
		/// </summary>
		public SmartDate ActualFinish
		{
			get { return GetProperty(ActualFinishProperty); }
			set { SetProperty(ActualFinishProperty, value); }
		}

		/// <summary>
		/// Actual Hours
		/// </summary>
		public static readonly PropertyInfo<decimal?> ActualHoursProperty = RegisterProperty<decimal?>(p => p.ActualHours);

		/// <summary>
		/// Actual Hours
		/// </summary>
		public decimal? ActualHours
		{
			get { return GetProperty(ActualHoursProperty); }
			set { SetProperty(ActualHoursProperty, value); }
		}

		/// <summary>
		/// Actual Days
		/// </summary>
		public static readonly PropertyInfo<decimal?> ActualDaysProperty = RegisterProperty<decimal?>(p => p.ActualDays);

		/// <summary>
		/// Actual Days
		/// </summary>
		public decimal? ActualDays
		{
			get { return GetProperty(ActualDaysProperty); }
			set { SetProperty(ActualDaysProperty, value); }
		}

		/// <summary>
		/// Delete
		/// </summary>
		public static readonly PropertyInfo<int> DeleteProperty = RegisterProperty<int>(p => p.Deleted);

		/// <summary>
		/// Delete
		/// </summary>
		public int Deleted
		{
			// Sent as the @bDelete integer when DataPortal_Insert adds the row.
			get { return GetProperty(DeleteProperty); }
			set { SetProperty(DeleteProperty, value); }
		}

		/// <summary>
		/// Gets and sets the date booked on
		/// </summary>
		public static readonly PropertyInfo<SmartDate> DateBookedOnProperty = RegisterProperty<SmartDate>(p => p.DateBookedOn);

		/// <summary>
		/// Gets and sets the date booked on
		/// </summary>
		public DateTime DateBookedOn
		{
			// The value is stored as a SmartDate but exposed as a DateTime, so the getter and
			// setter cast in each direction. Child_Update sends its DBValue as @Date.
			get { return (DateTime)GetProperty(DateBookedOnProperty); }
			set { SetProperty(DateBookedOnProperty, (SmartDate)value); }
		}

		/// <summary>
		/// Gets and sets the bypass lag day check indicator
		/// </summary>
		public static readonly PropertyInfo<bool> ByPassLagDayCheckProperty = RegisterProperty<bool>(p => p.ByPassLagDayCheck);

		/// <summary>
		/// Gets and sets the bypass lag day check indicator
		/// </summary>
		public bool ByPassLagDayCheck
		{
			// When true, ValidatePayrollLagRule returns at once and the time date is never
			// compared with the payroll lag date.
			get { return GetProperty(ByPassLagDayCheckProperty); }
			set { SetProperty(ByPassLagDayCheckProperty, value); }
		}

		/// <summary>
		/// Resource Name
		/// </summary>
		public static readonly PropertyInfo<string> ResourceNameProperty = RegisterProperty<string>(p => p.ResourceName);

		/// <summary>
		/// Resource Name
		/// </summary>
		public string ResourceName
		{
			get { return GetProperty(ResourceNameProperty); }
			set { SetProperty(ResourceNameProperty, value); }
		}

		/// <summary>
		/// Resource Alt Name
		/// </summary>
		public static readonly PropertyInfo<string> ResourceAltNameProperty = RegisterProperty<string>(p => p.ResourceAltName);

		/// <summary>
		/// Resource Alt Name
		/// </summary>
		public string ResourceAltName
		{
			get { return GetProperty(ResourceAltNameProperty); }
			set { SetProperty(ResourceAltNameProperty, value); }
		}

		/// <summary>
		/// Created By Name
		/// </summary>
		public static readonly PropertyInfo<string> CreatedByNameProperty = RegisterProperty<string>(p => p.CreatedByName);

		/// <summary>
		/// Created By Name
		/// </summary>
		public string CreatedByName
		{
			get { return GetProperty(CreatedByNameProperty); }
			set { SetProperty(CreatedByNameProperty, value); }
		}

		/// <summary>
		/// Created By Alt Name
		/// </summary>
		public static readonly PropertyInfo<string> CreatedByAltNameProperty = RegisterProperty<string>(p => p.CreatedByAltName);

		/// <summary>
		/// Created By Alt Name
		/// </summary>
		public string CreatedByAltName
		{
			get { return GetProperty(CreatedByAltNameProperty); }
			set { SetProperty(CreatedByAltNameProperty, value); }
		}

		/// <summary>
		/// Updated By Name
		/// </summary>
		public static readonly PropertyInfo<string> UpdatedByNameProperty = RegisterProperty<string>(p => p.UpdatedByName);

		/// <summary>
		/// Updated By Name
		/// </summary>
		public string UpdatedByName
		{
			get { return GetProperty(UpdatedByNameProperty); }
			set { SetProperty(UpdatedByNameProperty, value); }
		}

		/// <summary>
		/// Updated By Alt Name
		/// </summary>
		public static readonly PropertyInfo<string> UpdatedByAltNameProperty = RegisterProperty<string>(p => p.UpdatedByAltName);

		/// <summary>
		/// Updated By Alt Name
		/// </summary>
		public string UpdatedByAltName
		{
			get { return GetProperty(UpdatedByAltNameProperty); }
			set { SetProperty(UpdatedByAltNameProperty, value); }
		}

		/// <summary>
		/// Booked By Name
		/// </summary>
		public static readonly PropertyInfo<string> BookedByNameProperty = RegisterProperty<string>(p => p.BookedByName);

		/// <summary>
		/// Booked By Name
		/// </summary>
		public string BookedByName
		{
			get { return GetProperty(BookedByNameProperty); }
			set { SetProperty(BookedByNameProperty, value); }
		}

		/// <summary>
		/// Booked By Alt Name
		/// </summary>
		public static readonly PropertyInfo<string> BookedByAltNameProperty = RegisterProperty<string>(p => p.BookedByAltName);

		/// <summary>
		/// Booked By Alt Name
		/// </summary>
		public string BookedByAltName
		{
			get { return GetProperty(BookedByAltNameProperty); }
			set { SetProperty(BookedByAltNameProperty, value); }
		}

		/// <summary>
		/// Resource Comment
		/// </summary>
		public static readonly PropertyInfo<string> ResourceCommentProperty = RegisterProperty<string>(p => p.ResourceComment);

		/// <summary>
		/// Resource Comment
		/// </summary>
		public string ResourceComment
		{
			get { return GetProperty(ResourceCommentProperty); }
			set { SetProperty(ResourceCommentProperty, value); }
		}

		#endregion

		#region Validation Rules



		#endregion

		/// <summary>
		/// Method populates BusinessRulesList from database
		/// </summary>
		protected override void AddBusinessRules()
		{
			// Base rules are registered first, and the rules loaded here are appended after them.
			base.AddBusinessRules();

			// Add any business rules
			var pageContentIDList = new MobileList<string>
			{
				"62094",
				"62096",
				"71606",
				"71607",
				"71608",
				"71609",
				"71610",
				"71611",
				"71612",
				"71613",
				"71614",
				"71615",
				"71616",
				"71617",
				"71618",
				"71619",
				"71620",
				"71621",
				"62621",
				"93422",
				"94667",
			};

			// One command returns both the page content for these ids and the metadata for the
			// "TimeEntity" entity; AddRules reads field captions from that page content.
			var loaderCommand = BusinessRulesLoaderCommand.Execute(pageContentIDList, "TimeEntity");

			// Either result may be null, and AddRules checks each one before using it.
			this.AddRules(loaderCommand.PageContent, loaderCommand.MetaData);
		}


		/// <summary>
		/// Registers the metadata rules and then the entity's own rules. The entity's own rules are
		/// added only when page content was returned, so a null pc leaves just the metadata rules.
		/// Rules built with a null primary property are object-level rules in CSLA, so they run on
		/// a full CheckRules call rather than when a single field changes.
		/// </summary>
		private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
		{
			if (metaData != null)
			{
				// Metadata rules are attached through the field manager, so they bind to this
				// object's registered properties.
				metaData.AddMetaDataRules(this.BusinessRules, FieldManager);
			}
			if (pc != null)
			{
				// Object-level rules, each given the API error code it reports under. Most of them
				// build their message text inside Execute rather than from the empty caption
				// passed here.
				this.BusinessRules.AddRule(new ValidateTimeEntryValue(null, string.Empty, (int)APIErrorCode.TimeEntryNoValueToSave));
				this.BusinessRules.AddRule(new ValidateTimeEntry(null, string.Empty, (int)APIErrorCode.TimeEntryDeniedModified));
				this.BusinessRules.AddRule(new ValidateMaxHoursPerDay(null, string.Empty, (int)APIErrorCode.TimeEntryMaxHoursinDayExceeded));
				this.BusinessRules.AddRule(new IsValidResourceId(null, string.Empty, (int)APIErrorCode.NoContent));
				this.BusinessRules.AddRule(new ValidateReferentEntitiesRule(null, string.Empty, (int)APIErrorCode.NoContent));
				this.BusinessRules.AddRule(new ValidateFeature(null, string.Empty, (int)APIErrorCode.TimeEntryLacksTimeFeature));
				this.BusinessRules.AddRule(new ValidateLockedInactiveTaskProject(null, string.Empty, (int)APIErrorCode.TimeEntryTaskProjectLockedOrClosed));
				this.BusinessRules.AddRule(new ValidateCanAdjustTime(null, string.Empty, (int)APIErrorCode.TimeEntryNoAdjustTimeFeature));
				this.BusinessRules.AddRule(new ValidateCodeOptionsValuesRule(null, string.Empty, string.Empty, (int)APIErrorCode.TimeEntryNotValidCodes));

				// Required-guid checks for the task, resource, work code category, work code,
				// location group and location. Captions come from pc by id, except the resource
				// caption, which is read from the singular title description.
				this.BusinessRules.AddRule(new GuidRequiredRule(TaskIdProperty, pc.GetPageContentValue("71606"), (int)APIErrorCode.MissingTask));
				this.BusinessRules.AddRule(new GuidRequiredRule(ResourceIDProperty, CommandObjects.GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description, (int)APIErrorCode.MissingResource));
				this.BusinessRules.AddRule(new GuidRequiredRule(WorkcodeCategoryIdProperty, pc.GetPageContentValue("71609"), (int)APIErrorCode.MissingWorkCodeCategory));
				this.BusinessRules.AddRule(new GuidRequiredRule(WorkCodeIdProperty, pc.GetPageContentValue("71610"), (int)APIErrorCode.MissingWorkCode));
				this.BusinessRules.AddRule(new GuidRequiredRule(WorkLocationGroupIdProperty, pc.GetPageContentValue("71611"), (int)APIErrorCode.MissingWorkLocationGroup));
				this.BusinessRules.AddRule(new GuidRequiredRule(WorkLocationIdProperty, pc.GetPageContentValue("71612"), (int)APIErrorCode.MissingWorkLocation));
				// Rules given a page content id pass it to the CPBusinessRule base, and Execute
				// reads it back as PageContentId for the error text.
				this.BusinessRules.AddRule(new ValidatePayrollLagRule(null, "71613", string.Empty, (int)APIErrorCode.TimeEntryBeforePayrollLag));
				// Three instances share one implementation; PrimaryProperty decides which field is
				// tested and which message is used. PropertyHasChanged re-checks the other two
				// whenever any of TaskId, Description or Comments changes.
				this.BusinessRules.AddRule(new ValidateFedAuditRule(TaskIdProperty, "71606", string.Empty, (int)APIErrorCode.MissingTask));
				this.BusinessRules.AddRule(new ValidateFedAuditRule(DescriptionProperty, "94667", string.Empty, (int)APIErrorCode.EmptyDescription));
				this.BusinessRules.AddRule(new ValidateFedAuditRule(CommentsProperty, "93422", string.Empty, (int)APIErrorCode.TimeCommentsFedAudit));
				// Bound to TimeDate, so it runs when the date changes as well as on a full check.
				this.BusinessRules.AddRule(new ValidateCutoffDateRule(TimeDateProperty,"71615", string.Empty, (int)APIErrorCode.TimeEntryNotWithinCutOffDates));
				// The parameterless constructor supplies its own error code and leaves the primary
				// property null.
				this.BusinessRules.AddRule(new ValidateRestrictionsRule());
				
				// One instance per time code property. Each instance derives its settings key from
				// the property name, so the three calls differ only in property and error code.
				this.BusinessRules.AddRule(new ValidateCodeDetailsRule(TimeCode1Property, "", string.Empty, (int)APIErrorCode.TimeCode1EmptyCheckDetails));
				this.BusinessRules.AddRule(new ValidateCodeDetailsRule(TimeCode2Property, "", string.Empty, (int)APIErrorCode.TimeCode2EmptyCheckDetails));
				this.BusinessRules.AddRule(new ValidateCodeDetailsRule(TimeCode3Property, "", string.Empty, (int)APIErrorCode.TimeCode3EmptyCheckDetails));
			}
		}

		/// <summary>
		/// Re-checks the dependent rules when the task, description or comments change.
		/// </summary>
		/// <param name="property">The changed property.</param>
		protected override void PropertyHasChanged(IPropertyInfo property)
		{
			base.PropertyHasChanged(property);

			// The switch compares name strings, so these literals must match the registered
			// property names exactly.
			switch (property.Name)
			{
				case "TaskId":
					// Clearing these caches makes the next audit and restriction checks query the
					// new task. ValidateRestrictionsRule reloads every restriction field when
					// taskRestrictPDEnabled is null, so clearing that one flag refreshes the whole
					// group.
					isFedAudit = null;
					taskRestrictPDEnabled = null;
					// The Description and Comments audit rules depend on the task's audit flag, so
					// they are re-checked here; otherwise their broken state would still reflect
					// the previous task.
					BusinessRules.CheckRules(DescriptionProperty);
					BusinessRules.CheckRules(CommentsProperty);
					break;
				case "Description":
					// Re-checking the related properties lets the audit rule instances bound to
					// them re-evaluate along with the one bound to Description.
					BusinessRules.CheckRules(TaskIdProperty);
					BusinessRules.CheckRules(CommentsProperty);
					break;
				case "Comments":
					BusinessRules.CheckRules(DescriptionProperty);
					BusinessRules.CheckRules(TaskIdProperty);
					break;
			}
		}


		#region Rule Implementations



		/// <summary>
		/// Rejects a new, non-adjustment entry for a known resource when both of its time values
		/// for the resource's unit type are zero.
		/// </summary>
		private class ValidateTimeEntryValue : CPBusinessRule
		{
			public ValidateTimeEntryValue(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
			{

			}

			protected override void Execute(IRuleContext context)
			{
				var source = (TimeEntity)context.Target;
				// Existing entries, entries without a resource, and adjustment entries skip the
				// check; a null AdjustmentStatus counts as false.
				if (!source.IsNew || source.ResourceID == null || source.ResourceID == Guid.Empty || source.AdjustmentStatus.GetValueOrDefault())
				{
					return;
				}
				var pageContentList = PageContentNameValueList.GetStrings("62100", "62095");
				var message = string.Empty;
				// The unit type decides which pair is tested: "D" uses the day fields, "H" uses
				// the hour fields, and "F" or any other value adds no error.
				var unitType = PlanningInDays.UserUnitType((Guid)source.ResourceID, "TIM", source.ExternalClient);
				switch (unitType)
				{
					case "D":
						// Comparing a nullable decimal with 0 yields false when the value is null,
						// so the error needs both values to be actual zeros; a null paired with a
						// zero does not trigger it.
						if (source.PNDDRegularTime == 0 && source.PNDDOverTime == 0)
						{
							// The task name is looked up only when a task is set; otherwise the
							// message argument stays empty.
							message = source.TaskId == null ? message : TimesheetCommand.GetTaskName(source.TaskId.Id.Value).OutputField;
							// The message is formatted with the short date of the start time and
							// the task name.
							context.AddErrorResult(pageContentList.GetPageContentValue("62100", source.StartTime.Date.ToShortDateString(), message));
							return;
						}
						break;
					case "F":
						return;
					case "H":
						if (source.PNDHRegularTime == 0 && source.PNDHOverTime == 0)
						{
							message = source.TaskId == null ? message : TimesheetCommand.GetTaskName(source.TaskId.Id.Value).OutputField;
							context.AddErrorResult(pageContentList.GetPageContentValue("62095", source.StartTime.Date.ToShortDateString(), message));
						}
						break;
				}
			}
		}


		/// <summary>
		/// Rejects an entry whose time, added to the resource's existing total for the same day,
		/// exceeds the daily maximum for the resource's workgroup.
		/// </summary>
		private class ValidateMaxHoursPerDay : CPBusinessRule
		{
			public ValidateMaxHoursPerDay(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
			{

			}

			protected override void Execute(IRuleContext context)
			{
				var source = (TimeEntity)context.Target;

				if (source.ResourceID == null || source.ResourceID == Guid.Empty)
				{
					return;
				}

				// The resource information supplies the workgroup id used to find the daily
				// maximum.
				var Resource = ResourceInformation.GetResourceInformation((Guid)source.ResourceID);

				// The day's total is requested with the date, the resource and this entry's
				// TimeId.
				var hoursForDay = TimesheetCommand.GetResourceTotalHoursForDay(source.TimeDate, (Guid)source.ResourceID, source.TimeId, source.ExternalClient).OutputDecimal;
				decimal maxTimePerDay = TimesheetCommand.MaxTimePerDayForTimeSheetResource(Resource.WorkgroupId, (Guid)source.ResourceID, source.ExternalClient).OutputDecimal;
				PageContentNameValueList pageContentList = PageContentNameValueList.GetStrings("61262", "62065");

				var unitType = PlanningInDays.UserUnitType((Guid)source.ResourceID, "TIM", source.ExternalClient);
				switch (unitType)
				{
					case "D":
						// Null values count as zero. Example with unit "H": regular 6, overtime 1
						// and a day total of 2 give 9, which exceeds a maximum of 8 and adds the
						// error. A sum of exactly 8 passes, because the test is strictly greater.
						if (source.PNDDRegularTime.GetValueOrDefault() + source.PNDDOverTime.GetValueOrDefault() + hoursForDay > maxTimePerDay)
						{
							// The maximum is inserted into the message text.
							context.AddErrorResult(pageContentList.GetPageContentValue("62065", maxTimePerDay.ToString()));
						}
						break;
					case "F":
						return;
					case "H":
						if (source.PNDHRegularTime.GetValueOrDefault() + source.PNDHOverTime.GetValueOrDefault() + hoursForDay > maxTimePerDay)
						{
							context.AddErrorResult(pageContentList.GetPageContentValue("61262", maxTimePerDay.ToString()));
						}
						break;
				}
			}
		}

		/// <summary>
		/// Fails when the entry's date falls on or before the payroll lag date computed for the
		/// resource.
		/// </summary>
		private class ValidatePayrollLagRule : CPBusinessRule
		{
			/// <summary>
			/// Page content id used by the two-argument constructor; AddRules uses the
			/// four-argument one.
			/// </summary>
			private const string DEFAULT_PAGECONTENTID = "71613";

			/// <summary>
			/// Initializes an instance of the <see cref="ValidatePayrollLagRule"/> class.
			/// </summary>
			/// <param name="primaryProperty"></param>
			/// <param name="fieldCaption"></param>
			public ValidatePayrollLagRule(IPropertyInfo primaryProperty, string fieldCaption ) : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)APIErrorCode.ValidationError)
			{

			}

			/// <summary>
			/// Constructor used by AddRules, which passes the page content id and error code
			/// explicitly.
			/// </summary>
			public ValidatePayrollLagRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
			}

			/// <summary>
			/// Checks if timesheet date is before payroll lag date.
			/// Adds error if is.
			/// </summary>
			/// <param name="context">The <see cref="IRuleContext"/>.</param>
			protected override void Execute(IRuleContext context)
			{
				var target = (TimeEntity)context.Target;

				if (target.ByPassLagDayCheck)
				{
					return;
				}

				if (target.ResourceID == null || target.ResourceID == Guid.Empty)
				{
					return;
				}

				// Only the date part is compared, so the time of day never affects the result.
				var timeDate = target.TimeDate.Date.Date;
				var Resource = ResourceInformation.GetResourceInformation((Guid)target.ResourceID);
				// The lag date is derived from the resource's first payroll, payroll cycle and lag
				// days.
				DateTime fPayLag = TimesheetCommand.AdjustPayroll((Guid)target.ResourceID, Resource.FirstPayroll, Resource.PayrollCycle, Resource.PayrollLagDays).OutputDate.Date;

				// Compare returns zero or less when the time date is the same as or earlier than
				// the lag date, so a date equal to the lag date also fails.
				if (DateTime.Compare(timeDate, fPayLag) <= 0)
				{
					// The message comes from the page content id given at construction.
					var errorMessage = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
					context.AddErrorResult(errorMessage);
				}
			}
		}

		/// <summary>
		/// Checks required text for tasks whose FedAudit flag is set; which field is tested depends
		/// on the instance's primary property.
		/// </summary>
		private class ValidateFedAuditRule : CPBusinessRule
		{

			/// <summary>
			/// Page content id used by the two-argument constructor; AddRules passes an explicit id
			/// to each instance.
			/// </summary>
			private const string DEFAULT_PAGECONTENTID = "94667";

			/// <summary>
			/// This constructor is used when the default pagecontent message is to be used.
			/// </summary>
			/// <param name="primaryProperty">
			/// Value for PropertyInfo
			/// </param>
			/// <param name="fieldCaption">
			/// FieldCaption</param>
			public ValidateFedAuditRule(IPropertyInfo primaryProperty, string fieldCaption) : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)APIErrorCode.ValidationError)
			{
				// Declaring the primary property as an input makes its value available through
				// context.InputPropertyValues in Execute.
				InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			/// <summary>
			/// This constructor is used when a different pagecontent message is to be used.
			/// </summary>
			/// <param name="primaryProperty">Value for PropertyInfo</param>
			/// <param name="pageContentId">Pagecontent text</param>
			/// <param name="fieldCaption">FieldCaption</param>
			public ValidateFedAuditRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption,  int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
				InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			protected override void Execute(IRuleContext context)
			{
				var target = (TimeEntity)context.Target;

				if (target.TaskId != null)
				{
					// The input value is turned into text, and an empty string counts as a missing
					// value in the test below.
					var condition = context.InputPropertyValues[PrimaryProperty].ToString();
					// Runs only when the task's database value is non-empty and is not an empty
					// guid.
					if (target.TaskId.DBValue.ToString().Length > 0 && !Albezo.CommonServices.Utility.IsEmptyGuid(target.TaskId.DBValue.ToString()))
				{

						// The flag is queried once per task and cached on the entity;
						// PropertyHasChanged clears it when TaskId changes.
						if (!target.isFedAudit.HasValue)
						{
							target.isFedAudit = TimesheetCommand.IsFedAudit((Guid)target.TaskId.DBValue).OutputBoolean;
						}

						if (target.isFedAudit.Value)
						{
							// && binds tighter than ||, so this reads as: (Comments, existing
							// entry, status in the list, and empty) or (Description and empty).
							// Names compare case-insensitively. The status is wrapped in pipes
							// before the search so only whole entries match: "P" finds "|P|",
							// while a status of "S" looks for "|S|" and is not found inside
							// "|AS|".
							if ((string.Compare(PrimaryProperty.Name.ToString(), "Comments", true) == 0 && !target.IsNew && ("|P|P2|A|R|AS|RAS|").IndexOf("|" + target.AdjustedApprovalStatus + "|") != -1)
							&&
							condition.Length == 0
							||
							(string.Compare(PrimaryProperty.Name.ToString(), "Description", true) == 0 && condition.Length == 0)
							)
							{
								string errorMessage = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
								// The error is attached to the primary property, so it is reported
								// against that field.
								context.AddErrorResult(PrimaryProperty, errorMessage);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Checks the time date against the cut-off results returned for the task's billing office
		/// and the resource.
		/// </summary>
		private class ValidateCutoffDateRule : CPBusinessRule
		{

			/// <summary>
			/// Page content id used by the two-argument constructor; AddRules passes its own id.
			/// </summary>
			private const string DEFAULT_PAGECONTENTID = "94667";

			/// <summary>
			/// This constructor is used when the default pagecontent message is to be used.
			/// </summary>
			/// <param name="primaryProperty">
			/// Value for PropertyInfo
			/// </param>
			/// <param name="fieldCaption">
			/// FieldCaption</param>
			public ValidateCutoffDateRule(IPropertyInfo primaryProperty, string fieldCaption) : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)APIErrorCode.ValidationError)
			{
				InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			/// <summary>
			/// This constructor is used when a different pagecontent message is to be used.
			/// </summary>
			/// <param name="primaryProperty">Value for PropertyInfo</param>
			/// <param name="pageContentId">Pagecontent text</param>
			/// <param name="fieldCaption">FieldCaption</param>
			public ValidateCutoffDateRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
				InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			protected override void Execute(IRuleContext context)
			{
				var target = (TimeEntity)context.Target;

				// Without a resource, no cut-off lookup is made.
				if (target.ResourceID == null || target.ResourceID == Guid.Empty)
				{
					return;
				}

				// When CheckFeature returns true for the logged-in user and "PPP", the whole check
				// is skipped.
				if(Albezo.CommonServices.CPFeatures.CheckFeature(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString(), "PPP", false, true))
				{
					return;
				}

				var StartResult = string.Empty;
				var EndResult = string.Empty;
				DateTime TimeDate = target.TimeDate.Date.Date;
				// The billing office is taken from the task, so TaskId and its Id must be set by
				// this point.
				var BillingOfficeID = TimesheetCommand.GetBillingOfficeIdByTask(new Guid((target.TaskId.Id).ToString())).OutputGuid;

				// The result string is split on the "|1||" separator, with empty parts dropped;
				// the first part is the start result and the second the end result. Example:
				// "1|1||0" splits into "1" and "0", so a new entry passes and an existing one
				// fails.
				string[] CheckCutoffDates = TimesheetCommand.CheckCutoffDates(BillingOfficeID, (Guid)target.ResourceID, "T", TimeDate).CutOffDatesArray.Split(new[] { "|1||" }, System.StringSplitOptions.RemoveEmptyEntries);
				StartResult = CheckCutoffDates[0].ToString();
				EndResult = CheckCutoffDates[1].ToString();

				bool isPass = true;

				//check rule 
				if ((target.IsNew && StartResult == "0") || (!target.IsNew && EndResult == "0"))
				{
					// New entries are judged by the start result and existing entries by the end
					// result; "0" in the relevant slot fails.
					isPass = false;
				}

				if (!isPass)
				{
					//get page content from db
					var errorMessage = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
					// The error is attached to TimeDate, the property this rule was registered
					// with in AddRules.
					context.AddErrorResult(PrimaryProperty, errorMessage);
				}

			}
		}

		/// <summary>
		/// Enforces plan-date and plan-hour restrictions at task assignment, task and project level
		/// when the server setting enables them.
		/// </summary>
		private class ValidateRestrictionsRule : CPBusinessRule
		{
			public ValidateRestrictionsRule() : base(null, string.Empty, string.Empty, (int)APIErrorCode.TimeEntryExceedsPlanDatesOrHours)
			{

			}

			protected override void Execute(IRuleContext context)
			{
				var target = (TimeEntity)context.Target;

				if (target.ResourceID == null || target.ResourceID == Guid.Empty)
				{
					return;
				}

				// Server-wide switch; when it is off, no restriction is enforced at all.
				var timeEntryRestrictionsEnabled = ServerSettingsInfo.GetServerSettingsInfo().TimeEntryRestrictionsEnabled;
				if (!timeEntryRestrictionsEnabled)
					return;

				var unitType = PlanningInDays.UserUnitType((Guid)target.ResourceID, "TIM");

				// Entries with zero regular and overtime values in the user's unit are not
				// restricted. A null value is not equal to 0, so it keeps the check running; unit
				// types other than "D" and "H" fall through to the checks below.
				switch(unitType)
				{
					case "D":
						if(target.PNDDRegularTime == 0 && target.PNDDOverTime == 0)
						{
							return;
						}
						break;
					case "H":
						if(target.PNDHRegularTime == 0 && target.PNDHOverTime == 0)
						{
							return;
						}
						break;
				}

				// All six messages are loaded up front, and each failing check picks one by its
				// enum value.
				var pageContentList = PageContentNameValueList.GetStrings(
					(int)PageContent.Msg77109,
					(int)PageContent.Msg77110,
					(int)PageContent.Msg77111,
					(int)PageContent.Msg77112,
					(int)PageContent.Msg77113,
					(int)PageContent.Msg77114
				);

				// Both ids are read with .Value, so a task must be set by now; the resource is
				// already known to be non-empty.
				var taskId = target.TaskId.Id.Value;
				var resourceId = target.ResourceID.Value;

				// A null taskRestrictPDEnabled means the restriction data is not loaded for this
				// task. A single call then fills every cached flag, date and hour value, and
				// ProjectId as well.
				if(!target.taskRestrictPDEnabled.HasValue)
				{
					var timeRestriction = TimesheetCommand.GetTimeRestrictionInfo(resourceId, taskId).TimeRestrictionInfo;
					target.ProjectId = timeRestriction.ProjectId;
					target.taRestrictPDEnabled = timeRestriction.TARestrictionPDEnabled;
					target.taRestrictPHEnabled = timeRestriction.TARestrictionPHEnabled;
					target.taskRestrictPDEnabled = timeRestriction.TaskRestrictionPDEnabled;
					target.taskRestrictPHEnabled = timeRestriction.TaskRestrictionPHEnabled;
					target.projectRestrictPDEnabled = timeRestriction.ProjectRestrictionPDEnabled;
					target.projectRestrictPHEnabled = timeRestriction.ProjectRestrictionPHEnabled;
					target.taPlannedStart = timeRestriction.TAPlannedStart;
					target.taPlannedFinish = timeRestriction.TAPlannedFinish;
					target.taPlannedHours = timeRestriction.TAPlannedHours;
					target.taskPlannedStart = timeRestriction.TaskPlannedStart;
					target.taskPlannedFinish = timeRestriction.TaskPlannedFinish;
					target.taskPlannedhours = timeRestriction.TaskPlannedHours;
					target.projectPlannedStart = timeRestriction.ProjectPlannedStart;
					target.projectPlannedFinish = timeRestriction.ProjectPlannedFinish;
					target.projectPlannedHours = timeRestriction.ProjectPlannedHours;
				}

				// Date checks run from the narrowest scope: task assignment, then task, then
				// project. The first two stop at their first failure. A project date failure adds
				// its error but continues on to the hour checks.
				if(target.taRestrictPDEnabled.Value)
				{
					// A TimeDate equal to the planned start or finish passes, because only
					// strictly earlier or later dates fail.
					if(target.TimeDate < target.taPlannedStart.Value || target.TimeDate > target.taPlannedFinish.Value)
					{
						context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg77111));
						return;
					}
				}

				if(target.taskRestrictPDEnabled.Value)
				{
					if(target.TimeDate < target.taskPlannedStart.Value || target.TimeDate > target.taskPlannedFinish.Value)
					{
						context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg77110));
						return;
					}
				}

				if(target.projectRestrictPDEnabled.Value)
				{
					if(target.TimeDate < target.projectPlannedStart.Value || target.TimeDate > target.projectPlannedFinish.Value)
					{
						context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg77109));
					}
				}

				// Hour checks run only when at least one plan-hour flag is on.
				if(target.taRestrictPHEnabled.Value || target.taskRestrictPHEnabled.Value || target.projectRestrictPHEnabled.Value)
				{
					var timeId = target.TimeId;
					// This is the entry's new amount in hours. For unit "D", the day values are
					// converted with the resource's factor from GetConversionToDay; otherwise the
					// hour values are summed. Null counts as zero.
					decimal hours = unitType == "D" ? Albezo.BusinessServices.Shared.PlanningInDays.ConvertToHours(target.PNDDRegularTime.GetValueOrDefault() + target.PNDDOverTime.GetValueOrDefault(), "D", Albezo.BusinessServices.Shared.PlanningInDays.GetConversionToDay(resourceId)) : target.PNDHRegularTime.GetValueOrDefault() + target.PNDHOverTime.GetValueOrDefault();
					// Adjusted regular and overtime hours are added to the entry's own amount.
					decimal hoursPosted = hours + (target.AdjustedRegularHours.GetValueOrDefault() + target.AdjustedOvertimeHours.GetValueOrDefault());
					// The stored row is fetched again so the hours already saved for this entry
					// are subtracted, leaving only the change. Example with unit "H": 6 regular
					// plus 2 overtime with no adjustments gives 8; a stored 5 gives a change of 3.
					// With 38 hours already entered on the assignment, the total is 41, which
					// exceeds a 40-hour plan and fails.
					var time = TimeEntity.GetTimeById(timeId);
					decimal prevHours = time != null ? time.PNDHRegularTime.GetValueOrDefault() + time.PNDHOverTime.GetValueOrDefault() : 0;
					decimal totalHours = hoursPosted - prevHours;
					// Assignment, task and project totals are checked in that order, and the first
					// total over its plan stops the rule.
					if(target.taRestrictPHEnabled.Value)
					{
						var totalTimeForTA = TimesheetCommand.GetEnteredTimeTaskAssignment(taskId, resourceId).OutputDecimal + totalHours;
						if(totalTimeForTA > target.taPlannedHours.Value)
						{
							context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg77114));
							return;
						}
					}
					if(target.taskRestrictPHEnabled.Value)
					{
						var totalTimeForTask = TimesheetCommand.GetEnteredTimeTask(taskId).OutputDecimal + totalHours;
						if(totalTimeForTask > target.taskPlannedhours.Value)
						{
							context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg77113));
							return;
						}
					}
					if(target.projectRestrictPHEnabled.Value)
					{
						// The project total uses the ProjectId loaded with the restriction data or
						// by Fetch.
						var totalTimeForProject = TimesheetCommand.GetEnteredTimeProject(target.ProjectId.Id.Value).OutputDecimal + totalHours;
						if(totalTimeForProject > target.projectPlannedHours.Value)
						{
							context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg77112));
							return;
						}
					}
				}
			}
		}

		#endregion

		#region Static TimeEntity Factory Methods

		/// <summary>
		/// Initializes a new instance of the <see cref="TimeEntity"/> class.
		/// </summary>
		public TimeEntity()
		{
			// Turns off CSLA's IEditableObject support, so data binding does not begin, cancel or
			// end edits on this object through that interface.
			DisableIEditableObject = true;
		}

		/// <summary>
		/// Factory method. Creates a new <see cref="TimeEntity"/> object.
		/// </summary>
		internal static TimeEntity NewChild(TimesheetEntity parent)
		{
			// The parent is passed as criteria so that DataPortal.CreateChild runs Child_Create.
			return DataPortal.CreateChild<TimeEntity>(new SingleCriteria<TimeEntity, TimesheetEntity>(parent));
		}

		public static TimeEntity NewTime()
		{
			// Each call gets a fresh guid, which DataPortal_Create stores as TimeId.
			return DataPortal.Create<TimeEntity>(new SingleCriteria<TimeEntity, Guid>(Guid.NewGuid()));
		}

		/// <summary>
		/// Factory method. Creates a new <see cref="TimeEntity"/> object with the timeid as a parameter
		/// </summary>
		public static TimeEntity NewTime(Guid newTimeEntityId)
		{
			// Same as the parameterless NewTime, except that the given guid becomes TimeId.
			return DataPortal.Create<TimeEntity>(new SingleCriteria<TimeEntity, Guid>(newTimeEntityId));
		}
		#endregion

		#region Factory Methods
		/// <summary>
		/// Returns a <see cref="Time"/> reference, 
		/// fetched based on the id passed in.
		/// </summary>
		/// <param name="reader">The <see cref="CPSafeDataReader" /></param>
		/// <returns>
		/// A <see cref="TimeEntity"/> object.
		/// </returns>
		internal static TimeEntity GetItem(CPSafeDataReader reader)
		{
			// No time-code list is passed, so ValidateCodeDetailsRule loads the cached settings
			// when it first runs.
			return GetItem(reader, null);
		}

		/// <summary>
		/// Returns a <see cref="Time"/> reference, 
		/// fetched based on the id passed in.
		/// </summary>
		/// <param name="reader">The <see cref="CPSafeDataReader" />. For internal use only!</param>
		/// <param name="timecodeList">A list of timecodes to populate the possible TimeCode1, TimeCode2 and TimeCode3 values.</param> 
		/// <returns>
		/// A <see cref="TimeEntity"/> object.
		/// </returns>
		internal static TimeEntity GetItem(CPSafeDataReader reader, List<KeyValuePair<string, string>> timecodeList, bool suppressRuleCheck = false)
		{
			// FetchChild runs Child_Fetch with the reader, the list and the flag; passing true for
			// suppressRuleCheck returns the object without running its rules.
			return DataPortal.FetchChild<TimeEntity>(reader, timecodeList, suppressRuleCheck);
		}

		/// <summary>
		/// Returns a <see cref="Time"/> reference, 
		/// fetched based on the id passed in.
		/// </summary>
		/// <param name="timeId"> The Time Id</param>
		/// <param name="externalClient">A value indicating whether we are running as the external client impersonated user</param>
		/// <returns>
		/// A <see cref="int"/> object.
		/// </returns>
		public static int DeleteTime(Guid timeId, bool externalClient = false)
		{
			// The method returns 0 when the entry was deleted or updated; otherwise it returns the
			// first non-zero code from the access check or the unsubmitted-time check.
			int result = 0;

			// Access check for a task-time entry; a non-zero result is returned to the caller
			// unchanged.
			result = TimesheetCommand.AccessCheckTime(timeId, TimesheetCommand.TimeType.TaskTime, externalClient, false).OutputNumeric;
			if (result == 0)
			{

				// Deletion goes ahead only when this check also returns 0.
				result = TimesheetCommand.IsUnsubmittedTime(timeId).OutputNumeric;
				if (result == 0)
				{
					// The entry is fetched before anything is removed, because its task and
					// resource ids are still needed after the row is gone.
					var timeEntry = GetTimeById(timeId);

					// When AllowDeleteTime finds nothing, the row is deleted through
					// DataPortal_Delete; otherwise UpdateTime is called with the logged-in user
					// instead. In both branches, DeleteTaskAssignmentForOpenTaskTime then runs for
					// the entry's task and resource.
					if (!TimesheetCommand.AllowDeleteTime(timeId).Found)
					{
						DataPortal.Delete<TimeEntity>(new CriteriaDeleteTime(timeId));
						// The logged-in user id is read from the CSLA global context and parsed as
						// a guid.
						TimesheetCommand.DeleteTaskAssignmentForOpenTaskTime(timeEntry.TaskId.Id.Value, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), timeEntry.ResourceID.Value);
					}
					else
					{
						TimesheetCommand.UpdateTime(timeEntry.TimeId, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
						TimesheetCommand.DeleteTaskAssignmentForOpenTaskTime(timeEntry.TaskId.Id.Value, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), timeEntry.ResourceID.Value);
					}
				}
			}
			return result;
		}


		/// <summary>
		/// Method to Get Time by Time Id
		/// </summary>
		/// <param name="timeId">Time Id</param>
		/// <returns> A <see cref="TimeEntity"/> object.</returns> 
		public static TimeEntity GetTimeById(Guid timeid)
		{
			// Runs DataPortal_Fetch; if no row matches, the returned object holds only its
			// initialized identity fields.
			return DataPortal.Fetch<TimeEntity>(new CriteriaGetTimeById(timeid));
		}
		#endregion

		#region Initialize lists

		/// <summary>
		/// New Time Entity child default values
		/// </summary>
		protected void InitializeLists()
		{
		}
		#endregion

		#region DataPortal Methods
		#region Create Methods
		/// <summary>
		/// Implements  create logic for Child Time Entity.
		/// </summary>
		/// <param name="criteria">
		/// <para>
		/// Singlecriteria parameter.
		/// </para>
		/// </param>
		protected void DataPortal_Create(SingleCriteria<TimeEntity, Guid> criteria)
		{
			// Identity fields are initialized before TimeId is loaded. LoadProperty sets the id
			// without running property rules, and the full CheckRules at the end runs every rule
			// once.
			InitializeIdentityFields();
			InitializeLists();
			LoadProperty(TimeIdProperty, criteria.Value);

			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Implements create logic for child Time Entity.
		/// </summary> 
		protected void Child_Create(SingleCriteria<TimeEntity, TimesheetEntity> criteria)
		{
			// Unlike DataPortal_Create, this method loads no TimeId, and it calls
			// SetupPropertyTracking before the rules are checked.
			InitializeIdentityFields();

			InitializeLists();

			SetupPropertyTracking();

			BusinessRules.CheckRules();
		}
		#endregion

		#region Fetch Methods
		/// <summary>
		/// Implements Fetch logic for DataPortal for TimeEntity
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetTimeById criteria)
		{
			// Only the first row returned by GetTimeById is read; when the reader is empty, the
			// object keeps only its initialized identity fields.
			InitializeIdentityFields();

			var database = CPUtilities.CreateDatabase();
			// The command and the reader are both disposed by their using blocks.
			using (var command = CPUtilities.GetStoredProcCommand(database, "GetTimeById"))
			{
				database.AddInParameter(command, "@TimeId", DbType.Guid, criteria.TimeId);
				var result = database.ExecuteReader(command);
				using (Albezo.CommonServices.BO.Data.CPSafeDataReader dataReader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(result))
				{
					if (dataReader.Read())
					{
						Fetch(dataReader);
					}
				}
			}
		}

		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// Delegates with no time-code list and with rule checking enabled.
			Child_Fetch(reader, null);
		}

		/// <summary>
		/// Implements Fetch logic for DataPortal_Child for TimeEntity
		/// </summary>
		/// <param name="reader">
		/// <para>
		/// SafeDataReader. This is required because it is a method requirement. This is not used.
		/// </para>
		/// </param>
		/// <param name="timecodeList">A list of timecodes to populate the possible TimeCode1, TimeCode2 and TimeCode3 values.</param>
		protected void Child_Fetch(CPSafeDataReader reader, List<KeyValuePair<string, string>> timecodeList, bool suppressRuleCheck = false)
		{
			// The list is stored first so that ValidateCodeDetailsRule, run by CheckRules below,
			// uses it instead of reading the cache.
			this.timecodes = timecodeList;
			InitializeIdentityFields();
			InitializeLists();
			Fetch(reader);
			SetupPropertyTracking();

			// When the caller suppresses rule checking, the object's rules are not evaluated here.
			if (suppressRuleCheck)
				return;

			BusinessRules.CheckRules();


		}

		/// <summary>
		/// Common code for Child_Fetch for TimeEntity
		/// </summary>
		/// <param name="reader">
		/// <para>
		/// SafeDataReader. This is required because it is a method requirement. This is not used.
		/// </para>
		/// </param>
		protected void Fetch(CPSafeDataReader reader)
		{
			// A reject reason that equals the "PC_99999|" marker, ignoring case, is replaced with
			// page content text; any other value is kept as read.
			string AdjustDesc = reader.GetString("AdjRejectReason");
			if (string.Compare(AdjustDesc, "PC_99999|", StringComparison.OrdinalIgnoreCase) == 0)
				AdjustDesc = PageContentNameValueList.GetStrings("78294").GetPageContentValue("78294");

			// The private caches are filled from the same row, so the audit and restriction rules
			// need no extra queries for a fetched entry. A null FedAudit or
			// TaskRestrictTimePlanDates column leaves the matching cache null, so the related rule
			// queries later.
			isFedAudit = reader.GetNullableBoolean("FedAudit");
			taRestrictPDEnabled = reader.GetNullableBoolean("TARestrictTimePlanDates");
			taRestrictPHEnabled = reader.GetNullableBoolean("TARestrictTimePlanHours");
			taskRestrictPDEnabled = reader.GetNullableBoolean("TaskRestrictTimePlanDates");
			taskRestrictPHEnabled = reader.GetNullableBoolean("TaskRestrictTimePlanHours");
			projectRestrictPDEnabled = reader.GetNullableBoolean("ProjRestrictTimePlanDates");
			projectRestrictPHEnabled = reader.GetNullableBoolean("ProjRestrictTimePlanHours");


			// Several columns feed both a cache and a property: PlannedStart goes to
			// taPlannedStart and PlannedStartProperty, PlannedFinish to taskPlannedFinish and
			// PlannedFinishProperty, and PlannedHours to taPlannedHours and PlannedHoursProperty.
			taPlannedStart = reader.GetSmartDate("PlannedStart");
			taPlannedFinish = reader.GetSmartDate("TAPlannedFinish");
			taskPlannedStart = reader.GetSmartDate("TaskPlannedStart");
			taskPlannedFinish = reader.GetSmartDate("PlannedFinish");
			projectPlannedStart = reader.GetSmartDate("ProjPlannedStart");
			projectPlannedFinish = reader.GetSmartDate("ProjPlannedFinish");

			taPlannedHours = reader.GetNullableDecimal("PlannedHours");
			taskPlannedhours = reader.GetNullableDecimal("TaskPlannedHours");
			projectPlannedHours = reader.GetNullableDecimal("ProjPlannedHours");

			// LoadProperty stores each column without running rules, so loading a row does not
			// trigger PropertyHasChanged or its cache clearing.
			LoadProperty(TimeIdProperty, reader.GetGuid("TimeId"));
			LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
			LoadProperty(AdjustedApprovalStatusProperty, reader.GetString("AdjApprovalStatus"));
			LoadProperty(AdjustedRejectReasonProperty, AdjustDesc);
			LoadProperty(AdjustedDescriptionProperty, reader.GetString("AdjDescription"));
			// Each identity field combines an id column with its name column, plus an
			// alternate-name column where one is given.
			LoadProperty(CustomerIdProperty, reader.GetNullableIdentityField("CustomerID", "Cname", "CAlternateName"));
			LoadProperty(EngagementIdProperty, reader.GetNullableIdentityField("EngagementID", "Ename", "EAlternateName"));
			LoadProperty(ProjectIdProperty, reader.GetNullableIdentityField("ProjectId", "PName", "PAlternateName"));
			LoadProperty(TaskIdProperty, reader.GetNullableIdentityField("TaskId", "TName"));
			LoadProperty(ProjectDeletedProperty, reader.GetNullableBoolean("PDeleted"));
			LoadProperty(ProjectStatusProperty, reader.GetString("ProjectStatus"));
			LoadProperty(TaskDeletedProperty, reader.GetNullableBoolean("TDeleted"));
			LoadProperty(OpenTaskProperty, reader.GetNullableBoolean("OpenTask"));
			LoadProperty(TaskStatusProperty, reader.GetString("TaskStatus"));
			LoadProperty(EditableProperty, reader.GetNullableBoolean("Editable"));
			LoadProperty(DescriptionProperty, reader.GetString("Description"));
			LoadProperty(TimeCode1Property, reader.GetNullableIdentityField("Timecode1", "Code1Description"));
			LoadProperty(TimeCode2Property, reader.GetNullableIdentityField("Timecode2", "Code2Description"));
			LoadProperty(TimeCode3Property, reader.GetNullableIdentityField("Timecode3", "Code3Description"));
			// Hour columns go to the PNDH properties and day columns to the PNDD properties.
			LoadProperty(PNDHRegularTimeProperty, reader.GetNullableDecimal("RegularHours"));
			LoadProperty(PNDHOvertimeProperty, reader.GetNullableDecimal("OvertimeHours"));
			LoadProperty(PNDDRegularTimeProperty, reader.GetNullableDecimal("RegularDays"));
			LoadProperty(PNDDOverTimeProperty, reader.GetNullableDecimal("Overtimedays"));
			LoadProperty(StartTimeProperty, reader.GetSmartDate("StartTime"));
			LoadProperty(ApprovalStatusProperty, reader.GetString("ApprovalStatus"));
			LoadProperty(AdjustmentTimeParentProperty, reader.GetNullableGuid("AdjustmentTimeParent"));
			LoadProperty(AdjustmentStatusProperty, reader.GetNullableBoolean("AdjustmentStatus"));
			LoadProperty(AdjustmentTimeStatusProperty, reader.GetString("AdjustmentTimeStatus"));
			LoadProperty(TimeDateProperty, reader.GetSmartDate("Timedate"));
			LoadProperty(RejectReasonProperty, reader.GetString("RejectReason"));
			LoadProperty(SubmittedForApprovalProperty, reader.GetNullableBoolean("SubmittedForApproval"));
			LoadProperty(CertifiedProperty, reader.GetNullableBoolean("Certified"));
			LoadProperty(TaskLockProperty, reader.GetNullableBoolean("TLock"));
			LoadProperty(TaskAssignmentDeletedProperty, reader.GetNullableBoolean("TADeleted"));
			LoadProperty(TaskAssignmentLockProperty, reader.GetNullableBoolean("TALock"));
			LoadProperty(StatusDateProperty, reader.GetSmartDate("StatusDate"));
			LoadProperty(StatUsedProperty, reader.GetNullableBoolean("StatUsed"));
			LoadProperty(StatusFrequencyProperty, reader.GetNullableInt16("StatusFrequency"));
			LoadProperty(FirstStatusProperty, reader.GetSmartDate("FirstStatus"));
			LoadProperty(WorkLocationGroupIdProperty, reader.GetNullableIdentityField("WorkLocationGroupId", "WlgName"));
			LoadProperty(WorkLocationIdProperty, reader.GetNullableIdentityField("WorklocationId", "WlName"));
			LoadProperty(WorkcodeCategoryIdProperty, reader.GetNullableIdentityField("WorkcodeCategoryId", "WccName"));
			LoadProperty(WorkCodeIdProperty, reader.GetNullableIdentityField("WorkcodeId", "WcName"));
			LoadProperty(AllowTaLocOverrideProperty, reader.GetNullableBoolean("AllowTaLocOverride"));
			LoadProperty(AllowTaWorkcodeOverrideProperty, reader.GetNullableBoolean("AllowTaWorkcodeOverride"));
			LoadProperty(FedAuditProperty, reader.GetNullableBoolean("FedAudit"));
			LoadProperty(BillableProperty, reader.GetNullableBoolean("Billable"));
			LoadProperty(BillingOfficeIdProperty, reader.GetNullableGuid("BillingOfficeId"));
			LoadProperty(CutoffDateProperty, reader.GetSmartDate("CutoffDate"));
			LoadProperty(TaskStatusNotRequiredProperty, reader.GetNullableBoolean("TaskStatusNotRequired"));
			LoadProperty(RemainingHoursProperty, reader.GetNullableDecimal("RemainingHours"));
			LoadProperty(RemainingDaysProperty, reader.GetNullableDecimal("RemainingDays"));
			LoadProperty(PercentCompleteProperty, reader.GetNullableDecimal("PercentComplete"));
			LoadProperty(ForecastStartProperty, reader.GetSmartDate("ForecastStart"));
			LoadProperty(ForecastFinishProperty, reader.GetSmartDate("ForecastFinish"));
			LoadProperty(ProjectTypeProperty, reader.GetString("ProjectType"));
			LoadProperty(PlannedFinishProperty, reader.GetSmartDate("PlannedFinish"));
			LoadProperty(ViewProjectProperty, reader.GetNullableInt32("ViewProject"));
			LoadProperty(PlannedStartProperty, reader.GetSmartDate("PlannedStart"));
			LoadProperty(PlannedHoursProperty, reader.GetNullableDecimal("PlannedHours"));
			LoadProperty(PlannedDaysProperty, reader.GetNullableDecimal("PlannedDays"));
			LoadProperty(ActualStartProperty, reader.GetSmartDate("ActualStart"));
			LoadProperty(ActualFinishProperty, reader.GetSmartDate("ActualFinish"));
			LoadProperty(ActualHoursProperty, reader.GetNullableDecimal("ActualHours"));
			LoadProperty(ActualDaysProperty, reader.GetNullableDecimal("ActualDays"));
			LoadProperty(BookedByIDProperty, reader.GetNullableGuid("BookedByResourceId"));
			LoadProperty(BookedByNameProperty, reader.GetString("BookedByName"));
			LoadProperty(BookedByAltNameProperty, reader.GetString("BookedByAltName"));
			LoadProperty(ResourceIDProperty, reader.GetNullableGuid("Resourceid"));
			LoadProperty(ResourceNameProperty, reader.GetString("ResourceName"));
			LoadProperty(ResourceAltNameProperty, reader.GetString("ResourceAltName"));
			LoadProperty(DefaultTaskProperty, reader.GetNullableBoolean("DefaultTask"));
			LoadProperty(AdjustRegularHoursProperty, reader.GetNullableDecimal("AdjustedRegularHours"));
			LoadProperty(AdjustOvertimeHoursProperty, reader.GetNullableDecimal("AdjustedOvertimeHours"));
			LoadProperty(AdjustRegularDaysProperty, reader.GetNullableDecimal("AdjustedRegularDay"));
			LoadProperty(AdjustOvertimeDaysProperty, reader.GetNullableDecimal("AdjustedOvertimeDay"));
			LoadProperty(ConversionToDayProperty, reader.GetNullableDecimal("ConversionToDay"));
			LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
			LoadProperty(CreatedByProperty, reader.GetNullableGuid("CreatedBy"));
			LoadProperty(UpdatedByProperty, reader.GetNullableGuid("UpdatedBy"));
			LoadProperty(CreatedByNameProperty, reader.GetString("CreatedByName"));
			LoadProperty(CreatedByAltNameProperty, reader.GetString("CreatedByAltName"));
			LoadProperty(UpdatedByNameProperty, reader.GetString("UpdatedByName"));
			LoadProperty(UpdatedByAltNameProperty, reader.GetString("UpdatedByAltName"));
			LoadProperty(ResourceCommentProperty, reader.GetString("ResourceComment"));
			LoadProperty(PreventAdjustmentProperty, reader.GetBoolean("PreventAdjustment"));

			/*Changes for PND - Jira - 8179*/
			LoadProperty(PNDUnitTypeProperty, PlanningInDays.UserUnitType(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "TIM"));
		}
		#endregion

		#region Update Methods
		/// <summary>
		/// Converts the time values, then inserts the row and saves the children over one open
		/// connection.
		/// </summary>
		protected override void DataPortal_Insert()
		{
			// Populate the regular hours and over time hours properties
			if (!ReadProperty(AdjustmentStatusProperty).GetValueOrDefault())
			{
				AdjustPlanningInDaysRegularTime();
			}
			else
			{
				SetAdjustmentTime(true);
			}


			var database = CPUtilities.CreateDatabase();
			// The connection is opened here, shared with the child updates, and disposed by the
			// using block.
			using (SqlConnection connection = (SqlConnection) database.CreateConnection())
			{
				connection.Open();

				// Insert the Time row 
				using (var searchComm = CPUtilities.GetStoredProcCommand(database, "COM_AddTime"))
				{
					searchComm.Connection = connection;
					// Identity-field properties are sent through their Id, and the time code and
					// work location values follow the same pattern.
					database.AddInParameter(searchComm, "@TaskId", DbType.Guid, ReadProperty(TaskIdProperty).Id);
					database.AddInParameter(searchComm, "@ResourceId", DbType.Guid, ReadProperty(ResourceIDProperty));
					database.AddInParameter(searchComm, "@BookedByResourceId", DbType.Guid, ReadProperty(BookedByIDProperty));
					database.AddInParameter(searchComm, "@TimeId", DbType.Guid, ReadProperty(TimeIdProperty));
					database.AddInParameter(searchComm, "@TimeDate", DbType.DateTime, ReadProperty(TimeDateProperty));
					// Only hour values are sent; day values reach the database through them after
					// conversion, together with the factor as @ConvToDay.
					database.AddInParameter(searchComm, "@RegHrs", DbType.Decimal, ReadProperty(PNDHRegularTimeProperty));
					database.AddInParameter(searchComm, "@OTHrs", DbType.Decimal, ReadProperty(PNDHOvertimeProperty));
					database.AddInParameter(searchComm, "@StartTime", DbType.DateTime, ReadProperty(StartTimeProperty));
					database.AddInParameter(searchComm, "@TimeCode1", DbType.Guid, ReadProperty(TimeCode1Property).Id);
					database.AddInParameter(searchComm, "@TimeCode2", DbType.Guid, ReadProperty(TimeCode2Property).Id);
					database.AddInParameter(searchComm, "@TimeCode3", DbType.Guid, ReadProperty(TimeCode3Property).Id);
					database.AddInParameter(searchComm, "@NegTimeParent", DbType.Guid, ReadProperty(NegativeTimeParentProperty));
					database.AddInParameter(searchComm, "@AdjTimeStatus", DbType.Boolean, ReadProperty(AdjustmentStatusProperty));
					database.AddInParameter(searchComm, "@NegTimeStatus", DbType.String, ReadProperty(NegativeTimeStatusProperty));
					database.AddInParameter(searchComm, "@GroupId", DbType.Guid, ReadProperty(WorkLocationGroupIdProperty).Id);
					database.AddInParameter(searchComm, "@LocationId", DbType.Guid, ReadProperty(WorkLocationIdProperty).Id);
					database.AddInParameter(searchComm, "@CategoryId", DbType.Guid, ReadProperty(WorkcodeCategoryIdProperty).Id);
					database.AddInParameter(searchComm, "@CodeId", DbType.Guid, ReadProperty(WorkCodeIdProperty).Id);
					database.AddInParameter(searchComm, "@Description", DbType.String, ReadProperty(DescriptionProperty));
					database.AddInParameter(searchComm, "@bDelete", DbType.Int32, ReadProperty(DeleteProperty));
					database.AddInParameter(searchComm, "@ConvToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));
					// After this insert, the children are saved on the same connection.
					searchComm.ExecuteNonQuery();
				}

				// Update the children
				FieldManager.UpdateChildren(connection);
			}
		}

		/// <summary>
		///     Implements Update logic for Child Time Entity.
		/// </summary>
		/// <param name="connection"> The Database connection object.</param>
		protected void Child_Update(SqlConnection connection)
		{
			// Called with the parent's open connection; the database object is used only to build
			// the command.
			var database = CPUtilities.CreateDatabase();

			// Populate the regular hours and over time hours properties
			if (!ReadProperty(AdjustmentStatusProperty).GetValueOrDefault())
			{
				// Same conversion as on insert, except that adjustment entries take
				// SetAdjustmentTime's update branch, which fills the adjusted hour fields sent as
				// @AdjRegHrs and @AdjOTHrs.
				AdjustPlanningInDaysRegularTime();
			}
			else
			{
				SetAdjustmentTime(false);
			}


			using (var searchComm = CPUtilities.GetStoredProcCommand(database, "COM_UpdateTimeByTimeId"))
			{
				searchComm.Connection = connection;
				database.AddInParameter(searchComm, "@TimeId", DbType.Guid, ReadProperty(TimeIdProperty));
				// @UpdatedBy is sent the entry's resource id.
				database.AddInParameter(searchComm, "@UpdatedBy", DbType.Guid, ReadProperty(ResourceIDProperty));
				database.AddInParameter(searchComm, "@Date", DbType.DateTime, ReadProperty(DateBookedOnProperty).DBValue);

				database.AddInParameter(searchComm, "@RegHrs", DbType.Decimal, ReadProperty(PNDHRegularTimeProperty));
				database.AddInParameter(searchComm, "@OTHrs", DbType.Decimal, ReadProperty(PNDHOvertimeProperty));
				database.AddInParameter(searchComm, "@StartTime", DbType.DateTime, ReadProperty(StartTimeProperty));
				database.AddInParameter(searchComm, "@Code1", DbType.Guid, ReadProperty(TimeCode1Property).Id);
				database.AddInParameter(searchComm, "@Code2", DbType.Guid, ReadProperty(TimeCode2Property).Id);
				database.AddInParameter(searchComm, "@Code3", DbType.Guid, ReadProperty(TimeCode3Property).Id);
				database.AddInParameter(searchComm, "@AdjRegHrs", DbType.Decimal, ReadProperty(AdjustedRegularHoursProperty));
				database.AddInParameter(searchComm, "@AdjOTHrs", DbType.Decimal, ReadProperty(AdjustedOvertimeHoursProperty));
				database.AddInParameter(searchComm, "@AdjustStatus", DbType.Boolean, ReadProperty(AdjustmentStatusProperty));
				database.AddInParameter(searchComm, "@NegTimeStatus", DbType.String, ReadProperty(NegativeTimeStatusProperty));
				database.AddInParameter(searchComm, "@GroupId", DbType.Guid, ReadProperty(WorkLocationGroupIdProperty).Id);
				database.AddInParameter(searchComm, "@LocationId", DbType.Guid, ReadProperty(WorkLocationIdProperty).Id);
				database.AddInParameter(searchComm, "@CategoryId", DbType.Guid, ReadProperty(WorkcodeCategoryIdProperty).Id);
				database.AddInParameter(searchComm, "@CodeId", DbType.Guid, ReadProperty(WorkCodeIdProperty).Id);
				database.AddInParameter(searchComm, "@Description", DbType.String, ReadProperty(DescriptionProperty));
				database.AddInParameter(searchComm, "@ConvToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));

				searchComm.ExecuteNonQuery();
			}
			// When FedAudit is true: if either hour value is above zero and no audit record exists
			// yet, an insert trace is created and a child update follows. An update trace is then
			// created in every audited case, and the final UpdateChildren saves whatever children
			// are pending.
			if (ReadProperty(FedAuditProperty) == true)
			{
				// A null hour value compares false with > 0, so null counts as no time.
				if (ReadProperty(PNDHRegularTimeProperty) > 0 || ReadProperty(PNDHOvertimeProperty) > 0)
				{
					var auditExists = TimesheetCommand.TimeAuditExists(ReadProperty(TimeIdProperty)).OutputBoolean;	
					if (auditExists == false)
					{
						CreateTraceHistoryRecordForInsert();
						FieldManager.UpdateChildren(connection);
					}
				}
				CreateTraceHistoryRecordForUpdate();
			}
			FieldManager.UpdateChildren(connection);
		}



		#endregion

		#region Delete Methods
		/// <summary>
		///     Implements Delete logic for Time Entity .
		/// </summary>
		/// <param name="connection"> The Sql Connection object.</param>
		protected void Child_DeleteSelf(SqlConnection connection)
		{
			// Removes only this entry's row, using the caller's connection.
			var database = CPUtilities.CreateDatabase();

			// Delete the TimeEntry row
			using (var searchComm = CPUtilities.GetStoredProcCommand(database, "DeleteTimeByTimeId"))
			{
				searchComm.Connection = connection;
				database.AddInParameter(searchComm, "@TimeId", DbType.Guid, ReadProperty(TimeIdProperty));
				searchComm.ExecuteNonQuery();
			}
		}

		/// <summary>
		///     Implements Delete logic for Time Entity .
		/// </summary>
		/// <param name="criteria">Criteria containing id of the Time Entry</param>
		protected void DataPortal_Delete(CriteriaDeleteTime criteria)
		{
			// TimeId is loaded first because Child_DeleteSelf reads it from the property.
			LoadProperty(TimeIdProperty, criteria.TimeID);

			// Delete Time and associated related objects
			var database = CPUtilities.CreateDatabase();
			using (SqlConnection connection = (SqlConnection)database.CreateConnection())
			{
				connection.Open();
				Child_DeleteSelf(connection);
				// Children are updated on the same connection after the row is deleted.
				FieldManager.UpdateChildren(connection);
				connection.Close();
			}
		}
		#endregion

		#endregion

		#region Planning In Days

		/// <summary>
		/// Populates the hour values of an adjustment time entry from its day or adjusted values.
		/// </summary>
		/// <param name="isNewRecord">True when the time entry is being inserted.</param>
		private void SetAdjustmentTime(bool isNewRecord)
		{
			// Nothing is converted without a resource, because both the conversion factor and the
			// unit type are looked up per resource.
			var resourceId = ReadProperty(ResourceIDProperty);
			if (!resourceId.HasValue || resourceId.Value == Guid.Empty)
			{
				return;
			}

			decimal conversionToDay = PlanningInDays.GetConversionToDay(resourceId.Value);
			// The factor is stored on the entity and later sent as @ConvToDay.
			SetProperty(ConversionToDayProperty, conversionToDay);

			if (isNewRecord)
			{
				// A new adjustment with a negative-time parent takes its hours from the adjust
				// fields, multiplying days by the factor for unit "D". Example: 1.5 adjust regular
				// days with a factor of 8 gives 12 regular hours.
				if (ReadProperty(NegativeTimeParentProperty) != Guid.Empty)
				{
					if (PlanningInDays.UserUnitType(resourceId.Value, "TIM") == "D")
					{
						SetProperty(PNDHRegularTimeProperty, ReadProperty(AdjustRegularDaysProperty).GetValueOrDefault() * conversionToDay);
						SetProperty(PNDHOvertimeProperty, ReadProperty(AdjustOvertimeDaysProperty).GetValueOrDefault() * conversionToDay);
					}
					else
					{
						SetProperty(PNDHRegularTimeProperty, ReadProperty(AdjustedRegularHoursProperty).GetValueOrDefault());
						SetProperty(PNDHOvertimeProperty, ReadProperty(AdjustedOvertimeHoursProperty).GetValueOrDefault());
					}
				}
				else if (PlanningInDays.UserUnitType(resourceId.Value, "TIM") == "D")
				{
					// A new adjustment without a parent converts its entered days for unit "D";
					// for other units the hour values are left as entered.
					SetProperty(PNDHRegularTimeProperty, ReadProperty(PNDDRegularTimeProperty).GetValueOrDefault() * conversionToDay);
					SetProperty(PNDHOvertimeProperty, ReadProperty(PNDDOverTimeProperty).GetValueOrDefault() * conversionToDay);
				}
			}
			else
			{
				// For an existing adjustment, results go into the adjusted hour fields rather than
				// the entry's own hours.
				if (PlanningInDays.UserUnitType(resourceId.Value, "TIM") == "D")
				{
					SetProperty(AdjustedRegularHoursProperty, ReadProperty(AdjustRegularDaysProperty).GetValueOrDefault() * conversionToDay);
					SetProperty(AdjustedOvertimeHoursProperty, ReadProperty(AdjustOvertimeDaysProperty).GetValueOrDefault() * conversionToDay);
				}
				else
				{
					// For units other than "D", the adjusted values are written back to
					// themselves, which turns a null into 0 before they are sent.
					SetProperty(AdjustedRegularHoursProperty, ReadProperty(AdjustedRegularHoursProperty).GetValueOrDefault());
					SetProperty(AdjustedOvertimeHoursProperty, ReadProperty(AdjustedOvertimeHoursProperty).GetValueOrDefault());
				}
			}
		}

		/// <summary>
		/// Converts the day values to hours for resources that enter time in days.
		/// </summary>
		private void AdjustPlanningInDaysRegularTime()
		{
			var resourceId = ReadProperty(ResourceIDProperty);
			if (!resourceId.HasValue || resourceId.Value == Guid.Empty)
			{
				return;
			}

			decimal conversionToDay = PlanningInDays.GetConversionToDay(resourceId.Value);
			SetProperty(ConversionToDayProperty, conversionToDay);

			// External-client entries and units other than "D" keep their hour values, although
			// the factor has already been stored.
			if (ReadProperty(ExternalClientProperty) || PlanningInDays.UserUnitType(resourceId.Value, "TIM") != "D")
			{
				return;
			}

			// Example: 2 regular days and 0.5 overtime days with a factor of 7.5 give 15 and 3.75
			// hours; null days count as 0.
			SetProperty(PNDHRegularTimeProperty, ReadProperty(PNDDRegularTimeProperty).GetValueOrDefault() * conversionToDay);
			SetProperty(PNDHOvertimeProperty, ReadProperty(PNDDOverTimeProperty).GetValueOrDefault() * conversionToDay);
		}

		#endregion

		#region Criteria

		/// <summary>
		/// CriteriaGetTimeById
		/// </summary>
		[Serializable]
		protected internal class CriteriaGetTimeById : CPCriteriaBase<CriteriaGetTimeById>
		{
			#region Business Properties
			/// <summary>
			/// The only value carried to DataPortal_Fetch; the setter uses LoadProperty, so
			/// assigning it runs no rules.
			/// </summary>
			public static readonly PropertyInfo<Guid> TimeIdProperty = RegisterProperty<Guid>(p => p.TimeId);

			internal Guid TimeId
			{
				get { return ReadProperty(TimeIdProperty); }
				set { LoadProperty(TimeIdProperty, value); }
			}
			#endregion

			#region Criteria Methods
			/// <summary>
			/// Initializes a new instance of the <see cref="CriteriaGetTimeById"/> class.
			/// </summary>
			internal CriteriaGetTimeById()
			{
			}

			/// <summary>
			/// Initializes a new instance of the <see cref="CriteriaGetTimeById"/> class.
			/// </summary>
			internal CriteriaGetTimeById(Guid timeid)
			{
				this.TimeId = timeid;
			}
			#endregion
		}

		/// <summary>
		///		Delete criteria for TimeEntity
		/// </summary>
		[Serializable]
		protected internal class CriteriaDeleteTime : CPCriteriaBase<CriteriaDeleteTime>
		{
			#region Business Properties

			/// <summary>
			/// The only value carried to DataPortal_Delete, which loads it into TimeIdProperty
			/// before deleting.
			/// </summary>
			public static readonly PropertyInfo<Guid> TimeIDProperty = RegisterProperty<Guid>(criteria => criteria.TimeID);

			internal Guid TimeID
			{
				get { return ReadProperty(TimeIDProperty); }
				set { LoadProperty(TimeIDProperty, value); }
			}

			#endregion

			#region Criteria Methods
			/// <summary>
			/// Initializes a new instance of the <see cref="CriteriaDeleteTime"/> class.
			/// </summary>
			internal CriteriaDeleteTime()
			{
			}

			/// <summary>
			/// Initializes a new instance of the <see cref="CriteriaDeleteTime"/> class.
			/// </summary>
			/// <param name="timeId">Timesheet ID</param>
			internal CriteriaDeleteTime(Guid timeId)
			{
				this.TimeID = timeId;
			}

			#endregion
		}
		#endregion

		#region Time Code

		/// <summary>
		/// Gets the caption of a time code from the title definitions.
		/// </summary>
		private string getCodeCaption(string code, TitleDefinitionEntityList timeCodes, Func<TitleDefinitionEntityList, string, TitleDefinitionEntity> getCode)
		{
			// The caller supplies the lookup function; no match yields an empty caption.
			var titleDefinition = getCode(timeCodes, code);
			if (titleDefinition != null)
			{
				return titleDefinition.Caption;
			}
			return string.Empty;
		}

		/// <summary>
		/// Gets the required and optional settings of TimeCode1, TimeCode2 and TimeCode3, cached.
		/// </summary>
		/// <returns>A list of time code names and their details.</returns>
		public static List<KeyValuePair<string, string>> GetTimeCodes()
		{
			// Cached settings are returned when present. Otherwise the three entries are built
			// from the database and stored under the same key and region before being returned.
			var timeCodes = MemCache<List<KeyValuePair<string, string>>>.CacheGet(CacheKeys.TimeCodesMetadata, CacheRegion.Metadata, false, CacheSerializer.Default);
			string codeDetails = string.Empty;
			if (timeCodes != null)
			{
				return timeCodes;
			}

			timeCodes = new List<KeyValuePair<string, string>>();
			// Keys run from "TimeCode1" to "TimeCode3", and ValidateCodeDetailsRule matches them
			// case-insensitively against its property-derived name.
			for (int codeNumber = 1; codeNumber <= 3; codeNumber++)
			{
				codeDetails = TimesheetCommand.GetCodeDetails(string.Format("TimeCode{0}", codeNumber)).CodeDetailsArray;
				timeCodes.Add(new KeyValuePair<string, string>(string.Format("TimeCode{0}", codeNumber), codeDetails));
			}

			timeCodes.CachePut(CacheKeys.TimeCodesMetadata, CacheRegion.Metadata, null, false, false, CacheSerializer.Default);
			return timeCodes;
		}

		/// <summary>
		/// Applies per-code settings: a required flag, and a second flag that, when set, rejects
		/// any value different from the one in OriginalValues.
		/// </summary>
		private class ValidateCodeDetailsRule : CPBusinessRule
		{
			/// <summary>
			/// Page content id used by the two-argument constructor; AddRules passes an empty id
			/// and the rule picks its own message id.
			/// </summary>
			private const string DEFAULT_PAGECONTENTID = "71616";

			/// <summary>
			/// This constructor is used when the default pagecontent message is to be used.
			/// </summary>
			/// <param name="primaryProperty">
			/// Value for PropertyInfo
			/// </param>
			/// <param name="fieldCaption">
			/// FieldCaption</param>
			public ValidateCodeDetailsRule(IPropertyInfo primaryProperty, string fieldCaption) : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)APIErrorCode.ValidationError)
			{
				InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			/// <summary>
			/// This constructor is used when a different pagecontent message is to be used.
			/// </summary>
			/// <param name="primaryProperty">Value for PropertyInfo</param>
			/// <param name="pageContentId">Pagecontent text</param>
			/// <param name="fieldCaption">FieldCaption</param>
			public ValidateCodeDetailsRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
				InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			protected override void Execute(IRuleContext context)
			{
			var target = (TimeEntity)context.Target;
			var pageContentID = string.Empty;
			var rules = Guid.Empty.ToString();

			// The current value as text; an empty string or the empty guid's text counts as
			// missing.
			string condition = context.InputPropertyValues[PrimaryProperty].ToString();
			// The last two characters of the property name are dropped to form the settings key,
			// so a lookup succeeds only when the property name is a GetTimeCodes key plus two
			// characters.
			var propertyName = PrimaryProperty.Name.Substring(0, PrimaryProperty.Name.Length - 2);

			//We don't want to do the resloavd before it is needed
			if(target.timecodes == null)
			{
				target.timecodes = TimeEntity.GetTimeCodes();
			}

			//Get Rule for this property
			string[] CheckRules = target.timecodes.FirstOrDefault(x => string.Equals(propertyName, x.Key, StringComparison.InvariantCultureIgnoreCase)).Value.Split(new[] { "|1||" }, System.StringSplitOptions.RemoveEmptyEntries);
			// The detail string is split on "|1||" with empty parts dropped; the first part is the
			// required flag and the second the option flag. Example: "1|1||0" gives required "1"
			// and option "0".
			var checkReq = CheckRules[0].ToString();
			var checkOption = CheckRules[1].ToString();

			bool isPass = true;
			///Check Rules
			//Required
			if (checkReq == "1")
			{
				if (condition.Length == 0 || condition == Guid.Empty.ToString())
				{
					isPass = false;
					// The message id follows the code number, and an unexpected name falls back to
					// the first code's id.
					switch (propertyName.ToLower())
					{
						case "timecode1":
							pageContentID = "71616";
							break;
						case "timecode2":
							pageContentID = "71618";
							break;
						case "timecode3":
							pageContentID = "71620";
							break;

						default:
							pageContentID = "71616";
							break;
					}
				}
			}
			//Optional or Required
			if (isPass && checkOption == "1")
			{
				// An empty or whitespace value is compared as the empty guid, the same value used
				// when no original exists.
				condition = (!string.IsNullOrWhiteSpace(condition)) ? condition : Guid.Empty.ToString();

				if (target.OriginalValues != null)
				{ 
					// A null original is treated as the empty guid; without OriginalValues, the
					// comparison uses the empty guid set at the start.
					rules = (target.OriginalValues[propertyName].Value ?? Guid.Empty).ToString(); 
				}

				// Any difference, ignoring case, fails. Example: changing a code from one guid to
				// another fails, while a cleared code whose original was null passes because both
				// sides become the empty guid.
				if (String.Compare(condition, rules, StringComparison.OrdinalIgnoreCase) != 0)
				{
					isPass = false;
					// This switch matches exact casing; any other name takes the default id.
					switch (propertyName)
					{
						case "TimeCode1":
							pageContentID = "71617";
							break;
						case "TimeCode2":
							pageContentID = "71619";
							break;
						case "TimeCode3":
							pageContentID = "71621";
							break;
						default:
							pageContentID = "71617";
							break;
					}

				}
			}
			// At most one error is added, because the change check runs only when the required
			// check passed.
			if (!isPass)
				{
					//get page content from db
					var errorMessage = PageContentNameValueList.GetStrings(pageContentID).GetPageContentValue(pageContentID);
				context.AddErrorResult(PrimaryProperty, errorMessage);
			}
		}
	}
	#endregion

		/// <summary>
		/// Checks that each selected time code is an allowed option value for its code, adding one
		/// error for each invalid code.
		/// </summary>
		private class ValidateCodeOptionsValuesRule : CPBusinessRule
		{

			/// <summary>
			/// Page content id used by the two-argument constructor; AddRules uses the
			/// four-argument one.
			/// </summary>
			private const string DEFAULT_PAGECONTENTID = "71616";

			/// <summary>
			/// This constructor is used when the default pagecontent message is to be used.
			/// </summary>
			/// <param name="primaryProperty">
			/// Value for PropertyInfo
			/// </param>
			/// <param name="fieldCaption">
			/// FieldCaption</param>
			public ValidateCodeOptionsValuesRule(IPropertyInfo primaryProperty, string fieldCaption) : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)APIErrorCode.ValidationError)
			{
				InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			/// <summary>
			/// This constructor is used when a different pagecontent message is to be used.
			/// </summary>
			/// <param name="primaryProperty">Value for PropertyInfo</param>
			/// <param name="pageContentId">Pagecontent text</param>
			/// <param name="fieldCaption">FieldCaption</param>
			public ValidateCodeOptionsValuesRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
			}

			protected override void Execute(IRuleContext context)
			{
				var target = (TimeEntity)context.Target;

				// Nothing to check when all three codes are empty.
				if (target.TimeCode1Id.EmptyIdIsNull && target.TimeCode2Id.EmptyIdIsNull && target.TimeCode3Id.EmptyIdIsNull)
				{
					return;
				}

				// Finds title definitions by Field, so each code's caption can be placed in the
				// message.
				Func<TitleDefinitionEntityList, string, TitleDefinitionEntity> getCode = (x, y) => x.FirstOrDefault(p => p.Field == y);
				PageContentNameValueList pageContentList = PageContentNameValueList.GetStrings(56824);
				var metaDataList = TitleDefinitionEntityList.GetDataByEntity("Time");

				// A null id becomes the empty guid and is skipped; otherwise TimesheetCommand
				// confirms the value belongs to TimeCode1. The same steps repeat for codes 2 and
				// 3, so one run can add several errors.
				var timeCode1 = target.TimeCode1Id.Id == null ? System.Guid.Empty : target.TimeCode1Id.Id.Value;
				if (timeCode1 != System.Guid.Empty && !TimesheetCommand.ValidateCodeOptionsValues("TimeCode1", timeCode1).Found)
				{
					context.AddErrorResult(pageContentList.GetPageContentValue(56824, target.TimeCode1Id.Name, target.getCodeCaption("TimeCode1", metaDataList, getCode)));
				}

				var timeCode2 = target.TimeCode2Id.Id == null ? System.Guid.Empty : target.TimeCode2Id.Id.Value;
				if (timeCode2 != System.Guid.Empty && !TimesheetCommand.ValidateCodeOptionsValues("TimeCode2", timeCode2).Found)
				{
					context.AddErrorResult(pageContentList.GetPageContentValue(56824, target.TimeCode2Id.Name, target.getCodeCaption("TimeCode2", metaDataList, getCode)));
				}

				var timeCode3 = target.TimeCode3Id.Id == null ? System.Guid.Empty : target.TimeCode3Id.Id.Value;
				if (timeCode3 != System.Guid.Empty && !TimesheetCommand.ValidateCodeOptionsValues("TimeCode3", timeCode3).Found)
				{
					context.AddErrorResult(pageContentList.GetPageContentValue(56824, target.TimeCode3Id.Name, target.getCodeCaption("TimeCode3", metaDataList, getCode)));
				}
			}
		}

		/// <summary>
		/// Confirms that the task and the resource are validly related for task time.
		/// </summary>
		private class ValidateReferentEntitiesRule : CPBusinessRule
		{
			public ValidateReferentEntitiesRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
			{

			}

			protected override void Execute(IRuleContext context)
			{
				var target = (TimeEntity)context.Target;

				// External-client entries and entries without a resource skip the check.
				if (target.ExternalClient || target.ResourceID == null || target.ResourceID == Guid.Empty)
				{
					return;
				}

				var result = false;
				// Both messages are loaded before it is known which branch applies.
				var pageContentList = PageContentNameValueList.GetStrings((int)PageContent.Msg56831, (int)PageContent.Msg56832);

				if (target.TaskId != null)
				{
					var type = (int)TimesheetCommand.TimeType.TaskTime;
					result = TimesheetCommand.ValidateReferentEntities((TimesheetCommand.TimeType)type, (Guid)target.TaskId.Id, (Guid)target.ResourceID).Found;
					if (!result)
					{
						context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg56831, "TaskId", "ResourceId"));

					}
				}
				else
				{
					// Without a task, two errors are added: a fixed text and a page content
					// message naming TaskId.
					context.AddErrorResult("TaskId is not valid");
					context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg56832, "TaskId"));
				}
			}
		}

		/// <summary>
		/// Adds a fixed error when ResourceID is null or the empty guid.
		/// </summary>
		private class IsValidResourceId : CPBusinessRule
		{
			public IsValidResourceId(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
			{

			}

			protected override void Execute(IRuleContext context)
			{
				var target = (TimeEntity)context.Target;

				if (target.ResourceID == null || target.ResourceID == Guid.Empty || target.ResourceID == null)
				{
					context.AddErrorResult("ResourceId is not valid.");
				}
			}
		}

		/// <summary>
		/// Maps the access-check result for this entry to a message; a code other than the three
		/// handled adds no error.
		/// </summary>
		private class ValidateFeature : CPBusinessRule
		{
			public ValidateFeature(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
			{

			}

			protected override void Execute(IRuleContext context)
			{
				var target = (TimeEntity)context.Target;
				var result = 0;
				// External-client entries skip the access check entirely.
				if (target.ExternalClient)
				{
					return;
				}

				var pageContentList = PageContentNameValueList.GetStrings((int)PageContent.Msg56833, (int)PageContent.Msg56834, (int)PageContent.Msg56835);

				result = TimesheetCommand.AccessCheckTime(target.TimeId, TimesheetCommand.TimeType.TaskTime, target.ExternalClient, target.IsNew).OutputNumeric;
				switch (result)
				{
					case (int)APIErrorCode.TimeEntryLacksTimeFeature:
						context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg56833));
						return;

					case (int)APIErrorCode.PermissionDenied:
						context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg56834));
						return;
					case (int)APIErrorCode.NotFound:
						context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg56835));
						return;
					
				}
			}
		}

		/// <summary>
		/// Adds an error when the lock and status lookup for the task and resource finds nothing.
		/// </summary>
		private class ValidateLockedInactiveTaskProject : CPBusinessRule
		{
			public ValidateLockedInactiveTaskProject(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
			{

			}

			protected override void Execute(IRuleContext context)
			{
				var target = (TimeEntity)context.Target;

				// Skipped when the resource or the task is missing.
				if (target.ResourceID == null || target.ResourceID == Guid.Empty || target.TaskId == null)
				{
					return;
				}

				var taskId = target.TaskId.Id.Value;
				var resourceId = target.ResourceID.Value;
				bool result = TimesheetCommand.ValidateLockedInactiveTaskProject(taskId, resourceId).Found;

				if (!result)
				{
					var pageContentList = PageContentNameValueList.GetStrings("56836");
					context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg56836));
				}

			}
		}

		/// <summary>
		/// Checks posted adjustments: only adjustment entries with a resource and a
		/// NegativeTimeStatus of "P" are examined, and external-client entries are skipped.
		/// </summary>
		private class ValidateCanAdjustTime : CPBusinessRule
		{
			public ValidateCanAdjustTime(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
			{
			}

			protected override void Execute(IRuleContext context)
			{
				var target = (TimeEntity)context.Target;

				if (target.ExternalClient || target.ResourceID == null || target.ResourceID == Guid.Empty || !target.AdjustmentStatus.GetValueOrDefault() || target.NegativeTimeStatus != "P")
				{
					return;
				}


				// User can modify although Posted time
				PageContentNameValueList pagecontentlist = PageContentNameValueList.GetStrings("56837", "78293");

				//Check if this specific posted time comes with prevent adjustment indicator
				//if buisness rule fails it is because user tries to modify falling in the not allowed a case
				if (target.PreventAdjustment)
				{
					// Each of the three checks adds its own error independently, so up to three
					// errors can appear, two of them with the same text.
					context.AddErrorResult(pagecontentlist.GetPageContentValue("78293"));
				}


				// Requires CheckFeature to return true for the logged-in user and "AT".
				if (!Albezo.CommonServices.CPFeatures.CheckFeature(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString(), "AT", false, true))
				{
				context.AddErrorResult(pagecontentlist.GetPageContentValue("56837"));
			}
				
				// Also requires TimesheetCommand to find that this entry may be adjusted.
				if (!TimesheetCommand.CanAdjustTime(target.TimeId, TimesheetCommand.TimeType.TaskTime).Found)
				{
				context.AddErrorResult(pagecontentlist.GetPageContentValue("56837"));
			}

			}
		}

		/// <summary>
		/// Blocks changes to stored, non-adjustment entries that are certified or not editable.
		/// </summary>
		private class ValidateTimeEntry : CPBusinessRule
		{
			public ValidateTimeEntry(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
			{
			}

			protected override void Execute(IRuleContext context)
			{
				var target = (TimeEntity)context.Target;

				// New entries, external-client entries and entries without a resource skip the
				// check.
				if (target.ExternalClient || target.ResourceID == null || target.ResourceID == Guid.Empty || target.IsNew)
				{
					return;
				}
				// A null Certified counts as false and a null Editable counts as not editable, so
				// an entry with no Editable value is rejected.
				if (!target.AdjustmentStatus.GetValueOrDefault() && (target.Certified.GetValueOrDefault() || !target.Editable.GetValueOrDefault()))
				{
					var pageContentList = PageContentNameValueList.GetStrings((int)PageContent.Msg56838);
					context.AddErrorResult(pageContentList.GetPageContentValue((int)PageContent.Msg56838));
				}
			}
		}

	}
}
