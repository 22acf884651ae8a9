/*
 * Holds the attachment children of one SupportKnowledgeEntity as a CSLA child list. New items are
 * created with the parent as criteria and then appended. Child_Fetch builds the list by walking a
 * shared reader and letting each entity load the current row.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Core;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System;
using System.Data.SqlClient;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.SupportKnowledge
{
    #region SupportKnowledgeAttachmentEntityList

    [Serializable]
    public class SupportKnowledgeAttachmentEntityList : CPBusinessListBase<SupportKnowledgeAttachmentEntityList, SupportKnowledgeAttachmentEntity>
    {
        /// <summary>
        /// Marking the list as a child means it is saved through its parent rather than on its own.
        /// </summary>
        public SupportKnowledgeAttachmentEntityList()
        {
            // use factory methods and do not use direct creation.
            MarkAsChild();
        }

        /// <summary>
        /// Parent must be a SupportKnowledgeEntity. The cast throws for any other type, and a null
        /// parent fails later inside Child_Create.
        /// </summary>
        public SupportKnowledgeAttachmentEntity NewSupportKnowledgeAttachmentItem()
        {
            SupportKnowledgeAttachmentEntity r = DataPortal.CreateChild<SupportKnowledgeAttachmentEntity>(new SingleCriteria<SupportKnowledgeAttachmentEntity, SupportKnowledgeEntity>((SupportKnowledgeEntity)Parent));
            Add(r);
            return r;
        }

        #region Child Fetch

        internal static SupportKnowledgeAttachmentEntityList GetSupportKnowledgeAttachmentEntityList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<SupportKnowledgeAttachmentEntityList>(reader);
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // ListChanged events are suppressed during the bulk load and restored afterwards. An
            // empty reader leaves the list empty.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(SupportKnowledgeAttachmentEntity.GetRequestAttachmentEntity(reader));
            }
            RaiseListChangedEvents = true;
        }

        #endregion
    }

    #endregion
}
