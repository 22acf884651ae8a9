using Albezo.CommonServices.TempDb;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    /// <summary>
    /// Prepares the per-session temp tables and procedures of the resource-scheduling worksheet.
    /// </summary>
    public interface IDemandEnvironmentPreparer : IPrepareEnvironment
    {
    }
}
