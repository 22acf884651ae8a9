namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// API error codes of the opportunity expense worksheet rules.
    /// </summary>
    public enum RuleResultCode
    {
        DemandError = -4202
    }
}
