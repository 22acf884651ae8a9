/*
 * Runs the embedded TIU_EAudit_Tasks.sql script as the migration's only step; Down throws, so the
 * migration cannot be reversed.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(020220315111451657, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220315111451657CPCode_TIU_EAudit_Tasks : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("TIU_EAudit_Tasks.sql");
        }
    }
}
