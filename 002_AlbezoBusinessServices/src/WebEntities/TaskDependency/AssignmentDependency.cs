/*
 * Holds one assignment's scheduling data for dependency work: resource, planned start and finish,
 * duration, optional planned effort, loading method and CurrentFPDate, plus a dirty flag.
 */
using System;

namespace Albezo.BusinessServices.WebEntities.TaskDependency
{
    public class AssignmentDependency
    {
        public Guid AssignmentId { get; set; }
        public DateTime? CurrentFPDate { get; set; }
        /// <summary>
        /// Int16, so the duration cannot exceed 32767.
        /// </summary>
        public Int16 Duration { get; set; }

        public bool IsDirty { get; set; }
        public byte? LoadingMethodId { get; set; }
        public decimal? PlannedEffort { get; set; }
        public DateTime PlannedFinish { get; set; }
        public DateTime PlannedStart { get; set; }
        public Guid ResourceId { get; set; }
    }
}
