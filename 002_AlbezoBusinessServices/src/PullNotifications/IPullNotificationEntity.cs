namespace Albezo.BusinessServices.PullNotifications
{
    using Albezo.CommonServices.Framework;
    using Albezo.CommonServices.Notifications;
    using Albezo.WebApi.Models.Notifications;

    using System.Collections.Generic;
    using System.Threading.Tasks;

    /// <summary>
    /// Pull Notification Entity.
    /// </summary>
    public interface IPullNotificationEntity
    {
        /// <summary>
        /// Get the models asynchronously using Send Queue before.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <returns>The collection of notifications.</returns>
        Task<IEnumerable<PullNotification>> GetAsync(ExecutionContext executionContext);

        /// <summary>
        /// Delete the models using Send Queue. By all types after query whose type is the special one.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="reminderType">The reminder type to delete.</param>
        void Delete(ExecutionContext executionContext, ResourceReminderNotificationTypes reminderType);

        /// <summary>
        /// Delete the models using Send Queue. By all types after query.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        void Delete(ExecutionContext executionContext);
    }
}
