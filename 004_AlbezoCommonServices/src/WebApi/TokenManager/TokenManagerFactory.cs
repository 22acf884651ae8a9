/*
 * Static entry point that forwards every Create overload to one TokenFactory built when the class
 * is first used. A single session manager and a single OData manager therefore serve the whole
 * process, and their configuration is read only once.
 */
using System;
using System.Net.Http;

using Microsoft.AspNet.SignalR;
using Microsoft.Owin;

using Albezo.WebApi.Models;

namespace Albezo.CommonServices.WebApi.TokenManager
{
    [CLSCompliant(false)]
    public static class TokenManagerFactory
    {
        /// <summary>
        /// If either manager's constructor throws, the type initializer fails and every later
        /// Create call throws too.
        /// </summary>
        private static readonly TokenFactory TokenFactory = new TokenFactory(new SessionBasedTokenManager(), new ODataTokenManager());

        public static ITokenManager Create(TokenSchemes scheme)
        {
            return TokenFactory.Create(scheme);
        }

        public static ITokenManager Create(TokenRequestModel tokenRequest)
        {
            return TokenFactory.Create(tokenRequest);
        }

        public static ITokenManager Create(HttpRequestMessage request)
        {
            return TokenFactory.Create(request);
        }

        public static ITokenManager Create(IRequest request)
        {
            return TokenFactory.Create(request);
        }

        public static ITokenManager Create(IOwinRequest request)
        {
            return TokenFactory.Create(request);
        }
    }
}
