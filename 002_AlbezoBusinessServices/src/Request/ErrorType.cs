namespace Albezo.BusinessServices.Request
{
    /// <summary>
    /// API error codes of the request demand rules.
    /// </summary>
    public enum ErrorType
    {
        StartDateAfterEndDate = -4501
    }
}
