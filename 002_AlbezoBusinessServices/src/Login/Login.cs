using System;
using System.Collections.Generic;
using System.Configuration;
using System.ComponentModel;
using System.Data;
using System.Security.Cryptography;
using System.Text;
using System.Web;

using Csla;
using Csla.Core;

using Albezo.BusinessServices.Contact;

using Albezo.BusinessServices.Resource;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Notifications;
using Albezo.CommonServices.Shared;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Login
{
    /// <summary>
    /// Provides properties used to reset a password for a contact or resource.
    /// </summary>
    public class Login : ILogin
    {
        private Guid EmailIdClientPortal = new Guid("293BED9A-C538-4BBE-91B6-0F06BE933CE5");
        private Guid EmailIdEnterprise = new Guid("0E3D4249-B9D7-4CF3-BF6D-DD4151BC69BF");

        private const string Letters = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz";
        private const string Digits = "0123456789";

        /// <summary>
        /// Reset the password for a person based on email address.
        /// </summary>
        /// <param name="emailAddress">Email address to find entity and reset password of.</param>
        /// <param name="loginType">Application call is coming from.</param>
        /// <param name="tokenId">Token Id to be used for password reset.</param>
        public void ResetPassword(string emailAddress, LoginType loginType, Guid tokenId)
        {
            emailAddress.ArgumentIsNotNullOrEmpty(nameof(emailAddress));

            try
            {
                Guid entityId;
                string applicationType;
                int maxSize;
                char[] chars = null;
                Action<Guid, string, Guid> resetPassword;

                switch (loginType)
                {
                    case LoginType.Resource:
                        entityId = ResourceInformation.GetResourceInformationByEmailAddress(emailAddress).ResourceId;
                        applicationType = "E";
                        maxSize = 8;
                        chars = (Letters + Digits).ToCharArray();
                        resetPassword = (resourceId, password, resetPasswordId) => ResourceEntity.ResetPassword(resourceId, password, resetPasswordId);
                        break;
                    case LoginType.Contact:
                        entityId = ContactInfo.GetContactByEmailAddress(emailAddress).ContactId;
                        applicationType = "G";
                        maxSize = 8;
                        chars = (Letters + Digits).ToCharArray();
                        resetPassword = (contactId, password, resetPasswordId) => ContactEntity.ResetPassword(contactId, password, resetPasswordId);
                        break;
                    default:
                        throw new InvalidEnumArgumentException();
                }

                if (entityId != default(Guid))
                {
                    SetGlobalContext(entityId, applicationType);
                    var newPassword = GeneratePassword(maxSize, chars);
                    var encryptedPassword = EncryptPassword(entityId, newPassword);
                    resetPassword(entityId, encryptedPassword, tokenId);
                    SendEmail(loginType, newPassword, emailAddress, tokenId);
                }
            }
            catch (InvalidEnumArgumentException)
            {
                throw;
            }
            catch (Exception ex)
            {
                // swallow the exception so that no one can tell if a user account actually exists
                if (ex?.InnerException?.InnerException is RecordNotFoundException == false) throw;
            }
        }

        /// <summary>
        /// Validate that password passed in.
        /// </summary>
        /// <param name="loginType">Type of entity that logged in</param>
        /// <param name="entityId">Id of entity that logged in.</param>
        /// <param name="password">Password to validate.</param>
        public bool ValidatePassword(LoginType loginType, Guid entityId, string password)
        {
            string queryString = string.Empty;
            var encryptedPassword = EncryptPassword(entityId, password);
            switch (loginType)
            {
                case LoginType.Resource:
                    queryString = @"SELECT WebPassword, ResourceId FROM Resources WITH (NOLOCK) WHERE ResourceId = @EntityId AND WebPassword = @Password";
                    break;
                case LoginType.Contact:
                    queryString = @"SELECT WebPassword, ContactId FROM Contact WITH (NOLOCK) WHERE ContactId = @EntityId AND WebPassword = @Password";
                    break;
                default:
                    throw new InvalidEnumArgumentException();
            }

            var database = CPUtilities.CreateDatabase();
            var command = CPUtilities.GetSqlStringCommand(database, queryString);
            database.AddInParameter(command, "@EntityId", DbType.Guid, entityId);
            database.AddInParameter(command, "@Password", DbType.String, encryptedPassword);
            using (var dataReader = new CPSafeDataReader(database.ExecuteReader(command)))
            {
                return dataReader.Read();
            }
        }

        /// <summary>
        /// Update the password for a person.
        /// </summary>
        /// <param name="loginType">Application call is coming from.</param>
        /// <param name="entityId">Id of entity to update password of.</param>
        /// <param name="password">Password that user entered in.</param>
        public void UpdatePassword(LoginType loginType, Guid entityId, string password)
        {
            string queryString = string.Empty;
            var encryptedPassword = EncryptPassword(entityId, password);
            switch (loginType)
            {
                case LoginType.Resource:
                    queryString = @"UPDATE Resources SET ResetPwd = 0, WebPassword = @Password, UpdatedOn = GETDATE(), UpdatedBy = @EntityId, PasswordSet = GETDATE() WHERE ResourceId = @EntityId";
                    break;
                case LoginType.Contact:
                    queryString = @"UPDATE Contact SET WebPassword = @Password, UpdatedOn = GETDATE(), UpdatedBy = @EntityId, ResetPwd = 0 WHERE ContactId = @EntityId";
                    break;
                default:
                    throw new InvalidEnumArgumentException();
            }

            var database = CPUtilities.CreateDatabase();
            var command = CPUtilities.GetSqlStringCommand(database, queryString);
            database.AddInParameter(command, "@EntityId", DbType.Guid, entityId);
            database.AddInParameter(command, "@Password", DbType.String, encryptedPassword);
            database.ExecuteScalar(command);
            command.Dispose();

            queryString = @"DELETE ForgotPassword WHERE Id = @EntityId";
            using (command = CPUtilities.GetSqlStringCommand(database, queryString))
            {
                command.Parameters.Clear();
                database.AddInParameter(command, "@EntityId", DbType.Guid, entityId);
                database.ExecuteScalar(command);
            }
        }

        /// <summary>
        /// Set the GlobalContext values.
        /// </summary>
        /// <param name="entityId">Id of entity.</param>
        /// <param name="applicationType">Application type.</param>
        private void SetGlobalContext(Guid entityId, string applicationType)
        {
            if (HttpContext.Current != null)
            {
                var globalization = new Globalization();
                var request = HttpContext.Current.Request;
                globalization.CP_SetLocale(request.ServerVariables["HTTP_ACCEPT_LANGUAGE"]);
                if (!ApplicationContext.GlobalContext.Contains("LoggedInUser"))
                {
                    ApplicationContext.GlobalContext.Add("LoggedInUser", entityId.ToString());
                }
                if (!ApplicationContext.GlobalContext.Contains("ApplicationType"))
                {
                    ApplicationContext.GlobalContext.Add("ApplicationType", applicationType);
                }
                if (!ApplicationContext.GlobalContext.Contains("SessionId"))
                {
                    ApplicationContext.GlobalContext.Add("SessionId", Guid.Empty.ToString());
                }
                if (!ApplicationContext.GlobalContext.Contains("MasterPageLayoutType"))
                {
                    ApplicationContext.GlobalContext.Add("MasterPageLayoutType", "TABBED");
                }
                if (!ApplicationContext.GlobalContext.Contains("CodeId"))
                {
                    ApplicationContext.GlobalContext.Add("CodeId", "USA");
                }
                if (!ApplicationContext.GlobalContext.Contains("GlobalDebug"))
                {
                    ApplicationContext.GlobalContext.Add("GlobalDebug", false);
                }
                if (!ApplicationContext.GlobalContext.Contains("EnablePCCache"))
                {
                    ApplicationContext.GlobalContext.Add("EnablePCCache", true);
                }

                if (!ApplicationContext.GlobalContext.Contains("ServerSettingsInfo"))
                {
                    ApplicationContext.GlobalContext.Add("ServerSettingsInfo", ServerSettingsInfo.GetServerSettingsInfo());
                }
                if (!ApplicationContext.GlobalContext.Contains("Language"))
                {
                    ApplicationContext.GlobalContext.Add("Language", globalization.LangId);
                }
                if (!ApplicationContext.GlobalContext.Contains("CompanyProfile"))
                {
                    ApplicationContext.GlobalContext.Add("CompanyProfile", ConfigurationManager.AppSettings["CompanyProfile"]);
                }
            }
        }

        /// <summary>
        /// Send email for the reset password link to open.
        /// </summary>
        /// <param name="newPassword">The newly generated password.</param>
        /// <param name="emailAddress">Email address to send email to.</param>
        /// <param name="tokenId">Unique Id for the password reset.</param>
        private void SendEmail(LoginType loginType, string newPassword, string emailAddress, Guid tokenId)
        {
            var notificationRepository = new NotificationRepository();
            var resetPasswordUrl = GetResetPasswordUrl(tokenId, loginType);
            var emailId = loginType == LoginType.Contact ? EmailIdClientPortal : EmailIdEnterprise;

            var emailNotification = new EmailNotification(new List<string> { emailAddress }, new List<string>(), new List<string>());
            emailNotification.Subject = string.Empty;
            emailNotification.Body = newPassword + "|" + resetPasswordUrl;
            emailNotification.NotificationId = emailId;
            emailNotification.FromAddress = string.Empty;

            notificationRepository.Create(emailNotification);
        }

        /// <summary>
        /// Create the url to the reset password page based on the token id.
        /// </summary>
        /// <param name="tokenId">Id of token.</param>
        /// <param name="loginType">Application call is coming from.</param>
        private string GetResetPasswordUrl(Guid tokenId, LoginType loginType)
        {
            var serverSettings = ServerSettingsInfo.GetServerSettingsInfo();
            return serverSettings.EnterpriseURL + (serverSettings.EnterpriseURL.EndsWith("/") ? string.Empty : "/") + "Login/ResetPassword.aspx?TokenId=" + tokenId.ToString() + "&from=" + loginType.ToString();
        }

        /// <summary>
        /// Generate a password of a given size, using a given set of letters.
        /// </summary>
        /// <param name="maxSize">The max size of the password, random how many chars though.</param>
        /// <param name="chars">List of characters to pull from.</param>
        /// <returns>A string of length, max size.</returns>
        private string GeneratePassword(int maxSize, char[] chars)
        {
            using (var rng = new RNGCryptoServiceProvider())
            {
                var data = new byte[maxSize];
                rng.GetNonZeroBytes(data);

                var result = new StringBuilder(maxSize);

                foreach (var b in data)
                {
                    result.Append(chars[b % chars.Length]);
                }

                return result.ToString();
            }
        }

        /// <summary>
        /// Encrypt the given entity Id with the given password.
        /// </summary>
        /// <param name="genericId">Id of entity.</param>
        /// <param name="password">Password to encrypt.</param>
        private string EncryptPassword(Guid genericId, string password)
        {
            using (var security = new Crypto())
            {
                security.GenerateKey(genericId.ToString("B").ToUpper());
                return security.Encrypt(password);
            }
        }
    }
}
