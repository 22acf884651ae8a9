/*
 * Runs the embedded scripts GetProjectFixedFeeRatio.sql and then GetProjectSummary.sql, in that
 * order, when migrating up; Down throws NotImplementedException, so rollback fails.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(2021_12_20_21_02_07_747)]
    public class m20211220210207747CPCode_CPE_2021_00367 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            this.Execute.EmbeddedScript("GetProjectFixedFeeRatio.sql");
            this.Execute.EmbeddedScript("GetProjectSummary.sql");
        }
    }
}
