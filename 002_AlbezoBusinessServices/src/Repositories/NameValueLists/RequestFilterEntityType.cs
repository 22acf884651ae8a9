namespace Albezo.BusinessServices.Repositories.NameValueLists
{
    /// <summary>
    /// The entity the bound request types are read for.
    /// </summary>
    public enum RequestFilterEntityType
    {
        Resource,
        Customer,
        Contact,
        Engagement,
        Project,
        Task,
        Product,
        Billing,
        TimeAndExpense,
        ParentRequest
    }
}
