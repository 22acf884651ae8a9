namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Stored as an int; reordering changes the stored numbers.
    /// </summary>
    public enum ActionType
    {
        ProfileNavigation,
        GenericNavigation,
        Invokable
    }
}
