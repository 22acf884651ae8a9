// Stand-in for Enterprise Library's DatabaseFactory (Data assembly): a database from a named entry of
// the configuration file's <connectionStrings> (002 MyContactEntity asks for "AlbezoConnection").
using System.Configuration;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Microsoft.Practices.EnterpriseLibrary.Data
{
    public static class DatabaseFactory
    {
        public static Database CreateDatabase(string name)
        {
            ConnectionStringSettings settings = ConfigurationManager.ConnectionStrings[name];
            if (settings == null || string.IsNullOrEmpty(settings.ConnectionString))
            {
                throw new ConfigurationErrorsException($"The connection string \"{name}\" is not in the configuration file.");
            }

            if (!string.IsNullOrEmpty(settings.ProviderName) && settings.ProviderName != "System.Data.SqlClient")
            {
                throw new ConfigurationErrorsException($"The connection string \"{name}\" names the provider \"{settings.ProviderName}\"; only System.Data.SqlClient is supported.");
            }

            return new SqlDatabase(settings.ConnectionString);
        }
    }
}
