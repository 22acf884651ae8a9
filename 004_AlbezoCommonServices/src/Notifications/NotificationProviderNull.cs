/*
 * Implements INotificationProvider with members that do nothing: CleanupSubscriptions returns an
 * empty list, every bool member returns false, and SendNotification returns -1.
 */
using System.Collections.Generic;

namespace Albezo.CommonServices.Notifications
{
    /// <summary>
    /// Provide the ability to not make calls to SNS.
    /// </summary>
    public class NotificationProviderNull : INotificationProvider
    {
        public IEnumerable<int> CleanupSubscriptions(NotificationProviderCleanupSubscriptionArgs cleanupSubscriptionArgs)
        {
            // A new empty list is returned on each call, never null, so callers can enumerate the
            // result without a null check.
            return new List<int>();
        }

        public bool CreateTopic()
        {
            return false;
        }

        public bool DeleteTopic()
        {
            return false;
        }

        public bool GetTopic()
        {
            return false;
        }

        public int SendNotification(PushNotification notification)
        {
            return -1;
        }

        public bool Subscribe(NotificationProviderSubscribeArgs subscribeArgs)
        {
            return false;
        }
    }
}
