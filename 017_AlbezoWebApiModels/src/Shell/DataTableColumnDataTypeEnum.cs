namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Action is 0, the default for unset columns.
    /// </summary>
    public enum DataTableColumnDataTypeEnum
    {
        Action,
        Alert,
        Boolean,
        Date,
        Icon,
        Identity,
        Numeric,
        String
    }
}
