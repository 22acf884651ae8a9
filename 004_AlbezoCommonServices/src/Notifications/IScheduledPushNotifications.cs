/*
 * Declares a Guid-identified source producing push notifications from a configuration plus current
 * and last run dates.
 */
using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.Notifications
{
    public interface IScheduledPushNotifications
    {
        Guid NotificationId { get; }

        IEnumerable<PushNotification> Get(
            PushNotificationConfiguration configuration,
            DateTime currentRunDate,
            DateTime lastRunDate);
    }
}
