using System;

using Albezo.WebApi.Models;

namespace Albezo.CommonServices.WebApi.TokenManager
{
    public partial class ODataTokenManager
    {
        /// <summary>
        /// Signs a token request for the given application type, resource and token id and
        /// creates the token from it, as the session manager does.
        /// </summary>
        public AuthTokenModel GenerateToken(char applicationType, Guid resourceId, Guid sessionId) => GenerateAuthenticationToken(this, applicationType, resourceId, sessionId);

        /// <summary>
        /// The synchronous form of IsValidAsync: the token is valid while its stored record exists
        /// and has not expired.
        /// </summary>
        public bool IsValid(TokenModel token) => IsValidAsync(token).GetAwaiter().GetResult();
    }
}
