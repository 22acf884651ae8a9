/*
 * Holds one billing rate row for a contract. It carries customer and contract references, the rate
 * identifiers, standard and negotiated rates with an optional discount, cost and overtime cost
 * rates with their currencies, the effective date and audit fields. It is plain data with no
 * logic.
 */
namespace Albezo.WebApi.Models.Contract {

  using System;

  public class ContractBillingRateModel : BaseModel {
    public IdentityModel<Guid> Customer { get; set; }

    public IdentityModel<Guid> Contract { get; set; }

    public Guid BillingRateId { get; set; }

    public Guid BillingRatesEffectiveDatesId { get; set; }

    /// <summary>
    /// BillingOffice, BillingRole and Resource use a nullable Guid key, so a rate row can leave any
    /// of them without a key, unlike the Customer and Contract references.
    /// </summary>
    public IdentityModel<Guid?> BillingOffice { get; set; }

    public Guid BillingOfficeRateId { get; set; }

    public IdentityModel<Guid?> BillingRole { get; set; }

    public IdentityModel<Guid?> Resource { get; set; }

    /// <summary>
    /// StandardRate and NegotiatedRate are non-nullable decimals, so an unset rate reads as zero.
    /// The model neither derives one from the other nor applies Discount, which is the only
    /// nullable rate value here.
    /// </summary>
    public decimal StandardRate { get; set; }

    public decimal NegotiatedRate { get; set; }

    public decimal? Discount { get; set; }

    public IdentityModel<string> BillingCurrency { get; set; }

    public decimal CostRate { get; set; }

    public IdentityModel<string> CostCurrency { get; set; }

    public decimal OTCostRate { get; set; }

    public bool RequestOnly { get; set; }

    public DateTime EffectiveDate { get; set; }

    public String BRComments { get; set; }

    public DateTime CreatedOn { get; set; }

    public IdentityModel<Guid> CreatedBy { get; set; }

    public IdentityModel<Guid?> UpdatedBy { get; set; }

    public DateTime? UpdatedOn { get; set; }
  }
}
