/*
 * Queues a push message for one expense report event by inserting rows straight into
 * PushNotificationQueue with a single SQL statement. Create gets its configuration once, either
 * from the constructor or by looking up the fixed id in the repository. It then checks that the
 * configuration is enabled, that both ids in the event are set and that the resource has the
 * required features. Only then does it run the insert, with the event object supplying
 * @ExpenseReportId and @ResourceId, and return the number of rows written; every early exit
 * returns 0.
 */
using System;
using System.Linq;
using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Dapper;
namespace Albezo.CommonServices.Notifications
{
    public class ExpenseReportApprovedPushNotification : IEventBasedPushNotification<ExpenseReportEventInfo>
    {
        #region Properties
        /// <summary>
        /// Builds one row per push registration of the resource, but only when the report belongs
        /// to that resource and has status 'A'. The payload is lookup string 47448 in the
        /// registration's language, with {0}, {1} and {2} replaced by report number, total and
        /// currency. Because of the cross join with Version, the row count is multiplied by the
        /// number of Version rows.
        /// </summary>
        private const string InsertQuery = @"
        INSERT INTO PushNotificationQueue(Payload, Recipient)
        SELECT REPLACE(REPLACE(REPLACE(dbo.F_GetStringLookUp(psr.Language, 47448, v.ITDFlag), '{0}', er.ExpenseReportNumber), '{1}', er.TotalExpenses), '{2}', er.Currency) AS 'Payload', psr.PushToken
        FROM PushSubscriptionRegistration psr WITH(NOLOCK)
        INNER JOIN ExpenseReport er WITH(NOLOCK) ON psr.ResourceId = er.ResourceId AND er.ExpenseReportId = @ExpenseReportId AND er.ExpenseReportStatusID = 'A'
        CROSS JOIN [Version] v WITH(NOLOCK)
        WHERE psr.ResourceId = @ResourceId
        ";
        /// <summary>
        /// Filled lazily on the first Create call. A null lookup result leaves it null, so the
        /// repository is queried again on the next call.
        /// </summary>
        private PushNotificationConfiguration _pushNotificationConfiguration; //Used for caching
        private readonly Guid _pushNotificationId = new Guid("F8B07D32-91AB-4A7C-9360-8BB779948E61");
        #endregion

        #region Constructors

        public ExpenseReportApprovedPushNotification(PushNotificationConfiguration pushNotificationConfiguration = null)
        {
            _pushNotificationConfiguration = pushNotificationConfiguration;
        }
        #endregion

        #region Methods

        public int Create(ExpenseReportEventInfo eventInfo)
        {
            if(eventInfo == null)
                return 0;

            if(_pushNotificationConfiguration == null)
            {
                var repo = new PushNotificationConfigurationRepository();

                _pushNotificationConfiguration = repo.Get().FirstOrDefault(x => x.Id == _pushNotificationId);
            }
            // RequiredFeatures are joined with commas, so features X and Y become "X,Y" for one
            // feature check against the resource.
            if(_pushNotificationConfiguration == null || !_pushNotificationConfiguration.IsEnabled || eventInfo.ExpenseReportId == Guid.Empty || eventInfo.ResourceId == Guid.Empty
                || !CPFeatures.CheckFeatures(eventInfo.ResourceId, String.Join(",", _pushNotificationConfiguration.RequiredFeatures.ToList())))
            {
                return 0;
            }

            using (var conn = ConnectionFactory.GetConnection())
            {
                // Execute returns the affected row count. It is 0 when the resource has no
                // registrations or the report does not match.
                return conn.Execute(InsertQuery, eventInfo);
            }
        }
        #endregion
    }
}
