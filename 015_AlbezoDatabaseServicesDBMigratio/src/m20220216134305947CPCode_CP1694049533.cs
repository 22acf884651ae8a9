/*
 * Queues two embedded SQL scripts that run in the listed order when the migration is applied:
 * TIU_EAudit_Tasks.sql first, then PPWUpdateTasksWBS.sql.
 */
using FluentMigrator;
namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20220216134305947)]
    public class m20220216134305947CPCode_CP1694049533 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("TIU_EAudit_Tasks.sql");
            Execute.EmbeddedScript("PPWUpdateTasksWBS.sql");
        }
    }
}
