/*
 * Adds a non-null System bit column with a default of 0 to both IECategory and EmailNotification,
 * so every existing row starts with System set to 0.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(020220315113603980, TransactionBehavior.Default)]
    [Tags("CPScript")]
    public class m20220315113603980CPScript_CP_1704393070 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // The next migration by version sets System to 1 on selected rows of these tables.
            Execute.Sql(@"
ALTER TABLE IECategory
    ADD [System] BIT NOT NULL 
    CONSTRAINT DF_IECategory_System DEFAULT 0;
GO
--EmailNotification
ALTER TABLE EmailNotification
    ADD [System] BIT NOT NULL 
    CONSTRAINT DF_EmailNotification_System DEFAULT 0;

");
        }
    }
}
