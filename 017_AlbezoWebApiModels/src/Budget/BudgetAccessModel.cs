/*
 * One budget's access entry, pairing a resource with view and edit permissions.
 */
namespace Albezo.WebApi.Models.Budget;

public class BudgetAccessModel : BaseModel
{
    public Guid BudgetId { get; set; }

    public IdentityModel<Guid> Resource { get; set; }

    public bool AllowEditTo { get; set; }

    public bool AllowViewTo { get; set; }
}
