/*
 * Two plain data holders with no logic. ProjectSummaryDTO carries effort figures and planned start
 * and finish dates, with actual and forecast effort and the OutSide dates allowed to be empty.
 * ProjectSummaryArgs carries project, resource and view IDs.
 */
using System;

namespace Albezo.BusinessServices.WebEntities.ProjectSummary
{
    public class ProjectSummaryDTO
    {
        public Decimal? ActualEffort { get; set; }
        public Decimal? ForecastEffort { get; set; }
        public DateTime PlannedFinish { get; set; }
        public Decimal PlannedEffort { get; set; }
        public DateTime? PlannedFinishOutSide { get; set;  }
        public DateTime PlannedStart { get; set; }
        public DateTime? PlannedStartOutSide { get; set; }
    }

    public class ProjectSummaryArgs
    {
        public Guid ProjectId { get; set; }
        public Guid ResourceId { get; set; }
        public Guid ViewId { get; set; }
    }
}
