namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Page content keys, by name, of the required entity and field messages.
    /// </summary>
    public enum CPSqlErrors
    {
        CPRequiredEntity,
        CPRequiredField
    }
}
