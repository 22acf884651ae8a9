using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Tokens;
using Albezo.WebApi.Models;

namespace Albezo.CommonServices.WebApi.TokenManager
{
    public partial class SessionBasedTokenManager
    {
        /// <summary>
        /// Signs a token request for the session tokenId of the resource. The request carries
        /// the web application type; CreateAuthToken takes the token's application type, resource
        /// and expiry from the live session. Session tokens carry no description.
        /// </summary>
        public AuthTokenModel GenerateToken(Guid resourceId, Guid tokenId, string description = null) => GenerateAuthenticationToken(this, 'W', resourceId, tokenId);

        /// <summary>
        /// Session tokens live with their session and are not stored as tokens, so none is listed.
        /// </summary>
        public Task<IEnumerable<AuthToken>> GetAuthTokensAsync(IExecutionContext executionContext) => Task.FromResult(Enumerable.Empty<AuthToken>());
    }
}
