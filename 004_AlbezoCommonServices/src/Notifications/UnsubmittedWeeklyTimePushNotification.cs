/*
 * Builds push notifications for subscribed resources on one certification cycle who are on the
 * last working day of their week and still hold time entries for that week with an empty, null or
 * 'R' approval status. Get fills a SQL batch from the configuration, runs it through Dapper with
 * the UTC run dates, the scheduled time and the cycle, and maps each row to a localized message
 * that shows the week start date.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.CommonServices.Notifications
{
    public class UnsubmittedWeeklyTimePushNotification : PushNotificationsBase, IScheduledPushNotifications
    {
        /// <summary>
        /// The parameterless constructor keeps this "W" initializer, and the other constructor also
        /// falls back to "W" when given null.
        /// </summary>
        private readonly string _certificationCycle = "W";
        public UnsubmittedWeeklyTimePushNotification(string certificationCycle = null)
        {
            _certificationCycle = certificationCycle ?? "W";
        }

        public UnsubmittedWeeklyTimePushNotification() { }

        private readonly Guid _notificationId = new Guid("ECBB05F1-55F1-422D-8D9D-0314D6B2FBDD");
        public Guid NotificationId => _notificationId;

        public IEnumerable<PushNotification> Get(PushNotificationConfiguration configuration, DateTime currentRunDate, DateTime lastRunDate)
        {
            var globalization = new Globalization();

            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                var queryObject = new { LastRunDate = lastRunDate.ToUniversalTime(), CurrentRunDate = currentRunDate.ToUniversalTime(), ScheduledTime = configuration.Schedule.ScheduledTime, CertificationCycle = _certificationCycle };
                // The CTE reads the table variable @Resources, which is not a parameter here, so
                // the text spliced into {0} has to declare and fill it in the same batch.
                var query = string.Format(RetrievalQuery, PotentialRecipientsQuery(configuration));
                var result = connection.Query(query, queryObject);

                // The mapping runs only when the caller enumerates the result.
                return result.Select(x =>
                {
                    // The one Globalization instance is shared across rows, so the locale is reset
                    // for each row before string 47405 is read as a format whose {0} takes the
                    // week start date.
                    globalization.CP_SetLocale((string) x.Locale);
                    var localizedMessage = globalization.GetString(globalization.LangId, globalization.CodeId, "47405");
                    return new PushNotification()
                    {
                        Recipient = x.Recipient,
                        Payload = string.Format(localizedMessage, ((DateTime) x.LocalUserWeekStart).ToShortDateString()),
                        Locale = (string) x.Locale,
                        NotificationPlatform = (NotificationPlatform) x.NotificationPlatform
                    };
                });
            }
        }

        /// <summary>
        /// The inner CROSS APPLY adds 1..N days to the week start, capped at the week finish, then
        /// removes the resource's non-working days and takes the latest date. For example, a week
        /// from the 1st to the 7th gives the 2nd to the 7th. If the 6th and 7th are non-working
        /// days, the work week ends on the 5th, so only resources whose local date is the 5th are
        /// kept. The outer CROSS APPLY strips the time of day from each table's date and keeps a
        /// row only if at least one of the three time tables has a matching entry.
        /// </summary>
        private const string RetrievalQuery = @"
        {0}
        WITH weeklySubmissionResources
        AS (SELECT  psr.PushToken Recipient, psr.NotificationPlatform, psr.Locale, r.ResourceId, r.LocalUserDate, r.LocalUserWeekStart, r.LocalUserWeekFinish, x.LocalUserWorkWeekEnd
            FROM    @Resources r
                    INNER JOIN ResourcePayroll rp WITH (NOLOCK) ON r.ResourceId = rp.ResourceId
                    INNER JOIN PushSubscriptionRegistration psr WITH (NOLOCK) ON r.ResourceId = psr.ResourceId
                    CROSS APPLY
                    (
                        SELECT Max(WorkingDate) as LocalUserWorkWeekEnd
                        FROM
                        (
                            SELECT	DATEADD(DAY, Increment, r.LocalUserWeekStart) WorkingDate
                            FROM	(SELECT ROW_NUMBER() OVER(ORDER BY WorkingDate) AS Increment FROM WorkingDays WITH (NOLOCK)) n
                            WHERE	DATEADD(DAY, Increment, r.LocalUserWeekStart) <= r.LocalUserWeekFinish
                            EXCEPT
                            SELECT	NonWorkingDate WorkingDate
                            FROM	ResourceNonWorkingDays
                            WHERE	ResourceId = r.ResourceId AND NonWorkingDate BETWEEN r.LocalUserWeekStart AND r.LocalUserWeekFinish
                        ) t
                    ) x
            WHERE   rp.CertificationCycle = @CertificationCycle AND r.LocalUserDate = x.LocalUserWorkWeekEnd
        )
        SELECT  wsr.Recipient, wsr.NotificationPlatform, wsr.Locale, wsr.LocalUserWeekStart
        FROM	weeklySubmissionResources wsr
        CROSS APPLY
        (
            SELECT TOP 1 1 found FROM StandardTaskTime t WITH (NOLOCK)
            WHERE ISNULL(t.ApprovalStatus,'') IN ('', 'R') AND wsr.ResourceId = t.ResourceId AND dateadd(dd,0, datediff(dd,0,t.DateBooked)) BETWEEN wsr.LocalUserWeekStart AND wsr.LocalUserWeekFinish
            UNION
            SELECT TOP 1 1 found FROM RequestTime t WITH (NOLOCK)
            WHERE ISNULL(t.ApprovalStatus,'') IN ('', 'R') AND wsr.ResourceId = t.ResourceId AND dateadd(dd,0, datediff(dd,0,t.StartTime)) BETWEEN wsr.LocalUserWeekStart AND wsr.LocalUserWeekFinish
            UNION
            SELECT TOP 1 1 found FROM Time t WITH (NOLOCK)
            WHERE ISNULL(t.ApprovalStatus,'') IN ('', 'R') AND wsr.ResourceId = t.ResourceId AND dateadd(dd,0, datediff(dd,0,t.TimeDate)) BETWEEN wsr.LocalUserWeekStart AND wsr.LocalUserWeekFinish
        ) found; ";
    }
}
