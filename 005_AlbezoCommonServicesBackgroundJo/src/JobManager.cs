/*
 * Implements IJobManager as a thin layer over Hangfire. Null arguments are rejected up front,
 * one-off jobs go through a BackgroundJobClient, and recurring jobs are added, triggered and
 * removed by id through a RecurringJobManager. Both Hangfire objects and the JobStorage they share
 * are built lazily from the injected provider, so constructing a JobManager touches no storage and
 * the first job call creates it. The two client factories read storage through the same Lazy, so
 * both clients work against one storage instance.
 */
using System;
using System.Linq.Expressions;
using System.Threading;
using System.Threading.Tasks;
using Hangfire;

namespace Albezo.CommonServices.BackgroundJobs
{
    public partial class JobManager : IJobManager
    {
        private readonly IJobStorageProvider _jobStorageProvider;
        private readonly Lazy<BackgroundJobClient> _lazyBackgroundJobClient;
        private readonly Lazy<RecurringJobManager> _lazyRecurringJobManager;
        private readonly Lazy<JobStorage> _lazyJobStorage;

        public JobManager(IJobStorageProvider jobStorageProvider)
        {
            // A null provider fails here at construction rather than later inside a lazy factory
            // on the first job call.
            _jobStorageProvider = jobStorageProvider ??
                throw new ArgumentNullException(nameof(jobStorageProvider));

            // PublicationOnly lets concurrent first callers each run the factory but publishes a
            // single result to all of them; a factory exception is not cached, so the next access
            // tries again.
            _lazyJobStorage = new Lazy<JobStorage>(JobStorageFactory, LazyThreadSafetyMode.PublicationOnly);
            _lazyBackgroundJobClient = new Lazy<BackgroundJobClient>(BackgroundJobClientFactory, LazyThreadSafetyMode.PublicationOnly);
            _lazyRecurringJobManager = new Lazy<RecurringJobManager>(RecurringJobManagerFactory, LazyThreadSafetyMode.PublicationOnly);
        }

        public void DeleteScheduleJob(string jobId)
        {
            if (jobId is null)
            {
                throw new ArgumentNullException(nameof(jobId));
            }

            // RemoveIfExists makes deleting an id that was never scheduled a no-op instead of an
            // error.
            RecurringJobManager.RemoveIfExists(jobId);
        }

        public string Enqueue(Expression<Action> methodCall)
        {
            if (methodCall is null)
            {
                throw new ArgumentNullException(nameof(methodCall));
            }

            // The returned string is the id Hangfire assigns to the new job, the same id
            // JobMonitor.GetJobInfo accepts.
            return BackgroundJobManager.Enqueue(methodCall);
        }

        public string Enqueue(Expression<Func<Task>> methodCall)
        {
            if (methodCall is null)
            {
                throw new ArgumentNullException(nameof(methodCall));
            }

            return BackgroundJobManager.Enqueue(methodCall);
        }

        public string Enqueue<T>(Expression<Action<T>> methodCall)
        {
            if (methodCall is null)
            {
                throw new ArgumentNullException(nameof(methodCall));
            }

            // The expression records the method of T and its arguments, not an instance; an
            // instance of T is obtained when the job runs.
            return BackgroundJobManager.Enqueue(methodCall);
        }

        public string Enqueue<T>(Expression<Func<T, Task>> methodCall)
        {
            if (methodCall is null)
            {
                throw new ArgumentNullException(nameof(methodCall));
            }

            return BackgroundJobManager.Enqueue(methodCall);
        }

        public void Schedule(string jobId, Expression<Action> methodCall, string cronExpression, TimeZoneInfo timeZone = null)
        {
            if (jobId is null)
            {
                throw new ArgumentNullException(nameof(jobId));
            }

            if (methodCall is null)
            {
                throw new ArgumentNullException(nameof(methodCall));
            }

            if (cronExpression is null)
            {
                throw new ArgumentNullException(nameof(cronExpression));
            }

            // FromExpression evaluates the argument expressions now, so each later run uses the
            // values captured at scheduling time.
            var job = Hangfire.Common.Job.FromExpression(methodCall);
            // AddOrUpdate replaces any recurring job with the same id; with no time zone given, a
            // cron of "0 2 * * *" fires at 02:00 UTC.
            RecurringJobManager.AddOrUpdate(jobId, job, cronExpression, timeZone ?? TimeZoneInfo.Utc);
        }

        public void Schedule<T>(string jobId, Expression<Action<T>> methodCall, string cronExpression, TimeZoneInfo timeZone = null)
        {
            if (jobId is null)
            {
                throw new ArgumentNullException(nameof(jobId));
            }

            if (methodCall is null)
            {
                throw new ArgumentNullException(nameof(methodCall));
            }

            if (cronExpression is null)
            {
                throw new ArgumentNullException(nameof(cronExpression));
            }

            var job = Hangfire.Common.Job.FromExpression(methodCall);
            RecurringJobManager.AddOrUpdate(jobId, job, cronExpression, timeZone ?? TimeZoneInfo.Utc);
        }

        public void TriggerJob(string id)
        {
            if (id is null)
            {
                throw new ArgumentNullException(nameof(id));
            }

            // Trigger enqueues the recurring job for immediate execution without changing its cron
            // schedule.
            RecurringJobManager.Trigger(id);
        }

        /// <summary>
        /// These properties are how every method reaches the Lazy values, so the first access
        /// through any of them is what creates storage and clients.
        /// </summary>
        private IBackgroundJobClient BackgroundJobManager => _lazyBackgroundJobClient.Value;
        private JobStorage JobStorage => _lazyJobStorage.Value;
        private IRecurringJobManager RecurringJobManager => _lazyRecurringJobManager.Value;

        private BackgroundJobClient BackgroundJobClientFactory() => new BackgroundJobClient(JobStorage);
        private JobStorage JobStorageFactory() => _jobStorageProvider.Get();

        /// <summary>
        /// Maps a Hangfire RecurringJobDto to ScheduledJob field by field, keeping LastJobState as
        /// Hangfire's state name string rather than a JobState value.
        /// </summary>
        private static ScheduledJob RecurringJobFactory(Hangfire.Storage.RecurringJobDto x) => new ScheduledJob
        {
            CreatedAt = x.CreatedAt,
            Cron = x.Cron,
            Id = x.Id,
            LastExecution = x.LastExecution,
            LastJobId = x.LastJobId,
            LastJobState = x.LastJobState,
            NextExecution = x.NextExecution,
            TimeZoneId = x.TimeZoneId
        };

        /// <summary>
        /// Built on the same lazily created storage as the background job client.
        /// </summary>
        private RecurringJobManager RecurringJobManagerFactory() => new RecurringJobManager(JobStorage);
    }
}
