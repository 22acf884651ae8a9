/*
 * Describes a related project with its contract, customer, manager, currency, status, value,
 * billable flag and planned dates. Unlike ProjectModel, its planned start and finish are
 * non-nullable DateTime values.
 */
namespace Albezo.WebApi.Models.Project
{
  using Albezo.WebApi.Models;
  using System;

  public class RelatedProjectModel : BaseModel
  {
    #region Public Properties
    public Boolean Billable { get; set; }

    public IdentityModel<Guid> Contract { get; set; }

    public IdentityModel<string> Currency { get; set; }

    public IdentityModel<Guid> Customer { get; set; }

    public IdentityModel<Guid> Manager { get; set; }

    public DateTime PlannedFinish { get; set; }

    public DateTime PlannedStart { get; set; }

    public IdentityModel<Guid> Project { get; set; }

    public IdentityModel<string> Status { get; set; }

    public decimal Value { get; set; }
    #endregion
  }
}
