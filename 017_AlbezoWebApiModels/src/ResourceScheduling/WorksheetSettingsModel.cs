/*
 * Holds worksheet display settings: availability filter values with their comparison operands,
 * Gantt and timescale modes, booking thresholds and grid width. Property initializers supply the
 * starting defaults, so the three availability operands begin as LessThanEqual and the period
 * option begins as Week.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using BusinessServices.ResourceScheduling;
    using System;

    public class WorksheetSettingsModel : BaseModel
    {
        public ActualsDisplayOption ActualsDisplayOption { get; set; }

        public int AvailabilityFilterBillablePercentage { get;	set;	}

        public ColumnFilterOperand AvailabilityFilterBillablePercentageOperand { get;	set;	}	=	ColumnFilterOperand.LessThanEqual;

        public int AvailabilityFilterEffort { get;	set;	}

        public ColumnFilterOperand AvailabilityFilterEffortOperand { get;	set;	}	=	ColumnFilterOperand.LessThanEqual;

        public int AvailabilityFilterPercentage { get;	set;	}

        public ColumnFilterOperand AvailabilityFilterPercentageOperand { get;	set;	}	=	ColumnFilterOperand.LessThanEqual;

        public AvailabilityFilterTimePeriodOption AvailabilityFilterTimePeriodOption { get;	set;	}	=	AvailabilityFilterTimePeriodOption.Week;

        public int AvailabilityFilterTimePeriodDays { get; set; }

        public AvailabilityFilterValueOption AvailabilityFilterValueOption { get; set; }

        public bool AvailabilityThresholdCalculationForGrid { get; set; }

        /// <summary>
        /// Set to Guid.Empty explicitly, which is also the default value for a Guid.
        /// </summary>
        public Guid BillingOfficeId { get; set; }	=	Guid.Empty;

        public GanttChartScale GanttChartScale { get; set; }

        public int GridWidth { get; set; }	=	50;

        /// <summary>
        /// Defaults to 100, above the UnderbookedThreshhold default of 75; the setters accept any
        /// int.
        /// </summary>
        public int OverbookedThreshhold { get; set; }	=	100;

        public SourceReassignOption SourceReassignOption { get; set; }	=	SourceReassignOption.SourceItem;

        public bool ShowAssignedResource { get; set; } = true;

        public TimescaleMode TimescaleMode { get; set; }

        public int UnderbookedThreshhold { get; set; }	=	75;

        /// <summary>
        /// Starts as an empty string rather than null.
        /// </summary>
        public string ResourceMatchFields { get; set; } = string.Empty;
    }
}
