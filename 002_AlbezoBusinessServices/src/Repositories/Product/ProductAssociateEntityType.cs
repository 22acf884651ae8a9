namespace Albezo.BusinessServices.Repositories.Product
{
    /// <summary>
    /// The entity products are associated with.
    /// </summary>
    public enum ProductAssociateEntityType
    {
        Project,
        Task
    }
}
