/*
 * Runs the embedded script UpdateAssignmentCost.sql when this migration is applied. The CPCode tag
 * lets a runner include or skip it when filtering migrations by tag.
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
    [Migration(20210909113621390)]
    public class m20210909113621390CPCode_CPC_2021_00633 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("UpdateAssignmentCost.sql");
        }
    }
}
