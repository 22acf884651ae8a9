namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Stored as an int; reordering changes the stored numbers.
    /// </summary>
    public enum ActionType
    {
        ProfileNavigation,
        GenericNavigation,
        Invokable,
        // Added after the first three, so their numbers stay; used by the profile configurations.
        Action,
        Button,
        DeleteAttachment,
        Dialog,
        Function,
        Launch,
        LegacyPage,
        LegacyTreeviews,
        Link,
        MenuItem,
        Navigate,
        Navigation,
        Open,
        Preview,
        RelatedEntity
    }
}
