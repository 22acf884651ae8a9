/*
 * Runs the embedded script ResourceNonWorkingDaysWithDescription.sql when migrating up; Down
 * throws NotImplementedException, so this migration cannot be rolled back.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(2021_12_10_14_12_35_187)]
    public class m20211210141235187CPCode_CPE_2021_00360 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            this.Execute.EmbeddedScript("ResourceNonWorkingDaysWithDescription.sql");
        }
    }
}
