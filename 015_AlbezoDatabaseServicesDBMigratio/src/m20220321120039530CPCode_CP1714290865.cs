/*
 * Runs the embedded daRequestEdit_GetPK.sql script as this migration's only Up step; reverting it
 * is not supported and throws.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(020220321120039530, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220321120039530CPCode_CP1714290865 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("daRequestEdit_GetPK.sql");
        }
    }
}
