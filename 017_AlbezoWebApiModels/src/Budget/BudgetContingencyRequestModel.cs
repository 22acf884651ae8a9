/*
 * One request against budget contingency: cost, creation time, description, priority and the
 * linked request.
 */
namespace Albezo.WebApi.Models.Budget;

public class BudgetContingencyRequestModel : BaseModel
{
    public decimal CostAmount { get; set; }

    public DateTime CreatedOn { get; set; }

    public string Description { get; set; }
    
    public string Priority { get; set; }

    public IdentityModel<Guid> Request { get; set;}
}
