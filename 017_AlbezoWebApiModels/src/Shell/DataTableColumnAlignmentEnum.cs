namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Left is 0 and so is the default.
    /// </summary>
    public enum DataTableColumnAlignmentEnum
    {
        Left,
        Center,
        Right,
        // Alignments named by the profile configurations, after the first three.
        End,
        Normal,
        Start,
        center,
        left,
        right
    }
}
