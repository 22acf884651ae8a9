namespace Albezo.BusinessServices.ResourceScheduling
{
    /// <summary>
    /// What happens to the source item when demand is reassigned. The names are written into the
    /// saving queries as text.
    /// </summary>
    public enum SourceReassignOption
    {
        SourceItem,
        DeleteItem,
        ZeroItemEffort,
        DoNothing
    }
}
