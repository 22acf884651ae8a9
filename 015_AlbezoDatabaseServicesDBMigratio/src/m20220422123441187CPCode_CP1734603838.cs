/*
 * Reapplies the embedded GetCustomerSummary.sql script as this migration's single Up step; a down
 * migration that reaches this version fails with NotSupportedException.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(20220422123441187, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220422123441187CPCode_CP1734603838 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("GetCustomerSummary.sql");
        }
    }
}
