/*
 * Links a product to a category, a parent category identifier and another entity, with a flag
 * marking the primary item; it holds no logic.
 */
namespace Albezo.WebApi.Models.Product
{
  using Albezo.WebApi.Models;
  using System;

  public class ProductAssociateModel : BaseModel
  {
    #region Public Properties

    public IdentityModel<Guid> Entity { get; set; }


    public Guid ParentProductCategoryId { get; set; }

    public bool PrimaryItem { get; set; }

    public IdentityModel<Guid> Product { get; set; }

    public IdentityModel<Guid> ProductCategory { get; set; }

    #endregion
  }
}
