/*
 * Carries one assignment's scheduling data for dependency processing: its resource, planned start
 * and finish, duration, effort, loading method and effort distribution. TaskDependencyModel holds
 * a list of these.
 */
using System;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.Task
{
    public class AssignmentDependencyModel : BaseModel
    {
        public Guid AssignmentId { get; set; }
        public DateTime? CurrentFPDate { get; set; }
        /// <summary>
        /// Starts as an empty list, so callers can add entries without a null check.
        /// </summary>
        public IList<EffortDistributionModel> EffortDistributions { get; set; } = new List<EffortDistributionModel>();
        public short Duration { get; set; }
        public bool IsDirty { get; set; }
        /// <summary>
        /// Get-only with an initializer, and no constructor assigns it, so it is always true.
        /// </summary>
        public bool IsPreserved { get; } = true;
        public byte? LoadingMethodId { get; set; }
        public decimal? PlannedEffort { get; set; }
        public DateTime PlannedFinish { get; set; }
        public DateTime PlannedStart { get; set; }
        public Guid ResourceId { get; set; }
    }
}
