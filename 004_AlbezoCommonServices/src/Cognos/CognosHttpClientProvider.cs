namespace Albezo.CommonServices.Cognos
{
    using System;
    using System.Net.Http;
    using System.Net.Http.Headers;
    using System.Threading;

    /// <summary>
    /// A static <see cref="HttpClientFactory"/> is used to leverage the native <see cref="HttpClient"/> connection pooling of sockets.
    /// <para>The <see cref="System.Net.Http.HttpClient"/> object is safe for use across multiple threads because it does not maintain any internal state 
    /// between requests (other than default headers associated with the client instance). As such, reuse of a single instance for all requests is recommended. </para>
    /// </summary>
    public class CognosHttpClientProvider
    {
        /// <summary>
        /// The private constructor means the class is only reached through the static Instance.
        /// </summary>
        private CognosHttpClientProvider()
        {
        }

        /// <summary>
        /// The Lazy-Loaded <see cref="HttpClient"/> singleton instance.
        /// </summary>
        public static HttpClient Instance => CognosHttpClient.Value;

        /// <summary>
        /// PublicationOnly lets racing threads each build a client, but only the first one stored
        /// is ever returned; the others are left undisposed.
        /// </summary>
        private static readonly Lazy<HttpClient> CognosHttpClient = new Lazy<HttpClient>(HttpClientFactory, LazyThreadSafetyMode.PublicationOnly);
        private static HttpClient HttpClientFactory()
        {
            // Cookies are off because one shared client serves every caller, so no session state
            // can pass between requests.
            HttpClientHandler httpClientHandler = new HttpClientHandler
            {
                UseCookies = false,
                AutomaticDecompression = System.Net.DecompressionMethods.GZip | System.Net.DecompressionMethods.Deflate
            };

            // BaseAddress keeps only the scheme, host and port of
            // CognosSettings.ContentManagerUrl; setting Path to empty drops any path, so callers
            // must give relative URIs that carry the full path themselves.
            return new HttpClient(httpClientHandler)
            {
                DefaultRequestHeaders =
                {
                    Accept =
                    {
                        new MediaTypeWithQualityHeaderValue("application/json"),
                    },
                    AcceptEncoding =
                    {
                        new StringWithQualityHeaderValue("gzip"),
                        new StringWithQualityHeaderValue("deflate"),
                    }
                },
                BaseAddress = new UriBuilder(CognosSettings.ContentManagerUrl) { Path = string.Empty }.Uri
            };
        }
    }
}
