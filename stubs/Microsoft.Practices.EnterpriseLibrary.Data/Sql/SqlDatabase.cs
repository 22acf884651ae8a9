// Stand-in for Enterprise Library's SqlDatabase (Data assembly): Database over System.Data.SqlClient.
// The suite builds it from the decrypted SQLSettings connection string (004 CPUtilities.CreateDatabase).
using System.Data.SqlClient;

namespace Microsoft.Practices.EnterpriseLibrary.Data.Sql
{
    public class SqlDatabase : Database
    {
        public SqlDatabase(string connectionString)
            : base(connectionString, SqlClientFactory.Instance)
        {
        }

        /// <summary>SQL Server parameters carry '@': "NewStatus" and "@NewStatus" name the same one.</summary>
        protected override string BuildParameterName(string name)
        {
            if (string.IsNullOrEmpty(name) || name[0] == '@') return name;
            return "@" + name;
        }
    }
}
