/*
 * Runs the embedded script CopyTimeBookingWithinPeriod.sql when this migration is applied. The
 * name must match a resource embedded in the migration assembly.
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
    [Migration(20221012144109793)]
    public class m20221012144109793CPCode_CP1747860801 : Migration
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
