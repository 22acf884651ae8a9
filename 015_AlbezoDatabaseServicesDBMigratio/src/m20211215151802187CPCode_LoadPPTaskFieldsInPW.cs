/*
 * Runs the embedded scripts ~Tasks.sql and then PPW_LoadTasks.sql, in that order, when migrating
 * up; migrating down throws NotSupportedException.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20211215151802187, TransactionBehavior.Default)]
    public class m20211215151802187CPCode_LoadPPTaskFieldsInPW : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("~Tasks.sql");
            Execute.EmbeddedScript("~PPW_LoadTasks.sql");
        }
    }
}
