namespace Albezo.WebApi.Models.Budget;

/// <summary>
/// Financial totals for one budget revision over an optional date range.
/// </summary>
public class BudgetFinancialInfoModel : BaseModel
{
    public Guid BudgetId { get; set; }

    public DateTime? EndDate { get; set; }

    public IdentityModel<Guid?> FiscalPeriod { get; set; }
    
    public IdentityModel<Guid> FiscalYear { get; set; }
    
    public Guid FPBillingOfficeId { get; set; }

    public decimal HoursInDisplayUnit { get; set; }

    public Guid RevisionId { get; set; }
    
    /// <summary>
    /// A null StartDate or EndDate leaves that side of the range open.
    /// </summary>
    public DateTime? StartDate { get; set; }

    public decimal TotalBillingAmt { get; set; }

    public decimal TotalCostAmt { get; set; }

    public decimal TotalMargin { get; set; }

    /// <summary>
    /// A stored figure, not computed from TotalMargin here, so it can fall out of step.
    /// </summary>
    public decimal TotalMarginPercent { get; set; }

    public decimal? TotalQuantity { get; set; }

    /// <summary>
    /// The value to indicate the budget revision type. 1 means the revision is for Resource quantity actuals. 2 means the revision is for the hour actuals.
    /// </summary>
    public IdentityModel<int> Type { get; set; }
}
