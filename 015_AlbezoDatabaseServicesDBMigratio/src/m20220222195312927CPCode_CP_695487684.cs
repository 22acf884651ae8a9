/*
 * Runs the embedded SQL resource daRequestEdit_getPK.sql when applied; Down throws
 * NotImplementedException, so this version cannot be rolled back.
 */
using FluentMigrator;
namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20220222195312927)]
    public class m20220222195312927CPCode_CP_695487684 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("daRequestEdit_getPK.sql");
        }
    }
}
