/*
 * System settings sent to clients: access token lifetime, attachment flags, feedback contact,
 * login and Swagger addresses, and tip routes with a tip version.
 */
using System;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.SystemSettings
{
    public class SystemSettingsModel : BaseModel
    {
        /// <summary>
        /// Swagger and TipRoutes expose these readonly collections without setters, so callers fill
        /// the existing collections instead of replacing them; both start empty.
        /// </summary>
        private readonly Dictionary<decimal, Uri> _swagger = new Dictionary<decimal, Uri>();
        private readonly List<RouteModel> _tipRoutes = new List<RouteModel>();

        public int AccessTokenTTL { get; set; }

        public bool ExpenseAttachments { get; set; }

        public bool ExpenseReportAttachments { get; set; }

        /// <summary>
        /// Gets or sets the Feedback email address.
        /// </summary>
        public string FeedbackAddress { get; set; }

        /// <summary>
        /// Gets or sets the Feedback notification id.
        /// </summary>
        public Guid FeedbackNotificationId { get; set; }

        public Uri LoginService { get; set; }

        public IDictionary<decimal, Uri> Swagger => _swagger;

        public Uri SwaggerUi { get; set; }

        public IList<RouteModel> TipRoutes => _tipRoutes;

        public decimal TipVersion { get; set; }

        public string Version { get; set; }
    }
}
