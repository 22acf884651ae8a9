/*
 * Declares reading push notifications and deleting a set of them by long ids.
 */
using System.Collections.Generic;

namespace Albezo.CommonServices.Notifications
{
    public interface INotificationSendRepository
    {
        IEnumerable<PushNotification> Get();

        void Delete(IEnumerable<long> ids);
    }
}
