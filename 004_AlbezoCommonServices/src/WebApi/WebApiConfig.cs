/*
 * Exposes the WebApiSecret setting and a base Web API URI built lazily on first access. The URI's
 * host, scheme and port come either from a supplied request URI or from the host, protocol and
 * port settings, and the WebApiPath setting is appended in both cases.
 */
using System;
using System.Configuration;

namespace Albezo.CommonServices.WebApi
{
    public class WebApiConfig
    {
        public WebApiConfig(Uri requestUri = null)
        {
            Secret = ConfigurationManager.AppSettings["WebApiSecret"];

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
            string host, scheme;
            int port;

            if (_requestUri != null)
            {
                host = _requestUri.Host;
                scheme = _requestUri.Scheme;
                port = _requestUri.Port;
            }
            else
            {

                host = ConfigurationManager.AppSettings["WebApiHostName"];
                scheme = ConfigurationManager.AppSettings["WebApiProtocol"];
                // A missing or non-numeric port leaves zero, which omits the port from the URI.
                int.TryParse(ConfigurationManager.AppSettings["WebApiPort"], out port);

            }

            var path = ConfigurationManager.AppSettings["WebApiPath"] ?? string.Empty;

            // For example, port 8443 and path "api" put ":8443" after the host and end the URI
            // with "/api/". An empty path leaves just "/".
            return new Uri(string.Format("{0}://{1}{2}/{3}", scheme, host, port > 0 ? ":" + port : string.Empty, path.Length > 0 ? path + "/" : string.Empty));
        }

        private readonly Uri _requestUri;
        private readonly Lazy<Uri> _uri;
    }
}
