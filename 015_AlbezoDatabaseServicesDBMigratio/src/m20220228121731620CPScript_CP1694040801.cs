/*
 * Registers one TableAbbrev row that maps the abbreviation CRN to the CreditNotes table, together
 * with its link, profile and edit page paths.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// 22.0.51.0
    /// R22.0.2 Quier Enquiry Page should have a report label for credit Note
    /// </summary>
    [Migration(20220228121731620, TransactionBehavior.Default)]
    [Tags("CPScript")]
    public class m20220228121731620CPScript_CP1694040801 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // This single-row insert uses literal values and does not check for an existing CRN
            // row, so it relies on the migration version table to run only once.
            Execute.Sql(@"
INSERT INTO TableAbbrev (
        Abbreviation,
        TableName,
        LinkUrl,
        MultiLevelEntity,
        BrowsersSupported,
        ProfileUrl,
        EditUrl)
VALUES ('CRN',
        'CreditNotes',
        '/core/Treeviews/LoadInvoicePage.aspx?sno&rid&ui&loadfor=open&cptype=credit&creditnoteid=',
        0,
        'E',
        '/core/Treeviews/LoadInvoicePage.aspx',
        '/Finance/CreditNote/dcCreditNote.aspx');
");
        }
    }
}
