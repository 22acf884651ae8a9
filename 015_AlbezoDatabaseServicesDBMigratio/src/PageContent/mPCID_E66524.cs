/*
 * Defines one FluentMigrator migration that runs MigrationHelper.PageContentTemplate filled with
 * the values for text entry 66524. Its version, starting 20210714, is the smallest in these files,
 * so it runs first.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    [Migration(20210714110040966, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66524 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66524", "USA", "4", "N'Can be changed on request time'", "null", "Contract > Work locations card > enabled check box label"));
        }
    }
}
