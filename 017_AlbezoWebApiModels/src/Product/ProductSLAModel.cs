/*
 * Pairs a product reference with a text value named SLA and an expiry date that may be null.
 */
namespace Albezo.WebApi.Models.Product
{
  using Albezo.WebApi.Models;
  using System;

  public class ProductSLAModel : BaseModel
  {
    #region Public Properties

    public Nullable<DateTime> ExpiryDate { get; set; }

    public IdentityModel<Guid> Product { get; set; }

    public string SLA { get; set; }

    #endregion
  }
}
