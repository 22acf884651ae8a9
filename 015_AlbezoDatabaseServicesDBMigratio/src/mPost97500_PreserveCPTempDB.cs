using Albezo.BusinessServices.Project;
using Albezo.CommonServices;
using Albezo.CommonServices.DataAccess;
using FluentMigrator;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Transactions;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// The temp DB was cleaned in Post migration 97000 (DROP ALL SPS, FUNCTIONS etc) and their creation deferred to this migration.
    /// This migration needs (at the very least) the ccdCore and CPTempDB database to work.
    /// The srtucture objects stored in CPTempDB are preserved and recreated to avoid unexpected end-users interventions when the migration does not end successfuly.
    /// The Merge and StagingData objects have mandatory structure in CPTempDB and must be recreated at the end of the migrations 
    /// Datapreservation for these procedures means running their associated PrepareDBStructure()
    /// </summary>
    [Tags("PostMigration")]
    [PostMigration(97500)]
    public class mPost97500_PreserveCPTempDB : Migration
    {
        public mPost97500_PreserveCPTempDB()
        {
        }

        private const string DbSeed = "{B4059754-D32C-11D2-9AE7-006008A4D883}";

        public override void Down()
        {
        }

        public override void Up()
        {
            var sbConsole = new System.Text.StringBuilder(20000);
            string CPTempDB = string.Empty;
            var tables = new List<Tuple<string, string>>();
            string dbOnlyUseDB = string.Empty;
            string encryptedConnection = string.Empty;

            var executingAssemblyVersionAttribute = (AssemblyFileVersionAttribute)Assembly.GetExecutingAssembly().GetCustomAttribute(typeof(AssemblyFileVersionAttribute));

            //Get Database name and Temp Database Name
            using (var crypto = new Albezo.CommonServices.Crypto())
            {
                // The key comes from the fixed DbSeed. The connection string is encrypted with it
                // so that DBAccess and the SQLSettings app setting hold the same encrypted value.
                crypto.GenerateKey(DbSeed);
                encryptedConnection = crypto.Encrypt(ConnectionString); 
            }
            using (var dba = new DBAccess(encryptedConnection, "SqlClient") )
            {
                // If ServerSettings.CPTempDB is empty or NULL, the name defaults to the current
                // database plus "_CPTempDB", bracket-quoted. With several rows, the last one read
                // wins.
                using (var dr = dba.ExecuteReader("SELECT QUOTENAME(CASE WHEN LEN(ISNULL(CPTempDB, '')) = 0 THEN DB_NAME()+'_CPTempDB' ELSE CPTempDB END), DB_NAME() FROM ServerSettings WITH (NOLOCK)",null, CommandType.Text, CommandBehavior.CloseConnection))
                    while (dr.Read())
                    {
                        CPTempDB = dr[0].ToString();
                        dr[1].ToString();
                    }

                // This prefix goes before every batch below so it runs inside the temp database.
                // XACT_ABORT makes any runtime error abort the batch.
                dbOnlyUseDB = "USE " + CPTempDB + ";SET XACT_ABORT ON;"; 
                // Only non-dbo tables whose names start with "~" are picked up. Removing
                // "_CpUpgrade" makes a table left renamed by an interrupted earlier run map back
                // to its base name.
                using (var dr = dba.ExecuteReader(dbOnlyUseDB + @"SELECT DISTINCT SCHEMA_NAME(t.schema_id) AS [schema], REPLACE(t.Name, '_CpUpgrade','') FROM sys.tables t WITH (NOLOCK) WHERE t.schema_id != schema_id('dbo') AND Name LIKE '~%' ORDER BY 1, 2", null, CommandType.Text, CommandBehavior.CloseConnection))
                    while (dr.Read())
                        tables.Add(Tuple.Create(dr[0].ToString(), dr[1].ToString()));
                // Returning early leaves the app config unchanged and writes no VersionHistory
                // row.
                if (tables.Count == 0) return; //nothing to preserve, aborting the post migration.

            }

            //After DBM_SetupCPTempDB, the connection string is the one of CP, update them to use CPTempDB
            var config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            var settings = config.AppSettings.Settings;

            // The encrypted connection is written to the exe config and the section is refreshed.
            // This is needed because the parameterless DBAccess below reads SQLSettings/Provider
            // from there.
            if (config.AppSettings.Settings.AllKeys.Contains("SQLSettings"))
                settings["SQLSettings"].Value = encryptedConnection;
            else
                settings.Add("SQLSettings", encryptedConnection);
            if (config.AppSettings.Settings.AllKeys.Contains("Provider"))
                settings["Provider"].Value = "SqlClient";
            else
                settings.Add("Provider", "SqlClient");
            config.Save(ConfigurationSaveMode.Modified);
            ConfigurationManager.RefreshSection("appSettings");

            //Actual preservation of the objects
            using (TransactionScope scope = new TransactionScope(TransactionScopeOption.Required))
            {
                using (var dba = new DBAccess() )
                {
                    // For each table, its child objects (constraints and similar) are renamed with
                    // the _CpUpgrade suffix first, then the table itself. This frees the original
                    // names so the objects can be recreated.
                    foreach (Tuple<string, string> tableName in tables)
                    {
                        sbConsole.Clear();
                        sbConsole.AppendLine(dbOnlyUseDB);

                        //1st step is rename all constraint
                        using (var dr = dba.ExecuteReader(dbOnlyUseDB + " IF object_id('[" + tableName.Item1 + "].[" + tableName.Item2 + @"]') IS NOT NULL
                                        SELECT 'EXEC sp_rename ''' + QUOTENAME(s.name)+ '.'+ QUOTENAME(o.Name) + ''','''+ o.Name + '_CpUpgrade'';'+CHAR(13)+CHAR(10)
                                        FROM sys.objects o  WITH (NOLOCK) INNER JOIN sys.schemas s  WITH (NOLOCK) ON s.schema_id = o.schema_id 
                                        WHERE o.parent_object_id= object_id('[" + tableName.Item1 + "].[" + tableName.Item2 + @"]')
                                        ", null, CommandType.Text, CommandBehavior.CloseConnection))
                            while (dr.Read())
                                sbConsole.AppendLine(dr[0].ToString());

                        //then rename the table
                        sbConsole.AppendLine("IF object_id('[" + tableName.Item1 + "].[" + tableName.Item2 + "]') IS NOT NULL ");
                        sbConsole.AppendLine("EXEC sp_rename '[" + tableName.Item1 + "].[" + tableName.Item2 + "]', '" + tableName.Item2 + "_CpUpgrade'");

                        System.Console.WriteLine(sbConsole.ToString());
                        dba.ExecuteNonQuery(sbConsole.ToString());
                    }
                }

                // Each schema name is expected to be two GUIDs joined by "_". Guid.Parse throws on
                // any other form and the scope then rolls back. PrepareEnvironment recreates empty
                // tables under the original names.
                foreach (var byschema in tables.GroupBy(u => u.Item1).Select(tab => new { schemaid = tab.Key.Split('_') }) )  
                    new ProjectEnvironmentPreparer().PrepareEnvironment(Guid.Parse(byschema.schemaid[0]), Guid.Parse(byschema.schemaid[1])); // Re-create the non-tables objects (storing data) - and re-create tables too !

                using (var dba = new DBAccess())
                {
                    foreach (Tuple<string, string> tableName in tables)
                    {
                        sbConsole.Clear();
                        var columns = string.Empty;
                        bool hasIdentity = false;
                        // Columns are taken from the backup copy in column_id order and the same
                        // list is used for both INSERT and SELECT. A column that was removed from
                        // the new table makes the insert fail.
                        using (var dr = dba.ExecuteReader(dbOnlyUseDB + @"SELECT QUOTENAME(name), c.is_identity FROM sys.columns c WITH (NOLOCK) WHERE object_id= object_id('[" + tableName.Item1 + "].[" + tableName.Item2 + @"_CpUpgrade]')   
ORDER BY column_id", null, CommandType.Text, CommandBehavior.CloseConnection))
                            while (dr.Read())
                            {
                                columns = columns + dr[0].ToString() + ",";
                                // If any column is an identity, IDENTITY_INSERT must be ON so the
                                // saved key values are kept.
                                hasIdentity = hasIdentity || dr.GetBoolean(1);
                            }
                        //obtains list of columns for both target and destination tables (based the source, because the target can be changed between versions, this is a per-version post-migration so this is ok)
                        columns = columns.TrimEnd(',');

                        //Change CPTempDB to the target DB, copy the data that did not changed its structure between versions and drop the backup table
                        sbConsole.Clear();
                        sbConsole.AppendLine(dbOnlyUseDB);
                        // If the table was not recreated, the data is not copied, but the backup
                        // is still dropped.
                        sbConsole.AppendLine("IF OBJECT_ID('[" + tableName.Item1 + "].[" + tableName.Item2 + "]') IS NOT NULL BEGIN " );
                        sbConsole.AppendLine(hasIdentity ? "SET IDENTITY_INSERT [" + tableName.Item1 + "].[" + tableName.Item2 + "] ON" : string.Empty);
                        sbConsole.AppendLine("INSERT [" + tableName.Item1 + "].[" + tableName.Item2 + "] (" + columns + ")");
                        sbConsole.AppendLine("SELECT " + columns + " FROM [" + tableName.Item1 + "].[" + tableName.Item2 + "_CpUpgrade] WITH (NOLOCK);");
                        sbConsole.AppendLine(hasIdentity ? "SET IDENTITY_INSERT [" + tableName.Item1 + "].[" + tableName.Item2 + "] OFF" : string.Empty);
                        sbConsole.AppendLine("END");
                        sbConsole.AppendLine("DROP TABLE [" + tableName.Item1 + "].[" + tableName.Item2 + "_CpUpgrade]");

                        System.Console.WriteLine(sbConsole.ToString());
                        dba.ExecuteNonQuery(sbConsole.ToString());
                    }
                    // This row is written only after every table has been copied, inside the same
                    // transaction scope.
                    dba.ExecuteNonQuery("INSERT INTO VersionHistory SELECT 'CPTempdb data (" + CPTempDB + ") has been preserved successfully.', GETDATE(), 'SPID='+CAST(@@SPID AS sysname)+'   Login Name='+SYSTEM_USER+'   From Workstation='+HOST_NAME(), '" + executingAssemblyVersionAttribute.Version + "', NEWID()");

                }
                // Without Complete, disposing the scope rolls back all the renames, copies and the
                // history row.
                scope.Complete();
            }

        }
    }
}
