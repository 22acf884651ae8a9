/*
 * Runs the embedded script daRequestDemands_Get.sql when this migration is applied. The CPCode tag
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
    [Migration(20221011173946180)]
    public class m20221011173946180CPCode_CPC_2022_00545 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("daRequestDemands_Get.sql");
        }
    }
}
