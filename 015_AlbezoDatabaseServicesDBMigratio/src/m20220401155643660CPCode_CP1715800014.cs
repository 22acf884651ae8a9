/*
 * Applies two embedded scripts in order, GetResourcesRates.sql first and
 * CalculateResourcesMargin.sql second, within one migration whose rollback throws.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(020220401155643660, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220401155643660CPCode_CP1715800014 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("GetResourcesRates.sql");
            Execute.EmbeddedScript("CalculateResourcesMargin.sql");
        }
    }
}
