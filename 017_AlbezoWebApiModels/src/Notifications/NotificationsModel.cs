using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Albezo.WebApi.Models.Notifications
{
    /// <summary>
    /// Represents notifications
    /// </summary>
    public class NotificationsModel : BaseModel
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="NotificationsModel" /> class
        /// </summary>
        public NotificationsModel()
        {
            // All three address lists start empty rather than null so the list attributes and
            // callers can enumerate them. ToAddress must still gain at least one entry, since
            // CollectionCannotBeEmpty rejects an empty list; Cc and Bcc may stay empty.
            ToAddress = new List<string>();
            CcAddress = new List<string>();
            BccAddress = new List<string>();
        }

        /// <summary>
        /// Gets or sets the Blind Carbon Copy email address
        /// </summary>
        [Attributes.EmailAddressList]
        public IList<string> BccAddress { get; set; }

        /// <summary>
        /// Gets or sets the body of the notification
        /// </summary>
        public string Body { get; set; }

        /// <summary>
        /// Gets or sets the Carbon Copy email address
        /// </summary>
        [Attributes.EmailAddressList]
        public IList<string> CcAddress { get; set; }

        /// <summary>
        /// Gets or sets the from email address
        /// </summary>
        [Required()]
        [EmailAddress()]
        public string FromAddress { get; set; }

        /// <summary>
        /// Gets or sets the notification identifier
        /// </summary>
        [Attributes.RequiredGuid()]
        public Guid NotificationId { get; set; }

        /// <summary>
        /// Gets or sets the subject of the notification
        /// </summary>
        public string Subject { get; set; }

        /// <summary>
        /// Gets to email address
        /// </summary>
        [Attributes.CollectionCannotBeEmpty()]
        [Attributes.EmailAddressList()]
        public IList<string> ToAddress { get; set; }
    }
}
