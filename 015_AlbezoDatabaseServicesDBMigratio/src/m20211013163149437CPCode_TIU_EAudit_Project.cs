/*
 * Runs the embedded SQL resource TIU_EAudit_Project.sql as a CPCode-tagged migration, and Down
 * throws NotImplementedException, so it cannot be rolled back.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20211013163149437, TransactionBehavior.Default)]
    public class m20211013163149437CPCode_TIU_EAudit_Project : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("TIU_EAudit_Project.sql");
        }
    }
}
