/*
 * Defines one FluentMigrator migration that runs the page-content template filled for entry 66525.
 * At version suffix 892 it runs between E66544 (891) and E66527 (893), which are defined in
 * another file.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    [Migration(20210824170029892, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66525 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66525", "USA", "9", "N'Originating request:'", "null", "Request > General card > field label"));
        }
    }
}
