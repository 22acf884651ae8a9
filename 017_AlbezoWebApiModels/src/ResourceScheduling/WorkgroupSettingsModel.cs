namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;

    /// <summary>
    /// Settings for one workgroup, keyed by WorkgroupId. Every flag defaults to false, so an
    /// omitted flag is off.
    /// </summary>
    public class WorkgroupSettingsModel
    {
        public bool EditAccessRequired { get; set; }

        /// <summary>
        /// Indicates if the Security Options for Entity Access will be applied to the Worksheet.
        /// </summary>
        public bool EntityAccessWorksheetScenario { get; set; }

        public bool ForecastRemainingEffort { get;	set;	}

        public bool IncludeChildren { get; set; }

        public bool IsInheritted { get; set; }

        public bool PlannedEffort { get; set; }

        public bool ViewAccessRequired { get; set; }

        public Guid WorkgroupId { get; set; }
    }
}
