namespace Albezo.BusinessServices.Customer
{
    /// <summary>
    /// Type of a customer address. A WorkLocation address must keep a work location id.
    /// </summary>
    public enum AddressType
    {
        WorkLocation
    }
}
