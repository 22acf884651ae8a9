/*
 * Runs two embedded scripts in sequence, DeleteStandardTimeByTimeId.sql and then
 * F_EarliestUnCertifiedDate.sql, as one forward-only migration.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// 22.0.52.0
    /// Add new functions to timesheet delete process and UE
    /// </summary>
    [Migration(20220505130605753, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220505130605753CPCode_CPC_2022_00305 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // If the first script throws, the exception ends Up and the second script does not
            // run.
            Execute.EmbeddedScript("DeleteStandardTimeByTimeId.sql");
            Execute.EmbeddedScript("F_EarliestUnCertifiedDate.sql");
        }
    }
}
