/*
 * Builds a CORS policy that allows any method and header with credentials, caches preflight
 * results for 7200 seconds, and limits origins to the semicolon-separated AllowedOrigins setting.
 */
using System.Configuration;
using System.Web.Cors;

namespace Albezo.CommonServices.WebApi
{
    public class CorsPolicyFactory : ICorsPolicyFactory
    {
        public CorsPolicy Get()
        {
            var policy = new CorsPolicy
            {
                AllowAnyMethod = true,
                AllowAnyHeader = true,
                SupportsCredentials = true,
                PreflightMaxAge = 120 * 60     //    2 hours
            };

            var allowedOrigins = ConfigurationManager.AppSettings["AllowedOrigins"];
            // With no setting the origin list stays empty. Otherwise entries are added exactly as
            // written, without trimming.
            if (string.IsNullOrWhiteSpace(allowedOrigins))
                return policy;

            var origins = allowedOrigins.Split(';');
            foreach (var origin in origins)
            {
                policy.Origins.Add(origin);
}

            return policy;
        }
    }
}
