/*
 * Runs the embedded script daBudgetRevision_Insert.sql when this migration is applied. The name
 * must match a resource embedded in the migration assembly.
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
    [Migration(20211025160558230)]
    public class m20211025160558230CPCode_CPE_2021_00277 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("daBudgetRevision_Insert.sql");
        }
    }
}
