/*
 * Stores, reads and removes expense file attachments in two tables: one ExpenseAttachment row per
 * file, plus one or more ExpenseAttachmentMapping rows tagged "EXP" or "RPT". Add, Get and Delete
 * each pick the tag the same way: "EXP" when the DTO's ExpenseReportId is Guid.Empty, "RPT"
 * otherwise. A call therefore only sees mappings written with a matching ExpenseReportId. A report
 * attachment gets one mapping per associated expense, and Get folds those rows back into
 * AssociatedExpenses. Delete drops the mappings of one tag and removes the file row only when no
 * mapping of either tag is left.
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
    /// Repository for retrieving, inserting and deleting Expense Attachments.
    /// </summary>
    public class ExpenseAttachmentRepository : IExpenseAttachmentRepository
    {
        /// <summary>
        /// The delete expense attachment query.
        /// </summary>
        private const string DeleteExpenseAttachmentQuery = @"
        DELETE ExpenseAttachmentMapping WHERE ExpenseAttachmentId = @AttachmentId AND EntityType = @EntityType

        DELETE ExpenseAttachment
        FROM  ExpenseAttachment ea
        WHERE ExpenseAttachmentId = @AttachmentId
        AND NOT EXISTS (SELECT * FROM ExpenseAttachmentMapping WHERE ExpenseAttachmentId = @AttachmentId)
        ";

        /// <summary>
        /// The insert expense attachment mapping.
        /// </summary>
        private const string InsertExpenseAttachmentMapping = @"
        INSERT INTO [dbo].[ExpenseAttachmentMapping] ([ExpenseAttachmentId],[ExpenseId],[EntityType])
        VALUES (@AttachmentId, '{0}', @EntityType)
        ";

        /// <summary>
        /// The create expense attachment query.
        /// </summary>
        private const string InsertExpenseAttachmentQuery = @"
        INSERT INTO [dbo].[ExpenseAttachment] ([ExpenseAttachmentId],[Description],[FileName],[FileExtension],[Attachment],[CreatedOn],[CreatedBy])
        VALUES (@AttachmentId,@Description,@FileName,@FileExtension,@Attachment,GetDate(),@CreatedBy)

        INSERT INTO [dbo].[ExpenseAttachmentMapping] ([ExpenseAttachmentId],[ExpenseId],[EntityType])
        VALUES (@AttachmentId, @EntityId, @EntityType)
        ";

        /// <summary>
        /// The create expense report attachment batch query.
        /// </summary>
        private const string InsertExpenseReportAttachmentQuery = @"    
        INSERT INTO [dbo].[ExpenseAttachment] ([ExpenseAttachmentId],[Description],[FileName],[FileExtension],[Attachment],[CreatedOn],[CreatedBy])
        VALUES (@AttachmentId,@Description,@FileName,@FileExtension,@Attachment,GetDate(),@CreatedBy)

        {0}
        ";

        /// <summary>
        /// The retrieval query.
        /// </summary>
        private const string RetrievalQuery = @"
        SELECT eam.ExpenseAttachmentId AttachmentId,
        eam.EntityType,
        eam.ExpenseId,
        ea.Attachment,
        ea.Description,
        ea.FileName,
        ea.FileExtension,
        ea.CreatedOn,
        ea.CreatedBy,
        ea.UpdatedOn,
        ea.UpdatedBy,
        rescb.FullName AS CreatedByName,
        resub.FullName AS UpdatedByName
        FROM   ExpenseAttachmentMapping eam WITH (NOLOCK)
        INNER JOIN ExpenseAttachment ea WITH (NOLOCK)
            ON eam.ExpenseAttachmentId = ea.ExpenseAttachmentId
        INNER JOIN Expense e WITH (NOLOCK)
            ON e.ExpenseId = eam.ExpenseId
        LEFT JOIN Resources rescb WITH (NOLOCK)
            ON ea.CreatedBy = rescb.resourceid
        LEFT JOIN Resources resub WITH (NOLOCK)
            ON ea.UpdatedBy = resub.resourceid
        WHERE  eam.ExpenseAttachmentId = @AttachmentId AND eam.EntityType = @EntityType
        ";

        /// <summary>
        /// Add the Expense Attachment to the DB.
        /// </summary>
        /// <param name="filter">Filter object.</param>
        /// <returns>Execution result.</returns>
        public int Add(ExpenseAttachmentDTO filter)
        {
            if (filter == null)
            {
                throw new ArgumentNullException("filter", "Parameter cannot be null.");
            }

            // The extension follows the last period of the file name, e.g. .png
            var extensions = filter.FileName.Split('.').Skip(1).LastOrDefault();

            // The extension is the text after the last period. "receipt.scan.png" splits into
            // receipt, scan, png; Skip(1) leaves scan, png, so the result is "png", without a
            // period. "receipt" leaves nothing, so null is stored as an empty string. An empty
            // ExpenseReportId gives tag "EXP" with EntityId set to ExpenseId; any other value
            // gives "RPT".
            var param = new
            {
                AttachmentId = filter.AttachmentId,
                Attachment = filter.Attachment,
                CreatedBy = filter.CreatedBy,
                Description = filter.Description ?? string.Empty,
                FileName = filter.FileName,
                FileExtension = extensions ?? string.Empty,
                EntityId = filter.ExpenseReportId == Guid.Empty ? filter.ExpenseId : filter.ExpenseReportId,
                EntityType = filter.ExpenseReportId == Guid.Empty ? "EXP" : "RPT",
            };

            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                // For an expense, one batch inserts the file row and its single mapping. For a
                // report, the {0} slot is filled with one mapping INSERT per AssociatedExpenses
                // id, each written into the ExpenseId column. With ids A and B the batch inserts
                // the file row and two RPT mappings; with an empty list it inserts only the file
                // row. The method returns Dapper's affected-row result for the whole batch.
                return connection.Execute(
                    filter.ExpenseReportId == Guid.Empty
                        ? InsertExpenseAttachmentQuery
                        : string.Format(
                            InsertExpenseReportAttachmentQuery,
                            string.Join(
                                string.Empty,
                                filter.AssociatedExpenses.Select(x => string.Format(
                                    InsertExpenseAttachmentMapping,
                                    x)))),
                    param);
            }
        }

        /// <summary>
        /// Deletes the attachment DB record.
        /// </summary>
        /// <param name="filter">Filter object.</param>
        public void Delete(ExpenseAttachmentDTOFilter filter)
        {
            if (filter == null)
            {
                throw new ArgumentNullException("filter", "Parameter cannot be null.");
            }

            // Only AttachmentId and the tag reach the query, so one call removes every mapping of
            // that tag, e.g. all RPT links to a report's expenses at once.
            var param = new
            {
                AttachmentId = filter.AttachmentId,
                EntityType = filter.ExpenseReportId == Guid.Empty ? "EXP" : "RPT",
            };

            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                // The two DELETEs run in order in one batch: first the mappings, then the file
                // row, but only if NOT EXISTS finds no mapping left. An attachment still linked
                // under the other tag keeps its file row.
                connection.Execute(DeleteExpenseAttachmentQuery, param);
            }
        }

        /// <summary>
        /// Gets the Expense Attachment DB record.
        /// </summary>
        /// <param name="filter">Filter object.</param>
        /// <returns>Expense Attachment DTO.</returns>
        public ExpenseAttachmentDTO Get(ExpenseAttachmentDTOFilter filter)
        {
            if (filter == null)
            {
                throw new ArgumentNullException("filter", "Parameter cannot be null.");
            }

            var param = new
            {
                AttachmentId = filter.AttachmentId,
                EntityType = filter.ExpenseReportId == Guid.Empty ? "EXP" : "RPT",
            };

            List<ExpenseAttachmentDTO> attachmentList;
            // The ambient transaction is suppressed, so this read runs outside any transaction the
            // caller has open. The scope wraps the connection, and both are disposed once the rows
            // are listed.
            using (ConnectionFactory.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress, System.Transactions.TransactionScopeAsyncFlowOption.Suppress))

            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                // One row comes back for each matching mapping whose ExpenseId joins to an Expense
                // row: usually one for EXP, and one per associated expense for RPT.
                attachmentList = connection.Query<ExpenseAttachmentDTO>(RetrievalQuery, param).ToList();
            }

            var firstResult = attachmentList.FirstOrDefault();
            // No rows gives null; for an expense, the first row is returned as is.
            if (firstResult == null || filter.ExpenseReportId == Guid.Empty)
            {
                return firstResult;
            }

            firstResult.ExpenseReportId = filter.ExpenseReportId;
            // For a report, the first row stands for the attachment and every row's ExpenseId goes
            // into AssociatedExpenses. Rows for expenses A, B and C give [A, B, C].
            // ExpenseReportId comes from the filter because the rows don't carry it.
            firstResult.AssociatedExpenses = attachmentList.Select(x => x.ExpenseId).ToList();

            // The ReportId is the PK, so leave the ExpenseId out
            firstResult.ExpenseId = Guid.Empty;
            return firstResult;
        }
    }
}
