namespace Albezo.BusinessServices.Repositories.Invoice
{
    /// <summary>
    /// The entity an invoice list is filtered by.
    /// </summary>
    public enum InvoiceEntities
    {
        Customer,
        Engagement,
        Contract
    }
}
