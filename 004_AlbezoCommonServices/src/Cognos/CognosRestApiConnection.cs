using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Albezo.CommonServices.Cognos
{
    /// <summary>
    /// A session on the report server's REST interface (paths under /api/v1 of the dispatcher's
    /// host, sent through the shared CognosHttpClientProvider client): logon as an application
    /// session in the custom namespace, as the SOAP services do, then reading, creating and
    /// updating data modules. The shared client keeps no cookies, so the session's cookies and
    /// its XSRF token are kept here and sent with each later request.
    /// </summary>
    public class CognosRestApiConnection
    {
        private string _cookies;
        private string _xsrfToken;

        /// <summary>Opens a session for the given application session.</summary>
        public async Task Connect(Guid sessionId)
        {
            var credentials = new JObject
            {
                ["parameters"] = new JArray(
                    new JObject { ["name"] = "CAMNamespace", ["value"] = CognosSettings.RenrinexNameSpace },
                    new JObject { ["name"] = "CAMUsername", ["value"] = sessionId.ToString().ToUpper() })
            };

            using (var response = await Send(HttpMethod.Put, "/api/v1/session", credentials).ConfigureAwait(false))
            {
                IEnumerable<string> setCookies;
                if (response.Headers.TryGetValues("Set-Cookie", out setCookies))
                {
                    var cookies = setCookies.Select(c => c.Split(';')[0].Trim()).ToList();
                    _cookies = string.Join("; ", cookies);
                    _xsrfToken = cookies.Where(c => c.StartsWith("XSRF-TOKEN=", StringComparison.OrdinalIgnoreCase))
                        .Select(c => c.Substring("XSRF-TOKEN=".Length)).FirstOrDefault();
                }
            }
        }

        /// <summary>Creates the module in the given folder, named after the data set it reads.</summary>
        public async Task CreateDataModule(DataModuleSpec dataModule, string folderId)
        {
            var uri = "/api/v1/modules?parentId=" + Uri.EscapeDataString(folderId ?? string.Empty) + "&name=" + Uri.EscapeDataString(dataModule.Name ?? string.Empty);
            using (await Send(HttpMethod.Post, uri, dataModule.Spec).ConfigureAwait(false))
            {
            }
        }

        /// <summary>Reads the definition of the module with the given store id.</summary>
        public async Task<DataModuleSpec> GetModule(string dataModuleId)
        {
            using (var response = await Send(HttpMethod.Get, "/api/v1/modules/" + Uri.EscapeDataString(dataModuleId), null).ConfigureAwait(false))
            {
                return new DataModuleSpec(JObject.Parse(await response.Content.ReadAsStringAsync().ConfigureAwait(false)));
            }
        }

        /// <summary>Replaces the definition of the module with the given store id.</summary>
        public async Task UpdateDataModule(string dataModuleId, DataModuleSpec spec)
        {
            using (await Send(HttpMethod.Put, "/api/v1/modules/" + Uri.EscapeDataString(dataModuleId), spec.Spec).ConfigureAwait(false))
            {
            }
        }

        private async Task<HttpResponseMessage> Send(HttpMethod method, string uri, JObject body)
        {
            using (var request = new HttpRequestMessage(method, uri))
            {
                if (body != null)
                {
                    request.Content = new StringContent(body.ToString(Formatting.None), Encoding.UTF8, "application/json");
                }

                if (_cookies != null)
                {
                    request.Headers.Add("Cookie", _cookies);
                }

                if (_xsrfToken != null)
                {
                    request.Headers.Add("X-XSRF-TOKEN", _xsrfToken);
                }

                var response = await CognosHttpClientProvider.Instance.SendAsync(request).ConfigureAwait(false);
                if (!response.IsSuccessStatusCode)
                {
                    var status = response.StatusCode;
                    response.Dispose();
                    throw new HttpRequestException(string.Format("The report server answered {0} ({1}) to {2} {3}.", (int)status, status, method, uri));
                }

                return response;
            }
        }
    }
}
