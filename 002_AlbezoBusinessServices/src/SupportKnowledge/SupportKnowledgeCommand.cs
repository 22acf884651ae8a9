/*
 * Runs one of three support knowledge operations, chosen by CommandType: listing pending public
 * knowledge items with details about who created them, approving or rejecting a set of items by id
 * through a stored procedure, or checking whether a user has pending items to approve. Each
 * factory method fills the properties its case reads, and DataPortal_Execute branches on
 * CommandType. Results come back on the same object in SupportKnowledgeItemList, Success or Found.
 * The list and check operations go through Csla.DataPortal.Execute, while approve/reject calls
 * DataPortal_Execute directly in the calling process.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using Csla;
using Csla.Data;
using System.Data;
using System.Data.Common;
using System.Transactions;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Xml.Linq;

namespace Albezo.BusinessServices.SupportKnowledge
{
    /// <summary>
    /// Provides the mechanisim to handle a command on the support Knowledge items.
    /// </summary>
    [Serializable()]
    public class SupportKnowledgeCommand : CPCommandBase<SupportKnowledgeCommand>
    {
        /// <summary>
        /// The integer values are given explicitly, so each name keeps its number if members are
        /// reordered.
        /// </summary>
        public enum SupportKnowledgeCommandType
        {
            ApproveRejectKnowledgeItem = 0,
            GetSupportKnowledgeItemsbyUserId = 1,
            CheckSupportItemToApprove = 2,
        }

        public static readonly PropertyInfo<SupportKnowledgeCommandType> CommandTypeProperty = RegisterProperty<SupportKnowledgeCommandType>(c => c.CommandType);
        public SupportKnowledgeCommandType CommandType
        {
            get { return ReadProperty<SupportKnowledgeCommandType>(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }


        /// <summary>
        /// Always returns true, so the authorization checks in the factory methods below never
        /// throw.
        /// </summary>
        public static Boolean CanExecuteCommand()
        {
            return true;
        }

        /// <summary>
        /// String ids of the knowledge items to approve or reject; only the
        /// ApproveRejectKnowledgeItem case reads them.
        /// </summary>
        public static readonly PropertyInfo<String[]> KBaseIdsProperty = RegisterProperty<String[]>(c => c.KBaseIds);
        public String[] KBaseIds
        {
            get { return ReadProperty<String[]>(KBaseIdsProperty); }
            set { LoadProperty(KBaseIdsProperty, value); }
        }

        public static readonly PropertyInfo<Guid> UserIdProperty = RegisterProperty<Guid>(c => c.UserId);
        public Guid UserId
        {
            get { return ReadProperty<Guid>(UserIdProperty); }
            set { LoadProperty(UserIdProperty, value); }
        }

        public static readonly PropertyInfo<String> ActionProperty = RegisterProperty<String>(c => c.Action);
        public String Action
        {
            get { return ReadProperty<String>(ActionProperty); }
            set { LoadProperty(ActionProperty, value); }
        }

        /// <summary>
        /// Success and Found have private setters, so only DataPortal_Execute sets them, as an
        /// output of the command.
        /// </summary>
        public static readonly PropertyInfo<bool> SuccessProperty = RegisterProperty<Boolean>(c => c.Success);
        public Boolean Success
        {
            get { return ReadProperty<Boolean>(SuccessProperty); }
            private set { LoadProperty(SuccessProperty, value); }
        }

        public static readonly PropertyInfo<bool> FoundProperty = RegisterProperty<Boolean>(c => c.Found);
        public Boolean Found
        {
            get { return ReadProperty<Boolean>(FoundProperty); }
            private set { LoadProperty(FoundProperty, value); }
        }

        /// <summary>
        /// Replaced with a new empty list on each list command, so results from an earlier run are
        /// not kept.
        /// </summary>
        public static readonly PropertyInfo<List<SupportKnowledgeItem>> SupportKnowledgeItemListProperty = RegisterProperty<List<SupportKnowledgeItem>>(p => p.SupportKnowledgeItemList);
        public List<SupportKnowledgeItem> SupportKnowledgeItemList
        {
            get { return ReadProperty<List<SupportKnowledgeItem>>(SupportKnowledgeItemListProperty); }
            set { LoadProperty(SupportKnowledgeItemListProperty, value); }
        }

        #region Factory methods
        /// <summary>
        /// The returned command holds the rows in SupportKnowledgeItemList, which is empty if no
        /// item matches.
        /// </summary>
        public static SupportKnowledgeCommand GetSupportKnowledgeItemsbyUserId(Guid userId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            return Csla.DataPortal.Execute<SupportKnowledgeCommand>(new SupportKnowledgeCommand()
                { CommandType = SupportKnowledgeCommandType.GetSupportKnowledgeItemsbyUserId, UserId = userId });
        }

        /// <summary>
        /// Ids become kb elements in the XML sent to the stored procedure; callers read Success to
        /// learn the outcome, because failures do not throw.
        /// </summary>
        public static SupportKnowledgeCommand ApproveRejectKnowledgeItem(Guid userId, String action, String[] Ids)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            SupportKnowledgeCommand lc = new SupportKnowledgeCommand()
            { CommandType = SupportKnowledgeCommandType.ApproveRejectKnowledgeItem, UserId = userId, KBaseIds = Ids, Action = action};
            // Runs the data access directly on this instance rather than through
            // Csla.DataPortal.Execute, so the instance built here is the one returned.
            lc.DataPortal_Execute();
            return lc;
        }

        /// <summary>
        /// Found on the returned command is true only if the user manages a non-deleted help desk
        /// and a pending public item exists.
        /// </summary>
        public static SupportKnowledgeCommand CheckSupportItemToApprove(Guid userId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            return Csla.DataPortal.Execute<SupportKnowledgeCommand>(new SupportKnowledgeCommand()
            { CommandType = SupportKnowledgeCommandType.CheckSupportItemToApprove, UserId = userId });
        }

        #endregion

        #region Data access

        protected override void DataPortal_Execute()
        {
            Database db = CPUtilities.CreateDatabase();
            StringBuilder sbSqlString = new StringBuilder();
            // A CommandType outside the three cases hits default, and no property is changed.
            switch (CommandType)
            {
                case SupportKnowledgeCommandType.GetSupportKnowledgeItemsbyUserId:
                    SupportKnowledgeItemList = new System.Collections.Generic.List<SupportKnowledgeItem>();
                        sbSqlString.Append("SELECT k.KBId, kt.Description, k.Title, k.ProblemDescription, "); 
                        // ISNULL turns NULL ids, names, types and flags into fixed values, so the
                        // typed reader getters below always receive a non-null column.
                        sbSqlString.Append("CAST(ISNULL(k.RequestId,'00000000-0000-0000-0000-000000000000') AS UNIQUEIDENTIFIER) RequestId, ");
                        sbSqlString.Append("CAST(ISNULL(k.CreatedBy,'00000000-0000-0000-0000-000000000000') AS UNIQUEIDENTIFIER) CreatedBy, ");
                        sbSqlString.Append("k.CreatedOn, ISNULL(t.Name,'') Name, ISNULL(t.Ctype,'') Ctype, CAST(ISNULL(t.Accessible,0x0) AS BIT) Accessible ");
                        sbSqlString.Append("FROM KnowledgeBase k WITH (NOLOCK) INNER JOIN KBType kt  WITH (NOLOCK) ON k.KBType=kt.Code "); 
                        // These filters are part of the inner join condition, so only unapproved,
                        // non-deleted, public items are returned.
                        sbSqlString.Append("AND k.Approved=0 and k.Deleted=0x0 and k.IsPublic = 0x1 ");
                        // OUTER APPLY keeps an item even when its creator matches neither a
                        // resource nor a contact; Name and Ctype then come back empty and
                        // Accessible false. If the creator id matches both a resource and a
                        // contact, the UNION yields two rows and the item is listed twice.
                        sbSqlString.Append("OUTER APPLY ( ");
                        // A creator who is a resource is marked 'r' and always accessible.
                        sbSqlString.Append("SELECT r.Name, CAST(0x1  AS  BIT)  Accessible,  'r'  Ctype  FROM Resources  r WITH (NOLOCK) WHERE r.ResourceId=k.CreatedBy ");
                        sbSqlString.Append("UNION  SELECT c.Name,  f.Accessible, 'c' CType FROM Contact  c WITH (NOLOCK) ");
                        // A creator who is a contact is marked 'c', and its Accessible flag comes
                        // from the function given the calling user and the contact's customer.
                        sbSqlString.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(@UserId,c.CustomerId) f "); 
                        // Rows come back oldest first by creation time.
                        sbSqlString.Append("WHERE c.ContactId=k.CreatedBy ) t ORDER BY k.CreatedOn ");

                    using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sbSqlString.ToString()))
                    {
                        db.AddInParameter(command, "@UserId", DbType.Guid, UserId);
                        SupportKnowledgeItem childItem;

                        using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                        {
                            while (reader.Read())
                            {
                                // Fields are set directly through the object initializer, one per
                                // selected column, using the aliases from the query.
                                childItem = new SupportKnowledgeItem
                                {
                                    _kbid = reader.GetGuid("KBId"),
                                    _description = reader.GetString("Description"),
                                    _title = reader.GetString("Title"),
                                    _problemdescription = reader.GetString("ProblemDescription"),
                                    _requestId = reader.GetGuid("RequestId"),
                                    _createdBy = reader.GetGuid("CreatedBy"),
                                    _createdOn = reader.GetSmartDate("CreatedOn"),
                                    _name = reader.GetString("Name"),
                                    _cptype = reader.GetString("Ctype"),
                                    _accessible = reader.GetBoolean("Accessible"),
                                };
                                SupportKnowledgeItemList.Add(childItem);
                            }
                        }
                    }
                    break;
                case SupportKnowledgeCommandType.ApproveRejectKnowledgeItem:

                    try 
                    {
                        // Cleared first, so it is false if anything below throws before the
                        // procedure finishes.
                        Success = false;
                        XElement xml = new XElement("root");

                        //prepare XML
                        for (int i = 0; i < KBaseIds.Length; i++)
                        {
                            // For example, ids "a" and "b" give a root element holding two kb
                            // elements with id "a" and id "b". An empty array still sends an empty
                            // root, and a null array throws here and ends in the catch.
                            XElement crTask = new XElement("kb",
                                                new XAttribute("id", KBaseIds[i]));
                            xml.Add(crTask);
                        }

                        using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "ApproveRejectKnowledgeItems"))
                        {
                            db.AddInParameter(command, "@userid", DbType.Guid, UserId);
                            db.AddInParameter(command, "@action", DbType.String, Action);
                            // The whole id list goes to the procedure as one XML parameter instead
                            // of one call per item.
                            db.AddInParameter(command, "@XMLString", DbType.Xml, xml.ToString());
                            db.ExecuteNonQuery(command);
                            // Set only after ExecuteNonQuery returns without an exception.
                            Success = true;
                        }
                    }
                    catch(Exception)
                    {
                        // Any exception, from building the XML or from the database, is absorbed
                        // here; Success stays false and nothing is rethrown.
                        Success = false;
                    }
                    break;
                case SupportKnowledgeCommandType.CheckSupportItemToApprove:
                    // Reset before the query so that Found reflects only this run.
                    Found = false;
                    // The query returns at most one constant row, because only the presence of a
                    // row matters.
                    sbSqlString.Append("SELECT TOP 1 1 ");
                    sbSqlString.Append("FROM HelpDesk hd WITH(NOLOCK) ");
                    sbSqlString.Append("WHERE hd.Deleted = 0x0 ");
                    sbSqlString.Append("AND hd.HelpDeskMgr = @UserId ");
                    // The EXISTS test is not tied to the user's help desk: any pending public item
                    // in KnowledgeBase makes it true.
                    sbSqlString.Append("AND EXISTS(SELECT TOP 1 1 FROM KnowledgeBase WITH(NOLOCK) WHERE Approved = 0 and Deleted = 0x0 AND IsPublic = 0x1); ");
                   
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sbSqlString.ToString()))
                    {
                        db.AddInParameter(command, "@UserId", DbType.Guid, UserId);
                        using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                        {
                            // Reading one row is enough; its value is never read.
                            if (reader.Read())
                            {
                                Found = true;
                            }
                        }
                    }
                    break;
                default:
                    break;
            }
        }
        #endregion
    }
}
