/*
 * Runs the embedded script AddOpportunityService.sql when migrating up; Down throws
 * NotImplementedException, so this migration cannot be rolled back.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(2021_12_22_14_20_25_060)]
    public class m20211222142025060CPCode_CPC_2021_00887 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            this.Execute.EmbeddedScript("AddOpportunityService.sql");
        }
    }
}
