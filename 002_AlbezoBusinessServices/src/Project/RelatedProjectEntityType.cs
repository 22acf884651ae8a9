namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// The entity the project statuses of related projects are read for.
    /// </summary>
    public enum RelatedProjectEntityType
    {
        Customer,
        Engagement,
        Opportunity,
        Request,
        Contract
    }
}
