/*
 * Holds the token work shared by the session and OData managers. It pulls an encrypted token out
 * of a body, an Authorization header or a query string, and it decrypts and encrypts TokenModel
 * JSON with the WebApiSecret setting. It also produces and checks HMAC signatures over resource
 * and token ids. GenerateAuthenticationToken signs a request itself and hands it to a manager's
 * CreateAuthToken, which then verifies that same signature. Decrypted JSON passes through
 * TokenAdapter, so payloads named Expiration and SessionId still map onto ExpiresOn and TokenId.
 */
using System;
using System.ComponentModel;
using System.Configuration;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using System.Text;

using Microsoft.AspNet.SignalR;
using Microsoft.Owin;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using Albezo.WebApi.Models;

namespace Albezo.CommonServices.WebApi.TokenManager
{
    [CLSCompliant(false)]
    public class TokenManagerBase
    {
        public TokenManagerBase(TokenSchemes authorizationScheme)
        {
            // Rejects values outside the declared enum, such as an arbitrary cast integer, because
            // the scheme name is later compared against header schemes.
            if (!Enum.IsDefined(typeof(TokenSchemes), authorizationScheme))
            {
                throw new InvalidEnumArgumentException(nameof(authorizationScheme), (int)authorizationScheme,
                    typeof(TokenSchemes));
            }

            _authorizationScheme = authorizationScheme;

            _secret = ConfigurationManager.AppSettings["WebApiSecret"];
        }

        public string Scheme { get; protected set; }

        public TokenModel ExtractAuthTokenFromBody(string body)
        {
            return string.IsNullOrWhiteSpace(body) ? null : DecryptTokenContent(_secret, body);
        }

        public TokenModel ExtractAuthTokenFromRequest(HttpRequestMessage request)
        {
            // The header scheme must equal this manager's enum name exactly, for example OData for
            // the OData manager. Any other scheme or an empty parameter gives null.
            if (request?.Headers.Authorization == null ||
                !request.Headers.Authorization.Scheme.Equals(_authorizationScheme.ToString(), StringComparison.Ordinal) ||
                string.IsNullOrWhiteSpace(request.Headers.Authorization.Parameter))
            {
                return null;
            }

            return DecryptTokenContent(_secret, request.Headers.Authorization.Parameter);
        }

        public TokenModel ExtractAuthTokenFromRequest(IOwinRequest request)
        {
            // Both query-string overloads read only the CPSession parameter, whichever manager
            // they are called on.
            if (request == null || string.IsNullOrWhiteSpace(request.Query["CPSession"]))
            {
                return null;
            }

            return DecryptTokenContent(_secret, request.Query["CPSession"]);
        }

        [CLSCompliant(false)]
        public TokenModel ExtractAuthTokenFromRequest(IRequest request)
        {
            if (request == null || string.IsNullOrWhiteSpace(request.QueryString.Get("CPSession")))
            {
                return null;
            }

            return DecryptTokenContent(_secret, request.QueryString.Get("CPSession"));
        }

        protected static TokenModel DecryptTokenContent(string secret, string token)
        {
            using (var crypto = new Crypto())
            {
                // Both directions call GenerateKey with the secret passed in, and every caller
                // here passes the WebApiSecret setting.
                crypto.GenerateKey(secret);
                string decryptedToken = TokenAdapter(crypto.Decrypt(token));
                return JsonConvert.DeserializeObject<TokenModel>(decryptedToken);
            }
        }

        protected static string EncryptTokenContent(string secret, TokenModel token)
        {
            using (var crypto = new Crypto())
            {
                crypto.GenerateKey(secret);
                return crypto.Encrypt(JsonConvert.SerializeObject(token));
            }
        }

        protected AuthTokenModel GenerateAuthenticationToken(ITokenManager tokenManager, char applicationType, Guid resourceId, Guid tokenId, string description = null)
        {
            var signature = GenerateSignature(resourceId.ToString(), tokenId.ToString());
            var tokenRequest = new TokenRequestModel
            {
                ApplicationType = applicationType,
                ResourceId = resourceId,
                TokenId = tokenId,
                Signature = signature,
                Description = description
            };

            return tokenManager.CreateAuthToken(tokenRequest);
        }

        protected bool VerifySignature(TokenRequestModel tokenRequest)
        {
            if (tokenRequest == null)
            {
                throw new ArgumentNullException("tokenRequest");
            }

            // The signature is recomputed from the request's ids and compared ordinally, so any
            // case or padding difference in the Base64 text fails.
            var signature = GenerateSignature(tokenRequest.ResourceId.ToString(), tokenRequest.TokenId.ToString());
            return tokenRequest.Signature.Equals(signature, StringComparison.Ordinal);
        }

        private static string GenerateSignature(params string[] message)
        {
            var config = new WebApiConfig();

            var key = Encoding.UTF8.GetBytes(config.Secret);
            using (var hmacsha256 = new HMACSHA256(key))
            {
                // Blank parts are dropped and the rest are joined with no separator. Two GUIDs in
                // their default hyphenated form are therefore hashed as one 72-character UTF-8
                // string, and the 32-byte HMAC-SHA256 result becomes 44 Base64 characters.
                var hash = hmacsha256.ComputeHash(Encoding.UTF8.GetBytes(string.Join(string.Empty, message.Where(x => !string.IsNullOrWhiteSpace(x)))));
                return Convert.ToBase64String(hash);
            }
        }
        private static String TokenAdapter(String jsonToken)
        {
                // Each rename is skipped when the property is absent, because JObject.Property
                // returns null and Rename ignores a null property.
                var jsonTokenObj = JObject.Parse(jsonToken);

                // Rename a property
                jsonTokenObj.Property("Expiration").Rename("ExpiresOn");
                jsonTokenObj.Property("SessionId").Rename("TokenId");

                return jsonTokenObj.ToString();
        }

        private readonly TokenSchemes _authorizationScheme;
        private readonly string _secret;
    }
}

namespace Albezo.CommonServices.WebApi.TokenManager
{
    static class CompatibilityHelpers
    {
        public static void Rename(this Newtonsoft.Json.Linq.JProperty property, string name)
        {
            if (property == null || string.IsNullOrWhiteSpace(name))
            {
                return;
            }

            // The value is detached from the old property, placed in a new property with the new
            // name, and that property replaces the old one in the same position.
            var tmpJToken = property.Value;
            property.Value = null;
            property.Replace(new JProperty(name, tmpJToken));

        }
    }
}
