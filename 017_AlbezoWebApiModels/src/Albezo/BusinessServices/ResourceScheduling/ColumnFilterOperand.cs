namespace Albezo.BusinessServices.ResourceScheduling
{
    /// <summary>
    /// Comparison of an availability filter on the worksheet; the settings default to LessThanEqual.
    /// </summary>
    public enum ColumnFilterOperand
    {
        LessThanEqual
    }
}
