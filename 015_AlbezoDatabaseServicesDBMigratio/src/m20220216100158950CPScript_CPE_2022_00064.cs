/*
 * Changes two quantity columns to NUMERIC(11, 4). Down throws NotImplementedException.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(20220216100158950)]
    public class m20220216100158950CPScript_CPE_2022_00064 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // NUMERIC(11, 4) keeps four decimal places and at most seven integer digits, so the
            // largest value is 9999999.9999. GO acts as a batch separator.
            Execute.Sql(@"
ALTER TABLE Expense ALTER COLUMN InvoicedQuantity NUMERIC(11, 4);
ALTER TABLE InvoicedExpenses ALTER COLUMN Quantity NUMERIC(11, 4);
GO
");
        }
    }
}
