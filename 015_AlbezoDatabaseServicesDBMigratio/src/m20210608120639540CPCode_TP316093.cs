/*
 * Runs three embedded SQL scripts on upgrade, in the order written. Down is empty, so rolling back
 * reverts nothing.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// FluentMigrator applies migrations in ascending order of this number.
    /// </summary>
    [Tags("CPCode")]
    [Migration(20210608120639540)]
    public class m20210608120639540CPCode_TP316093 : Migration
    {

        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.EmbeddedScript("FT_WFResourceReminderResolveDelegates.sql");
            Execute.EmbeddedScript("FT_WFResourceReminderResolveUDFDelegates.sql");
            Execute.EmbeddedScript("FT_WFResourceReminders.sql");
        }
    }
}
