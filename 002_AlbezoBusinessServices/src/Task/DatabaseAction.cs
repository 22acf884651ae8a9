namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// The dbaction of a row in the task tree XML: 1 update, 2 insert, 3 delete (the numbers the other task rows write).
    /// </summary>
    public enum DatabaseAction
    {
        Update = 1,
        Insert = 2,
        Create = 2,
        Delete = 3
    }
}
