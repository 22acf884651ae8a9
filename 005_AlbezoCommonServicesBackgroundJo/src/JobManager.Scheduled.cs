// Added to the build: the IJobManager read side that JobManager declares but whose members were
// missing; it lists the recurring jobs through RecurringJobFactory from the shared job storage.
using System.Collections.Generic;
using System.Linq;
using Hangfire.Storage;

namespace Albezo.CommonServices.BackgroundJobs
{
    public partial class JobManager
    {
        /// <summary>
        /// An id with no recurring job gives null, like JobMonitor.GetJobInfo.
        /// </summary>
        public ScheduledJob GetScheduledJob(string id)
        {
            if (id is null)
            {
                throw new System.ArgumentNullException(nameof(id));
            }

            using (var connection = JobStorage.GetConnection())
            {
                return connection.GetRecurringJobs(new[] { id })
                    .Where(x => !x.Removed)
                    .Select(RecurringJobFactory)
                    .FirstOrDefault();
            }
        }

        public IEnumerable<ScheduledJob> GetScheduledJobs()
        {
            using (var connection = JobStorage.GetConnection())
            {
                return connection.GetRecurringJobs().Select(RecurringJobFactory).ToList();
            }
        }
    }
}
