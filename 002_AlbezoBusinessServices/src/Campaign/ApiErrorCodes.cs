namespace Albezo.BusinessServices.Campaign
{
    /// <summary>
    /// API error codes of the campaign cost rules.
    /// </summary>
    public enum ApiErrorCodes
    {
        CampaignCost = -4032
    }
}
