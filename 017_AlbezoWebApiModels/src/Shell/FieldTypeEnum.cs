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
        DataList
    }
}
