/*
 * Reads job data through Hangfire's monitoring API and maps it into JobInfo and JobStatus objects.
 * The monitoring API is taken once in the constructor, so unlike JobManager the storage provider's
 * Get runs as soon as a JobMonitor is built. GetJobStatus builds one sequence per requested state
 * flag and concatenates them in a fixed order: succeeded, failed, processing, then enqueued. The
 * readable source of a job comes from Hangfire.Core's dashboard renderer, looked up once by
 * reflection; if that lookup fails, Source stays null.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using Hangfire.Storage;
using Hangfire.Storage.Monitoring;

namespace Albezo.CommonServices.BackgroundJobs
{
    public class JobMonitor : IJobMonitor
    {
        /// <summary>
        /// Only this queue is read for enqueued jobs, so jobs waiting in any other queue never
        /// appear in GetJobStatus.
        /// </summary>
        private const string QueueName = "default";

        /// <summary>
        /// The Render method is resolved once and reused; a load or image-format error leaves the
        /// value null, and the null-conditional call in GetJobInfo then yields a null Source.
        /// </summary>
        private static readonly Lazy<MethodInfo> JobMethodRender = new Lazy<MethodInfo>(() =>
        {
            try
            {
                var hangfireCoreAssembly = Assembly.Load("Hangfire.Core");
                var type = hangfireCoreAssembly.GetType("Hangfire.Dashboard.JobMethodCallRenderer");
                return type.GetMethod("Render");
            }
            catch (FileLoadException)
            {
            }
            catch (BadImageFormatException)
            {
            }

            return null;
        });

        private readonly IMonitoringApi _monitoringApi;

        public JobMonitor(IJobStorageProvider jobStorageProvider)
        {
            if (jobStorageProvider is null)
            {
                throw new ArgumentNullException(nameof(jobStorageProvider));
            }

            // Resolving storage here makes the provider create it and, for the two providers
            // shown, publish it as JobStorage.Current.
            _monitoringApi = jobStorageProvider.Get().GetMonitoringApi();
        }

        public JobInfo GetJobInfo(string id)
        {
            // An id that storage does not know gives null details, and the method then returns
            // null instead of a JobInfo.
            var jobData = _monitoringApi.JobDetails(id.ToString(CultureInfo.InvariantCulture));

            return jobData is null
                ? null
                : new JobInfo
                {
                    CreatedAt = jobData.CreatedAt,
                    ExpireAt = jobData.ExpireAt,
                    Id = id,
                    Properties = jobData.Properties ?? new Dictionary<string, string>(),
                    Source = JobMethodRender.Value?.Invoke(null, new object[] { jobData.Job }).ToString(),
                    History = jobData.History.Select(x =>
                    {
                        // Hangfire state names that match a member exactly, such as "Failed" or
                        // "Succeeded", map to it; others like "Scheduled" or "Deleted" fail to
                        // parse and leave State as Undefined.
                        JobState.TryParse(x.StateName, out JobState state);
                        // Null state data becomes an empty dictionary, as Properties does above,
                        // so readers can use it without null checks; ToList materializes the
                        // history before returning.
                        return new JobStateHistory
                        {
                            CreatedAt = x.CreatedAt,
                            Reason = x.Reason,
                            State = state,
                            Data = x.Data ?? new Dictionary<string, string>()
                        };
                    }).ToList()
                };
        }

        /// <summary>
        /// Each flag is tested on its own, so Failed | Enqueued returns failed jobs followed by
        /// enqueued ones, and Undefined returns an empty sequence. The monitoring queries run when
        /// this method is called, while the mapping to JobStatus runs only when the result is
        /// enumerated.
        /// </summary>
        public IEnumerable<JobStatus> GetJobStatus(BackgroundJobs.JobState jobState = BackgroundJobs.JobState.All)
        {
            return GetSucceededJobs(jobState)
                .Concat(GetFailedJobs(jobState))
                .Concat(GetProcessingJobs(jobState))
                .Concat(GetEnqueuedJobs(jobState));
        }

        private IEnumerable<JobStatus> GetEnqueuedJobs(BackgroundJobs.JobState jobState)
        {
            if ((jobState & BackgroundJobs.JobState.Enqueued) == 0)
            {
                return Array.Empty<JobStatus>();
            }

            // Paging from index 0 with the current count as the page size returns every job in the
            // queue at that moment; the long count is cast to int.
            var enqueues = _monitoringApi.EnqueuedJobs(QueueName, 0, (int)_monitoringApi.EnqueuedCount(QueueName));
            // InitiatedAt carries a different timestamp per state: enqueue time here, failure
            // time, start time or success time in the other helpers.
            return enqueues.Select(x => new JobStatus
            {
                State = BackgroundJobs.JobState.Enqueued,
                Id = x.Key,
                InitiatedAt = x.Value.EnqueuedAt
            });
        }

        private IEnumerable<JobStatus> GetFailedJobs(BackgroundJobs.JobState jobState)
        {
            if ((jobState & BackgroundJobs.JobState.Failed) == 0)
            {
                return Array.Empty<JobStatus>();
            }

            // Reason and the exception fields are filled only for failed jobs; the other helpers
            // leave them null.
            var failures = _monitoringApi.FailedJobs(0, (int)_monitoringApi.FailedCount());
            return failures.Select(x => new JobStatus
            {
                State = BackgroundJobs.JobState.Failed,
                Id = x.Key,
                InitiatedAt = x.Value.FailedAt,
                Reason = x.Value.Reason,
                ExceptionDetails = x.Value.ExceptionDetails,
                ExceptionMessage = x.Value.ExceptionMessage,
                ExceptionType = x.Value.ExceptionType
            });
        }

        private IEnumerable<JobStatus> GetProcessingJobs(BackgroundJobs.JobState jobState)
        {
            if ((jobState & BackgroundJobs.JobState.Processing) == 0)
            {
                return Array.Empty<JobStatus>();
            }

            // ServerId, set only here, names the Hangfire server running the job.
            var jobs = _monitoringApi.ProcessingJobs(0, (int)_monitoringApi.ProcessingCount());
            return jobs.Select(x => new JobStatus
            {
                State = BackgroundJobs.JobState.Processing,
                Id = x.Key,
                InitiatedAt = x.Value.StartedAt,
                ServerId = x.Value.ServerId
            });
        }

        private IEnumerable<JobStatus> GetSucceededJobs(BackgroundJobs.JobState jobState)
        {
            if ((jobState & BackgroundJobs.JobState.Succeeded) == 0)
            {
                return Array.Empty<JobStatus>();
            }

            // The page size is the stored succeeded list's length; TotalDuration is copied as
            // Hangfire reports it.
            var jobs = _monitoringApi.SucceededJobs(0, (int)_monitoringApi.SucceededListCount());
            return jobs.Select(x => new JobStatus
            {
                State = BackgroundJobs.JobState.Succeeded,
                Id = x.Key,
                InitiatedAt = x.Value.SucceededAt,
                TotalDuration = x.Value.TotalDuration
            });
        }
    }
}
