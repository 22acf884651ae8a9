/*
 * Reapplies two task-saving database scripts from embedded resources, CSLA_Task_SaveTasks.sql and
 * then SaveTaskAssignment.sql.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// 22.0.51.0
    /// </summary>
    [Migration(020220316184441073, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220316184441073CPCode_CPC_2022_00196 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // A later migration runs these same two resources again, along with six more.
            Execute.EmbeddedScript("CSLA_Task_SaveTasks.sql");
            Execute.EmbeddedScript("SaveTaskAssignment.sql");
        }
    }
}
