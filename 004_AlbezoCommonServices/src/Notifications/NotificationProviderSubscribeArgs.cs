namespace Albezo.CommonServices.Notifications
{
    #region Using Directives

    using System;

    #endregion

    /// <summary>Defines a subscription registration for a device within a given resource of Albezo.</summary>
    public class NotificationProviderSubscribeArgs
    {
        #region Public Properties

        /// <summary>Gets or sets the id.</summary>
        public int Id { get; set; }

        /// <summary>Gets or sets the platform.</summary>
        public NotificationPlatform Platform { get; set; }

        /// <summary>Gets or sets the resource id.</summary>
        public Guid ResourceId { get; set; }

        /// <summary>Gets or sets the subscribe.</summary>
        public bool Subscribe { get; set; }

        /// <summary>Gets or sets the token.</summary>
        public string Token { get; set; }

        #endregion
    }
}
