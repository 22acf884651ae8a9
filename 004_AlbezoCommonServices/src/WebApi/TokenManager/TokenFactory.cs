/*
 * Picks the token manager responsible for a token request, an HTTP request, or a SignalR or OWIN
 * request. The constructor builds one lookup from every scheme string each manager declares in
 * AssociatedSchemes. The enum name, a request's application type character and an Authorization
 * header scheme all resolve through that same table. The query-string overloads bypass the table
 * and test for a CPSession parameter first, then OData. Unknown or incomplete inputs yield null.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Net.Http;

using Microsoft.AspNet.SignalR;
using Microsoft.Owin;

using Albezo.WebApi.Models;

namespace Albezo.CommonServices.WebApi.TokenManager
{
    [CLSCompliant(false)]
    public class TokenFactory : ITokenManagerFactory
    {
        public TokenFactory(ISessionBasedTokenManager sessionBasedTokenManager, IODataTokenManager odataTokenManager)
        {
            _odataTokenManager = odataTokenManager ?? throw new ArgumentNullException(nameof(odataTokenManager));
            _sessionBasedTokenManager = sessionBasedTokenManager ?? throw new ArgumentNullException(nameof(sessionBasedTokenManager));
            // With the current schemes, the table holds CPSession, W, M and O for the session
            // manager, and OData and A for the OData manager. A string claimed by both managers
            // would make ToDictionary throw.
            _tokenManagers = sessionBasedTokenManager.AssociatedSchemes.ToDictionary(x => x, 
                x => (ITokenManager)sessionBasedTokenManager)
                .Union(odataTokenManager.AssociatedSchemes.ToDictionary(x => x, 
                x => (ITokenManager)odataTokenManager))
                .ToDictionary(x => x.Key, x => x.Value);
        }

        public ITokenManager Create(TokenSchemes scheme)
        {
            if (!Enum.IsDefined(typeof(TokenSchemes), scheme))
            {
                throw new InvalidEnumArgumentException(nameof(scheme), (int)scheme,
                    typeof(TokenSchemes));
            }

            ITokenManager manager;
            // The enum's name is the key, so TokenSchemes.OData finds the "OData" entry. A defined
            // value with no entry returns null.
            _tokenManagers.TryGetValue(scheme.ToString(), out manager);
            return manager;
        }

        public ITokenManager Create(TokenRequestModel tokenRequest)
        {
            // A request lacking either id or a signature gets no manager, so no signature check is
            // ever attempted for it.
            if (tokenRequest.ResourceId == Guid.Empty || tokenRequest.TokenId == Guid.Empty || 
                string.IsNullOrWhiteSpace(tokenRequest.Signature))
            {
                return null;
            }

            ITokenManager manager;
            // The application type character is the key: 'W' resolves to the session manager, 'A'
            // to the OData manager, and anything else to null.
            _tokenManagers.TryGetValue(tokenRequest.ApplicationType.ToString(), out manager);
            return manager;
        }

        public ITokenManager Create(HttpRequestMessage request)
        {
            if (request?.Headers.Authorization == null || 
                string.IsNullOrWhiteSpace(request.Headers.Authorization.Parameter))
            {
                return null;
            }

            ITokenManager manager;
            // The header scheme is matched case-sensitively, so "odata" finds nothing.
            _tokenManagers.TryGetValue(request.Headers.Authorization.Scheme, out manager);
            return manager;
        }

        public ITokenManager Create(IRequest request)
        {
            if (request == null)
            {
                return null;
            }

            // A CPSession parameter wins even when an OData parameter is also present.
            if (!string.IsNullOrWhiteSpace(request.QueryString.Get("CPSession")))
            {
                return _sessionBasedTokenManager;
            }
            
            if (string.IsNullOrWhiteSpace(request.QueryString.Get("OData")))
            {
                return null;
            }

            return _odataTokenManager;
        }

        public ITokenManager Create(IOwinRequest request)
        {
            if (request == null)
            {
                return null;
            }

            if (!string.IsNullOrWhiteSpace(request.Query["CPSession"]))
            {
                return _sessionBasedTokenManager;
            }

            if (string.IsNullOrWhiteSpace(request.Query["OData"]))
            {
                return null;
            }

            return _odataTokenManager;
        }
        
        private readonly IODataTokenManager _odataTokenManager;
        private readonly ISessionBasedTokenManager _sessionBasedTokenManager;
        private readonly System.Collections.Generic.IDictionary<string, ITokenManager> _tokenManagers;
    }
}
