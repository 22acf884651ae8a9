using System;
using System.ComponentModel.DataAnnotations;
using Albezo.CommonServices.Notifications;
using Albezo.WebApi.Attributes;

namespace Albezo.WebApi.Models.Notifications
{
    /// <summary>
    /// Model to represent push subscription information
    /// Used for registering a new device for push notifications
    /// within the application
    /// </summary>
    public class PushSubcriptionModel : BaseModel
    {
        /// <summary>
        /// Gets or sets the current push token
        /// </summary>
        [Required()]
        public string CurrentPushToken { get; set; }

        /// <summary>
        /// Gets the language
        /// </summary>
        public string Language { get; internal set; }

        /// <summary>
        /// Gets the locale
        /// </summary>
        public string Locale { get; internal set; }

        /// <summary>
        /// Gets or sets the notification platform
        /// </summary>
        [Required()]
        public NotificationPlatform NotificationPlatform { get; set; }

        /// <summary>
        /// Gets or sets the previous push token (ie, the old token that should
        /// be updated, or removed). This is important to keep track of in so far
        /// as the same device cannot be re-registered. Instead, sending null
        /// for the previousPushToken value and specifying the new push token will
        /// invoke a failure message saying that the device is already registered.
        /// Therefore, clients must specify the old push token to update.
        /// </summary>
        public string PreviousPushToken { get; set; }

        /// <summary>
        /// Gets or sets the resource identifier, in the case that this subscription
        /// is to be associated with a specific resource.
        /// </summary>
        [RequiredGuid(false)]
        public Guid ResourceId { get; set; }
    }
}
