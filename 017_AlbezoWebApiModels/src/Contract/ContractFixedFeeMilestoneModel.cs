/*
 * Holds one milestone of a fixed fee: its id and description, optional links to a fee and an
 * engagement product, an optional MPct and completion date, revenue and billing amounts, GL
 * references and audit fields.
 */
namespace Albezo.WebApi.Models.Contract {

  using System;

  public class ContractFixedFeeMilestoneModel : BaseModel {
    public DateTime CreatedOn { get; set; }

    public IdentityModel<Guid> CreatedBy { get; set; }

    public DateTime? UpdatedOn { get; set; }

    public IdentityModel<Guid?> UpdatedBy { get; set; }

    public Guid MilestoneId { get; set; }

    public String Description { get; set; }

    /// <summary>
    /// Both links are nullable raw Guids rather than references. A milestone may therefore point to
    /// a fee, a product, both or neither, and nothing here requires one.
    /// </summary>
    public Guid? EngagementProductId { get; set; }

    public Guid? FixedFeeId { get; set; }

    public decimal? MPct { get; set; }

    public DateTime? CompDate { get; set; }

    public decimal? RevTent { get; set; }

    public decimal? RevRec { get; set; }

    public bool RevenueRecognized { get; set; }

    public DateTime? RevRecDate { get; set; }

    public IdentityModel<Guid> DrGL { get; set; }

    public IdentityModel<Guid> CrGL { get; set; }

    public decimal? MBillAmt { get; set; }

    public decimal? MRevAmt { get; set; }

    public decimal? RevAdj { get; set; }
  }
}
