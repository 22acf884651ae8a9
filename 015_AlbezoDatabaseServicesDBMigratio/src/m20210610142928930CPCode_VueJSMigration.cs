/*
 * Runs one embedded SQL script on upgrade. Down is empty, so rolling back reverses nothing.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20210610142928930)]
    public class m20210610142928930CPCode_VueJSMigration : Migration
    {

        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.EmbeddedScript("~BGT_GetSummaryWorkSheet.sql");
        }
    }
}
