/*
 * Issues and checks OData tokens whose state lives in a tokens repository. CreateAuthToken
 * verifies the request's signature, builds a token expiring a configured number of days ahead,
 * encrypts it with the WebApiSecret setting and records it in the repository. IsValidAsync and
 * DeleteAuthToken later read or remove that same record, so a token counts as valid only while its
 * row exists and has not expired.
 */
using System;
using System.Configuration;
using System.Threading.Tasks;

using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Tokens;
using Albezo.WebApi.Models;

namespace Albezo.CommonServices.WebApi.TokenManager
{
    [CLSCompliant(false)]
    public partial class ODataTokenManager : TokenManagerBase, IODataTokenManager, ITokenManager
    {
        private const string AuthorizationScheme = "OData";

        public ODataTokenManager()
            : base(TokenSchemes.OData)
        {
            Scheme = AuthorizationScheme;
            _secret = ConfigurationManager.AppSettings["WebApiSecret"];
        }

        /// <summary>
        /// The "A" entry lets TokenFactory route requests with application type 'A' to this
        /// manager, and 'A' is the type GenerateToken uses.
        /// </summary>
        public string[] AssociatedSchemes { get; } = { AuthorizationScheme, "A" };

        public AuthTokenModel CreateAuthToken(TokenRequestModel tokenRequest)
        {
            if (tokenRequest == null)
            {
                throw new ArgumentNullException("tokenRequest");
            }

            if (!VerifySignature(tokenRequest))
            {
                throw new Exception("Signature verification failed.");
            }

            int tokenDuration;
            // A missing or non-integer Tokens.OData.Duration setting gives 90 days, so a token
            // created now expires 90 days later in UTC.
            if (!int.TryParse(ConfigurationManager.AppSettings["Tokens.OData.Duration"], out tokenDuration)) tokenDuration = 90;

            var utcTokenCreation = DateTime.UtcNow;
            var token = new TokenModel
            {
                ApiKey = tokenRequest.ApiKey,
                ApplicationType = tokenRequest.ApplicationType,
                Description = tokenRequest.Description,
                EnhancedSessionId = tokenRequest.EnhancedSessionId,
                ExpiresOn = utcTokenCreation.AddDays(tokenDuration),
                ResourceId = tokenRequest.ResourceId,
                TokenId = tokenRequest.TokenId
            };

            var encryptedToken = EncryptTokenContent(_secret, token);

            // Persist in database
            _repository.Add(token.TokenId, TokenSchemes.OData, token.ResourceId, utcTokenCreation, (DateTime) token.ExpiresOn, token.Description );

            // The row is written before this return, so if the repository Add throws, the caller
            // gets no token.
            return new AuthTokenModel { Expiration = token.ExpiresOn, ResourceId = token.ResourceId, Scheme = Scheme, Token = encryptedToken };
        }

        public bool DeleteAuthToken(TokenModel token) => token != null && _repository.Delete(token.TokenId);

        public AuthTokenModel GenerateToken(Guid resourceId, Guid tokenId, string description = null) => GenerateAuthenticationToken(this, 'A', resourceId, tokenId, description);

        public async Task<System.Collections.Generic.IEnumerable<AuthToken>> GetAuthTokensAsync(IExecutionContext executionContext)
        {
            return await _repository.GetAsync(executionContext).ConfigureAwait(false);
        }

        public async Task<bool> IsValidAsync(TokenModel token)
        {
            var storedToken = await _repository.GetAsync(token.TokenId).ConfigureAwait(false);
            // Validity comes from the stored row, not from the token's own expiry, so an updated
            // or deleted row takes effect at once.
            return storedToken != null && storedToken.ExpiresOn > DateTime.UtcNow;
        }

        public Task Update(TokenModel token)
        {
            if (token == null)
            {
                throw new ArgumentNullException("token");
            }
            return _repository.UpdateAsync(token);
        }
        
        private readonly ITokensRepository _repository = new TokensRepository(new ConnectionProvider());
        private readonly string _secret;
    }
}
