/*
 * Supplies a process-local Hangfire MemoryStorage, created once per provider instance and
 * published as the global JobStorage.Current on the first Get.
 */
using System;
using System.Threading;
using Hangfire;
using Hangfire.MemoryStorage;

namespace Albezo.CommonServices.BackgroundJobs
{
    public class InMemoryJobStorageProvider : IJobStorageProvider
    {
        private readonly Lazy<JobStorage> _jobStorage = new Lazy<JobStorage>(() =>
        {
            var options = new MemoryStorageOptions();
            return new MemoryStorage(options);
        }, LazyThreadSafetyMode.PublicationOnly);

        public JobStorage Get()
        {
            // Only the first call assigns JobStorage.Current; later calls return whatever Current
            // holds at that point.
            if (!_jobStorage.IsValueCreated)
            {
                JobStorage.Current = _jobStorage.Value;
            }

            return JobStorage.Current;
        }
    }
}
