/*
 * Runs the same five embedded scripts as the migration with the lower version above, in the same
 * order.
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
    [Migration(20210917141938443)]
    public class m20210917141938443CPCode_CPE_2021_00205 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            // Embedded scripts are fixed into the assembly at build time, so both migrations run
            // the same current text of each script.
            Execute.EmbeddedScript("CheckProjectTeamRequest.sql");
            Execute.EmbeddedScript("BalanceProjectTeamDemand.sql");
            Execute.EmbeddedScript("WFCALC_Approve.sql");
            Execute.EmbeddedScript("WFCALC_Assign.sql");
            Execute.EmbeddedScript("~PPW_ValidateChanges.sql");
        }
    }
}
