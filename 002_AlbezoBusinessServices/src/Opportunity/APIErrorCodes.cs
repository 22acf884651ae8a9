namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// API error codes of the opportunity service worksheet rules.
    /// </summary>
    public enum APIErrorCodes
    {
        CPInformation = -4031
    }
}
