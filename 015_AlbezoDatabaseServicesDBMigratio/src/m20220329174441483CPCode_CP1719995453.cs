/*
 * Runs the embedded PopulateTaskProjectInfo.sql script as the only Up step; Down throws
 * NotSupportedException, so the migration cannot be rolled back.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(020220329174441483, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220329174441483CPCode_CP1719995453 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("PopulateTaskProjectInfo.sql");
        }
    }
}
