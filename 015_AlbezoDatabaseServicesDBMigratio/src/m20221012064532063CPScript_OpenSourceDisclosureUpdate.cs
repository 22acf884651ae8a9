/*
 * Sets the recorded version string on three OpenSourceComponent rows, each picked by its fixed
 * ComponentId.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// Executes SQL Script as a Migration
    /// </summary>	
    [Tags("CPScript")]
    [Migration(20221012064532063)]
    public class m20221012064532063CPScript_OpenSourceDisclosureUpdate : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // An id with no matching row updates nothing and raises no error. A rerun writes the
            // same values again.
            Execute.Sql(@"
UPDATE OpenSourceComponent SET ComponentVersion = '2.6.11' WHERE ComponentId = 'DE2CDF96-2938-4FD4-9C8D-ECA454080168';
UPDATE OpenSourceComponent SET ComponentVersion = '2.7.13' WHERE ComponentId = '5248CE41-115E-40F2-A801-560A9C0762E1';
UPDATE OpenSourceComponent SET ComponentVersion = '3.25.5' WHERE ComponentId = 'B8BF893D-25FA-4625-8E32-10F4D9D4251C';
");
        }
    }
}
