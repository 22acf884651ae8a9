/*
 * Runs the embedded script GetTimesheetTasks.sql when FluentMigrator applies this migration. The
 * CPCode tag marks it as one of the migrations that run embedded scripts.
 */
using System;
using FluentMigrator;
using System.Data.SqlClient;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// Adds a CPCode script to Albezo.
    /// </summary>
    [Tags("CPCode")]
    [Migration(20220830171358713)]
    public class m20220830171358713CPCode_CP1796999529 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("GetTimesheetTasks.sql");
        }
    }
}
