namespace Albezo.BusinessServices.Repositories.NameValueLists
{
    /// <summary>
    /// The entity opportunity statuses are read for.
    /// </summary>
    public enum OpportunityFilterEntityType
    {
        Customer,
        Request,
        Requests
    }
}
