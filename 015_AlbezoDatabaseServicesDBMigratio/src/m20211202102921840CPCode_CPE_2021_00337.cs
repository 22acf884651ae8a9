/*
 * Runs the embedded script FT_WFResolveResources.sql when this migration is applied. A filter on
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
    [Migration(20211202102921840)]
    public class m20211202102921840CPCode_CPE_2021_00337 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("FT_WFResolveResources.sql");
        }
    }
}
