/*
 * Runs the embedded script AccessCheck_Invoice.sql when this migration is applied. The CPCode tag
 * lets a tag-filtered run include or skip it.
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
    [Migration(20221019173321490)]
    public class m20221019173321490CPCode_CPE_2022_00299 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("AccessCheck_Invoice.sql");
        }
    }
}
