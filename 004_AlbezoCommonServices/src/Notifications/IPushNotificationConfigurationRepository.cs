/*
 * Declares reading push notification configurations, with no filter parameters.
 */
namespace Albezo.CommonServices.Notifications
{
    using System.Collections.Generic;

    public interface IPushNotificationConfigurationRepository
    {
        IEnumerable<PushNotificationConfiguration> Get();
    }
}
