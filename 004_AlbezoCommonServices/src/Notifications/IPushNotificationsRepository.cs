/*
 * Declares reading push notifications for given current and last run dates, both UTC by name, and
 * enqueuing a batch.
 */
using System;

namespace Albezo.CommonServices.Notifications
{
    public interface IPushNotificationsRepository
    {
        System.Collections.Generic.IEnumerable<PushNotification> Get(
            DateTime currentRunDateUtc,
            DateTime lastRunDateUtc);

        void Enqueue(System.Collections.Generic.IEnumerable<PushNotification> pushNotifications);
    }
}
