/*
 * Read-only contract for fetching one job's details and listing job statuses filtered by JobState
 * flags.
 */
using System.Collections.Generic;

namespace Albezo.CommonServices.BackgroundJobs
{
    public interface IJobMonitor
    {
        JobInfo GetJobInfo(string id);

        IEnumerable<JobStatus> GetJobStatus(JobState jobState = JobState.All);
    }
}
