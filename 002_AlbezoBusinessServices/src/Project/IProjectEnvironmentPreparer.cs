using Albezo.CommonServices.TempDb;

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// Prepares the per-session temp tables and procedures of the project planning worksheet.
    /// </summary>
    public interface IProjectEnvironmentPreparer : IPrepareEnvironment
    {
    }
}
