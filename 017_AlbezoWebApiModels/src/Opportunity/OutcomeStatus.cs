/*
 * Opportunity outcome stored as a short. None is 0, Won is 1, Lost is 2.
 */
namespace Albezo.WebApi.Models.Opportunity
{
    public enum OutcomeStatus : short
    {
        None,
        Won,
        Lost,
        NoDecision,
        Other
    }
}
