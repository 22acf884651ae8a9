/*
 * Runs the embedded script Opp_GetSummaryWorkSheet.sql when this migration is applied. A filter on
 * the CPCode tag can select it together with similar migrations.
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
    [Migration(20221014164734990)]
    public class m20221014164734990CPCode_CP1820313999 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("Opp_GetSummaryWorkSheet.sql");
        }
    }
}
