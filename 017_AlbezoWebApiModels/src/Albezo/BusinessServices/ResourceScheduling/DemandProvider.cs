namespace Albezo.BusinessServices.ResourceScheduling
{
    /// <summary>
    /// Data provider of a demand view column, parsed by name from the Providers text that the
    /// demand view query builds (Entity_Provider:ColumnSchema). No caller names a value.
    /// </summary>
    public enum DemandProvider
    {
    }
}
