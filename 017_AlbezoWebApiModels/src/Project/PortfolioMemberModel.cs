/*
 * Links a project to a portfolio together with a category, manager, creator and free-text
 * description. Every reference uses the Guid-keyed identity wrapper, and no member holds logic.
 */
namespace Albezo.WebApi.Models.Project
{
  using System;

  public class PortfolioMemberModel : BaseModel
  {
    #region Public Properties

    public IdentityModel<Guid> Category { get; set; }

    public IdentityModel<Guid> CreatedBy { get; set; }

    public String Description { get; set; }

    public IdentityModel<Guid> Manager { get; set; }

    public IdentityModel<Guid> Portfolio { get; set; }

    public IdentityModel<Guid> Project { get; set; }

    #endregion
  }
}
