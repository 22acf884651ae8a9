/*
 * Builds reminder push notifications for tokens whose resources have expenses not on any expense
 * report, each naming the earliest such creation date. Get sends one batch, with the base class's
 * PotentialRecipientsQuery text placed before RetrievalQuery's SELECT. Each returned row is turned
 * into a PushNotification whose payload is a localized template formatted with that date.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.CommonServices.Notifications
{
	/// <summary>
	/// The push notification that reminds users of expenses not yet added to an expense report, giving the date of the oldest one
	/// </summary>
	public class OmittedExpensesPushNotification : PushNotificationsBase, IScheduledPushNotifications
	{

		private readonly Guid _notificationId = new Guid("734AB01A-A9CA-4C96-B67A-57CD0FC3D1E3");


		#region IScheduledPushNotifications  Members
		private const string RetrievalQuery = @"
        {0}
        SELECT DISTINCT psr.PushToken Recipient, psr.NotificationPlatform, psr.Locale, MIN(e.CreatedOn) MinDate
        FROM    Expense e WITH (NOLOCK) 
	            INNER JOIN @Resources r ON e.ResourceId = r.ResourceId
                INNER JOIN PushSubscriptionRegistration psr WITH (NOLOCK) ON r.ResourceId = psr.ResourceId
        WHERE   e.ExpenseReportID IS NULL
        GROUP BY psr.PushToken, psr.NotificationPlatform, psr.Locale; ";

        public Guid NotificationId
		{
			get
			{
				return _notificationId;
			}
		}

		public IEnumerable<PushNotification> Get(PushNotificationConfiguration configuration, DateTime currentRunDate, DateTime lastRunDate)
		{
			Globalization paramGlobalization = new Globalization();
			using (IDbConnection cn = ConnectionFactory.GetConnection())
			{
				// This SELECT reads none of these values; they are passed for the prefix query,
				// with both run dates converted to UTC.
				var timestamps = new { lastRun = lastRunDate.ToUniversalTime(), currentRun = currentRunDate.ToUniversalTime(), scheduledTime = configuration.Schedule.ScheduledTime };
				return cn.Query(string.Format(RetrievalQuery, PotentialRecipientsQuery(configuration)), timestamps).Select(x =>
				{
					// One Globalization object serves every row, so the locale must be set again
					// before each template lookup. This projection is deferred and runs when the
					// caller enumerates the result.
					paramGlobalization.CP_SetLocale(x.Locale);
					string payloadTemaplte = paramGlobalization.GetString(paramGlobalization.LangId, paramGlobalization.CodeId, "47447");
					return new PushNotification() { Recipient = (string)x.Recipient, Payload = String.Format(payloadTemaplte, ((DateTime)x.MinDate).ToShortDateString()), Locale = (string)x.Locale, NotificationPlatform = (NotificationPlatform)x.NotificationPlatform };
				});
			}
		}

		#endregion
	}
}
