/*
 * Describes one qualification on a projected resource: the owning ProjectedResourceId, a Mandatory
 * flag, a RecordType, and qualification, skill and skill category references, where only the skill
 * references have nullable keys.
 */
namespace Albezo.WebApi.Models.Contract {

  using System;

  public class ContractProjectedResourceQualificationModel : BaseModel {
    public bool Mandatory { get; set; }

    public Guid ProjectedResourceId { get; set; }

    public IdentityModel<Guid> Qualification { get; set; }

    public IdentityModel<int> RecordType { get; set; }

    public IdentityModel<Guid?> Skill { get; set; }

    public IdentityModel<Guid?> SkillCategory { get; set; }
  }
}
