/*
 * Carries the resource id given to a provider's CleanupSubscriptions call.
 */
using System;

namespace Albezo.CommonServices.Notifications
{
    public class NotificationProviderCleanupSubscriptionArgs
    {
        public Guid ResourceId;
    }
}
