namespace Albezo.CommonServices.Notifications
{
    #region Using Directives

    using System;

    #endregion

    /// <summary>Defines the propertiees required to send an instance of a push notification.</summary>
    public class PushNotification
    {
        #region Public Properties

        /// <summary>Gets or sets the identifier.</summary>
        public long Id { get; set; }

        /// <summary>Gets or sets the locale.</summary>
        public string Locale { get; set; }

        /// <summary>Gets or sets the notification platform.</summary>
        public NotificationPlatform NotificationPlatform { get; set; }

        /// <summary>Gets or sets the payload.</summary>
        public string Payload { get; set; }

        /// <summary>Gets or sets the recipient.</summary>
        public string Recipient { get; set; }

        /// <summary>Gets or sets the resource identifier.</summary>
        public Guid ResourceId { get; set; }

        #endregion
    }
}
