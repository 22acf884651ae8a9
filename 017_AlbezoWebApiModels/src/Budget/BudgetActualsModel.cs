/*
 * Settings for bringing actuals into a budget for one resource: the budget, the resource holding
 * the lock, and flags for replacing past values, excluding actuals and moving variance.
 */
namespace Albezo.WebApi.Models.Budget;

public class BudgetActualsModel : BaseModel
{
    public IdentityModel<Guid> Budget { get; set; }
    
    public IdentityModel<Guid> Resource { get; set; }

    public IdentityModel<Guid> LockedBy { get; set; }

    public bool ReplacePast { get; set; }

    public bool ExcludeActuals { get; set; }

    public bool NoMoveVariance { get; set; }

    public bool MovePositiveVariance { get; set; }

    public bool MovePositiveNegativeVariance { get; set; }
}
