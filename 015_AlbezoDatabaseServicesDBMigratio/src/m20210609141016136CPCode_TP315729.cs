/*
 * Runs two embedded SQL scripts on upgrade, F_HasUnstatusedTask before F_HasLateTask. Down is
 * empty, so rolling back does nothing.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20210609141016136)]
    public class m20210609141016136CPCode_TP315729 : Migration
    {

        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.EmbeddedScript("F_HasUnstatusedTask.sql");
            Execute.EmbeddedScript("F_HasLateTask.sql");
        }
    }
}
