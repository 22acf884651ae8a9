/*
 * Builds push notifications for users who still have unapproved or rejected time entries dated
 * before their current certification period. Get puts a recipient query built from the
 * configuration in front of a fixed SQL body and runs it through Dapper. It then turns each row
 * into a message in the recipient's locale, naming the date of the earliest such entry.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.CommonServices.Notifications
{
    public class OverdueTimePushNotification : PushNotificationsBase, IScheduledPushNotifications
    {
        /// <summary>
        /// Payroll cycle code to exclude: users whose cycle equals it get no notification. Both
        /// constructors leave it as "N" unless another code is passed.
        /// </summary>
        private readonly string _certificationCycle = "N";

        private readonly Guid _notificationId = new Guid("E3C6E65B-A2B9-4ED3-A3E9-09CB7998A2AD");
        public OverdueTimePushNotification(string certificationCycle = null)
        {
            _certificationCycle = certificationCycle ?? "N";
        }

        public OverdueTimePushNotification()
        {
        }

        public Guid NotificationId => _notificationId;

        public IEnumerable<PushNotification> Get(PushNotificationConfiguration configuration, DateTime currentRunDate, DateTime lastRunDate)
        {
            var globalization = new Globalization();
            using (var conn = ConnectionFactory.GetConnection())
            {
                // The retrieval body reads only the cycle value. The dates and scheduled time
                // serve the prefix query, which must also declare the @Resources table the body
                // joins.
                var parameters = new
                {
                    startDate = lastRunDate.ToUniversalTime(),
                    endDate = currentRunDate.ToUniversalTime(),
                    scheduledTime = configuration.Schedule.ScheduledTime,
                    certificationCycle = _certificationCycle
                };

                // Dapper buffers rows by default, so the lazy Select, which runs only when the
                // caller enumerates, maps rows already read before the connection is disposed.
                return conn.Query(string.Format(RetrievalQuery, PotentialRecipientsQuery(configuration)), parameters)
                    .Select(x =>
                    {
                        // One Globalization instance is re-pointed per row, so each message comes
                        // from that recipient's locale.
                        globalization.CP_SetLocale((string)x.Locale);
                        var message = globalization.GetString(globalization.LangId, globalization.CodeId, "47411");
                        return new PushNotification
                        {
                            Recipient = x.Recipient,
                            Payload = string.Format(message, ((DateTime)x.DateBooked).ToShortDateString()),
                            Locale = (string)x.Locale,
                            NotificationPlatform = (NotificationPlatform)x.NotificationPlatform
                        };
                    });
            }
        }

        /// <summary>
        /// For daily-cycle users the period starts at their local date, otherwise at their local
        /// week start. The APPLY takes the earliest entry from three time tables with an empty,
        /// null or 'R' status whose day, with the time stripped, falls before that start. Users
        /// with no such entry are dropped. Example: a week starting on the 10th with open entries
        /// on the 7th and 9th yields the 7th.
        /// </summary>
        private const string RetrievalQuery = @"
        {0}
        WITH cte
        AS (SELECT  psr.PushToken Recipient, psr.NotificationPlatform, psr.Locale, r.ResourceId,
                    CASE WHEN rp.CertificationCycle = 'D' THEN r.LocalUserDate ELSE r.LocalUserWeekStart END PeriodStart
            FROM    @Resources r
                    INNER JOIN ResourcePayroll rp WITH (NOLOCK) ON r.ResourceId = rp.ResourceId
                    INNER JOIN PushSubscriptionRegistration psr WITH (NOLOCK) ON r.ResourceId = psr.ResourceId
            WHERE   rp.CertificationCycle <> @CertificationCycle
        )
        SELECT  cte.Recipient, cte.NotificationPlatform, cte.Locale, od.DateBooked
        FROM cte
        CROSS APPLY
        (
            SELECT Min(d.DateBooked) DateBooked
            FROM
            (
                SELECT  t.DateBooked FROM StandardTaskTime t WITH (NOLOCK)
                WHERE   ISNULL(t.ApprovalStatus,'') IN ('', 'R') AND cte.ResourceId = t.ResourceId AND DATEADD(DD,0,DATEDIFF(DD,0,t.DateBooked)) < cte.PeriodStart
                UNION
                SELECT  t.StartTime DateBooked FROM RequestTime t WITH (NOLOCK)
                WHERE   ISNULL(t.ApprovalStatus,'') IN ('', 'R') AND cte.ResourceId = t.ResourceId AND DATEADD(DD,0,DATEDIFF(DD,0,t.StartTime)) < cte.PeriodStart
                UNION
                SELECT  t.TimeDate DateBooked FROM Time t WITH (NOLOCK)
                WHERE   ISNULL(t.ApprovalStatus,'') IN ('', 'R') AND cte.ResourceId = t.ResourceId AND DATEADD(DD,0,DATEDIFF(DD,0,t.TimeDate)) < cte.PeriodStart
            ) d
        ) od
        WHERE od.DateBooked IS NOT NULL; ";
    }
}
