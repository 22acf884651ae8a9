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
        String,
        // Column types named by the profile configurations, after String.
        ActionList,
        Checkbox,
        Chip,
        Code,
        Color,
        Comment,
        Currency,
        DateTime,
        Dot,
        Expander,
        Filter,
        Html,
        Indicator,
        Link,
        MdIcon,
        Menu,
        Multistring,
        None,
        Number,
        PickList,
        Quantity,
        Staffing,
        StatusIndicator,
        Strings,
        Text,
        TextOrLink,
        UnlinedText,
        button,
        // Named by the resource request profile, after button.
        TextType
    }
}
