namespace Albezo.BusinessServices.WorkEntity
{
    /// <summary>
    /// Type of a work location (WorkLocationModel.WorkLocationType). No caller names a value.
    /// </summary>
    public enum LocationType
    {
    }
}
