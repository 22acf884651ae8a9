/*
 * Lists every attachment on the expenses billed by one undeleted invoice, with details of each
 * expense, its project and type, and the resource who incurred it. The joins run from invoice to
 * invoiced expenses to attachment mappings to the expense and file rows. An expense with two
 * attachments therefore gives two rows, and one with none gives no row. Mappings of both EXP and
 * RPT tags are included, told apart by EntityType. TotalAmount is UnitPrice times Quantity, e.g.
 * 25.00 × 3 = 75.00 in the expense's CurrencyCode.
 */
namespace Albezo.BusinessServices.Repositories.Expenses
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using Albezo.BusinessServices.WebEntities.Expenses;
    using Albezo.CommonServices.Framework;
    using Dapper;

    /// <summary>
    /// Repository for Retrieving Invoiced Attachments in a Project/Customer based on Invoice IDs.
    /// </summary>
    public class InvoicedExpensesAttachmentsRepository : IInvoicedExpensesAttachmentsRepository
    {
        /// <summary>
        /// The retrieval query.
        /// </summary>
        private const string RetrievalQuery = @"
SELECT i.InvoiceID,
       e.ExpenseId,
       e.ExpenseDate,
       eam.ExpenseAttachmentId AS AttacthmentId,
       e.ExpenseReportID,
       eam.ExpenseAttachmentId AttachmentId,
       eam.EntityType,
       eam.ExpenseId,
       ea.Attachment,
       ea.DESCRIPTION,
       ea.FileName,
       ea.FileExtension,
       ea.CreatedOn,
       ea.CreatedBy,
       ea.UpdatedOn,
       ea.UpdatedBy,
       rescb.FullName AS CreatedByName,
       resub.FullName AS UpdatedByName,
       p.Name AS ProjectName,
       et.DESCRIPTION AS ExpenseType,
       e.CurrencyCode,
       e.UnitPrice
         * e.Quantity AS TotalAmount,
       e.ResourceId AS ExpenseResourceId,
       res.Name AS ExpenseResourceName
FROM   Invoice i WITH (NOLOCK)
       INNER JOIN InvoicedExpenses ie WITH (NOLOCK)
         ON ie.InvoiceID = i.InvoiceID
       INNER JOIN ExpenseAttachmentMapping eam WITH (NOLOCK)
         ON eam.ExpenseId = ie.ExpenseId
       INNER JOIN Expense e WITH (NOLOCK)
         ON e.ExpenseId = eam.ExpenseId
       INNER JOIN ExpenseAttachment ea WITH (NOLOCK)
         ON eam.ExpenseAttachmentId = ea.ExpenseAttachmentId
       INNER JOIN Project p WITH (NOLOCK)
         ON p.ProjectId = e.ProjectId
       INNER JOIN ExpenseType et WITH (NOLOCK)
         ON et.ExpenseTypeId = e.ExpenseType
       LEFT JOIN Resources rescb WITH (NOLOCK)
         ON ea.CreatedBy = rescb.resourceid
       LEFT JOIN Resources resub WITH (NOLOCK)
         ON ea.UpdatedBy = resub.resourceid
       LEFT JOIN Resources res WITH (NOLOCK)
         ON e.ResourceId = res.resourceid
WHERE  i.InvoiceId = @InvoiceId
       AND i.Deleted = 0x0
        ";

        /// <summary>
        /// Gets the Expense Attachments DB record.
        /// </summary>
        /// <param name="invoiceId">The invoice ID.</param>
        /// <returns>Expense Attachment DTOs.</returns>
        public IEnumerable<InvoicedExpensesAttachmentsDTO> Get(Guid invoiceId)
        {
            var param = new
            {
                InvoiceId = invoiceId
            };

            // The read runs with any ambient transaction suppressed. ToList materializes the rows
            // before the connection and scope are disposed. An unknown or deleted invoice gives an
            // empty list, and creator, updater or resource names come back null when no matching
            // resource exists.
            using (ConnectionFactory.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress, System.Transactions.TransactionScopeAsyncFlowOption.Suppress))

            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                return connection.Query<InvoicedExpensesAttachmentsDTO>(RetrievalQuery, param).ToList();
            }
        }
    }
}
