namespace Albezo.BusinessServices
{
    /// <summary>
    /// Security features a report-visible property requires.
    /// </summary>
    public enum SecurityFeature
    {
        GetRequests,
        Requests_GetRequests
    }
}
