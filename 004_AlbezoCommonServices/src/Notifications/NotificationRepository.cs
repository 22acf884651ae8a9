/*
 * Queues an email by first checking that its notification id names an enabled, undeleted EMail row
 * and then inserting one EmailQueue row. The method returns -2100 when that check fails and 0 when
 * the row is inserted.
 */
namespace Albezo.CommonServices.Notifications  {
    using Dapper;
    using System.Linq;
    using System.Data;
    using Framework;

    public class NotificationRepository : IEmailNotificationRepository, INotificationRepository {
		
		private const string InsertQuery = @"
        INSERT INTO EmailQueue (EMailId, ToEmail, CcEmail, BcEmail,SubjectParameters, BodyParameters, EmailQueueId, FromEmail, CreatedOn)
        VALUES (@NotificationId, @ToAddress, @CcAddress, @BccAddress, @Subject, @Body, NEWID(), @FromAddress, GETDATE())
        ";

        /// <summary>
        /// The query yields 1 only for an email definition that is not deleted and is enabled.
        /// </summary>
        private const string ValidationQuery = @"
        SELECT 1 FROM EMail WITH (NOLOCK) WHERE EmailId = @NotificationId AND Deleted = 0x0 AND Enabled = 0x1";
		
		public int Create(EmailNotification notification) {
            using (IDbConnection dbConnection = ConnectionFactory.GetConnection()) {
                // No matching row gives SingleOrDefault its default of 0, while more than one row
                // makes it throw.
                var cnt = dbConnection.Query<int>(ValidationQuery, notification).SingleOrDefault();
                if (cnt != 1)
                {
                    // Nothing is inserted in this case.
                    return -2100;
                }
                // Each address list is stored as one string joined with ';', so ["a","b"] becomes
                // "a;b" and an empty list becomes "".
                dbConnection.Execute(
                    InsertQuery,
                    new { notification.NotificationId, notification.FromAddress, ToAddress = string.Join(";", notification.ToAddress), CcAddress = string.Join(";", notification.CcAddress), BccAddress = string.Join(";", notification.BccAddress), notification.Subject, notification.Body});
            }
            return 0;
		}
	}
}
