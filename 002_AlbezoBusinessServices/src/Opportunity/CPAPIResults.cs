namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// API error codes of the opportunity worksheet rules.
    /// </summary>
    public enum CPAPIResults
    {
        X_ParamRequired = -4201
    }
}
