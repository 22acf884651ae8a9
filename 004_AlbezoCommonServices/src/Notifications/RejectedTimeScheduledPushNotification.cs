/*
 * Builds the batch of push notifications about time entries with approval status 'R' for one
 * scheduled run. Get prepends the recipients SQL from PotentialRecipientsQuery to a query that
 * unions such entries from three time tables. Each of those tables is joined to the resource's
 * push registrations. Rows are then grouped by push token, and each group yields one localized
 * message. That message is a detailed one for a single row, or a summary naming the earliest date
 * for several rows.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Dapper;
namespace Albezo.CommonServices.Notifications
{
    public class RejectedTimeScheduledPushNotification : PushNotificationsBase, IScheduledPushNotifications
    {
        #region Properties
        private readonly Guid _notificationId = new Guid("65413891-6B22-4A1F-A507-490B68AE0E39");
        public Guid NotificationId
        {
            get { return _notificationId; }
        }

        private const string RetrievalQuery = @"
        {0}
        
        SELECT  DATEADD(DD,0, DATEDIFF(DD,0, t.StartTime)) DateBooked, e.RequestNum as Name, psr.PushToken as Recipient, psr.NotificationPlatform, psr.Locale
        FROM    RequestTime t WITH(NOLOCK)
            INNER JOIN @Resources r ON t.ResourceId = r.ResourceId
            INNER JOIN PushSubscriptionRegistration psr WITH (NOLOCK) ON r.ResourceId = psr.ResourceId
            INNER JOIN Request e WITH (NOLOCK) ON t.RequestId = e.RequestId
        WHERE   t.ApprovalStatus = 'R'

        UNION 
        SELECT  DATEADD(DD,0, DATEDIFF(DD,0, t.TimeDate)) DateBooked, e.Name as Name, psr.PushToken as Recipient, psr.NotificationPlatform, psr.Locale
        FROM    [Time] t WITH(NOLOCK)
                INNER JOIN @Resources r ON t.ResourceId = r.ResourceId
                INNER JOIN PushSubscriptionRegistration psr WITH (NOLOCK) ON r.ResourceId = psr.ResourceId
                INNER JOIN Project e WITH (NOLOCK) ON t.ProjectId = e.ProjectId

        WHERE   t.ApprovalStatus = 'R'

        UNION 
        SELECT  DATEADD(DD,0, DATEDIFF(DD,0, t.DateBooked)) DateBooked, e.Name as Name, psr.PushToken as Recipient, psr.NotificationPlatform, psr.Locale
        FROM    StandardTaskTime t WITH(NOLOCK)
                INNER JOIN @Resources r ON t.ResourceId = r.ResourceId
                INNER JOIN PushSubscriptionRegistration psr WITH (NOLOCK) ON r.ResourceId = psr.ResourceId
                INNER JOIN StandardTask e WITH (NOLOCK) ON t.TaskId = e.TaskId

        WHERE   t.ApprovalStatus = 'R'; ";
        #endregion
        #region Methods
        public IEnumerable<PushNotification> Get(PushNotificationConfiguration configuration, DateTime currentRunDate, DateTime lastRunDate)
        {
            var gl = new Globalization();
            using (var conn = ConnectionFactory.GetConnection())
            {
                // Run dates are converted to UTC before binding. LastRunDate, Now and
                // DayOfNotification are only referenced by the prepended recipients SQL, since the
                // selects below use none of them.
                var start = lastRunDate.ToUniversalTime();
                var end = currentRunDate.ToUniversalTime();
                var dayOfNotification = configuration.Schedule.ScheduledTime;

                var notificationsToSend = new List<PushNotification>();
                var rejectedTime = new List<RejectedTimeDto>();

                // Grouping by Recipient, the push token, gives one notification per token. The
                // dynamic columns are cast explicitly into RejectedTimeDto fields.
                var rejectedTimeGroups = conn.Query(
                    string.Format(RetrievalQuery, PotentialRecipientsQuery(configuration)), new
                        {
                        LastRunDate = start,
                        Now = end,
                        DayOfNotification = dayOfNotification
                    }).GroupBy(r => r.Recipient, r => new RejectedTimeDto
                    {
                        DateBooked = (DateTime)r.DateBooked,
                        PushToken = (string)r.Recipient,
                        Name = (string)r.Name,
                        NotificationPlatform = (NotificationPlatform)r.NotificationPlatform,
                        Locale = (string)r.Locale
                    });

                foreach (var group in rejectedTimeGroups)
                {
                    // Locale, token and platform are all taken from the group's first row.
                    gl.CP_SetLocale(group.First().Locale);
                    rejectedTime = group.ToList();
                    var payload = string.Empty;

                    // With one row, string 47408 gets the name and date. With several rows, string
                    // 47409 gets only the earliest date: for example, rows for 3 May and 1 May
                    // produce 1 May.
                    if (rejectedTime.Count == 1)
                    {
                        payload = string.Format(gl.GetString(gl.LangId, gl.CodeId, "47408"), group.First().Name, rejectedTime.First().DateBooked.ToShortDateString());
                    }
                    else
                    {
                        payload = string.Format(gl.GetString(gl.LangId, gl.CodeId, "47409"), rejectedTime.Select(x => x.DateBooked).Min().ToShortDateString());
                    }

                    notificationsToSend.Add(new PushNotification()
                    {
                        Recipient = group.First().PushToken,
                        Payload = payload,
                        Locale = group.First().Locale,
                        NotificationPlatform = group.First().NotificationPlatform
                    });
                }
                // Returns an empty list when no rows match. The connection is disposed when the
                // method returns.
                return notificationsToSend;
            }
        }
        #endregion
    }
}
