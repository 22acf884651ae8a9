/*
 * Executes the embedded GetContractBillingInformation script on upgrade. Down is empty, so rolling
 * back this version changes nothing.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20210608183200793)]
    public class m20210608183200793CPCode_VueJSMigration : Migration
    {

        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.EmbeddedScript("GetContractBillingInformation.sql");
        }
    }
}
