/*
 * Records one material entry against a project and product, with its creator, date, identifier and
 * currency text. Amount is nullable, so a missing amount stays distinct from zero.
 */
namespace Albezo.WebApi.Models.Project
{
  using System;

  public class MaterialModel : BaseModel
  {
    #region Public Properties
    public decimal? Amount { get; set; }

    public IdentityModel<Guid> CreatedBy { get; set; }

    public DateTime Date { get; set; }

    public Guid MaterialId { get; set; }

    public string NegotiatedCurrency { get; set; }

    public IdentityModel<Guid> Product { get; set; }

    public IdentityModel<Guid> Project { get; set; }

    #endregion
  }
}
