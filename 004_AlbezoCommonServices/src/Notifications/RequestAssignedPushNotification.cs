/*
 * Queues a localized push message for each push subscription of the resource a request was
 * assigned to. Create skips the event and returns 0 when the event is null, the configuration is
 * missing or disabled, the request id is empty, or the resource lacks the required features.
 * Otherwise a single INSERT…SELECT writes the queue rows, and the count of rows inserted is
 * returned.
 */
using System;
using System.Linq;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.CommonServices.Notifications
{
    public class RequestAssignedPushNotification : IEventBasedPushNotification<RequestAssignedEventInfo>
    {
        private readonly Guid _pushNotificationId = new Guid("35C2B421-631A-40D4-AAD8-F1EC17F75EE7");   // RequestAssingned

        private const string InsertQuery = @"
        INSERT INTO PushNotificationQueue(Payload, Recipient)
        SELECT REPLACE(dbo.F_GetStringLookUp(psr.Language, 47412, v.ITDFlag), '{0}', r.RequestNum) AS 'Payload', psr.PushToken
        FROM PushSubscriptionRegistration psr WITH(NOLOCK)
        INNER JOIN Request r WITH(NOLOCK) ON psr.ResourceId = r.ResourceId AND r.RequestId = @RequestId
        CROSS JOIN [Version] v WITH(NOLOCK)
        WHERE psr.ResourceId = @ResourceId
        ";

        /// <summary>
        /// Static, so it is loaded on the first call with an event and then reused by every
        /// instance.
        /// </summary>
        private static PushNotificationConfiguration _pushNotificationConfiguration;

        public int Create(RequestAssignedEventInfo eventInfo)
        {
            if (eventInfo == null)
            {
                return 0;
            }

            if (_pushNotificationConfiguration == null)
            {
                _pushNotificationConfiguration = new PushNotificationConfigurationRepository().Get()
                    .FirstOrDefault(x => x.Id == _pushNotificationId);
            }

            // The required features are joined with commas into one string for
            // CPFeatures.CheckFeatures.
            if (_pushNotificationConfiguration == null || !_pushNotificationConfiguration.IsEnabled || eventInfo.RequestId == Guid.Empty ||
                !CPFeatures.CheckFeatures(eventInfo.ResourceId, string.Join(",", _pushNotificationConfiguration.RequiredFeatures.ToList())))
            {
                return 0;
            }

            using (var dbConnection = ConnectionFactory.GetConnection())
            {
                // Returns 0 when the resource has no subscriptions, because no rows are inserted.
                return dbConnection.Execute(InsertQuery, eventInfo);
            }
        }
    }
}
