namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Kind of project a task belongs to (ProjectType "SR" is a service project).
    /// </summary>
    public enum ProjectType
    {
        Standard,
        Service
    }
}
