using System;
using System.Collections.Generic;
using Albezo.CommonServices;

namespace Albezo.WebApi.Models.Notifications
{
    /// <summary>
    /// Pull Notification Model
    /// </summary>
    public class PullNotification
    {
        /// <summary>
        /// Description of the notification.
        /// </summary>
        public string Description { get; set; }
        /// <summary>
        /// The order within the notification center in which to display the notification.
        /// </summary>
        public int DisplayOrder { get; set; }
        /// <summary>
        /// The priority of this notification, which determines how it is displayed in the notification center.
        /// </summary>
        public Priority Priority { get; set; }
        /// <summary>
        /// The type of this notification, including information about the notification source.
        /// </summary>
        public string PullNotificationType { get; set; }
        /// <summary>
        /// Subject of the notification.
        /// </summary>
        public string Subject { get; set; }
        /// <summary>
        /// An indication of whether the notification is applicable to the tablet application. Notifications targeted 
        /// at workflow actions within forms, should not be tablet friendly.
        /// </summary>
        public bool TabletFriendly { get; set; }
        /// <summary>
        /// The routeName of the URL of the page to be displayed when the notification is executed.
        /// </summary>
        public string TargetRoute { get; set; }
        /// <summary>
        /// The URI of the page to be displayed when the notification is executed.
        /// </summary>
        public string TargetUri { get; set; }
        /// <summary>
        /// A set of parameters to pass to the URI in order to link the notification to the correct entity. 
        /// </summary>
        public Dictionary<string, string> UriParams { get; set; }
        /// <summary>
        /// Identifies whether or not the Pull notification is disabled. If set to true, the notification should not be displayed.
        /// Default value is false.
        /// </summary>
        public bool Disabled { get; set; }
        /// <summary>
        /// Identifies the frame in which to display the requested page.
        /// Defauts to main however admin is also a valid frame.
        /// </summary>
        public string TargetFrame { get; set; } = "main";
        /// <summary>
        /// The date on which this notification instance was first discovered and assigned an ID value.
        /// </summary>
        public DateTime DiscoveredOn { get; set; } = DateTime.MinValue;
        /// <summary>
        /// Total Records that match the notification request.
        /// </summary>
        public int TotalRecords { get; set; }
    }
}
