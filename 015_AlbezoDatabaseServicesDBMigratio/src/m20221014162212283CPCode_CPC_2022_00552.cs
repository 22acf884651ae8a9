/*
 * Runs the embedded script CopyProject.sql when this migration is applied. The name must match a
 * resource embedded in the migration assembly.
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
    [Migration(20221014162212283)]
    public class m20221014162212283CPCode_CPC_2022_00552 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("CopyProject.sql");
        }
    }
}
