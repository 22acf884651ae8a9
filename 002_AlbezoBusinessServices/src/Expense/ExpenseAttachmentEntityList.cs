/*
 * Holds a read-only, ordered collection of ExpenseAttachmentEntity objects. It is filled in one of
 * three ways: by querying the attachments mapped to an expense id, by reading a caller's data
 * reader, or by RefreshFrom, which replaces the contents with given entities or with DataRow
 * values turned into DTOs. Each fill path turns off list-changed events and unlocks the list, adds
 * the items, then locks it and turns events back on, so outside code cannot change it between
 * loads.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Albezo.BusinessServices.Repositories.Expenses;
using Albezo.BusinessServices.WebEntities.Expenses;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.BusinessServices.Expense
{
    [Serializable]
    public class ExpenseAttachmentEntityList : CPReadOnlyListBase<ExpenseAttachmentEntityList, ExpenseAttachmentEntity>
    {
        public void RefreshFrom(IEnumerable<ExpenseAttachmentEntity> attachments)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            // ClearItems runs first, so RefreshFrom replaces the contents rather than appending;
            // an empty input leaves an empty list.
            ClearItems();

            foreach (var item in attachments)
            {
                Add(item);
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        public void RefreshFrom(DataRow[] attachments)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            ClearItems();

            foreach (var item in attachments)
            {
                // Each row becomes a DTO with no file bytes or associated expenses. DBNull becomes
                // a default: description, file name and extension become an empty string, report
                // id becomes Guid.Empty, and updater id, name and date become null. Other columns
                // are cast directly.
                var dto = new ExpenseAttachmentDTO
                {
                    AssociatedExpenses = null,
                    Attachment = null,//Will not pass In Attachment,
                    AttachmentId = (Guid)item["expenseattachmentid"],
                    CreatedBy = (Guid)item["createdby"],
                    CreatedByName = (string)item["createdbyname"],
                    CreatedOn = (DateTime)item["createdon"],
                    Description = Convert.IsDBNull(item["DESCRIPTION"]) ? string.Empty : (string)item["DESCRIPTION"],
                    EntityType = (string)item["entitytype"],
                    ExpenseId = (Guid)item["expenseid"],
                    ExpenseReportId = Convert.IsDBNull(item["expensereportid"]) ? Guid.Empty : (Guid)item["expensereportid"],
                    FileExtension = Convert.IsDBNull(item["fileextension"]) ? string.Empty : (string)item["fileextension"],
                    FileName = Convert.IsDBNull(item["filename"]) ? string.Empty : (string)item["filename"],
                    UpdatedBy = Convert.IsDBNull(item["updatedby"]) ? (Guid?)null : (Guid)item["updatedby"],
                    UpdatedByName = Convert.IsDBNull(item["updatedbyname"]) ? null : (string)item["updatedbyname"],
                    UpdatedOn = Convert.IsDBNull(item["updatedon"]) ? (DateTime?)null : (DateTime?)item["updatedon"]
                };
                // CreateFrom builds the entity from the DTO in memory, without a repository round
                // trip.
                var entity = ExpenseAttachmentEntity.CreateFrom(dto);
                Add(entity);
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #region Constructor

        public ExpenseAttachmentEntityList()
        {
        }

        #endregion


        #region Factory Methods 

        /// <summary>
        /// Returns an empty list with nothing loaded.
        /// </summary>
        internal static ExpenseAttachmentEntityList NewExpenseAttachmentEntityList()
        {
            return new ExpenseAttachmentEntityList();
        }

        /// <summary>
        /// Fetches as a child through DataPortal, which calls the Guid-criteria Child_Fetch below.
        /// </summary>
        internal static ExpenseAttachmentEntityList GetList(Guid expenseId)
        {
            return DataPortal.FetchChild<ExpenseAttachmentEntityList>(new SingleCriteria<ExpenseAttachmentEntityList, Guid>(expenseId));
        }

        /// <summary>
        /// Passes a caller's reader to the reader-based Child_Fetch, which reads it to the end.
        /// </summary>
        internal static ExpenseAttachmentEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ExpenseAttachmentEntityList>(reader);
        }

        #endregion


        #region Data Access

        protected void Child_Fetch(SingleCriteria<ExpenseAttachmentEntityList, Guid> criteria)
        {
            var cpdb = CPUtilities.CreateDatabase();

            // Returns one row per attachment mapped to the expense, with creator and updater names
            // from left-joined resources, newest first. The rescb.name filter drops attachments
            // whose creator has no matching resource row. The aliases match the column names
            // ExpenseAttachmentEntity.Child_Fetch reads.
            using (var dbCommand = CPUtilities.GetSqlStringCommand(cpdb, @"
SELECT eam.expenseattachmentid, 
        eam.expenseid, 
        eam.entitytype,         
        ea.DESCRIPTION, 
        ea.filename, 
        ea.fileextension, 
        ea.createdon, 
        ea.createdby, 
        ea.updatedon, 
        ea.updatedby, 
        rescb.name AS createdbyname, 
        rescb.alternatename AS createdbyalternatename, 
        resub.name AS updatedbyname, 
        resub.alternatename AS updatedbyalternatename 
FROM   expenseattachmentmapping eam WITH (NOLOCK)
        INNER JOIN expenseattachment ea WITH (NOLOCK) 
            ON eam.expenseattachmentid = ea.expenseattachmentid 
        INNER JOIN expense e 
            ON e.expenseid = eam.expenseid 
        LEFT JOIN resources rescb WITH (NOLOCK) 
            ON ea.createdby = rescb.resourceid 
        LEFT JOIN resources resub WITH (NOLOCK) 
            ON ea.updatedby = resub.resourceid 
WHERE  e.expenseid = @ExpenseId 
        AND (rescb.name IS NOT NULL)             
order by createdon desc"))
            {
                cpdb.AddInParameter(dbCommand, "@ExpenseId", DbType.Guid, criteria.Value);
                // The reader is disposed after the loop, so each entity must copy its values
                // during GetItem.
                using (var reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    RaiseListChangedEvents = false;
                    IsReadOnly = false;

                    // Read moves to the next row before GetItem maps it; a query with no rows
                    // leaves the list empty.
                    while (reader.Read())
                    {
                        Add(ExpenseAttachmentEntity.GetItem(reader));
                    }

                    IsReadOnly = true;
                    RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Reads from the reader's current position to the end; this method does not dispose it, so
        /// the caller keeps that duty.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            while (reader.Read())
            {
                Add(ExpenseAttachmentEntity.GetItem(reader));
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion
    }
}
