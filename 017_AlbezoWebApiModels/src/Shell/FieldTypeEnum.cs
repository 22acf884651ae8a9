namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Avatar is 0; DataList was placed last, keeping earlier numbers.
    /// </summary>
    public enum FieldTypeEnum
    {
        Avatar,
        Boolean,
        ChipArray,
        DataTable,
        Date,
        Identity,
        Note,
        Number,
        Text,
        DataList,
        // Field types named by the profile configurations, after DataList.
        Blob,
        BusinessEntityCollection,
        Card,
        Chip,
        Chips,
        Currency,
        DateTime,
        EntityLink,
        Hours,
        Link,
        List,
        Money,
        Name,
        Numeric,
        Percent,
        Relationship,
        String,
        SwitchCheckBox,
        Table,
        TextArea,
        // Named by the resource request profile, after TextArea.
        AssociatedRequest,
        Bold,
        WorkflowStatusDecoration
    }
}
