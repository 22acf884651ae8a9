/*
 * Sets the stored ComponentVersion of two OpenSourceComponent rows chosen by fixed ComponentId
 * values. An id with no matching row is simply skipped, since an UPDATE that matches nothing
 * raises no error.
 */
using FluentMigrator;
namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(20220216121649290)]
    public class m20220216121649290CPScript_OpenSourceDisclosureUpdate : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(@"
UPDATE OpenSourceComponent SET ComponentVersion = '3.21.0' WHERE ComponentId = 'B8BF893D-25FA-4625-8E32-10F4D9D4251C';
UPDATE OpenSourceComponent SET ComponentVersion = '2.6.3' WHERE ComponentId = 'DE2CDF96-2938-4FD4-9C8D-ECA454080168';
");
        }
    }
}
