/*
 * Builds the SignalR endpoint address and holds the Web API secret read from app settings. The
 * address takes scheme, host and port from the request when one is given, otherwise from
 * configured values, and is computed once on first use.
 */
using System;
using System.Configuration;

namespace Albezo.CommonServices.SignalR
{
    public class SignalRConfig
    {
        private readonly Uri _requestUri;
        private readonly Lazy<Uri> _uri;

        /// <param name="requestUri">If provided then the scheme, host and port are extracted from it.</param>
        public SignalRConfig(Uri requestUri = null)
        {
            Secret = ConfigurationManager.AppSettings[@"WebApiSecret"];

            _requestUri = requestUri;
            _uri = new Lazy<Uri>(LoadUri);
        }

        public string Secret { get; private set; }

        public Uri Uri
        {
            get { return _uri.Value; }
        }

        private Uri LoadUri()
        {
            string host;
            string protocol;
            int port;

            if (_requestUri != null)
            {
                host = _requestUri.Host;
                protocol = _requestUri.Scheme;
                port = _requestUri.Port;
            }
            else
            {
                host = ConfigurationManager.AppSettings[@"WebSocketsHostName"];
                protocol = ConfigurationManager.AppSettings[@"WebSocketsProtocol"];
                // A missing or non-numeric port leaves port at 0, which drops the port from the
                // address.
                int.TryParse(ConfigurationManager.AppSettings[@"WebSocketsPort"], out port);
            }

            var path = ConfigurationManager.AppSettings[@"WebSocketsPath"] ?? string.Empty;
            return new Uri(string.Format("{0}://{1}{2}/{3}", protocol, host, port > 0 ? ":" + port : string.Empty, path.Length > 0 ? path + "/" : string.Empty));
        }
    }
}
