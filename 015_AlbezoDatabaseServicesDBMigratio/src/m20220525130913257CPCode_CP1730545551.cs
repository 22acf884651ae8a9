/*
 * Applies three embedded scripts in order: daResourceRequest_Insert.sql,
 * CheckTaskChanges_UpdateTask.sql and CleanDailyAllocationData.sql; if one throws, the rest do not
 * run.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(20220525130913257, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220525130913257CPCode_CP1730545551 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("daResourceRequest_Insert.sql");
            Execute.EmbeddedScript("CheckTaskChanges_UpdateTask.sql");
            Execute.EmbeddedScript("CleanDailyAllocationData.sql");
        }
    }
}
