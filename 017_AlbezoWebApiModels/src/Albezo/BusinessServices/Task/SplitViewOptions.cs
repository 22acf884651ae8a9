namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Project planning worksheet option. No caller names a value.
    /// </summary>
    public enum SplitViewOptions
    {
    }
}
