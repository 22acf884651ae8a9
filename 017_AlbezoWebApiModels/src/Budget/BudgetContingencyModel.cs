/*
 * Contingency amount for a budget revision, with the requests recorded against it.
 */
namespace Albezo.WebApi.Models.Budget;

public class BudgetContingencyModel : BaseModel
{
    public IdentityModel<Guid> Budget { get; set; }
    
    public decimal Contingency { get; set; }

    public IList<BudgetContingencyRequestModel> Requests { get; set; }
    
    public IdentityModel<Guid> Revision { get; set; }
}
