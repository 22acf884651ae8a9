/*
 * A plain data holder with five settable properties, DateBooked, Locale, Name, PushToken and
 * NotificationPlatform, and no logic of its own.
 */
using System;

namespace Albezo.CommonServices.Notifications
{
	public class RejectedTimeDto
    {
        public DateTime DateBooked { get; set; }
        public string Locale { get; set; }
        public string Name { get; set; }
        public string PushToken { get; set; }
		public NotificationPlatform NotificationPlatform { get; set; }
	}
}
