namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Both is 0 and so is the default.
    /// </summary>
    public enum CardColumnVisibilityEnum
    {
        Both,
        Collapsed,
        Expanded,
        // Layouts named by the profile configurations, after the first three.
        Equal,
        FilterCardsOnly,
        FirstColumnOnly,
        LeftColumn,
        Primary,
        RightColumn,
        SecondColumnOnly,
        Secondary,
        ShowAlways,
        ShowSpan,
        WidthRestricted,
        WidthUnrestricted,
        // Named by the resource request profile, after WidthUnrestricted.
        Details
    }
}
