/*
 * Describes one request billing rule of a contract: the contract and customer, an optional billing
 * role and fixed fee, the request and billing types, availability and SLA flags, and audit fields.
 */
namespace Albezo.WebApi.Models.Contract {

  using System;

  public class ContractRequestBillingRuleModel : BaseModel {
    public bool AvailToEnterprise { get; set; }

    public bool AvailToGuest { get; set; }

    public IdentityModel<Guid?> BillingRole { get; set; }

    public IdentityModel<Guid> Contract { get; set; }

    public IdentityModel<Guid> CreatedBy { get; set; }

    public DateTime CreatedOn { get; set; }

    public IdentityModel<Guid> Customer { get; set; }

    public Guid EngRequestBillingRuleId { get; set; }

    public IdentityModel<Guid?> FixedFee { get; set; }

    /// <summary>
    /// RequestBillingType is keyed by int and RequestType by string. Both keys are non-nullable,
    /// unlike those of BillingRole and FixedFee.
    /// </summary>
    public IdentityModel<int> RequestBillingType { get; set; }

    public IdentityModel<string> RequestType { get; set; }

    /// <summary>
    /// The AvailTo and SLARequiredTo flags come in Enterprise and Guest pairs. TrackSLA is a
    /// separate flag, and nothing here links it to the SLARequired ones.
    /// </summary>
    public bool SLARequiredToEnterprise { get; set; }

    public bool SLARequiredToGuest { get; set; }

    public bool TrackSLA { get; set; }

    public IdentityModel<Guid?> UpdatedBy { get; set; }

    public DateTime? UpdatedOn { get; set; }
  }
}
