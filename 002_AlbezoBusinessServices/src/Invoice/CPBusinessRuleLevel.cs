namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// API error codes of the invoiced time rules.
    /// </summary>
    public enum CPBusinessRuleLevel
    {
        Error = -4401
    }
}
