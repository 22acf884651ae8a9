/*
 * Runs the embedded script AccessView_Project.sql when migrating up; Down throws
 * NotImplementedException, so this migration cannot be rolled back.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(2021_11_10_15_30_05_757)]
    public class m20211110153005757CPCode_CP1648791636 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            this.Execute.EmbeddedScript("AccessView_Project.sql");
        }
    }
}
