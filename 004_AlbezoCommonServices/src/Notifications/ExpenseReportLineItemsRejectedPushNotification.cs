/*
 * Queues push messages about an expense report to each subscription registration of the resource
 * that owns it. Create uses the configuration passed to the constructor or looks one up by a fixed
 * id. It returns 0 without touching the queue when the event, the configuration, its enabled flag,
 * either id or the feature check rules the message out. Otherwise one INSERT...SELECT builds each
 * localized payload in SQL and writes it to PushNotificationQueue.
 */
using System;
using System.Linq;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.CommonServices.Notifications
{
	/// <summary>
	/// Push notification for notifying users of rejected expense report line items
	/// </summary>
	public class ExpenseReportLineItemsRejectedPushNotification : IEventBasedPushNotification<ExpenseReportEventInfo>
	{
		private PushNotificationConfiguration _pushNotificationConfiguration;
		private readonly Guid _pushNotificationId = new Guid("E08A8486-5D72-4D75-BFFF-67B3A31FFD8B");

		private const string InsertQuery = @"
        INSERT INTO PushNotificationQueue(Payload, Recipient)
        SELECT REPLACE(dbo.F_GetStringLookUp(psr.Language, 47450, v.ITDFlag), '{0}', er.ExpenseReportNumber) AS 'Payload', psr.PushToken
        FROM PushSubscriptionRegistration psr WITH(NOLOCK)
        INNER JOIN ExpenseReport er WITH(NOLOCK) ON psr.ResourceId = er.ResourceId AND er.ExpenseReportId = @ExpenseReportId
        CROSS JOIN [Version] v WITH(NOLOCK)
        WHERE psr.ResourceId = @ResourceId
        ";

		public ExpenseReportLineItemsRejectedPushNotification(PushNotificationConfiguration pushNotificationConfiguration = null)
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
				PushNotificationConfigurationRepository pushNotificationConfigurationRepository = new PushNotificationConfigurationRepository();
				
				// The configuration found here is kept in the field for later calls. If no entry
				// has this id, the field stays null and the lookup runs again on the next call.
				_pushNotificationConfiguration = pushNotificationConfigurationRepository.Get().FirstOrDefault(x => x.Id == _pushNotificationId);
			}
			
			// Null is tested first so short-circuiting keeps IsEnabled and RequiredFeatures from
			// being read on null. Features are comma-joined, so ["A","B"] is passed as "A,B".
			if (_pushNotificationConfiguration == null || !_pushNotificationConfiguration.IsEnabled || 
				eventInfo.ExpenseReportId == Guid.Empty || eventInfo.ResourceId == Guid.Empty ||
			    !CPFeatures.CheckFeatures(eventInfo.ResourceId, string.Join(",", _pushNotificationConfiguration.RequiredFeatures.ToList())))
			{
				return 0;
			}

			using (var cn = ConnectionFactory.GetConnection())
			{
				// Execute returns the affected-row count, so 0 means the resource has no
				// registrations.
				return cn.Execute(InsertQuery, eventInfo);
			}
		}
	}
}
