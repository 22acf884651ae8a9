/*
 * Clears the URL of every SectionItem row keyed MOPENCALLS and sets its Route to 'Requests', turns
 * CloseNavDrawer on and sets RenderTarget to 1.
 */
using FluentMigrator;
namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(20220214162448600)]
    public class m20220214162448600CPScript_CP1694035434 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(@"
UPDATE SectionItem
  SET 
      URL = NULL, 
      Route = 'Requests', 
      CloseNavDrawer = 0x1, 
      RenderTarget = 1
WHERE SectionItemKey = 'MOPENCALLS';
");
        }
    }
}
