namespace Albezo.BusinessServices.PullNotifications
{
    using Albezo.CommonServices.Framework;
    using Albezo.WebApi.Models.Notifications;

    using System.Collections.Generic;
    using System.Threading.Tasks;

    /// <summary>
    /// Pull Notification Provider.
    /// </summary>
    public interface IPullNotificationProvider
    {
        /// <summary>
        /// Get the models asynchronously.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <returns>The collection of notifications.</returns>
        Task<IEnumerable<PullNotification>> GetAsync(ExecutionContext executionContext);
    }
}
