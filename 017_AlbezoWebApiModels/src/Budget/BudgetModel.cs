namespace Albezo.WebApi.Models.Budget;

/// <summary>
/// Full budget record, with access, actuals and revisions.
/// </summary>
public class BudgetModel : BaseModel
{
    /// <summary>
    /// AccessList and Revisions have no constructor, so either may be null.
    /// </summary>
    public IList<BudgetAccessModel> AccessList { get; set; }

    /// <summary>
    /// These two switches grant rights to everyone, so AccessList only matters when they are off.
    /// </summary>
    public bool AllowEditToAll { get; set; }

    public bool AvailableToAll { get; set; }
        
    public IdentityModel<Guid> BillingOffice { get; set; }
        
    public IdentityModel<string> BillingType { get; set; }
        
    public IdentityModel<Guid> Budget { get; set; }

    public BudgetActualsModel BudgetActuals { get; set; }

    public decimal Contingency { get; set; }
        
    public IdentityModel<Guid> CreatedBy { get; set; }
        
    public DateTime CreatedOn { get; set; }
        
    /// <summary>
    /// A value to indicate the budget currency
    /// </summary>
    public IdentityModel<string> Currency { get; set; }

    public IdentityModel<Guid> Customer { get; set; }

    public IdentityModel<Guid> Engagement { get; set; }

    public decimal ExpenseBillingPercentage { get; set; }

    /// <summary>
    /// Null when no revision has been frozen yet.
    /// </summary>
    public Guid? LastFrozenRevisionId { get; set; }

    /// <summary>
    /// Null when the budget has no revision yet.
    /// </summary>
    public Guid? LastRevisionId { get; set; }

    /// <summary>
    /// Null when actuals have never been run.
    /// </summary>
    public DateTime? LastRunDate { get; set; }
        
    /// <summary>
    /// Project is optional, unlike Engagement and Customer.
    /// </summary>
    public IdentityModel<Guid?> Project { get; set; }

    /// <summary>
    /// Goes with the recognised totals below; no link between them is enforced here.
    /// </summary>
    public bool RecognizeRevenue { get; set; }

    public IList<BudgetRevisionModel> Revisions { get; set; }

    /// <summary>
    /// The totals below are stored figures; nothing in this model works them out or keeps them in
    /// step.
    /// </summary>
    public decimal TotalDeliverableAmt { get; set; }

    /// <summary>
    /// Total field is the total amount to be billed for the expense cost driven by an external source in a specific revision of a budget
    /// </summary>
    public decimal TotalExpenseExtBillingAmt { get; set; }

    /// <summary>
    /// Total field is the total extended cost of the expense cost driven by an external source in a specific revision of a budget
    /// </summary>
    public decimal TotalExpenseExtCost { get; set; }

    /// <summary>
    /// Total field is the total amount over time for the expense cost driven by an external source
    /// </summary>
    public decimal TotalExpenseRecognized { get; set; }

    /// <summary>
    /// Total field is the amount to be billed for the product cost driven by an external source in a specific revision of a budget
    /// </summary>
    public decimal TotalProductExtBillingAmt { get; set; }

    /// <summary>
    /// Total field is the total extended amount to be billed for the product cost driven by an external source in a specific revision of a budget
    /// </summary>
    public decimal TotalProductExtCost { get; set; }

    /// <summary>
    /// Total field is the total amount to be billed for the service cost driven by an external source in a specific revision of a budget
    /// </summary>
    public decimal TotalServiceExtBillingAmt { get; set; }

    /// <summary>
    /// Total field is the total extended cost of the service cost driven by an external source in a specific revision of a budget
    /// </summary>
    public decimal TotalServiceExtCost { get; set; }

    /// <summary>
    /// Total field is the total extended revenue cost of the service cost driven by an external source in a specific revision of a budget
    /// </summary>
    public decimal TotalServiceExtResCost { get; set; }

    /// <summary>
    /// Total field is the travel and accommodation amount in a specific revision of a budget
    /// </summary>
    public decimal TotalTandERevenue { get; set; }

    /// <summary>
    /// Total field is the total service and deliverable amount over time for the service, product, or resource cost drivers.
    /// </summary>
    public decimal TotalTimeRecognized { get; set; }

    public IdentityModel<Guid?> UpdatedBy { get; set; }
        
    public DateTime? UpdatedOn { get; set; }
}
