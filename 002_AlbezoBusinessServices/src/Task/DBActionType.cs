namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// The dbaction a dependency row is written with, by name.
    /// </summary>
    public enum DBActionType
    {
        Remove,
        InsertFullRow,
        UpdateFullRow
    }
}
