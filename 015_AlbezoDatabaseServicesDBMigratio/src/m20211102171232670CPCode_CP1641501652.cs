/*
 * Runs the embedded script AccessCheck_Invoice.sql when migrating up; Down throws
 * NotImplementedException, so this migration cannot be rolled back.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(2021_11_02_17_12_32_670)]
    public class m20211102171232670CPCode_CP1641501652 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            this.Execute.EmbeddedScript("AccessCheck_Invoice.sql");
        }
    }
}
