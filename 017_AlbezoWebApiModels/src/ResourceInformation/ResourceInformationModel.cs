namespace Albezo.WebApi.Models.ResourceInformation
{
    #region Namespace(s) Referenced
    using Albezo.WebApi.Models.ProjectPlanningWorksheetSettings;
    using Albezo.WebApi.Models.ResourceScheduling;
    using System;
    using System.Collections.Generic;
    #endregion Namespace(s) Referenced

    /// <summary>
    ///  Resource Information Model.
    /// </summary>
    public class ResourceInformationModel : BaseModel
    {
        /// <summary>
        /// Get Advance Balance.
        /// </summary>
        public decimal AdvanceBalance { get; internal set; }

        /// <summary>
        /// Get/Set AllowDays.
        /// </summary>
        public bool AllowDays { get; set; }

        /// <summary>
        /// Get/Set AllowHours.
        /// </summary>
        public bool AllowHours { get; set; }

        /// <summary>
        /// Get/Set BaseCurrency.
        /// </summary>
        public IdentityModel<string> BaseCurrency { get; set; }

        /// <summary>
        /// Get/Set CalendarStartTime.
        /// </summary>
        public TimeSpan CalendarStartTime { get; set; }
   
        /// <summary>
        /// Get/Set CertificationCycle.
        /// </summary>
        public string CertificationCycle { get; set; }

        /// <summary>
        /// Get/Set ConversionToDay.
        /// </summary>
        public decimal ConversionToDay { get; set; }

        /// <summary>
        /// Get/Set CreatedBy.
        /// </summary>
        public IdentityModel<Guid> CreatedBy { get; set; }

        /// <summary>
        ///  Get/Set CreatedOn.
        /// </summary>
        public DateTime CreatedOn { get; set; }

        /// <summary>
        ///  Get/Set DefaultBillingOffice.
        /// </summary>
        public IdentityModel<Guid> DefaultBillingOffice { get; set; }

        /// <summary>
        ///  Get/Set EmailAddress.
        /// </summary>
        public string EmailAddress { get; set; }

        /// <summary>
        ///  Get/Set FirstDayOfWeek.
        /// </summary>
        public int FirstDayOfWeek { get; set; }

        /// <summary>
        ///  Get/Set FirstPayrollEndDate.
        /// </summary>
        public DateTime FirstPayrollEndDate { get; set; }

        /// <summary>
        ///  Get/Set GlobalWorkgroup.
        /// </summary>
        public IdentityModel<Guid> GlobalWorkgroup { get; set; }

        /// <summary>
        ///  Get/Set HideOvertime.
        /// </summary>
        public bool HideOvertime { get; set; }

        /// <summary>
        /// Get/Set HideTaskStatus.
        /// </summary>
        public bool HideTaskStatus { get; set; }

        /// <summary>
        ///  Get/Set HoursPerDay.
        /// </summary>
        public decimal HoursPerDay { get; set; }

        /// <summary>
        ///  Get/Set IncludeActiveTasksOnTimesheet.
        /// </summary>
        public bool IncludeActiveTasksOnTimesheet { get; set; }

        /// <summary>
        /// Get/Set IsDayLightSavingTime.
        /// </summary>
        public bool IsDayLightSavingTime { get; set; }

        /// <summary>
        /// Get/Set MaxDaysPerDay.
        /// </summary>
        public decimal MaxDaysPerDay { get; set; }

        /// <summary>
        /// Get/Set MaxHoursPerDay.
        /// </summary>
        public decimal MaxHoursPerDay { get; set; }

        /// <summary>
        /// Get/Set Name.
        /// </summary>
        public IdentityModel<Guid> Name { get; set; }

        /// <summary>
        /// Get/Set PayrollCycle.
        /// </summary>
        public int PayrollCycle { get; set; }

        /// <summary>
        ///  Get/Set PayrollLagDays.
        /// </summary>
        public short PayrollLagDays { get; set; }

        /// <summary>
        /// Get/Set PlanningUnits.
        /// </summary>
        public PlanningUnitsModel PlanningUnits { get; set; }

        /// <summary>
        ///  Get/Set ProjectPlanningWorksheetProjectSettings.
        /// </summary>
        public ProjectPlanningWorksheetProjectSettingsModel ProjectPlanningWorksheetProjectSettings { get; set; }

        /// <summary>
        ///  Get/Set ProjectPlanningWorksheetSettings.
        /// </summary>
        public ProjectPlanningWorksheetSettingsModel ProjectPlanningWorksheetSettings { get; set; }

        /// <summary>
        /// Get/Set ResourceSchedulingWorksheetSettings.
        /// </summary>
        public WorksheetSettingsModel ResourceSchedulingWorksheetSettings { get; set; }

        /// <summary>
        /// Get/Set StartTimeTrackingEnabled.
        /// </summary>
        public bool StartTimeTrackingEnabled { get; set; }

        /// <summary>
        /// Get/Set StartTimeTrackingMandatory.
        /// </summary>
        public bool StartTimeTrackingMandatory { get; set; }

        /// <summary>
        /// Get/Set TimeEntryPrecision.
        /// </summary>
        public int TimeEntryPrecision { get; set; }

        /// <summary>
        /// Get/Set TimeEntryUnit.
        /// </summary>
        public string TimeEntryUnit { get; set; }

        /// <summary>
        /// Get/Set TimeZone.
        /// </summary>
        public IdentityModel<string> TimeZone { get; set; }

        /// <summary>
        ///  Get/Set UpdatedBy.
        /// </summary>
        public IdentityModel<Guid?> UpdatedBy { get; set; }

        /// <summary>
        ///  Get/Set UpdatedOn.
        /// </summary>
        public DateTime UpdatedOn { get; set; }

        /// <summary>
        /// Get/Set Use24HourClock.
        /// </summary>
        public bool Use24HourClock { get; set; }

        /// <summary>
        /// Get/Set UTCOffset.
        /// </summary>
        public decimal UTCOffset { get; set; }

        /// <summary>
        /// Get set Workgroup.
        /// </summary>
        public IdentityModel<Guid> Workgroup { get; set; }

        /// <summary>
        /// Get Work Week.
        /// </summary>
        public bool[] WorkWeek { get; internal set; }

        /// <summary>
        /// Get Features.
        /// </summary>
        public IList<string> Features { get; } = new List<string>();
    }
}
