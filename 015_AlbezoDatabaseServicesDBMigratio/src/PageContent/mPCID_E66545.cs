/*
 * Defines one FluentMigrator migration that formats MigrationHelper.PageContentTemplate with the
 * values for entry 66545, passing "23" as the fourth argument, and runs it through Execute.Sql at
 * version 20210830110029498.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    [Migration(20210830110029498, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66545 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66545", "USA", "23", "N'Request profile'", "null", "Request profile title"));
        }
    }
}
