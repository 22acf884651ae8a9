/*
 * Runs the embedded script Invoice_UpdateCommitNumber.sql when migrating up; Down throws
 * NotImplementedException, so this migration cannot be rolled back.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(2021_12_21_11_59_09_290)]
    public class m20211221115909290CPCode_CPC_2021_00876 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            this.Execute.EmbeddedScript("Invoice_UpdateCommitNumber.sql");
        }
    }
}
