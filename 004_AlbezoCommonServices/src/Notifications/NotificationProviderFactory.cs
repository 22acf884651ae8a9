namespace Albezo.CommonServices.Notifications
{
    /// <summary>Creates an instance of a class implementing <see cref="INotificationProvider" />.</summary>
    public static class NotificationProviderFactory
    {
        #region Public Methods and Operators

        /// <summary>Creates a provider instance or returns a null instance if no provider configuration exists or is unsupported.</summary>
        /// <param name="createArgs">Optional set of arguments to pass instead of configuration arguments.</param>
        /// <returns>The concrete provider provider instance or null instance of specific provider.</returns>
        public static INotificationProvider Create(NotificationProviderArgs createArgs = null)
        {
            // Explicit arguments take priority over configuration.
            NotificationProviderArgs args = createArgs ?? NotificationProviderArgs.Get();
            // The Amazon constructor calls the service at once, so creation can throw on network
            // or credential errors even with valid arguments.
            return args == null ? (INotificationProvider)new NotificationProviderNull() : new NotificationProviderAmazon(args);
        }

        #endregion
    }
}
