// Stand-in for WSE 2.0's SoapContext, RequestSoapContext and ResponseSoapContext (Microsoft.Web.Services2).
// WebServicesExtension puts one context for the request and one for the response of each SOAP call into
// the HttpContext's items; outside a SOAP call (HTTP GET/POST, WCF, no HttpContext) Current is Nothing.
using System.Web;
using Microsoft.Web.Services2.Dime;

namespace Microsoft.Web.Services2
{
    /// <summary>What travels with one SOAP message besides its body: security tokens and DIME attachments.</summary>
    public class SoapContext
    {
        public DimeAttachmentCollection Attachments { get; } = new DimeAttachmentCollection();

        public Security.Security Security { get; } = new Security.Security();

        internal static SoapContext Get(string key) => HttpContext.Current?.Items[key] as SoapContext;

        internal static void Set(string key, SoapContext context)
        {
            if (HttpContext.Current != null)
            {
                HttpContext.Current.Items[key] = context;
            }
        }
    }

    /// <summary>The context of the SOAP request being served.</summary>
    public static class RequestSoapContext
    {
        internal const string Key = "Microsoft.Web.Services2.RequestSoapContext";

        public static SoapContext Current => SoapContext.Get(Key);
    }

    /// <summary>The context of the SOAP response being built: attachments added here go back in a DIME message.</summary>
    public static class ResponseSoapContext
    {
        internal const string Key = "Microsoft.Web.Services2.ResponseSoapContext";

        public static SoapContext Current => SoapContext.Get(Key);
    }
}
