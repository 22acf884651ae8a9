/*
 * Sets ImagePath to NULL on every SectionItem row, because the UPDATE has no WHERE clause; a rerun
 * changes nothing further, and Down throws.
 */
using FluentMigrator;
namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(20220216120648943)]
    public class m20220216120648943CPScript_CP1695914828 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(@"UPDATE SectionItem
  SET 
      ImagePath = NULL;
");
        }
    }
}
