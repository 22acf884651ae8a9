namespace Albezo.BusinessServices
{
    /// <summary>
    /// Report metadata a class or property is described by.
    /// </summary>
    public enum ReportMetadataType
    {
        RequestDemandEntity
    }
}
