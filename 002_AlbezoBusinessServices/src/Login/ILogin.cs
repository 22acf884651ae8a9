namespace Albezo.BusinessServices.Login
{
    using System;

    /// <summary>
    /// Login.
    /// </summary>
    public interface ILogin
    {
        /// <summary>
        /// Sends the password reset email.
        /// </summary>
        /// <param name="emailAddress">Email address.</param>
        /// <param name="loginType">Type of login.</param>
        /// <param name="tokenId">Token to be embedded in email as a part of link.</param>
        void ResetPassword(string emailAddress, LoginType loginType, Guid tokenId);

        /// <summary>
        /// Checks the supplied password against the stored password of the entity for the given
        /// login type.
        /// </summary>
        bool ValidatePassword(LoginType loginType, Guid entityId, string password);

        /// <summary>
        /// Replaces the stored password of the entity for the given login type.
        /// </summary>
        void UpdatePassword(LoginType loginType, Guid entityId, string password);
    }
}
