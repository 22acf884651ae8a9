namespace Albezo.CommonServices.Notifications
{
    #region Using Directives

    using System;
    using System.Configuration;

    #endregion

    /// <summary>Represents the arguments necessary to create an instance of a valid <see cref="INotificationProvider" />.</summary>
    public class NotificationProviderArgs
    {
        #region Properties

        /// <summary>Gets or sets the api key.</summary>
        public string ApiKey { get; set; }

        /// <summary>Gets or sets the secret key.</summary>
        public string SecretKey { get; set; }

        #endregion

        #region Public Methods and Operators

        /// <summary>Gets a new instance based on values found in the environment.</summary>
        /// <returns>Loaded argument object or null if there was a problem loading arguments.</returns>
        public static NotificationProviderArgs Get()
        {
            string encryptedKey1 = ConfigurationManager.AppSettings["NotificationProvider.Key1"];
            string encryptedKey2 = ConfigurationManager.AppSettings["NotificationProvider.Key2"];

            // A missing Key1 means no provider is configured, and the factory falls back to the
            // null provider.
            if (string.IsNullOrEmpty(encryptedKey1))
            {
                return null;
            }

            try
            {
                string key1 = encryptedKey1;
                string key2 = encryptedKey2;

                // Decrypt the configured values; if the decryption throws no arguments are returned
                using (var crypto = new Crypto())
                {
                    // Our key to pass to the crypto class to encrypt/decrypt values
                    crypto.GenerateKey("CRYPTO_KEY_PLACEHOLDER");

                    // Try to decrypt the values
                    if (!string.IsNullOrWhiteSpace(encryptedKey1))
                    {
                        key1 = crypto.Decrypt(encryptedKey1);
                    }

                    if (!string.IsNullOrWhiteSpace(encryptedKey2))
                    {
                        key2 = crypto.Decrypt(encryptedKey2);
                    }
                }

                // Now that we have the values, we can create the arguments
                return new NotificationProviderArgs { ApiKey = key1, SecretKey = key2 };
            }
            catch (Exception)
            {
                return null;
            }
        }

        #endregion
    }
}
