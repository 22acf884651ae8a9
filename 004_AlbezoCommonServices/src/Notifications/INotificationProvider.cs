/*
 * Declares notification provider operations: creating, getting and deleting a topic, each reported
 * as a bool, subscribing, sending with an int result, and cleanup returning ints.
 */
using System.Collections.Generic;

namespace Albezo.CommonServices.Notifications
{
    public interface INotificationProvider
    {
        IEnumerable<int> CleanupSubscriptions(NotificationProviderCleanupSubscriptionArgs cleanupSubscriptionArgs);

        bool CreateTopic();

        bool DeleteTopic();

        bool GetTopic();

        int SendNotification(PushNotification notification);

        bool Subscribe(NotificationProviderSubscribeArgs subscribeArgs);
    }
}
