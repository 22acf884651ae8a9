/*
 * Updates the recorded version strings of three OpenSourceComponent rows, each matched by its
 * ComponentId, and changes no other columns.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// 22.0.51.0
    /// Update Open Source Disclosure
    /// </summary>
    [Migration(20220309083542183, TransactionBehavior.Default)]
    [Tags("CPScript")]
    public class m20220309083542183CPScript_OpenSourceDisclosureUpdate : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // Each statement stands alone, so an id with no matching row changes nothing, raises
            // no error and does not stop the later updates.
            Execute.Sql(@"
UPDATE OpenSourceComponent SET ComponentVersion = '3.21.1' WHERE ComponentId = 'B8BF893D-25FA-4625-8E32-10F4D9D4251C';
UPDATE OpenSourceComponent SET ComponentVersion = '2.6.4' WHERE ComponentId = 'DE2CDF96-2938-4FD4-9C8D-ECA454080168';
UPDATE OpenSourceComponent SET ComponentVersion = '6.6.96' WHERE ComponentId = '8D0EB0EF-F6D0-47E6-846E-F38FE1F81190';
");
        }
    }
}
