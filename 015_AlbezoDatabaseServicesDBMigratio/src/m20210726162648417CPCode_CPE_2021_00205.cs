/*
 * Runs five embedded SQL scripts one after another when FluentMigrator applies this migration.
 * FluentMigrator orders migrations by the version number in the Migration attribute.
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
    [Migration(20210726162648417)]
    public class m20210726162648417CPCode_CPE_2021_00205 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            // Each name must match a script embedded in the migration assembly. The scripts run in
            // the listed order, so a later one may rely on what an earlier one created.
            Execute.EmbeddedScript("CheckProjectTeamRequest.sql");
            Execute.EmbeddedScript("BalanceProjectTeamDemand.sql");
            Execute.EmbeddedScript("WFCALC_Approve.sql");
            Execute.EmbeddedScript("WFCALC_Assign.sql");
            Execute.EmbeddedScript("~PPW_ValidateChanges.sql");
        }
    }
}
