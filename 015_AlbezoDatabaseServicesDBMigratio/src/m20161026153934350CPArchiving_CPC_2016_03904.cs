/*
 * Runs an archiving database's embedded SQL scripts, the listed ones first. Up queues a guard that
 * raises an error when ServerSettings.IsArcDB is 0. It then runs the scripts named in an embedded
 * list, in list order, and then each other embedded .sql resource. Last, it calls
 * csp_grantcpaccess and DBM_EnableSqlDependency. The migration runs without a transaction, and
 * Down throws.
 */
using System.Reflection;
using System.Text;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;

    [Tags("CPArchiving")]
    [Migration(2016_10_26_15_39_34_350, TransactionBehavior.None)]
    public class m20161026153934350CPArchiving_CPC_2016_03904 : FluentMigrator.Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            this.Execute.Sql("IF (SELECT IsArcDB FROM ServerSettings) = 0x0 RAISERROR('This is not a valid archiving database!', 16, 1)");

            Assembly assembly = this.GetType().Assembly;

            var sortedScriptsFilepaths = new List<string>();
            using (Stream stream = assembly.GetManifestResourceStream("Albezo.DatabaseServices.DBMigrations.Templates.ViewFunctionDependencyList.txt"))
            {
                if (stream == null)
                {
                    // With no dependency list, Up stops here, so only the guard is queued and no
                    // script, grant or dependency call runs.
                    return;
                }

                using (var reader = new StreamReader(stream, Encoding.Default))
                {
                    string currentLine;
                    while ((currentLine = reader.ReadLine()) != null)
                    {
                        sortedScriptsFilepaths.Add(currentLine);
                    }
                }
            }

            foreach (string resource in sortedScriptsFilepaths)
            {
                this.Execute.EmbeddedScript(resource);
            }

            // Reduces each resource name to its last segment plus .sql; for example,
            // Albezo.DatabaseServices.DBMigrations.Templates.Foo.sql becomes Foo.sql.
            var allRes = (from resourceName in assembly.GetManifestResourceNames()
                          where resourceName.ToLower().EndsWith(".sql")
                          select resourceName.Split('.') into parts
                          select string.Format("{0}.sql", parts[parts.Length - 2])).ToList();

            // Except is case-sensitive and drops duplicates, so a listed script is skipped here
            // only when its list line matches this short form exactly.
            var newSorted = (from item in allRes select item).Except(sortedScriptsFilepaths);

            foreach (string resource in newSorted)
            {
                this.Execute.EmbeddedScript(resource);
            }

            this.Execute.Sql("EXEC csp_grantcpaccess 'CPAccess'; EXEC DBM_EnableSqlDependency");
        }
    }
}
