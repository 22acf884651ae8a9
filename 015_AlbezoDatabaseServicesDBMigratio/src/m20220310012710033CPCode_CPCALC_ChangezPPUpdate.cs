/*
 * Runs the embedded CPCALC_ChangezPPValue.sql script; its version number orders it before the
 * migration whose zPP-Calc formula executes CPCALC_ChangezPPValue.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// 22.0.51.0
    /// zPP-Value calculation Update
    /// </summary>
    [Migration(20220310012710033, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220310012710033CPCode_CPCALC_ChangezPPUpdate : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("CPCALC_ChangezPPValue.sql");
        }
    }
}
