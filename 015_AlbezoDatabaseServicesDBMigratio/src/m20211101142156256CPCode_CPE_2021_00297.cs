/*
 * Runs the embedded scripts GetTimeById.sql and then daTimesheetEdit_GetPK.sql when migrating up;
 * Down throws NotImplementedException, so rollback fails.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(2021_11_01_14_21_56_256)]
    public class m20211101142156256CPCode_CPE_2021_00297 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            this.Execute.EmbeddedScript("GetTimeById.sql");
            this.Execute.EmbeddedScript("daTimesheetEdit_GetPK.sql");
        }
    }
}
