/*
 * Runs the embedded GetTimesheetTasks.sql script again; the first migration shown runs the same
 * resource, and both read its current embedded content.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(20220531152935650, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220531152935650CPCode_CP1749944827 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("GetTimesheetTasks.sql");
        }
    }
}
