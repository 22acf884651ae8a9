using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.ResourceInformation;
using Albezo.WebApi.Models.ResourceScheduling;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using System.Text;

namespace Albezo.CommonServices.Shared
{
	/// <summary>
	/// A read-only CSLA object for one resource's profile and preferences. Each factory method
	/// fills only the properties its own fetch loads, so which factory was called decides which
	/// values are meaningful.
	/// </summary>
	[Serializable]
	public class ResourceInformation : CPReadOnlyBase<ResourceInformation>
	{
		#region Business Properties and Methods

		/// <summary>
		/// AdvanceBalance and the other properties with setters use LoadProperty, which writes the
		/// value directly with no authorization or rule checks, even though the object is
		/// read-only.
		/// </summary>
		public static readonly PropertyInfo<decimal> AdvanceBalanceProperty = RegisterProperty<decimal>(p => p.AdvanceBalance);

		/// <summary>
		/// Gets or sets the advance balance.
		/// </summary>
		/// <value>The advance balance.</value>
		public decimal AdvanceBalance
		{
			get { return ReadProperty(AdvanceBalanceProperty); }
			set { LoadProperty(AdvanceBalanceProperty, value); }
		}

		public static readonly PropertyInfo<bool> AllowDaysProperty = RegisterProperty<bool>(p => p.AllowDays);

		/// <summary>
		/// Gets whether days are allowed.
		/// </summary>
		/// <value>Whether days are allowed.</value>
		public bool AllowDays
		{
			// GetProperty applies CSLA's read authorization for the property, whereas the
			// ReadProperty getters elsewhere return the value without that check.
			get { return GetProperty(AllowDaysProperty); }
		}

		public static readonly PropertyInfo<bool> AllowHoursProperty = RegisterProperty<bool>(p => p.AllowHours);

		/// <summary>
		/// Gets whether hours are allowed.
		/// </summary>
		/// <value>Whether hours are allowed.</value>
		public bool AllowHours
		{
			get { return GetProperty(AllowHoursProperty); }
		}

		public static readonly PropertyInfo<string> AltRNameProperty = RegisterProperty<string>(p => p.AltRName);

		/// <summary>
		/// Gets the Alt RName.
		/// </summary>
		/// <value>The Alt RName.</value>
		public string AltRName
		{
			get { return GetProperty(AltRNameProperty); }
		}

		public static readonly PropertyInfo<string> BaseCurrencyProperty = RegisterProperty<string>(p => p.BaseCurrency);

		/// <summary>
		/// Gets the base currency.
		/// </summary>
		/// <value>The base currency.</value>
		public string BaseCurrency
		{
			get { return GetProperty(BaseCurrencyProperty); }
		}

		public static readonly PropertyInfo<SmartDate> CalendarStartTimeProperty = RegisterProperty<SmartDate>(c => c.CalendarStartTime);

		/// <summary>
		/// Gets or sets the calendar start time.
		/// </summary>
		/// <value>The calendar start time.</value>
		public SmartDate CalendarStartTime
		{
			get { return ReadProperty(CalendarStartTimeProperty); }
			set { LoadProperty(CalendarStartTimeProperty, value); }
		}

		public static readonly PropertyInfo<string> CertificationCycleProperty = RegisterProperty<string>(p => p.CertificationCycle);

		/// <summary>
		/// Gets or sets the certification cycle.
		/// </summary>
		/// <value>The certification cycle.</value>
		public string CertificationCycle
		{
			get { return ReadProperty(CertificationCycleProperty); }
			set { LoadProperty(CertificationCycleProperty, value); }
		}

		public static readonly PropertyInfo<decimal> ConversionToDayProperty = RegisterProperty<decimal>(c => c.ConversionToDay);

		/// <summary>
		/// Gets or sets the conversion to day.
		/// </summary>
		/// <value>The conversion to day.</value>
		public decimal ConversionToDay
		{
			get { return ReadProperty(ConversionToDayProperty); }
			set { LoadProperty(ConversionToDayProperty, value); }
		}

		public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);

