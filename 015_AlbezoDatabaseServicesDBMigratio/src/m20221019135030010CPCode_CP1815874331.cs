/*
 * Runs CopyTimeBookingWithinPeriod.sql, the same embedded script an earlier migration runs.
 * Embedded content is fixed at build time, so both run the same text.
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
    [Migration(20221019135030010)]
    public class m20221019135030010CPCode_CP1815874331 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("CopyTimeBookingWithinPeriod.sql");
        }
    }
}
