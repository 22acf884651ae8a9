namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Whether a predecessor lies in the same project or another one.
    /// </summary>
    public enum DependencyScope
    {
        Task,
        CrossProject
    }
}
