/*
 * Describes one projected resource need. It holds the requested and assigned resource, billing
 * office and role, function, task and request references, start and finish dates, estimated days,
 * FTE and hours, booking and request flags, and a list of qualifications.
 */
namespace Albezo.WebApi.Models.Contract {

  using System;
  using System.Collections.Generic;

  public class ContractProjectedResourceModel : BaseModel {
    public bool AllSkills { get; set; }

    public IdentityModel<Guid> BillingOffice { get; set; }

    public IdentityModel<Guid?> BillingRole { get; set; }

    public bool Capital { get; set; }

    public string Comments { get; set; }

    /// <summary>
    /// ConversionToDay is a non-nullable decimal kept beside the nullable estimates. This model
    /// does not convert between EstimatedDays and EstimatedHours or keep them in step.
    /// </summary>
    public decimal ConversionToDay { get; set; }

    public IdentityModel<Guid> CreatedBy { get; set; }

    public DateTime CreatedOn { get; set; }

    public decimal? EstimatedDays { get; set; }

    public decimal? EstimatedFTE { get; set; }

    public decimal? EstimatedHours { get; set; }

    public DateTime FinishDate { get; set; }

    public IdentityModel<Guid?> Function { get; set; }

    public bool IgnoreRoleInSearch { get; set; }

    public IdentityModel<Guid> Initiator { get; set; }

    public Guid ProjectedResourceId { get; set; }

    /// <summary>
    /// Qualifications is not initialized, so it is null until set. Each item's ProjectedResourceId
    /// is separate data and is not checked against this object's ProjectedResourceId.
    /// </summary>
    public IEnumerable<ContractProjectedResourceQualificationModel> Qualifications { get; set; }

    public IdentityModel<Guid?> Request { get; set; }

    public IdentityModel<Guid?> RequestedResource { get; set; }

    public IdentityModel<string> RequestStatus { get; set; }

    public IdentityModel<Guid?> Resource { get; set; }

    public bool ResPlanningUpdated { get; set; }

    public bool SoftBooked { get; set; }

    public DateTime StartDate { get; set; }

    public bool SubmitReq { get; set; }

    public IdentityModel<Guid?> Task { get; set; }

    public bool TaskCreated { get; set; }

    public IdentityModel<Guid?> UpdatedBy { get; set; }

    /// <summary>
    /// UpdatedOn is a non-nullable DateTime here, so an unset value reads as DateTime.MinValue
    /// rather than null.
    /// </summary>
    public DateTime UpdatedOn { get; set; }

    /// <summary>
    /// WorkingDays is stored as given and is not derived from StartDate and FinishDate.
    /// </summary>
    public int WorkingDays { get; set; }
  }
}
