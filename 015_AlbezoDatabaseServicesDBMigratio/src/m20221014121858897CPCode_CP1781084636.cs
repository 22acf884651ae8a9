/*
 * Runs the embedded script daRequestEdit_getPK.sql when this migration is applied. The CPCode tag
 * groups it with the other migrations that run embedded scripts.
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
    [Migration(20221014121858897)]
    public class m20221014121858897CPCode_CP1781084636 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("daRequestEdit_getPK.sql");
        }
    }
}
