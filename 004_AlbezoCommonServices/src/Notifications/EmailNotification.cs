/*
 * Holds one email's sender, recipients, subject, body and the notification id that the repository
 * checks before queuing.
 */
namespace Albezo.CommonServices.Notifications {
	using System;
	using System.Collections.Generic;

	public class EmailNotification {
		public EmailNotification() {
			this.ToAddress = new List<string>();
			this.CcAddress = new List<string>();
			this.BccAddress = new List<string>();
		}

		/// <summary>
		/// The lists are copied from the arguments. A null toAddress makes the List constructor
		/// throw, while null cc or bcc become empty lists.
		/// </summary>
		public EmailNotification(
			IEnumerable<string> toAddress,
			IEnumerable<string> ccAddress,
			IEnumerable<string> bccAddress) {
			this.ToAddress = new List<string>(toAddress);
			this.CcAddress = new List<string>(ccAddress ?? new List<string>());
			this.BccAddress = new List<string>(bccAddress ?? new List<string>());
		}

		public IList<string> BccAddress { get; private set; }

		public string Body { get; set; }

		public IList<string> CcAddress { get; private set; }

		public string FromAddress { get; set; }

		public Guid NotificationId { get; set; }

		public string Subject { get; set; }

		public IList<string> ToAddress { get; private set; }
	}
}
