/*
 * Describes one product line on a contract. It holds product, project, resource and parent product
 * references, quantity, standard and negotiated price and cost, totals, billing and revenue
 * recognition settings, GL accounts and work location references. It is plain data with no logic.
 */
namespace Albezo.WebApi.Models.Contract {

  using System;

  public class ContractProductModel : BaseModel {
    public bool AllowSelectionOnTasks { get; set; }

    public IdentityModel<string> AvailableForBilling { get; set; }

    public DateTime? BillingDate { get; set; }

    public bool Capital { get; set; }

    public string Description { get; set; }

    public bool DoNotInvoice { get; set; }

    public Guid EngagementProductId { get; set; }

    public IdentityModel<Guid> GLCreditAccount { get; set; }

    public IdentityModel<Guid> GLDebitAccount { get; set; }

    public bool Invoiced { get; set; }

    public IdentityModel<Guid?> InvoiceGLA { get; set; }

    /// <summary>
    /// All price, cost, quantity and total values are nullable decimals. TotalPrice and TotalCost
    /// are not computed here from Quantity and the unit values, so they hold whatever is assigned.
    /// </summary>
    public decimal? NegotiatedCost { get; set; }

    public decimal? NegotiatedPrice { get; set; }

    public IdentityModel<Guid> ParentEngagementProduct { get; set; }

    public DateTime? ParentProductDate { get; set; }

    public decimal? PhysicalPercentComplete { get; set; }

    public IdentityModel<Guid> Product { get; set; }

    public IdentityModel<Guid?> Project { get; set; }

    public decimal? Quantity { get; set; }

    public IdentityModel<Guid> Resource { get; set; }

    public decimal? RevenueAdjustment { get; set; }

    /// <summary>
    /// RevenueRecognitionMethod is keyed by a nullable int, matching RevenueMethod on the fixed fee
    /// base model.
    /// </summary>
    public IdentityModel<int?> RevenueRecognitionMethod { get; set; }

    public bool RevenueRecognized { get; set; }

    public decimal? StandardCost { get; set; }

    /// <summary>
    /// StandardCostCurrency is a plain string, unlike the IdentityModel&lt;string&gt; currency
    /// references on the billing rate model.
    /// </summary>
    public string StandardCostCurrency { get; set; }

    public decimal? StandardPrice { get; set; }

    public decimal? TotalPrice { get; set; }

    public decimal? TotalCost { get; set; }

    public IdentityModel<Guid> WorkLocation { get; set; }

    public IdentityModel<Guid> WorkLocationGroup { get; set; }
  }
}
