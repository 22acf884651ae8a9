/*
 * Runs two embedded scripts, F_AccessCheckInvoice_Edit.sql and then F_AccessCheck_Edit.sql, in
 * that order when this migration is applied. A failure in the first stops the second.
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
    [Migration(20221005154734752)]
    public class m20221005154734752CPCode_CP1805052822 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("F_AccessCheckInvoice_Edit.sql");
            Execute.EmbeddedScript("F_AccessCheck_Edit.sql");
        }
    }
}
