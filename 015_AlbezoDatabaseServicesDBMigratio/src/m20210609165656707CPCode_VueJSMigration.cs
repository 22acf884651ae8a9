/*
 * Runs the embedded daEngagementEdit_GetPK script again under a later version; migration
 * 20210520183852047 also runs it. Down is empty.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20210609165656707)]
    public class m20210609165656707CPCode_VueJSMigration : Migration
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
