/*
 * Declares creating a push subscription, listing a resource's subscriptions, and deleting by push
 * token with resource id, by one id, or by several ids.
 */
using System.Collections.Generic;

namespace Albezo.CommonServices.Notifications
{
    public interface IPushSubscriptionRepository
    {
        PushSubscription Create(PushSubscription pushSubscription);

        void Delete(string pushToken, System.Guid resourceId);

        void Delete(int id);

        void Delete(IEnumerable<int> id);

        IEnumerable<PushSubscription> Get(System.Guid resourceId);
    }
}
