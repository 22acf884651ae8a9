// Stand-in for Enterprise Library's SystemConfigurationSource (Common assembly): the sections of the
// application's own app.config / web.config, through System.Configuration.
using System.Configuration;

namespace Microsoft.Practices.EnterpriseLibrary.Common.Configuration
{
    /// <summary>Reads sections from the running application's configuration file.</summary>
    public class SystemConfigurationSource : IConfigurationSource
    {
        public object GetSection(string sectionName)
        {
            // Under ASP.NET this reads the web.config of the application.
            return ConfigurationManager.GetSection(sectionName);
        }
    }
}
