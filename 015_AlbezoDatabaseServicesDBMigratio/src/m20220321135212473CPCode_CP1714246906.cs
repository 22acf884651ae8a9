/*
 * Runs eight embedded task and task-assignment scripts in the listed order, each one a separate
 * step of a single migration.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(020220321135212473, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220321135212473CPCode_CP1714246906 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // The first two repeat the previous migration's scripts, and a later migration runs
            // TIU_TaskAssignment.sql again; each run reads the resource as it is embedded in the
            // current assembly.
            Execute.EmbeddedScript("CSLA_Task_SaveTasks.sql");
            Execute.EmbeddedScript("SaveTaskAssignment.sql");
            Execute.EmbeddedScript("TIU_TaskAssignment.sql");
            Execute.EmbeddedScript("TI_TaskAssignmentStatusNotRequired.sql");
            Execute.EmbeddedScript("Tr_PND_TaskAssignment.sql");
            Execute.EmbeddedScript("TU_TaskAssignForecast.sql");
            Execute.EmbeddedScript("TIUD_TaskAssignment.sql");
            Execute.EmbeddedScript("TIUD_TaskAssignment_EntityChangesMonitor.sql");
        }
    }
}
