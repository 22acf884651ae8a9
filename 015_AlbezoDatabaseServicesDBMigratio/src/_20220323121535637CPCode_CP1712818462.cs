/*
 * Reapplies the timesheet-task database script from the embedded GetTimesheetTasks.sql resource,
 * and rolling it back is not supported.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// 22.0.51.0
    /// Update for GetTimesheetTasks core stored procedure
    /// </summary>
    [Migration(20220323121535637, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class _20220323121535637CPCode_CP1712818462 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // The script text is read from the assembly when the migration runs, so a later
            // migration that runs this same resource applies the same content.
            Execute.EmbeddedScript("GetTimesheetTasks.sql");
        }
    }
}
