/*
 * Runs the embedded script DBM_ChangeTriggerStatus.sql when this migration is applied. The CPCode
 * tag groups it with the other migrations that run embedded scripts.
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
    [Migration(20210922124335917)]
    public class m20210922124335917CPCode_CPC_2021_00687 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("DBM_ChangeTriggerStatus.sql");
        }
    }
}
