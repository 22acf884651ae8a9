/*
 * Holds timesheet settings: the hour precision, the maximum time per day and the plan-in-days
 * metric.
 */
namespace Albezo.WebApi.Models.TimeSheet
{
    public class TimesheetConfigurationModel
    {
        public int HourPrecision { get; set; }
        public decimal MaxTimePerDay { get; set; }
        public string PlanInDaysMetric { get; set; }
    }
}
