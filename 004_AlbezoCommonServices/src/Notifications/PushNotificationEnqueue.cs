namespace Albezo.CommonServices.Notifications
{
    #region Using Directives

    using System.Collections.Generic;

    #endregion

    /// <summary>Handles the ability to kickstart enqueue event. This method is necessary to aggregate repositories.</summary>
    public class PushNotificationEnqueue
    {
        #region Public Methods and Operators

        /// <summary>Discovers notifications to force outbound. Aggregates notifications config table to discover events to start.</summary>
        public void Enqueue()
        {
            // Setup our endpoints to use and cache date periods to help discover notifications to send
            var notifications = new PushNotificationsRepository(null);

            // The window is read before notifications are queued.
            var service = new ServiceExecutionRepository();
            ServiceExecutionRunDate rundate = service.Get();

            IEnumerable<PushNotification> notificationsToSend = notifications.Get(rundate.CurrentRunDateUTC, rundate.LastRunDateUTC);
            notifications.Enqueue(notificationsToSend);
            // The last run date is advanced only after enqueueing succeeds, so a failure leaves
            // the same window to be retried on the next run.
            service.Update(rundate.CurrentRunDateUTC);
        }

        #endregion
    }
}
