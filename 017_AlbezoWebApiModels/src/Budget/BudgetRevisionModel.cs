/*
 * Data for one revision of a budget: amounts, the owning budget, audit fields, exchange-rate
 * settings, and the RR-prefixed settings and switches.
 */
namespace Albezo.WebApi.Models.Budget;

public class BudgetRevisionModel : BaseModel
{
    public decimal BillingAmount { get; set; }
    
    public IdentityModel<Guid> Budget { get; set; }
    
    public bool Committed { get; set; }

    public decimal Contingency { get; set; }
    
    public decimal CostAmount { get; set; }
    
    public IdentityModel<Guid> CreatedBy { get; set; }

    public DateTime CreatedOn { get; set; }

    public string Currency {get ; set;}

    public decimal Margin { get; set; }
    
    public decimal MarginPercent { get; set; }
    
    public string Name { get; set; }
    
    public Guid RevisionId { get; set; }
    
    public string RevisionNum { get; set;}

    public IdentityModel<Guid?> Type { get; set; }

    public IdentityModel<Guid?> UpdatedBy { get; set; }
    
    public DateTime? UpdatedOn { get; set; }

    public IdentityModel<Guid?> FPBillingOffice { get; set; }

    public string RevisionDescription { get; set; }

    /// <summary>
    /// Each exchange-rate date type pairs with an optional date. One pair applies to the revision
    /// and the other to actuals.
    /// </summary>
    public IdentityModel<int> ExchangeRateDateType { get; set; }

    public DateTime? ExchangeRateDate { get; set; }

    public IdentityModel<int> ActualsExchangeRateDateType { get; set; }

    public DateTime? ActualsExchangeRateDate { get; set; }

    public bool UseRevRecRules { get; set; }

    /// <summary>
    /// The six RR booleans also appear with the same names on ContractRevRecInfoModel. There the
    /// matching decimals Lm and Rraf are nullable; here RRLM and RRAF are not.
    /// </summary>
    public decimal RRLM { get; set; }

    public decimal RRMaxTandE { get; set; }

    public bool RROn { get; set; }

    public bool RRDel { get; set; }

    public bool RRNoChg { get; set; }

    public bool RRChg { get; set; }

    public bool RRExpChg { get; set; }

    public bool RRTimeChg { get; set; }

    public decimal RRAF { get; set; }

    /// <summary>
    /// These update flags carry no logic in this model, and AllowRRAFUpdate is set independently of
    /// AllowUpdate.
    /// </summary>
    public bool IsNewRevision { get; set; }

    public bool AllowUpdate { get; set; }

    public bool AllowRRAFUpdate { get; set; }

    public decimal RecognizedAmount { get; set; }
}
