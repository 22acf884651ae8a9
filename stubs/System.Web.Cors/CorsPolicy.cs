// Stand-in for System.Web.Cors.CorsPolicy (ASP.NET CORS, not served by NuGet here): the policy a
// host applies to cross-origin requests, with the members the suite sets.
using System.Collections.Generic;

namespace System.Web.Cors
{
    public class CorsPolicy
    {
        public bool AllowAnyHeader { get; set; }

        public bool AllowAnyMethod { get; set; }

        public bool AllowAnyOrigin { get; set; }

        /// <summary>Origins allowed when AllowAnyOrigin is false.</summary>
        public IList<string> Origins { get; } = new List<string>();

        /// <summary>Seconds a preflight answer may be cached; null leaves it to the browser.</summary>
        public long? PreflightMaxAge { get; set; }

        public bool SupportsCredentials { get; set; }
    }
}
