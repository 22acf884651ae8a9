/*
 * Read-only collection of KnowledgeManagementAttachmentInfo items, filled either from an already
 * open reader or by running the GetAttachmentsForProfile stored procedure.
 * GetKnowledgeManagementAttachments wraps type and id in a criteria object and hands it to the
 * data portal, which routes to the Child_Fetch overload whose parameter type matches; GetItem does
 * the same with a reader. Both load paths unlock the list, add one item per row read, and then
 * lock it again. The stored-procedure path also sends the logged-in user's id, taken from the CSLA
 * global context.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Shared
{
    [Serializable()]
    public class KnowledgeManagementAttachmentList : CPReadOnlyListBase<KnowledgeManagementAttachmentList, KnowledgeManagementAttachmentInfo>
    {
        internal static KnowledgeManagementAttachmentList NewList()
        {
            return new KnowledgeManagementAttachmentList();
        }
        
        /// <summary>
        /// Gets a list of knowledge management attachments from the database.
        /// </summary>
        /// <param name="type">
        /// The attachment type.
        /// </param>
        /// <param name="id">
        /// The id of the item the attachments belong to.
        /// </param>
        public static KnowledgeManagementAttachmentList GetKnowledgeManagementAttachments(string type, Guid id)
        {
            // FetchChild selects Child_Fetch(CriteriaGetKnowledgeManagementAttachments) by the
            // argument's type.
            return DataPortal.FetchChild<KnowledgeManagementAttachmentList>(new CriteriaGetKnowledgeManagementAttachments(type,id));
        }
        
        #region CriteriaGetKnowledgeManagementAttachments
        /// <summary>
        /// Nested class to handle the criteria for the 'Get' factory method
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetKnowledgeManagementAttachments : CPCriteriaBase<CriteriaGetKnowledgeManagementAttachments>
        {
            /// <summary>
            /// The attachment type passed to the data portal.
            /// </summary>
            internal string Type
            {
                get { return ReadProperty(TypeProperty); }
                set { LoadProperty(TypeProperty, value); }
            }

            /// <summary>
            /// Type and Id are kept as managed properties on the serializable criteria, and
            /// ReadProperty and LoadProperty access them without authorization checks.
            /// </summary>
            public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);

            /// <summary>
            /// parentId
            /// </summary>
            public Guid Id
            {
                get { return ReadProperty(IdProperty); }
                set { LoadProperty(IdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> IdProperty = RegisterProperty<Guid>(c => c.Id);
            
            internal CriteriaGetKnowledgeManagementAttachments()
            {
                   
            }
            internal CriteriaGetKnowledgeManagementAttachments(string type, Guid id)
            {
                this.Type = type;
                this.Id = id;
            }
        }
        #endregion
        
        internal static KnowledgeManagementAttachmentList GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<KnowledgeManagementAttachmentList>(reader);
        }

        /// <summary>
        /// Loads the list from the data reader.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Events are switched off so that bound views do not refresh once per added row.
            // IsReadOnly is lifted because a read-only CSLA list rejects Add. Both are restored
            // after the loop. Reading starts at the reader's next row and consumes every remaining
            // row, so the reader ends up past its last row.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            while (reader.Read())
            {
                this.Add(KnowledgeManagementAttachmentInfo.GetItem(reader));
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        protected void Child_Fetch(CriteriaGetKnowledgeManagementAttachments criteria)
        {
            CPSafeDataReader reader = null;
            try
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                // @ResourceId is read from GlobalContext["LoggedInUser"]. That entry must be
                // present and its string form must be a valid Guid, or the Guid constructor throws
                // before the query runs.
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "GetAttachmentsForProfile"))
                {
                    // setup parameters
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    db.AddInParameter(cmd, "@Type", DbType.String, criteria.Type);
                    db.AddInParameter(cmd, "@Id", DbType.Guid, criteria.Id);
                    
                    // Get data from database.
                    using (reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                    {

                        RaiseListChangedEvents = false;
                        IsReadOnly = false;

                        // This is the same load loop as the reader overload. An empty result
                        // leaves the list empty but still locked read-only.
                        while (reader.Read())
                        {
                            this.Add(KnowledgeManagementAttachmentInfo.GetItem(reader));
                        }
                        IsReadOnly = true;
                        RaiseListChangedEvents = true;
                    }
                }
            }
            finally
            {
                // Close the reader if it is not closed.
                if (reader != null) reader.Close();
                // reader is assigned only in the using statement, so it is still null if the
                // database or command setup throws, and the finally then skips Close.
                reader = null;
            }
        }
    }
}
