namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Progress of a task assignment.
    /// </summary>
    public enum AssignmentStatus
    {
        NotStarted,
        Active,
        Completed
    }
}
