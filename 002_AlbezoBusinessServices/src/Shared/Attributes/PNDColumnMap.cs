namespace Albezo.BusinessServices
{
    /// <summary>
    /// Columns of the planning (PND) column mapping.
    /// </summary>
    public enum PNDColumnMap
    {
        AssignedResource,
        Effort,
        Function,
        ShowOnTimesheet,
        UnitType,
        Workgroup
    }
}
