// Stand-in for Microsoft.ServiceModel.Web.WebProtocolException (WCF REST Starter Kit, not served by
// any registry): thrown by a WCF REST operation to end the request with the given HTTP status.
using System;
using System.Net;
using System.ServiceModel;

namespace Microsoft.ServiceModel.Web
{
    [Serializable]
    public class WebProtocolException : CommunicationException
    {
        public WebProtocolException(HttpStatusCode statusCode)
            : this(statusCode, statusCode.ToString(), null)
        {
        }

        public WebProtocolException(HttpStatusCode statusCode, string statusDescription, Exception innerException)
            : base(statusDescription, innerException)
        {
            StatusCode = statusCode;
            StatusDescription = statusDescription;
        }

        /// <summary>The HTTP status the response ends with.</summary>
        public HttpStatusCode StatusCode { get; }

        public string StatusDescription { get; }
    }
}
