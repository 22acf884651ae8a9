namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Both is 0 and so is the default.
    /// </summary>
    public enum CardColumnVisibilityEnum
    {
        Both,
        Collapsed,
        Expanded
    }
}
