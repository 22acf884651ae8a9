namespace Albezo.BusinessServices.Expense
{
    /// <summary>
    /// API error codes of the expense report rules.
    /// </summary>
    public enum ErrorSeverityEnum
    {
        DenyHours = -4301
    }
}
