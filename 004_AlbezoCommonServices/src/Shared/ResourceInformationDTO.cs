/*
 * Carries one resource's profile as loaded by ResourceInformationRepository. Dapper fills most
 * properties from a profile row by column name. The repository then fills Id, Features, WorkWeek
 * and the preference values (timesheet hide flags, worksheet settings, advance balance) from
 * further result sets. The repository also reads single-column result sets into this type, taking
 * just the one property each of them supplies.
 */
namespace Albezo.CommonServices.Shared
{
    using System;
    using System.Collections.Generic;

    using Albezo.WebApi.Models.ResourceScheduling;

    public class ResourceInformationDTO
    {
        public decimal AdvanceBalance { get; set; }

        public bool AllowDays { get; set; }

        public bool AllowHours { get; set; }

        public string AltRName { get; set; }

        public string BaseCurrency { get; set; }

        public string BudgetPlanningUnit { get; set; }

        public DateTime CalendarStartTime { get; set; }

        public string CertificationCycle { get; set; }

        public decimal ConversionToDay { get; set; }

        public Guid CreatedById { get; set; }

        public string CreatedByName { get; set; }

        public DateTime CreatedOn { get; set; }

        public string CurrencyDescription { get; set; }

        public string dbLanguage { get; set; }

        public string DefaultBillingOffice { get; set; }

        public Guid DefaultBillingOfficeID { get; set; }

        public byte DSActive { get; set; }

        public string EmailAddress { get; set; }

        public bool EnableTimeTracking { get; set; }

        public string ExchDescription { get; set; }

        public DateTime FirstPayroll { get; set; }

        /// <summary>
        /// Starts empty so the repository can append one string per row of the features result set
        /// without a null check.
        /// </summary>
        public IList<string> Features { get; set; } = new List<string>();

        public string FullRName { get; set; }

        public Guid GlobalWorkgroupId { get; set; }
        
        public string GName { get; set; }

        public bool HideOvertime { get; set; }

        public bool HideTaskStatus { get; set; }

        public decimal HoursPerDay { get; set; }

        public int HoursPrecision { get; set; }

        /// <summary>
        /// Set by the repository from the id result set that comes before the profile row,
        /// overwriting any value mapped from the profile row itself.
        /// </summary>
        public Guid Id { get; set; }

        public bool IncludeActiveTasksOnTimesheet { get; set; }

        public bool MandatoryTimeTracking { get; set; }

        public decimal MaxDaysPerDay { get; set; }

        public decimal MaxHoursPerDay { get; set; }

        public string OpportunityPlanningUnit { get; set; }

        public int PayrollCycle { get; set; }

        public short PayrollLagDays { get; set; }

        public string ProjectedResourcesPlanningUnit { get; set; }

        public string ProjectPlanningUnit { get; set; }
        
        public string ProjectPlanningWorksheetProjectSettings { get; set; }

        public string ProjectPlanningWorksheetSettings { get; set; }

        public string RequestDemandPlanningUnit { get; set; }

        public string ResourcePlannerPlanningUnit { get; set; }

        public string RName { get; set; }

        public int Show24 { get; set; }
        
        public string TimePlanningUnit { get; set; }

        public string TimeZone { get; set; }

        public string UnitUsed { get; set; }

        public Guid? UpdatedById { get; set; }

        public string UpdatedByName { get; set; }

        public DateTime UpdatedOn { get; set; }

        public decimal UTCOffset { get; set; }
        
        public string WALTName { get; set; }

        /// <summary>
        /// Seven flags indexed Monday at 0 through Sunday at 6. The getter-only array is filled in
        /// place and stays all false when no work-week row is returned.
        /// </summary>
        public bool[] WorkWeek { get; } = new bool[7];

        public string WName { get; set; }

        public string Workgroup { get; set; }

        public Guid WorkgroupId { get; set; }

        /// <summary>
        /// Defaults to an empty model. The repository replaces it with the parsed scheduling
        /// cookie, or with another new model when no cookie row exists.
        /// </summary>
        public WorksheetSettingsModel ResourceSchedulingWorksheetSettings { get; set; } = new WorksheetSettingsModel();
    }
}
