/*
 * Runs the embedded GetCustomerSummary script on upgrade. The same script runs again in the later
 * migration 20210611133404870.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20210604180015027)]
    public class m20210604180015027CPCode_VueJSMigration : Migration
    {

        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.EmbeddedScript("GetCustomerSummary.sql");
        }
    }
}
