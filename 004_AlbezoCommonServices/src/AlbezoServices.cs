namespace Albezo.CommonServices
{
    /// <summary>
    /// The services whose version VersionValidator checks; each name is the Version table column
    /// holding that service's version.
    /// </summary>
    public enum AlbezoServices
    {
        WindowsService,
        WebService,
        ApiService
    }
}
