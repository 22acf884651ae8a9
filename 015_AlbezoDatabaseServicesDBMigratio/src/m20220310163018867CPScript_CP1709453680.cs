/*
 * Adds a StatusOrder column to InvoiceStatus and fills it with a fixed position for each of eleven
 * status codes, which gives the statuses an explicit sort order.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// 22.0.51.0
    /// Retaining the ability to order Invoice Statuses
    /// </summary>
    [Migration(020220310163018867, TransactionBehavior.Default)]
    [Tags("CPScript")]
    public class m20220310163018867CPScript_CP1709453680 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // GO ends the batch that adds the column, so the UPDATEs compile against it. The
            // default gives existing rows 0, so D and any code not listed stay at 0, the listed
            // codes take 1 to 9, and DC gets 255, the TINYINT maximum, so it sorts after all of
            // them.
            Execute.Sql(@"
ALTER TABLE InvoiceStatus 
ADD StatusOrder TINYINT NOT NULL 
CONSTRAINT DF_InvoiceStatus_StatusOrder DEFAULT(0)
GO

UPDATE InvoiceStatus SET StatusOrder = 0 WHERE Code = 'D';
UPDATE InvoiceStatus SET StatusOrder = 1 WHERE Code = 'PA';
UPDATE InvoiceStatus SET StatusOrder = 2 WHERE Code = 'P2A';
UPDATE InvoiceStatus SET StatusOrder = 3 WHERE Code = 'A';
UPDATE InvoiceStatus SET StatusOrder = 4 WHERE Code = 'C';
UPDATE InvoiceStatus SET StatusOrder = 5 WHERE Code = 'S';
UPDATE InvoiceStatus SET StatusOrder = 6 WHERE Code = 'PP';
UPDATE InvoiceStatus SET StatusOrder = 7 WHERE Code = 'P';
UPDATE InvoiceStatus SET StatusOrder = 8 WHERE Code = 'CR';
UPDATE InvoiceStatus SET StatusOrder = 9 WHERE Code = 'X';
UPDATE InvoiceStatus SET StatusOrder = 255 WHERE Code = 'DC';
");
        }
    }
}
