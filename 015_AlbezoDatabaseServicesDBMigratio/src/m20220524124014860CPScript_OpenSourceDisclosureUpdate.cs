/*
 * Updates the recorded version strings of four OpenSourceComponent rows by ComponentId; three of
 * these ids also appear in the earlier disclosure update, and the values set here replace those
 * when both migrations run.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// 22.0.52.0
    /// Update Open Source Disclosure
    /// </summary>
    [Migration(20220524124014860, TransactionBehavior.Default)]
    [Tags("CPScript")]
    public class m20220524124014860CPScript_OpenSourceDisclosureUpdate : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // Rows are matched only by id, so a missing id changes nothing and the later
            // statements still run.
            Execute.Sql(@"
UPDATE OpenSourceComponent SET ComponentVersion = '2.6.6' WHERE ComponentId = 'DE2CDF96-2938-4FD4-9C8D-ECA454080168';
UPDATE OpenSourceComponent SET ComponentVersion = '3.5.4' WHERE ComponentId = '720F3EFC-F53B-4083-B363-D87043CEC46C';
UPDATE OpenSourceComponent SET ComponentVersion = '3.22.7' WHERE ComponentId = 'B8BF893D-25FA-4625-8E32-10F4D9D4251C';
UPDATE OpenSourceComponent SET ComponentVersion = '6.7.96' WHERE ComponentId = '8D0EB0EF-F6D0-47E6-846E-F38FE1F81190';
");
        }
    }
}
