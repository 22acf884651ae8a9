/*
 * Runs the embedded SQL resource UpdateSystemDefaults.sql when the migration is applied; Down
 * throws, so this version cannot be rolled back.
 */
using FluentMigrator;
namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20220215004059363)]
    public class m20220215004059363CPCode_CP1685817912 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("UpdateSystemDefaults.sql");
        }
    }
}
