/*
 * Carries effort-distribution data: a filter naming an entity type, project, resource, assignment
 * ids and an optional offset range, and a result row giving effort for one task assignment at an
 * integer date offset.
 */
#region Imports

using Albezo.CommonServices;

using System;
using System.Collections.Generic;

#endregion

namespace Albezo.BusinessServices.WebEntities.EffortDistributions
{
  public class EffortDistributionFilterDTO
  {
    public AlbezoEntity EntityType { get; set; }

    /// <summary>
    /// Nullable, so either bound of the offset range may be left unset.
    /// </summary>
    public int? OffsetEnd { get; set; }

    public int? OffsetStart { get; set; }

    public Guid ProjectId { get; set; }

    public Guid ResourceId { get; set; }

    public IEnumerable<Guid> TaskAssignmentIds { get; set; }
  }

  public class EffortDistributionDTO
  {
    public decimal Effort { get; set; }

    public AlbezoEntity Entity { get; set; }

    public int OffsetDate { get; set; }

    public Guid TaskAssignmentId { get; set; }

    public Guid TaskId { get; set; }
  }
}
