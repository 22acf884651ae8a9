/*
 * Describes one project team entry: a resource slot with start and finish dates, effort estimates
 * in hours, days and FTE, request and assignment state, and creation and update stamps. The owning
 * project and the entry itself are identified by bare Guids rather than identity wrappers.
 */
namespace Albezo.WebApi.Models.Project
{
  using Albezo.WebApi.Models;
  using System;

  public class ProjectTeamModel : BaseModel
  {
    #region Public Properties   

    public IdentityModel<Guid> BillingOffice { get; set; }

    public IdentityModel<Guid?> BillingRole { get; set; }

    public string Comments { get; set; }

    public IdentityModel<Guid> CreatedBy { get; set; }

    public DateTime CreatedOn { get; set; }

    public IdentityModel<String> CurrentStatus { get; set; }

    public decimal DemandHours { get; set; }

    public Nullable<decimal> EstimatedDays { get; set; }

    public Nullable<decimal> EstimatedFTE { get; set; }

    /// <summary>
    /// The estimates are nullable while DemandHours is not, so a missing estimate stays distinct
    /// from zero, but demand reads as zero when unset.
    /// </summary>
    public Nullable<decimal> EstimatedHours { get; set; }

    public DateTime Finish { get; set; }

    public IdentityModel<Guid?> Function { get; set; }

    public IdentityModel<Guid> Initiator { get; set; }

    public bool IsAssigned { get; set; }

    public bool IsExemptFromResRequest { get; set; }

    public Guid ProjectId { get; set; }

    /// <summary>
    /// ProjectedResource uses a non-nullable Guid key, whereas Resource and RequestedResource use
    /// nullable keys and can be empty.
    /// </summary>
    public IdentityModel<Guid> ProjectedResource { get; set; }

    public Guid ProjectTeamId { get; set; }

    public bool ResPlanningUpdated { get; set; }

    public IdentityModel<Guid?> Request { get; set; }

    public IdentityModel<Guid?> RequestedResource { get; set; }

    public IdentityModel<Guid?> RequestStatus { get; set; }

    public IdentityModel<Guid?> Resource { get; set; }

    public bool Softbooked { get; set; }

    public DateTime Start { get; set; }

    public bool UpdateAvailability { get; set; }

    public IdentityModel<Guid?> UpdatedBy { get; set; }

    /// <summary>
    /// UpdatedOn is non-nullable even though UpdatedBy has a nullable key, unlike ProjectModel,
    /// where both are nullable.
    /// </summary>
    public DateTime UpdatedOn { get; set; }
    #endregion
  }
}
