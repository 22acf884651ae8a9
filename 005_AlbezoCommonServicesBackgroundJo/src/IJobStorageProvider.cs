/*
 * Supplies the Hangfire JobStorage that JobManager and JobMonitor both run on.
 */
using Hangfire;

namespace Albezo.CommonServices.BackgroundJobs
{
    public interface IJobStorageProvider
    {
        JobStorage Get();
    }
}
