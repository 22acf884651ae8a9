/*
 * Builds push notifications for subscribed resources on a given certification cycle who still have
 * unapproved or rejected time booked on their local date. A recipient query built from the
 * configuration is spliced into the SQL. Each returned row is turned into a localized message that
 * includes that date.
 */
namespace Albezo.CommonServices.Notifications {
	using System;
	using System.Collections.Generic;
	using System.Data;
	using System.Linq;

	using Dapper;

	using Framework;

	public class UnsubmittedDailyTimePushNotification : PushNotificationsBase, IScheduledPushNotifications {
		private const string RetrievalQuery = @"
        {0}
        WITH dailySubmissionResources
        AS (SELECT  psr.PushToken Recipient, psr.NotificationPlatform, psr.Locale, r.ResourceId, r.LocalUserDate
            FROM    @Resources r
                    INNER JOIN ResourcePayroll rp WITH (NOLOCK) ON r.ResourceId = rp.ResourceId
                    INNER JOIN PushSubscriptionRegistration psr WITH (NOLOCK) ON r.ResourceId = psr.ResourceId
            WHERE   rp.CertificationCycle = @CertificationCycle
        )
        SELECT  dsr.Recipient, dsr.NotificationPlatform, dsr.Locale, dsr.LocalUserDate
        FROM dailySubmissionResources dsr
        CROSS APPLY
        (
            SELECT TOP 1 1 found FROM StandardTaskTime t WITH (NOLOCK)
            WHERE    ISNULL(t.ApprovalStatus,'') IN ('', 'R') AND dsr.ResourceId = t.ResourceId AND dsr.LocalUserDate = dateadd(dd,0, datediff(dd,0,t.DateBooked))
            UNION
            SELECT TOP 1 1 found FROM RequestTime t WITH (NOLOCK)
            WHERE    ISNULL(t.ApprovalStatus,'') IN ('', 'R') AND dsr.ResourceId = t.ResourceId AND dsr.LocalUserDate = dateadd(dd,0, datediff(dd,0,t.StartTime))
            UNION
            SELECT TOP 1 1 found FROM Time t WITH (NOLOCK)
            WHERE    ISNULL(t.ApprovalStatus,'') IN ('', 'R') AND dsr.ResourceId = t.ResourceId AND dsr.LocalUserDate = dateadd(dd,0, datediff(dd,0,t.TimeDate))
        ) found; ";

		private readonly string _certificationCycle = "D";

		private readonly Guid _notificationId = new Guid("C3585987-DF4E-4AAD-94A8-1CD2D64F696E");

		/// <summary>
		/// If no cycle is passed, the daily cycle "D" is used. A call with no arguments binds to
		/// the parameterless constructor, which keeps the field initializer's "D".
		/// </summary>
		public UnsubmittedDailyTimePushNotification(string certificationCycle = null) {
			this._certificationCycle = certificationCycle ?? "D";
		}

		public UnsubmittedDailyTimePushNotification() {}

		public Guid NotificationId {
			get {
				return this._notificationId;
			}
		}

		public IEnumerable<PushNotification> Get(
			PushNotificationConfiguration configuration,
			DateTime currentRunDate,
			DateTime lastRunDate) {
			var globalization = new Globalization();

			using (IDbConnection dbConnection = ConnectionFactory.GetConnection()) {
				// Of these values, only CertificationCycle appears in RetrievalQuery itself.
				var parameters = new {
					LastRunDate = lastRunDate.ToUniversalTime(),
					CurrentRunDate = currentRunDate.ToUniversalTime(),
					ScheduledTime = configuration.Schedule.ScheduledTime,
					CertificationCycle = this._certificationCycle
				};

				// Dapper buffers the rows by default, so they are read before the connection
				// closes. The Select is deferred, though, so the messages are built when the
				// caller enumerates.
				return
					dbConnection.Query(
						string.Format(RetrievalQuery, PotentialRecipientsQuery(configuration)),
						parameters).Select(
						x => {
							// One Globalization instance is reused and its locale is switched per
							// row before the message string is looked up.
							globalization.CP_SetLocale((string)x.Locale);
							var message = globalization.GetString(globalization.LangId, globalization.CodeId, "47404");
							return new PushNotification {
								Recipient = x.Recipient,
								Payload = string.Format(message, ((DateTime)x.LocalUserDate).ToShortDateString()),
								Locale = (string)x.Locale,
								NotificationPlatform = (NotificationPlatform)x.NotificationPlatform
							};
						});
			}
		}
	}
}
