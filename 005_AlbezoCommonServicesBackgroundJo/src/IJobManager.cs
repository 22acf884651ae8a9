/*
 * Contract for queueing one-off jobs built from expression trees, and for adding, triggering,
 * listing and removing recurring jobs by id and cron expression. JobManager implements it over
 * Hangfire, and each Enqueue overload returns the new job's id.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Threading.Tasks;

namespace Albezo.CommonServices.BackgroundJobs
{
    public interface IJobManager
    {
        void DeleteScheduleJob(string jobId);

        string Enqueue(Expression<Action> methodCall);

        string Enqueue(Expression<Func<Task>> methodCall);

        string Enqueue<T>(Expression<Action<T>> methodCall);

        string Enqueue<T>(Expression<Func<T, Task>> methodCall);

        ScheduledJob GetScheduledJob(string id);

        IEnumerable<ScheduledJob> GetScheduledJobs();

        /// <summary>
        /// JobManager turns a null time zone into UTC before the job is registered.
        /// </summary>
        void Schedule(string jobId, Expression<Action> methodCall, string cronExpression, TimeZoneInfo timeZone = null);

        void Schedule<T>(string jobId, Expression<Action<T>> methodCall, string cronExpression, TimeZoneInfo timeZone = null);

        void TriggerJob(string id);
    }
}
