/*
 * Runs the embedded script CreditNote_VerifyActionMenu.sql when this migration is applied. The
 * name must match a resource embedded in the migration assembly.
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
    [Migration(20220912154616963)]
    public class m20220912154616963CPCode_CP1712446928 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("CreditNote_VerifyActionMenu.sql");
        }
    }
}
