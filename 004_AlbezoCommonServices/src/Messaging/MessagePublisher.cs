/*
 * Sends SignalR hub calls to clients. The constructor builds a query string carrying a URL-encoded
 * session token made from resourceId and sessionId. It also fixes the target URL, taken from the
 * request URI or, when there is none, from app settings. Each Publish call opens a new hub
 * connection, invokes the hub method once and disposes the connection when that finishes. Publish
 * returns before the send completes and reports no result. When no URL could be built, Publish
 * returns after its argument checks without sending.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Threading.Tasks;
using System.Web;
using Microsoft.AspNet.SignalR.Client;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.WebApi.TokenManager;

namespace Albezo.CommonServices.Messaging
{
    /// <summary>
    ///     Class used to send messages to clients.
    /// </summary>
    public class MessagePublisher : IMessagePublisher
    {
        /// <summary>
        /// Sent on every connection; it holds only the CPSession token, made once per publisher.
        /// </summary>
        private readonly Dictionary<string, string> _queryString;
        /// <summary>
        /// Null when there is no request URI and any of the host name, protocol or path settings is
        /// blank.
        /// </summary>
        private readonly string _webSocketsUrl;

        public MessagePublisher(
            Guid resourceId,
            Guid sessionId,
            Uri requestUri)
        {
            _queryString = new Dictionary<string, string>
                {
                    {
                        "CPSession",
                        HttpUtility.UrlEncode(
                            new SessionBasedTokenManager().GenerateToken(
                                'W',
                                resourceId,
                                sessionId)
                                .Token)
                    }
                };

            _webSocketsUrl = GetWebSocketsUrl(requestUri);
        }

        public void Publish<T>(
            string hub,
            string method,
            IList<string> groups,
            T message)
            where T : class
        {
            hub.ArgumentIsNotNullOrWhiteSpace(nameof(hub));
            method.ArgumentIsNotNullOrWhiteSpace(nameof(method));
            groups.ArgumentIsNotNull(nameof(groups));
            message.ArgumentIsNotNull(nameof(message));

            // The arguments are checked before this, so bad input throws even when nothing will be
            // sent.
            if (_webSocketsUrl == null)
            {
                return;
            }

            var connection = new HubConnection(_webSocketsUrl, _queryString);
            var proxy = connection.CreateHubProxy(hub);

            // Start, invoke and dispose run as a chain of continuations. The last continuation
            // runs on any outcome, so the connection is disposed even when start or invoke fails.
            connection.Start()
                .ContinueWith(x => proxy.Invoke(method, groups, message))
                .Unwrap()
                .ContinueWith(i =>
                              {
                                  connection.Dispose();
                              });
        }


        /// <summary>
        /// Same flow as the overload above, but the hub method is invoked with the message alone
        /// and no group list.
        /// </summary>
        public void Publish<T>(
            string hub,
            string method,
            T message)
            where T : class
        {
            hub.ArgumentIsNotNullOrWhiteSpace(nameof(hub));
            method.ArgumentIsNotNullOrWhiteSpace(nameof(method));
            message.ArgumentIsNotNull(nameof(message));

            if (_webSocketsUrl == null)
            {
                return;
            }

            var connection = new HubConnection(_webSocketsUrl, _queryString);
            var proxy = connection.CreateHubProxy(hub);

            connection.Start()
                .ContinueWith(x => proxy.Invoke(method, message))
                .Unwrap()
                .ContinueWith(i =>
                              {
                                  connection.Dispose();
                              });
        }

        private static string GetWebSocketsUrl(Uri requestUri)
        {
            // ReSharper disable LocalizableElement
            var applicationSettings = ConfigurationManager.AppSettings;
            if (requestUri == null)
            {
                if (string.IsNullOrWhiteSpace(applicationSettings["WebSocketsHostName"]) ||
                    string.IsNullOrWhiteSpace(applicationSettings["WebSocketsProtocol"]) ||
                    string.IsNullOrWhiteSpace(applicationSettings["WebSocketsPath"]))
                {
                    return null;
                }
            }

            // Host, scheme and port come from the request URI when there is one, otherwise from
            // settings. The path always comes from settings.
            var hostname = requestUri?.Host ?? applicationSettings["WebSocketsHostName"];
            var protocol = requestUri?.Scheme ?? applicationSettings["WebSocketsProtocol"];
            // Without a request URI, a port setting that is missing, not a number or 0 leaves the
            // port out of the URL. A request URI always supplies a port, including the scheme's
            // default such as 443, which is then written explicitly.
            var port = requestUri?.Port ??
                       (int.TryParse(applicationSettings["WebSocketsPort"], out var value) ? value : 0);

            var path = applicationSettings["WebSocketsPath"] ?? string.Empty;

            // The result is scheme, "://", host, then ":port" only when the port is above 0, then
            // "/", then the path plus "/" only when the path is non-empty. So path signalr ends in
            // "/signalr/", and an empty path ends in a single "/".
            return new Uri(
                    $"{protocol}://{hostname}{(port > 0 ? $":{port}" : string.Empty)}/{(path.Length > 0 ? $"{path}/" : string.Empty)}")
                .ToString();
            // ReSharper restore LocalizableElement
        }
    }
}
