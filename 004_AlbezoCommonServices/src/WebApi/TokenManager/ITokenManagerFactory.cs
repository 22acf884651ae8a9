/*
 * Declares token handlers and a factory that returns one for a scheme, a token request, or an
 * incoming HTTP, SignalR or OWIN request. A handler lists its associated schemes; creates,
 * generates, validates, updates and deletes tokens; and extracts a token model from a body or from
 * any of the three request types. Both interfaces are marked not CLS compliant.
 */
namespace Albezo.CommonServices.WebApi.TokenManager
{
    using Microsoft.AspNet.SignalR;
    using Microsoft.Owin;
    using System.Net.Http;
    using CommonServices.Tokens;
    using CommonServices.Framework;
    using Albezo.WebApi.Models;

    [System.CLSCompliant(false)]
    public interface ITokenManager
    {
        string[] AssociatedSchemes { get; }

        AuthTokenModel CreateAuthToken(TokenRequestModel tokenRequest);

        bool DeleteAuthToken(TokenModel token);

        TokenModel ExtractAuthTokenFromBody(string body);

        TokenModel ExtractAuthTokenFromRequest(HttpRequestMessage request);

        TokenModel ExtractAuthTokenFromRequest(IRequest request);

        TokenModel ExtractAuthTokenFromRequest(IOwinRequest request);

        /// <summary>
        /// One overload takes an application type char and session id; the other takes a token id
        /// and an optional description.
        /// </summary>
        AuthTokenModel GenerateToken(char applicationType, System.Guid resourceId, System.Guid sessionId);

        AuthTokenModel GenerateToken(System.Guid resourceId, System.Guid tokenId, string description = null);

        System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<AuthToken>> GetAuthTokensAsync(IExecutionContext executionContext);

        bool IsValid(TokenModel token);

        System.Threading.Tasks.Task<bool> IsValidAsync(TokenModel token);

        System.Threading.Tasks.Task Update(TokenModel token);
    }

    [System.CLSCompliant(false)]
    public interface ITokenManagerFactory
    {
        ITokenManager Create(TokenSchemes scheme);

        ITokenManager Create(TokenRequestModel tokenRequest);

        ITokenManager Create(HttpRequestMessage request);

        ITokenManager Create(IRequest request);

        ITokenManager Create(IOwinRequest request);
    }
}
