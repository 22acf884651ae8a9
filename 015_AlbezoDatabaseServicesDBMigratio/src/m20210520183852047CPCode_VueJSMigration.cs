/*
 * Applies one embedded SQL script when FluentMigrator upgrades the database. Down is empty, so
 * rolling back this version changes nothing.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20210520183852047)]
    public class m20210520183852047CPCode_VueJSMigration : Migration
    {

        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.EmbeddedScript("daEngagementEdit_GetPK.sql");
        }
    }
}
