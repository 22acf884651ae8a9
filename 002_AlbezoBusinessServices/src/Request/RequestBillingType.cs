namespace Albezo.BusinessServices.Request
{
    /// <summary>
    /// Billing types of a request type on an engagement; a fixed price request needs a quantity.
    /// </summary>
    public enum RequestBillingType
    {
        Non_Billable,
        Fixed_Price
    }
}
