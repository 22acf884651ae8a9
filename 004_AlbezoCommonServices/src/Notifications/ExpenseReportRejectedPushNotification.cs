/*
 * Queues push messages about an expense report to every subscription registration of the resource
 * that owns it, but only while the report's ExpenseReportStatusID is one of three listed codes.
 * Create uses an injected configuration or fetches one by a fixed id. It returns 0 when the event,
 * configuration, enabled flag, either id or the feature check fails. Otherwise it runs one
 * INSERT...SELECT into PushNotificationQueue.
 */
using System;
using System.Linq;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.CommonServices.Notifications
{
	/// <summary>
	/// Push notification for notifying users of rejected expense reports
	/// </summary>
	public class ExpenseReportRejectedPushNotification : IEventBasedPushNotification<ExpenseReportEventInfo>
	{
		private PushNotificationConfiguration _pushNotificationConfiguration;
		private readonly Guid _pushNotificationId = new Guid("3B67CE54-7951-4753-BB6C-D34F7FBA02CD");

		/// <summary>
		/// The nested REPLACE calls fill {0} with the report number, {1} with TotalExpenses and {2}
		/// with Currency in the looked-up text. A report with any other status code matches no row.
		/// </summary>
		private const string InsertQuery = @"
        INSERT INTO PushNotificationQueue(Payload, Recipient)
        SELECT REPLACE(REPLACE(REPLACE(dbo.F_GetStringLookUp(psr.Language, 47449, v.ITDFlag), '{0}', er.ExpenseReportNumber), '{1}', er.TotalExpenses), '{2}', er.Currency) AS 'Payload', psr.PushToken
        FROM PushSubscriptionRegistration psr WITH(NOLOCK)
        INNER JOIN ExpenseReport er WITH(NOLOCK) ON psr.ResourceId = er.ResourceId AND er.ExpenseReportId = @ExpenseReportId AND er.ExpenseReportStatusID IN ('RF','RM','RMT')
        CROSS JOIN [Version] v WITH(NOLOCK)
        WHERE psr.ResourceId = @ResourceId
        ";

		public ExpenseReportRejectedPushNotification(PushNotificationConfiguration pushNotificationConfiguration = null)
		{
			_pushNotificationConfiguration = pushNotificationConfiguration;
		}

		public int Create(ExpenseReportEventInfo eventInfo)
		{
			if (eventInfo == null)
			{
				return 0;
			}	
			if (_pushNotificationConfiguration == null)
			{
				PushNotificationConfigurationRepository ExpenseReportRejectedPushNotificationConfigurationRepository = new PushNotificationConfigurationRepository();
				
				// On success the result is cached in the field. A missing entry leaves the field
				// null, so the next call queries again.
				_pushNotificationConfiguration = ExpenseReportRejectedPushNotificationConfigurationRepository.Get().FirstOrDefault(x => x.Id == _pushNotificationId);
			}
			
			// The null check comes before IsEnabled and RequiredFeatures so neither is read on
			// null. Empty ids return before the feature check is called.
			if (_pushNotificationConfiguration == null || !_pushNotificationConfiguration.IsEnabled || 
				eventInfo.ExpenseReportId == Guid.Empty || eventInfo.ResourceId == Guid.Empty ||
			    !CPFeatures.CheckFeatures(eventInfo.ResourceId, string.Join(",", _pushNotificationConfiguration.RequiredFeatures.ToList())))
			{
				return 0;
			}

			using (var cn = ConnectionFactory.GetConnection())
			{
				// The result is the inserted-row count, which is 0 for a status outside the three
				// codes.
				return cn.Execute(InsertQuery, eventInfo);
			}
		}
	}
}
