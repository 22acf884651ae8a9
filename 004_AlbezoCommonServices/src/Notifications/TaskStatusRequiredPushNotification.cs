/*
 * On each scheduled run, finds push subscriptions of resources that have open task assignments
 * overdue for a status update, and builds one localized TaskStatusRequired message per
 * subscription. The {0} at the top of RetrievalQuery is filled with
 * PotentialRecipientsQuery(configuration) from the base class, which must declare the @Resources
 * table that the query joins. Rows are read fully before the connection closes, then mapped lazily
 * into PushNotification objects using the locale of each row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.CommonServices.Notifications
{
    public class TaskStatusRequiredPushNotification : PushNotificationsBase, IScheduledPushNotifications
    {
        private readonly Guid _notificationId = new Guid("74A411D2-2BE8-4538-ACBB-A3F12C29C7A5");   // TaskStatusRequired

        /// <summary>
        /// The assignment's StatusDate, or PlannedStart if StatusDate is null, must fall before the
        /// start of the current status period minus (StatusFrequency*7-1) days. The period start is
        /// FirstStatus plus the weeks elapsed, rounded down to a multiple of StatusFrequency. For
        /// example, with a frequency of 2 and 5 weeks since FirstStatus, 5-5%2=4 gives
        /// FirstStatus+4 weeks, and the cutoff is 13 days before that. DISTINCT collapses several
        /// due tasks into one row per token, platform and locale.
        /// </summary>
        private const string RetrievalQuery = @"
        {0}
        SELECT DISTINCT psr.PushToken Recipient, psr.NotificationPlatform, psr.Locale
        FROM   TaskAssignment ta WITH (NOLOCK)
               INNER JOIN @Resources r ON ta.ResourceId = r.ResourceId
               INNER JOIN PushSubscriptionRegistration psr WITH (NOLOCK) ON r.ResourceId = psr.ResourceId
               INNER JOIN Project p WITH (NOLOCK) ON ta.ProjectId = p.ProjectId AND p.ProjectType = 'SR' AND p.ProjectStatus = 'A' AND p.StatusFrequency > 0 AND p.Deleted = 0x0 AND p.FirstStatus < GETDATE()
               INNER JOIN Tasks t WITH (NOLOCK) ON ta.TaskId = t.TaskId AND t.Locked = 0x0 AND t.Deleted = 0x0
        WHERE  ta.StatusNotRequired = 0x0 AND ta.Locked = 0x0 AND ta.Deleted = 0x0 AND ISNULL(ta.TaskStatus,'') <> 'C'
               AND /*
                   Select Tasks where the TaskAssignment.StatusDate is not within the status frequency of the current status date for the project in this status period
                   If the task assignment has never been statused, use the Task.PlannedStart instead to determine if the task needs to be statused
                   */
                   ISNULL(ta.StatusDate,TA.PlannedStart) < DATEADD(DAY,((p.StatusFrequency * 7) - 1) * -1,
                   (SELECT DATEADD(week,DATEDIFF(week,pp.FirstStatus,GETDATE()) - DATEDIFF(week,pp.FirstStatus,GETDATE())%pp.StatusFrequency, pp.FirstStatus)
                    FROM   Project pp WITH (NOLOCK)
                    WHERE  p.ProjectId = pp.ProjectId
                            AND pp.ProjectStatus = 'A'
                            AND pp.StatusFrequency > 0))
               AND ((ta.StatusDate IS NOT NULL
                     AND DATEADD(DAY,(p.StatusFrequency * 7),ta.StatusDate) < GETDATE())
                     OR (ta.StatusDate IS NULL
                         AND ta.Statused = 0x0
                         AND DATEADD(DAY,(p.StatusFrequency * 7),p.FirstStatus) < GETDATE())); ";

        public Guid NotificationId => _notificationId;

        public IEnumerable<PushNotification> Get(PushNotificationConfiguration configuration, DateTime currentRunDate, DateTime lastRunDate)
        {
            Globalization gNoti = new Globalization();

            using (var dbConnection = Framework.ConnectionFactory.GetConnection())
            {
                // The shown query body uses none of these values. They are bound by name, so the
                // prefix SQL can refer to them.
                var paramSql = new
                {
                    LastRunDate = lastRunDate.ToUniversalTime(),
                    CurrentRunDate = currentRunDate.ToUniversalTime(),
                    ConfiguredRunDate = configuration.Schedule.ScheduledTime,
                };

                // buffered: true reads every row before the connection is disposed. The lazy
                // Select runs only when the caller enumerates, after the using block has ended.
                return dbConnection.Query(string.Format(RetrievalQuery, PotentialRecipientsQuery(configuration)), paramSql, buffered: true).Select(x =>
                {
                    // A single Globalization object is shared across all rows, so the locale must
                    // be set before each GetString call, or the row would get the previous row's
                    // language.
                    gNoti.CP_SetLocale((string)x.Locale);
                    var stringTaskStatusDue = gNoti.GetString(gNoti.LangId, gNoti.CodeId, "47407");
                    return new PushNotification
                    {
                        Recipient = x.Recipient,
                        Payload = stringTaskStatusDue,
                        Locale = (string)x.Locale,
                        NotificationPlatform = (NotificationPlatform)x.NotificationPlatform
                    };
                });
            }
        }
    }
}
