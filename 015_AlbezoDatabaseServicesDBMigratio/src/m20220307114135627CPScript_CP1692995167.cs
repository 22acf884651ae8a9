/*
 * Points the MTIMESHEET section item at the Timesheet route in one UPDATE, clearing its URL fields
 * and stamping the update time and user.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// 22.0.51.0
    /// My timesheet links should be fixed/updated check description for more details
    /// </summary>
    [Migration(20220307114135627, TransactionBehavior.Default)]
    [Tags("CPScript")]
    public class m20220307114135627CPScript_CP1692995167 : Migration
    {
        public override void Down()
        {
            // Throwing here makes any down migration that reaches this version fail, instead of
            // skipping the reversal without notice.
            throw new System.NotSupportedException();
        }

        /// <summary>
        /// Update the DB.
        /// </summary>
        public override void Up()
        {
            // @Now is read once, so every column stamped by the statement gets the same time; if
            // no row has key MTIMESHEET, nothing changes and no error is raised.
            Execute.Sql(@"
DECLARE @Now DATETIME = GETDATE();
DECLARE @Admin UNIQUEIDENTIFIER = 'b4059754-d32c-11d2-9ae7-006008a4d883';

UPDATE SectionItem
    SET 
        CloseNavDrawer = 0x1,
        RenderTarget = 1,
        Route = 'Timesheet',
        TabletUri = NULL,
        URL = NULL,
        UpdatedOn = @Now,
        UpdatedBy = @Admin
WHERE SectionItemKey = 'MTIMESHEET';

");
        }
    }
}
