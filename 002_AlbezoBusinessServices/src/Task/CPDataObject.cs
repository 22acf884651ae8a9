namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Data object helpers of the task tree validator.
    /// </summary>
    public static class CPDataObject
    {
        /// <summary>
        /// The dbaction of a row in the task tree XML: 1 update, 2 insert, 3 delete.
        /// </summary>
        public enum DataBaseAction
        {
            Update = 1,
            Insert = 2,
            Delete = 3
        }
    }
}
