/*
 * Runs the embedded script PPW_UnlockTasks.sql when migrating up; Down throws
 * NotImplementedException, so this migration cannot be rolled back.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(2021_12_08_12_14_19_127)]
    public class m20211208121419127CPCode_CPE_2021_00351 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            this.Execute.EmbeddedScript("PPW_UnlockTasks.sql");
        }
    }
}
