using Albezo.CommonServices.TempDb;

namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    /// <summary>
    /// Prepares the per-session temp tables and procedures of the service scheduler.
    /// </summary>
    public interface IServiceSchedulerEnvironmentPreparer : IPrepareEnvironment
    {
    }
}
