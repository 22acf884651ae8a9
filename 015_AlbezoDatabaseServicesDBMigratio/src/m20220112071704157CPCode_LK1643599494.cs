/*
 * Runs the embedded SQL script Cognos_FT_GetAllUDFsInUse.sql when migrating up; migrating down
 * throws NotSupportedException.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20220112071704157, TransactionBehavior.Default)]
    public class m20220112071704157CPCode_LK1643599494 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("Cognos_FT_GetAllUDFsInUse.sql");
        }
    }
}
