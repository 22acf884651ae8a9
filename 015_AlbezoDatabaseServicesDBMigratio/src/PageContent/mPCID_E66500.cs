/*
 * Defines one FluentMigrator migration whose Up formats MigrationHelper.PageContentTemplate with
 * the values for text entry 66500 and runs the result through Execute.Sql at version
 * 20210825150022445.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    [Migration(20210825150022445, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66500 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66500", "USA", "24", "N'Update history'", "null", "Request > Actions menu options"));
        }
    }
}