		/// <summary>
		/// Gets the created by.
		/// </summary>
		/// <value>The created by.</value>
		public IdentityField<Guid> CreatedBy
		{
			get { return GetProperty(CreatedByProperty); }
		}

		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);

		/// <summary>
		/// Gets or sets the created on.
		/// </summary>
		/// <value>The created on.</value>
		public SmartDate CreatedOn
		{
			get { return GetProperty(CreatedOnProperty); }
			set { LoadProperty(CreatedOnProperty, value); }
		}

		public static readonly PropertyInfo<string> CurrencyDescriptionProperty = RegisterProperty<string>(c => c.CurrencyDescription);

		/// <summary>
		/// Gets or sets the currency description.
		/// </summary>
		/// <value>The currency description.</value>
		public string CurrencyDescription
		{
			get { return ReadProperty(CurrencyDescriptionProperty); }
			set { LoadProperty(CurrencyDescriptionProperty, value); }
		}

		public static readonly PropertyInfo<string> dbLanguageProperty = RegisterProperty<string>(p => p.dbLanguage);

		/// <summary>
		/// Gets the db language.
		/// </summary>
		/// <value>The db language.</value>
		public string dbLanguage
		{
			get { return GetProperty(dbLanguageProperty); }
		}

		public static readonly PropertyInfo<Guid> DefaultBillingOfficeIDProperty = RegisterProperty<Guid>(c => c.DefaultBillingOfficeID);

		/// <summary>
		/// Gets or sets the default billing office ID.
		/// </summary>
		/// <value>The default billing office ID.</value>
		public Guid DefaultBillingOfficeID
		{
			get { return GetProperty(DefaultBillingOfficeIDProperty); }
			set { LoadProperty(DefaultBillingOfficeIDProperty, value); }
		}

		public static readonly PropertyInfo<string> DefaultBillingOfficeProperty = RegisterProperty<string>(c => c.DefaultBillingOffice);

		/// <summary>
		/// Gets or sets the default billing office.
		/// </summary>
		/// <value>The default billing office.</value>
		public string DefaultBillingOffice
		{
			get { return GetProperty(DefaultBillingOfficeProperty); }
			set { LoadProperty(DefaultBillingOfficeProperty, value); }
		}

		public static readonly PropertyInfo<byte> DSActiveProperty = RegisterProperty<byte>(c => c.DSActive);

		/// <summary>
		/// Gets or sets DSA ctive.
		/// </summary>
		/// <value>DSA ctive.</value>
		public byte DSActive
		{
			get { return ReadProperty(DSActiveProperty); }
			set { LoadProperty(DSActiveProperty, value); }
		}

		public static readonly PropertyInfo<string> EmailAddressProperty = RegisterProperty<string>(c => c.EmailAddress);

		/// <summary>
		/// Gets or sets the email address.
		/// </summary>
		/// <value>The email address.</value>
		public string EmailAddress
		{
			get { return ReadProperty(EmailAddressProperty); }
			set { LoadProperty(EmailAddressProperty, value); }
		}

		public static readonly PropertyInfo<bool> EnableTimeTrackingProperty = RegisterProperty<bool>(c => c.EnableTimeTracking);

		/// <summary>
		/// Gets or sets enable time tracking.
		/// </summary>
		/// <value>Enable time tracking.</value>
		public bool EnableTimeTracking
		{
			get { return GetProperty(EnableTimeTrackingProperty); }
			set { LoadProperty(EnableTimeTrackingProperty, value); }
		}

		public static readonly PropertyInfo<List<string>> FeaturesProperty = RegisterProperty<List<string>>(c => c.Features);

		/// <summary>
		/// Gets or sets the features.
		/// </summary>
		/// <value>The features.</value>
		public List<string> Features
		{
			get { return ReadProperty(FeaturesProperty); }
			set { LoadProperty(FeaturesProperty, value); }
		}

		public static readonly PropertyInfo<int> FirstDayOfWeekProperty = RegisterProperty<int>(c => c.FirstDayOfWeek);

		/// <summary>
		/// Gets or sets first day of week.
		/// </summary>
		/// <value>First day of week.</value>
		public int FirstDayOfWeek
		{
			get { return ReadProperty(FirstDayOfWeekProperty); }
			set { LoadProperty(FirstDayOfWeekProperty, value); }
		}

		public static readonly PropertyInfo<SmartDate> FirstPayrollProperty = RegisterProperty<SmartDate>(c => c.FirstPayroll);

		/// <summary>
		/// Gets or sets the first payroll.
		/// </summary>
		/// <value>The first payroll.</value>
		public SmartDate FirstPayroll
		{
			get { return ReadProperty(FirstPayrollProperty); }
			set { LoadProperty(FirstPayrollProperty, value); }
		}

		public static readonly PropertyInfo<string> FullNameProperty = RegisterProperty<string>(c => c.FullName);

		/// <summary>
		/// Gets or sets the full name.
		/// </summary>
		/// <value>The full name.</value>
		public string FullName
		{
			get { return ReadProperty(FullNameProperty); }
			set { LoadProperty(FullNameProperty, value); }
		}

		public static readonly PropertyInfo<string> FullRNameProperty = RegisterProperty<string>(p => p.FullRName);

		/// <summary>
		/// Gets the full RName.
		/// </summary>
		/// <value>The full RName.</value>
		public string FullRName
		{
			get { return GetProperty(FullRNameProperty); }
		}

		public static readonly PropertyInfo<Guid> GlobalWorkgroupIdProperty = RegisterProperty<Guid>(p => p.GlobalWorkgroupId);

		/// <summary>
		/// Gets the global workgroup id.
		/// </summary>
		/// <value>The global workgroup id.</value>
		public Guid GlobalWorkgroupId
		{
			get { return GetProperty(GlobalWorkgroupIdProperty); }
		}

		public static readonly PropertyInfo<string> GNameProperty = RegisterProperty<string>(p => p.GName);

		/// <summary>
		/// Gets the G name.
		/// </summary>
		/// <value>The G name.</value>
		public string GName
		{
			get { return GetProperty(GNameProperty); }
		}

		public static readonly PropertyInfo<bool> HideOvertimeProperty = RegisterProperty<bool>(p => p.HideOvertime);

		/// <summary>
		/// Gets whether to hide overtime.
		/// </summary>
		/// <value>Whether to hide overtime.</value>
		public bool HideOvertime
		{
			get { return GetProperty(HideOvertimeProperty); }
		}

		public static readonly PropertyInfo<bool> HideTaskStatusProperty = RegisterProperty<bool>(p => p.HideTaskStatus);

		/// <summary>
		/// Gets whether to hide task status from time sheets.
		/// </summary>
		/// <value>Whether to hide task status from time sheets.</value>
		public bool HideTaskStatus
		{
			get { return GetProperty(HideTaskStatusProperty); }
		}

		public static readonly PropertyInfo<decimal> HoursPerDayProperty = RegisterProperty<decimal>(c => c.HoursPerDay);

		/// <summary>
		/// Gets or sets the hours per day.
		/// </summary>
		/// <value>The hours per day.</value>
		public decimal HoursPerDay
		{
			get { return ReadProperty(HoursPerDayProperty); }
			set { LoadProperty(HoursPerDayProperty, value); }
		}

		public static readonly PropertyInfo<int> HoursPrecisionProperty = RegisterProperty<int>(p => p.HoursPrecision);

		/// <summary>
		/// Gets the hours precision.
		/// </summary>
		/// <value>The hours precision.</value>
		public int HoursPrecision
		{
			get { return GetProperty(HoursPrecisionProperty); }
		}

		public static readonly PropertyInfo<bool> IncludeActiveTasksOnTimesheetProperty = RegisterProperty<bool>(p => p.IncludeActiveTasksOnTimesheet);

		/// <summary>
		/// Gets whether to include active tasks on time sheets.
		/// </summary>
		/// <value>Whether to include Active tasks on time sheets.</value>
		public bool IncludeActiveTasksOnTimesheet
		{
			get { return GetProperty(IncludeActiveTasksOnTimesheetProperty); }
		}

		public static readonly PropertyInfo<bool> MandatoryTimeTrackingProperty = RegisterProperty<bool>(c => c.MandatoryTimeTracking);

		/// <summary>
		/// Gets or sets mandatory time tracking.
		/// </summary>
		/// <value>Mandatory time tracking.</value>
		public bool MandatoryTimeTracking
		{
			get { return ReadProperty(MandatoryTimeTrackingProperty); }
			set { LoadProperty(MandatoryTimeTrackingProperty, value); }
		}

		public static readonly PropertyInfo<decimal> MaxDaysPerDayProperty = RegisterProperty<decimal>(p => p.MaxDaysPerDay);

		/// <summary>
		/// Gets max days per day.
		/// </summary>
		/// <value>Max days per day.</value>
		public decimal MaxDaysPerDay
		{
			get { return GetProperty(MaxDaysPerDayProperty); }
		}

		public static readonly PropertyInfo<decimal> MaxHoursPerDayProperty = RegisterProperty<decimal>(p => p.MaxHoursPerDay);

		/// <summary>
		/// Gets max hours per day.
		/// </summary>
		/// <value>Max hours per day.</value>
		public decimal MaxHoursPerDay
		{
			get { return GetProperty(MaxHoursPerDayProperty); }
		}

		public static readonly PropertyInfo<int> PayrollCycleProperty = RegisterProperty<int>(c => c.PayrollCycle);

		/// <summary>
		/// Gets or sets the payroll cycle.
		/// </summary>
		/// <value>The payroll cycle.</value>
		public int PayrollCycle
		{
			get { return ReadProperty(PayrollCycleProperty); }
			set { LoadProperty(PayrollCycleProperty, value); }
		}

		public static readonly PropertyInfo<short> PayrollLagDaysProperty = RegisterProperty<short>(c => c.PayrollLagDays);

		/// <summary>
		/// Gets or sets the payroll lag days.
		/// </summary>
		/// <value>The payroll lag days.</value>
		public short PayrollLagDays
		{
			get { return ReadProperty(PayrollLagDaysProperty); }
			set { LoadProperty(PayrollLagDaysProperty, value); }
		}

		public static readonly PropertyInfo<PlanningUnitsModel> PlanningUnitsProperty = RegisterProperty<PlanningUnitsModel>(p => p.PlanningUnits);

		/// <summary>
		/// Gets the planning units.
		/// </summary>
		/// <value>The planning units.</value>
		public PlanningUnitsModel PlanningUnits
		{
			get { return GetProperty(PlanningUnitsProperty); }
		}

		public static readonly PropertyInfo<string> ProjectPlanningWorksheetProjectSettingsProperty = RegisterProperty<string>(p => p.ProjectPlanningWorksheetProjectSettings);

		/// <summary>
		/// Gets or sets the project planning worksheet project settings.
		/// </summary>
		/// <value>The project planning worksheet project settings.</value>
		public string ProjectPlanningWorksheetProjectSettings
		{
			get { return ReadProperty(ProjectPlanningWorksheetProjectSettingsProperty); }
			set { LoadProperty(ProjectPlanningWorksheetProjectSettingsProperty, value); }
		}

		public static readonly PropertyInfo<string> ProjectPlanningWorksheetSettingsProperty = RegisterProperty<string>(c => c.ProjectPlanningWorksheetSettings);

		/// <summary>
		/// Gets or sets the project planning worksheet settings.
		/// </summary>
		/// <value>The project planning worksheet settings.</value>
		public string ProjectPlanningWorksheetSettings
		{
			get { return ReadProperty(ProjectPlanningWorksheetSettingsProperty); }
			set { LoadProperty(ProjectPlanningWorksheetSettingsProperty, value); }
		}

		/// <summary>
		/// The repository is held as a registered property, so it is kept on the object as part of
		/// its state.
		/// </summary>
		public static readonly PropertyInfo<IResourceInformationRepository> RepositoryProperty = RegisterProperty<IResourceInformationRepository>(c => c.Repository);

		internal IResourceInformationRepository Repository
		{
			get { return ReadProperty(RepositoryProperty); }
			set { LoadProperty(RepositoryProperty, value); }
		}

		public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(p => p.ResourceId);

		/// <summary>
		/// Gets the resource id.
		/// </summary>
		/// <value>The resource id.</value>
		public Guid ResourceId
		{
			get { return GetProperty(ResourceIdProperty); }
		}

		public static readonly PropertyInfo<WorksheetSettingsModel> ResourceSchedulingWorksheetSettingsProperty = RegisterProperty<WorksheetSettingsModel>(c => c.ResourceSchedulingWorksheetSettings);

		/// <summary>
		/// Gets or sets resource scheduling worksheet settings.
		/// </summary>
		/// <value>Resource scheduling worksheet settings.</value>
		public WorksheetSettingsModel ResourceSchedulingWorksheetSettings
		{
			get { return ReadProperty(ResourceSchedulingWorksheetSettingsProperty); }
			set { LoadProperty(ResourceSchedulingWorksheetSettingsProperty, value); }
		}

		public static readonly PropertyInfo<string> RNameProperty = RegisterProperty<string>(p => p.RName);

		/// <summary>
		/// Gets the RName.
		/// </summary>
		/// <value>The RName.</value>
		public string RName
		{
			get { return GetProperty(RNameProperty); }
		}

		public static readonly PropertyInfo<bool> Show24HoursProperty = RegisterProperty<bool>(c => c.Show24Hours);

		/// <summary>
		/// Gets or sets whether to show 24 hours.
		/// </summary>
		/// <value>Whether to show 24 hours.</value>
		public bool Show24Hours
		{
			get { return GetProperty(Show24HoursProperty); }
			set { LoadProperty(Show24HoursProperty, value); }
		}

		public static readonly PropertyInfo<string> TimeZoneDescriptionProperty = RegisterProperty<string>(c => c.TimeZoneDescription);

		/// <summary>
		/// Gets or sets the time zone description.
		/// </summary>
		/// <value>The time zone description.</value>
		public string TimeZoneDescription
		{
			get { return GetProperty(TimeZoneDescriptionProperty); }
			set { LoadProperty(TimeZoneDescriptionProperty, value); }
		}

		public static readonly PropertyInfo<string> TimeZoneProperty = RegisterProperty<string>(c => c.TimeZone);

		/// <summary>
		/// Gets or sets the time zone.
		/// </summary>
		/// <value>The time zone.</value>
		public string TimeZone
		{
			get { return GetProperty(TimeZoneProperty); }
			set { LoadProperty(TimeZoneProperty, value); }
		}

		public static readonly PropertyInfo<string> UnitUsedProperty = RegisterProperty<string>(p => p.UnitUsed);

		/// <summary>
		/// Gets unit used.
		/// </summary>
		/// <value>Unit used.</value>
		public string UnitUsed
		{
			get { return GetProperty(UnitUsedProperty); }
		}

		public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);

		/// <summary>
		/// Gets the updated by.
		/// </summary>
		/// <value>The updated by.</value>
		public IdentityField<Guid?> UpdatedBy
		{
			get { return GetProperty(UpdatedByProperty); }
		}

		public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);

		/// <summary>
		/// Gets or sets the updated on.
		/// </summary>
		/// <value>The updated on.</value>
		public SmartDate UpdatedOn
		{
			get { return GetProperty(UpdatedOnProperty); }
			set { LoadProperty(UpdatedOnProperty, value); }
		}

		public static readonly PropertyInfo<decimal> UTCOffsetProperty = RegisterProperty<decimal>(c => c.UTCOffset);

		/// <summary>
		/// Gets or sets UTC offset.
		/// </summary>
		/// <value>UTC offset.</value>
		public decimal UTCOffset
		{
			get { return ReadProperty(UTCOffsetProperty); }
			set { LoadProperty(UTCOffsetProperty, value); }
		}

		public static readonly PropertyInfo<string> WALTNameProperty = RegisterProperty<string>(p => p.WALTName);

		/// <summary>
		/// Gets the WALT name.
		/// </summary>
		/// <value>The WALT name.</value>
		public string WALTName
		{
			get { return GetProperty(WALTNameProperty); }
		}

		public static readonly PropertyInfo<string> WNameProperty = RegisterProperty<string>(p => p.WName);

		/// <summary>
		/// Gets the W name.
		/// </summary>
		/// <value>The W name.</value>
		public string WName
		{
			get { return GetProperty(WNameProperty); }
		}

		public static readonly PropertyInfo<Guid> WorkgroupIdProperty = RegisterProperty<Guid>(p => p.WorkgroupId);

		/// <summary>
		/// Gets the workgroup id.
		/// </summary>
		/// <value>The workgroup id.</value>
		public Guid WorkgroupId
		{
			get { return GetProperty(WorkgroupIdProperty); }
		}

		public static readonly PropertyInfo<String> WorkgroupProperty = RegisterProperty<String>(p => p.Workgroup);

		/// <summary>
		/// Gets the workgroup.
		/// </summary>
		/// <value>The workgroup.</value>
		public String Workgroup
		{
			get { return GetProperty(WorkgroupProperty); }
		}

		public static readonly PropertyInfo<bool[]> WorkWeekProperty = RegisterProperty<bool[]>(p => p.WorkWeek);

		/// <summary>
		/// Gets or sets the work week.
		/// </summary>
		/// <value>The work week.</value>
		public bool[] WorkWeek
		{
			get { return ReadProperty(WorkWeekProperty); }
			set { LoadProperty(WorkWeekProperty, value); }
		}

		/// <summary>
		/// Gets the full name by the specified resource id.
		/// </summary>
		/// <param name="resourceId">The resource id.</param>
		public static ResourceInformation GetFullName(Guid resourceId)
		{
			// This loads only FullName, with a single query. Every other property stays at its
			// default, so the returned object must not be used as a full profile.
			return DataPortal.Fetch<ResourceInformation>(new GetFullNameCriteria(resourceId));
		}

		/// <summary>
		/// Gets the resource information.
		/// </summary>
		/// <param name="resourceId">The resource unique id.</param>
		/// <param name="repository">The data repository</param>
		/// <returns>Resource Information</returns>
		public static ResourceInformation GetResourceInformation(Guid resourceId, IResourceInformationRepository repository = null)
		{
			// This overload forwards with getResourcePreferences set to true, so callers that
			// leave the flag out always get preferences loaded.
			return GetResourceInformation(resourceId, repository, true);
		}

		/// <summary>
		/// Gets the resource information.
		/// </summary>
		/// <param name="resourceId">The resource unique id.</param>
		/// <param name="repository">The data repository</param>
		/// <param name="getResourcePreferences">Flag to get resource preferences</param>
		/// <returns></returns>
		public static ResourceInformation GetResourceInformation(Guid resourceId, IResourceInformationRepository repository, bool getResourcePreferences = true)
		{
			return DataPortal.Fetch<ResourceInformation>(new GetResourceInformationCriteria(resourceId, repository, getResourcePreferences));
		}

		/// <summary>
		/// Gets the resource informationby email address.
		/// </summary>
		/// <param name="emailAddress">The email address.</param>
		/// <param name="repository">The repository.</param>
		/// <returns></returns>
		public static ResourceInformation GetResourceInformationByEmailAddress(string emailAddress, IResourceInformationRepository repository = null)
		{
			return DataPortal.Fetch<ResourceInformation>(new GetResourceInformationByEmailAddressCriteria(emailAddress, repository));
		}

		/// <summary>
		/// Gets with PPW information.
		/// </summary>
		/// <param name="resourceId">The resource id.</param>
		/// <param name="projectId">The project id.</param>
		/// <param name="repository">The repository.</param>
		/// <returns></returns>
		public static ResourceInformation GetResourceInformationWithPPWSettings(Guid resourceId, Guid projectId, IResourceInformationRepository repository = null)
		{
			// This loads the same properties as GetResourceInformation, and adds the worksheet
			// settings for the given project.
			return DataPortal.Fetch<ResourceInformation>(new GetResourceInformationWithPPWCriteria(resourceId, projectId, repository));
		}

		/// <summary>
		/// Gets the setting by 24 hours.
		/// </summary>
		/// <param name="resourceId">The resource id.</param>
		public static ResourceInformation GetShow24Hours(Guid resourceId)
		{
			// This loads only Show24Hours, read from ResourceExtension.TimeFormat. All other
			// properties stay at their defaults.
			return DataPortal.Fetch<ResourceInformation>(new GetShow24HoursCriteria(resourceId));
		}
		#endregion

		#region DataAccess

		[Serializable]
		protected internal class GetShow24HoursCriteria : CPCriteriaBase<GetShow24HoursCriteria>
		{
			internal GetShow24HoursCriteria(Guid resourceId)
			{
				this.ResourceId = resourceId;
			}

			internal Guid ResourceId { get; set; }
		}

		[Serializable]
		protected internal class GetResourceInformationCriteria : CPCriteriaBase<GetResourceInformationCriteria>
		{
			internal GetResourceInformationCriteria(Guid resourceId, IResourceInformationRepository repository, bool getResourcePreferences)
			{
				this.ResourceId = resourceId;
				// When no repository is passed, the default ResourceInformationRepository is used,
				// so the public factory overloads can be called with null.
				this.Repository = repository ?? new ResourceInformationRepository();
				this.GetResourcePreferences = getResourcePreferences;
			}

			internal IResourceInformationRepository Repository { get; set; }			
		
			internal Guid ResourceId { get; set; }

			internal bool GetResourcePreferences { get; set; }
		}

		[Serializable]
		protected internal class GetResourceInformationByEmailAddressCriteria : CPCriteriaBase<GetResourceInformationByEmailAddressCriteria>
		{
			internal GetResourceInformationByEmailAddressCriteria(string emailAddress, IResourceInformationRepository repository)
			{
				this.EmailAddress = emailAddress;
				// As with the id lookup, a null repository falls back to
				// ResourceInformationRepository.
				this.Repository = repository ?? new ResourceInformationRepository();
			}
			internal string EmailAddress { set; get; }

			internal IResourceInformationRepository Repository { set; get; }
		}

		[Serializable]
		protected internal class GetResourceInformationWithPPWCriteria : CPCriteriaBase<GetResourceInformationWithPPWCriteria>
		{
			internal GetResourceInformationWithPPWCriteria(Guid resourceId, Guid projectId, IResourceInformationRepository repository)
			{
				this.ResourceId = resourceId;
				this.ProjectId = projectId;
				// As with the other criteria, a null repository falls back to
				// ResourceInformationRepository.
				this.Repository = repository ?? new ResourceInformationRepository();
			}

			/// <summary>
			/// Unlike the other criteria, this one keeps its repository in a registered CSLA
			/// property rather than an auto-property. The repository therefore travels with the
			/// criteria through the data portal's property storage.
			/// </summary>
			public static readonly PropertyInfo<IResourceInformationRepository> RepositoryProperty = RegisterProperty<IResourceInformationRepository>(p => p.Repository);
			internal IResourceInformationRepository Repository
			{
				get { return ReadProperty(RepositoryProperty); }
				set { LoadProperty(RepositoryProperty, value); }
			}

			internal Guid ResourceId { get; set; }

			internal Guid ProjectId { get; set; }
		}


		[Serializable]
		protected internal class GetFullNameCriteria : CPCriteriaBase<GetFullNameCriteria>
		{
			/// <summary>
			/// The parameterless constructor leaves ResourceId as Guid.Empty.
			/// </summary>
			internal GetFullNameCriteria() { }

			internal GetFullNameCriteria(Guid resourceId)
			{
				this.ResourceId = resourceId;
			}

			internal Guid ResourceId { set; get; }
		}

		protected void DataPortal_Fetch(GetResourceInformationCriteria criteria)
		{
			ResourceInformationDTO info = criteria.Repository.Get(criteria.ResourceId, criteria.GetResourcePreferences);

			// When the repository finds no resource, the fetch returns without error and the
			// caller gets an object whose properties all hold their defaults, such as Guid.Empty
			// for ResourceId. Callers have to check for that rather than expect null or an
			// exception.
			if (info == null)
			{
				return;
			 }

			SetResourceInformationProperties(info);
		}

		protected void DataPortal_Fetch(GetResourceInformationWithPPWCriteria criteria)
		{
			ResourceInformationDTO info = criteria.Repository.Get(criteria.ResourceId, criteria.ProjectId);

			if (info == null)
			{
				return;
			}

			SetResourceInformationProperties(info);
			// The project-specific worksheet settings are loaded only on this path, after the
			// shared properties. Objects fetched by id alone or by e-mail leave
			// ProjectPlanningWorksheetProjectSettings at its default.
			this.LoadProperty(ProjectPlanningWorksheetProjectSettingsProperty, info.ProjectPlanningWorksheetProjectSettings);
		}

		protected void DataPortal_Fetch(GetShow24HoursCriteria criteria)
		{
			SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder cmdText = new StringBuilder();

			cmdText.Append("SELECT TimeFormat ");
			// NOLOCK reads without taking shared locks, so the value can reflect a change another
			// transaction has not yet committed.
			cmdText.Append("FROM   ResourceExtension WITH (NOLOCK) ");
			cmdText.Append("WHERE  ResourceId = @ResourceId ");

			//Get SQL Command
			using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
			{
				//Set Parameters
				db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);

				//Execute Query return Result
				using (var reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
					if (reader.Read())
					{
						byte timeFormat = reader.GetByte("TimeFormat");

						// Only a stored value of exactly 24 turns the 24-hour clock on; every
						// other byte, including 12 or 0, leaves Show24Hours false. When no row
						// matches the resource id, the property keeps its default of false.
						Show24Hours = timeFormat == 24;
					}
			}
		}


		protected void DataPortal_Fetch(GetFullNameCriteria criteria)
		{
			SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder cmdText = new StringBuilder();

			cmdText.Append("SELECT Resources.FullName ");
			// This uses the same NOLOCK read as the time-format query, with the same chance of
			// returning uncommitted data.
			cmdText.Append("FROM   Resources WITH (NOLOCK) ");
			cmdText.Append("WHERE  Resources.ResourceId = @ResourceId ");

			//Get SQL Command
			using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
			{
				//Set Parameters
				db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);

				//Execute Query return Result
				using (var reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
					if (reader.Read())
					{
						// If no Resources row matches, FullName is left unset and no error is
						// raised.
						this.FullName = reader.GetString("FullName");
					}
			}
		}

		protected void DataPortal_Fetch(GetResourceInformationByEmailAddressCriteria criteria)
		{
			// A null or empty address returns an empty object without calling the repository at
			// all.
			if (String.IsNullOrEmpty(criteria.EmailAddress))
			{
				return;
			}

			ResourceInformationDTO info = criteria.Repository.Get(criteria.EmailAddress);

			// An address that matches nobody also yields an empty object rather than null.
			if (info == null)
			{
				return;
			}

			SetResourceInformationProperties(info);
		}

		/// <summary>
		/// This copies the DTO into the object's fields using LoadProperty, which skips
		/// authorization and rule checks. It runs only inside data portal fetches.
		/// </summary>
		private void SetResourceInformationProperties(ResourceInformationDTO resourceInfo)
		{
			this.LoadProperty(ResourceIdProperty, resourceInfo.Id);
			this.LoadProperty(RNameProperty, resourceInfo.RName);
			this.LoadProperty(AltRNameProperty, resourceInfo.AltRName);
			this.LoadProperty(FullRNameProperty, resourceInfo.FullRName);
			this.LoadProperty(WorkgroupIdProperty, resourceInfo.WorkgroupId);
			this.LoadProperty(WNameProperty, resourceInfo.WName);
			this.LoadProperty(WALTNameProperty, resourceInfo.WALTName);
			this.LoadProperty(GlobalWorkgroupIdProperty, resourceInfo.GlobalWorkgroupId);
			this.LoadProperty(GNameProperty, resourceInfo.GName);
			this.LoadProperty(dbLanguageProperty, resourceInfo.dbLanguage);
			this.LoadProperty(BaseCurrencyProperty, resourceInfo.BaseCurrency);
			this.LoadProperty(CurrencyDescriptionProperty, resourceInfo.CurrencyDescription);
			this.LoadProperty(EnableTimeTrackingProperty, resourceInfo.EnableTimeTracking);
			this.LoadProperty(MandatoryTimeTrackingProperty, resourceInfo.MandatoryTimeTracking);
			// The cast converts the DTO's date value into a SmartDate. The same conversion is used
			// for CalendarStartTime, CreatedOn and UpdatedOn.
			this.LoadProperty(FirstPayrollProperty, (SmartDate)resourceInfo.FirstPayroll);
			this.LoadProperty(PayrollCycleProperty, resourceInfo.PayrollCycle);
			this.LoadProperty(PayrollLagDaysProperty, resourceInfo.PayrollLagDays);
			this.LoadProperty(TimeZoneProperty, resourceInfo.TimeZone);
			this.LoadProperty(UTCOffsetProperty, resourceInfo.UTCOffset);
			this.LoadProperty(DSActiveProperty, resourceInfo.DSActive);
			this.LoadProperty(DefaultBillingOfficeIDProperty, resourceInfo.DefaultBillingOfficeID);
			this.LoadProperty(CalendarStartTimeProperty, (SmartDate)resourceInfo.CalendarStartTime);
			// The full-profile path takes Show24 from the DTO through Convert.ToBoolean, so any
			// non-zero value counts as true. That differs from GetShow24Hours, which needs the
			// value 24, so the two lookups can disagree for the same resource.
			this.LoadProperty(Show24HoursProperty, Convert.ToBoolean(resourceInfo.Show24));
			this.LoadProperty(HoursPerDayProperty, resourceInfo.HoursPerDay);
			this.LoadProperty(ConversionToDayProperty, resourceInfo.ConversionToDay);
			// ToList copies the DTO's feature sequence into a new list, so later changes to this
			// list are not shared with the DTO's collection. A null Features on the DTO throws
			// here, after some properties have already been loaded.
			this.LoadProperty(FeaturesProperty, resourceInfo.Features.ToList());
			this.LoadProperty(WorkgroupProperty, resourceInfo.Workgroup);
			this.LoadProperty(DefaultBillingOfficeProperty, resourceInfo.DefaultBillingOffice);
			// TimeZoneDescription is filled from the DTO's ExchDescription field rather than a
			// field with a matching name.
			this.LoadProperty(TimeZoneDescriptionProperty, resourceInfo.ExchDescription);
			this.LoadProperty(HoursPrecisionProperty, resourceInfo.HoursPrecision);
			this.LoadProperty(MaxHoursPerDayProperty, resourceInfo.MaxHoursPerDay);
			this.LoadProperty(MaxDaysPerDayProperty, resourceInfo.MaxDaysPerDay);
			this.LoadProperty(AllowDaysProperty, resourceInfo.AllowDays);
			this.LoadProperty(AllowHoursProperty, resourceInfo.AllowHours);
			this.LoadProperty(UnitUsedProperty, resourceInfo.UnitUsed);
			this.LoadProperty(HideTaskStatusProperty, resourceInfo.HideTaskStatus);
			this.LoadProperty(HideOvertimeProperty, resourceInfo.HideOvertime);
			this.LoadProperty(ProjectPlanningWorksheetSettingsProperty, resourceInfo.ProjectPlanningWorksheetSettings);
			this.LoadProperty(IncludeActiveTasksOnTimesheetProperty, resourceInfo.IncludeActiveTasksOnTimesheet);
			// FirstDayOfWeek is not read from the DTO; it is taken from the weekday of
			// FirstPayroll, so it depends on FirstPayroll having been loaded on the line above.
			// Moving this line before the FirstPayroll load would read a default date instead. As
			// an example, a first payroll falling on a Monday gives 1, since DayOfWeek counts
			// Sunday as 0.
			this.LoadProperty(FirstDayOfWeekProperty, (int)this.FirstPayroll.Date.DayOfWeek);
			this.LoadProperty(WorkWeekProperty, resourceInfo.WorkWeek);
			this.LoadProperty(EmailAddressProperty, resourceInfo.EmailAddress);
			this.LoadProperty(AdvanceBalanceProperty, resourceInfo.AdvanceBalance);
			this.LoadProperty(ResourceSchedulingWorksheetSettingsProperty, resourceInfo.ResourceSchedulingWorksheetSettings);
			this.LoadProperty(CertificationCycleProperty, resourceInfo.CertificationCycle);
			this.LoadProperty(CreatedOnProperty, (SmartDate)resourceInfo.CreatedOn);
			// The creator's id and display name are paired into a single IdentityField.
			this.LoadProperty(CreatedByProperty, new IdentityField<Guid>(resourceInfo.CreatedById, resourceInfo.CreatedByName));
			this.LoadProperty(UpdatedOnProperty, (SmartDate)resourceInfo.UpdatedOn);
			// UpdatedBy uses a nullable Guid, so a record that has never been updated can carry no
			// updater id.
			this.LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(resourceInfo.UpdatedById, resourceInfo.UpdatedByName));
			// A new PlanningUnitsModel is built on each load, gathering the seven per-area
			// planning units from separate DTO fields.
			this.LoadProperty(PlanningUnitsProperty, new PlanningUnitsModel()
			{
				Budget = resourceInfo.BudgetPlanningUnit,
				Opportunity = resourceInfo.OpportunityPlanningUnit,
				Project = resourceInfo.ProjectPlanningUnit,
				ProjectedResources = resourceInfo.ProjectedResourcesPlanningUnit,
				RequestDemand = resourceInfo.RequestDemandPlanningUnit,
				ResourcePlanner = resourceInfo.ResourcePlannerPlanningUnit,
				Time = resourceInfo.TimePlanningUnit
			});		
		}
		#endregion
	}
}
