/*
 * Runs the embedded scripts ~Tasks.sql and then ~PPW_LoadTasks.sql, in that order, when migrating
 * up; Down throws NotImplementedException, so rollback fails.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(2022_01_12_14_41_18_440)]
    public class m20220112144118440CPCode_CPE_2022_00016 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            this.Execute.EmbeddedScript("~Tasks.sql");
            this.Execute.EmbeddedScript("~PPW_LoadTasks.sql");
        }
    }
}
