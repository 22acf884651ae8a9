namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Link type between a predecessor and its task. The dependency entity reads and writes the
    /// two-letter codes (FS, FF, SS, SF) while the task tree parses the same links into the long
    /// names, so each long name shares its code's number. FS is 0, the default.
    /// </summary>
    public enum DependencyType
    {
        FS,
        FF,
        SS,
        SF,

        FinishToStart = FS,
        FinishToFinish = FF,
        StartToStart = SS,
        StartToFinish = SF
    }
}
