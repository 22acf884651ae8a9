/*
 * Reapplies the embedded GetResourceSummary.sql script as this migration's single Up step; a down
 * migration that reaches this version fails with NotSupportedException.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(20220422124259467, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220422124259467CPCode_CP1732879035 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("GetResourceSummary.sql");
        }
    }
}
