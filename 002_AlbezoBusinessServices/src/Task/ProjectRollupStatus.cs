namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Whether a project plan may be saved while rollups run (TempDbTasksRepository.GetProjectRollupStatus): 0 when
    /// no rollup holds the project, 2 when the consolidated rollup (the lock of the all-zero id) does; 1, the project's
    /// own rollup, has no name of its own.
    /// </summary>
    public enum ProjectRollupStatus : byte
    {
        Proceed = 0,
        Consolodated = 2
    }
}
