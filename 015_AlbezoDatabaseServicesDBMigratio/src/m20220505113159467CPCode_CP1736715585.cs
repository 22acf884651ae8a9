/*
 * Runs the embedded TIU_TaskAssignment.sql script again after an earlier migration already ran it;
 * both runs read the resource from the current assembly.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(20220505113159467, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220505113159467CPCode_CP1736715585 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("TIU_TaskAssignment.sql");
        }
    }
}
