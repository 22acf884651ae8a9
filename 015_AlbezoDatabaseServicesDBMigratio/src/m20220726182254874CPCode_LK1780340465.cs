/*
 * Runs the embedded script FT_GetAccessibleTeamFoldersbyEntityType.sql when this migration is
 * applied. The name must match a resource embedded in the migration assembly.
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
    [Migration(20220726182254874)]
    public class m20220726182254874CPCode_LK1780340465 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("FT_GetAccessibleTeamFoldersbyEntityType.sql");
        }
    }
}
