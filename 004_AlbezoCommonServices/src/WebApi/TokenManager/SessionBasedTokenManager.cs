/*
 * Issues and validates tokens tied to login sessions held by the Session class rather than by a
 * token store. CreateAuthToken verifies the request signature. For application type 'O' it builds
 * a one-hour token directly; otherwise it copies the application type, expiry, resource and id
 * from the live session named by the request's token id. The token is encrypted with the
 * WebApiSecret setting. Later validity, refresh and logout calls go to Session with the token's
 * application type, resource, id and the fixed login type "R".
 */
using System;
using System.Configuration;

using Albezo.CommonServices.Extensions;
using Albezo.WebApi.Models;

namespace Albezo.CommonServices.WebApi.TokenManager
{
    [CLSCompliant(false)]
    public partial class SessionBasedTokenManager : TokenManagerBase, ISessionBasedTokenManager, ITokenManager
    {
        /// <summary>
        /// TokenFactory maps each of these strings to this manager, so requests with application
        /// types 'W', 'M' and 'O' are served here.
        /// </summary>
        public string[] AssociatedSchemes { get; } = { AuthorizationScheme, "W","M","O" };

        private const string AuthorizationScheme = "CPSession";
        private const string LoginType = "R";
        private readonly string _secret;
        private readonly Session _session = new Session(); 

        public SessionBasedTokenManager()
            : base(TokenSchemes.CPSession)
        {
            Scheme = AuthorizationScheme;
            _secret = ConfigurationManager.AppSettings["WebApiSecret"];
        }

        public AuthTokenModel CreateAuthToken(TokenRequestModel tokenRequest)
        {
            tokenRequest.ArgumentIsNotNull(nameof(tokenRequest));

            if (VerifySignature(tokenRequest) == false)
            {
                throw new Exception("Signature verification failed.");
            }

            TokenModel token;

            // Both sides are upper-cased, so 'o' and 'O' both take this branch.
            if (char.ToUpperInvariant(tokenRequest.ApplicationType) == char.ToUpperInvariant('O'))
            {
                // Expiry is one hour from local time, not UTC, and no session is consulted.
                token = new TokenModel
                {
                    ApiKey = tokenRequest.ApiKey,
                    ApplicationType = tokenRequest.ApplicationType,
                    EnhancedSessionId = tokenRequest.EnhancedSessionId,
                    ExpiresOn = DateTime.Now.AddHours(1),
                    ResourceId = tokenRequest.ResourceId,
                    TokenId = tokenRequest.TokenId,
                };
            }
            else
            {

                // The request's token id is used as a session id. A null result means the session
                // is gone. Otherwise the token inherits the session's own expiry and application
                // type.
                var sessionInfo = GetSessionInfo(tokenRequest.TokenId);
                if (sessionInfo == null)
                {
                    throw new Exception("Session has expired.");
                }

                token = new TokenModel
                {
                    ApiKey = tokenRequest.ApiKey,
                    ApplicationType = sessionInfo.ApplicationType,
                    EnhancedSessionId = tokenRequest.EnhancedSessionId,
                    ExpiresOn = sessionInfo.TokenExpiration,
                    ResourceId = sessionInfo.ResourceId,
                    TokenId = sessionInfo.SessionId
                };
            }

            var encryptedToken = EncryptTokenContent(_secret, token);
            return new AuthTokenModel { Expiration = token.ExpiresOn, ResourceId = token.ResourceId, Scheme = Scheme, Token = encryptedToken };
        }

        /// <summary>
        /// Virtual, so a subclass can replace the session lookup that CreateAuthToken relies on.
        /// </summary>
        public virtual SessionInfo GetSessionInfo(Guid sessionId)
        {
            return _session.GetSessionInfo(sessionId);
        }

        public bool DeleteAuthToken(TokenModel token)
        {
            if (token?.ApplicationType == 'W')
            {
                // Delay 2000 milliseconds so that the Exiting Message box triggered by token auto delete is displayed first
                System.Threading.Thread.Sleep(2000);
            }
            // A null token returns false without logging out. Otherwise the session is logged out
            // using the token's ids as strings.
            return token != null && _session.LogOut(token.TokenId.ToString(), token.ApplicationType.ToString(), LoginType, token.ResourceId.ToString());
        }

        public AuthTokenModel GenerateToken(char applicationType, Guid resourceId, Guid sessionId)
        {
            return GenerateAuthenticationToken(this, applicationType, resourceId, sessionId);
        }

        public virtual bool IsValid(TokenModel token)
        {
            // The enhanced session id is passed on only when present, which selects the
            // five-argument ValidateSession overload.
            if (!string.IsNullOrWhiteSpace(token.EnhancedSessionId))
            {
                return _session.ValidateSession(token.ApplicationType.ToString(), token.ResourceId.ToString(), LoginType, token.TokenId.ToString(), token.EnhancedSessionId);
            }
            return _session.ValidateSession(token.ApplicationType.ToString(), token.ResourceId.ToString(), LoginType, token.TokenId.ToString());
        }

        public async System.Threading.Tasks.Task<bool> IsValidAsync(TokenModel token)
        {
            // Unlike IsValid, the check without an enhanced id goes through the static
            // Session.ValidateSessionAsync, and the ids are passed as values rather than strings.
            if (string.IsNullOrWhiteSpace(token.EnhancedSessionId))
            {
                return await Session.ValidateSessionAsync(token.ApplicationType.ToString(), token.ResourceId, LoginType, token.TokenId);
            }
            return await _session.ValidateSessionAsync(token.ApplicationType.ToString(), token.ResourceId, LoginType, token.TokenId, token.EnhancedSessionId);
        }

        public System.Threading.Tasks.Task Update(TokenModel token)
        {
            if (token == null)
            {
                throw new ArgumentNullException("token");
            }
            // Refreshes the session record for the token. The token's encrypted content is left as
            // it is.
            return _session.UpdateSessionAsync(token.ApplicationType.ToString(), token.ResourceId, LoginType, token.TokenId);
        }
    }
}
