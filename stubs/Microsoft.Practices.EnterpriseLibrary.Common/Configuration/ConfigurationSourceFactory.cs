// Stand-in for Enterprise Library's ConfigurationSourceFactory (Common assembly). The suite calls
// only Create(): the application's own configuration file.
namespace Microsoft.Practices.EnterpriseLibrary.Common.Configuration
{
    public static class ConfigurationSourceFactory
    {
        /// <summary>The configuration source of the running application (app.config / web.config).</summary>
        public static IConfigurationSource Create()
        {
            return new SystemConfigurationSource();
        }
    }
}
