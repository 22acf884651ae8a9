using FluentMigrator;
using System.Reflection;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// This version cleans the database (DROP ALL procedures, functions, Triggers etc) 
    /// and set ups the ccdCore and CPTempDB databases. 
    /// Post migrartions 9700x assume that the DBM_SetupCPTempDB exists.
    /// Dropping DBM_SetupCPTempDB in a down() will throw an exception since it removes the DBM SPs they are no longer available for executing further migrations (records in the VersionInfo are not removed)
    /// </summary>
    [Tags("PostMigration")]
    [PostMigration(97000, TransactionBehavior.None)]
    public class mPost97000_SetupCPTempDB : Migration
    {
        public mPost97000_SetupCPTempDB()
        {
        }

        public override void Down()
        {
        }

        public override void Up()
        {
            var executingAssemblyVersionAttribute = (AssemblyFileVersionAttribute)Assembly.GetExecutingAssembly().GetCustomAttribute(typeof(AssemblyFileVersionAttribute));
            // The file version of this assembly is passed to DBM_SetupCPTempDB. No transaction
            // wraps this step, because the attribute sets TransactionBehavior.None.
            // @DataPreservation is 0x1 here, so migration 97500 can carry the saved work tables
            // across.
            Execute.Sql($"EXEC DBM_SetupCPTempDB @Version='{executingAssemblyVersionAttribute.Version}', @DataPreservation = 0x1 ");
        }
    }
}
