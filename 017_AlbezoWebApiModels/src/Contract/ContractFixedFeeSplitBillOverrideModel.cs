/*
 * Describes one split-bill override of a fixed fee: the fee and parent fee, the split engagement,
 * the customer and main contact, the share as an amount or percentage, and audit fields.
 */
namespace Albezo.WebApi.Models.Contract {

  using System;

  public class ContractFixedFeeSplitBillOverrideModel : BaseModel {
    public decimal Amount { get; set; }

    public IdentityModel<Guid> CreatedBy { get; set; }

    public DateTime CreatedOn { get; set; }

    public IdentityModel<Guid> Customer { get; set; }

    public Guid EngagementFixedFeeId { get; set; }

    public string EngagementFixedFeeName { get; set; }

    public IdentityModel<Guid> MainContact { get; set; }

    public IdentityModel<Guid> ParentFixedFee { get; set; }

    public decimal Percentage { get; set; }

    /// <summary>
    /// Amount and Percentage are both stored as non-nullable decimals alongside SplitByAmount.
    /// Nothing here clears the unused one, which reads as zero when unset.
    /// </summary>
    public bool SplitByAmount { get; set; }

    public Guid SplitEngagementId { get; set; }

    public IdentityModel<Guid?> UpdatedBy { get; set; }

    public DateTime? UpdatedOn { get; set; }
  }
}
