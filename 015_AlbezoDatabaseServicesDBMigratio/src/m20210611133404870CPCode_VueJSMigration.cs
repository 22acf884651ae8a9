/*
 * Runs the embedded GetCustomerSummary script again, after migration 20210604180015027 first ran
 * it. Down is empty.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20210611133404870)]
    public class m20210611133404870CPCode_VueJSMigration : Migration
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
