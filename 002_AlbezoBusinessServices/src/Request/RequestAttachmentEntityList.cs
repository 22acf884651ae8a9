/*
 * Holds the attachments of one request as a child collection. NewRequestAttachmentItem creates an
 * item from the parent request and appends it, and Child_Fetch fills the list with one item per
 * reader row.
 */
using System;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Csla;
using Albezo.CommonServices.BO;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Request
{
    /// <summary>
    ///CPF 1.0 Generated Code
    ///<summary>
    ///Collection object for RequestAttachmentEntity.
    ///</summary>
    [Serializable]
    public class RequestAttachmentEntityList : Albezo.CommonServices.BO.CPBusinessListBase<RequestAttachmentEntityList, RequestAttachmentEntity>
    {
        public RequestAttachmentEntityList()
        {
            // Marking the list as a child means it is saved through its parent's data-portal call
            // rather than on its own.
            MarkAsChild();
        }
        /// <summary>
        /// create and add a new request attachment
        /// </summary>
        public RequestAttachmentEntity NewRequestAttachmentItem()
        {
            // Parent is cast to RequestEntity to build the create criteria, so the list must
            // already sit under a RequestEntity, or the cast or Child_Create throws.
            RequestAttachmentEntity newAttachment = DataPortal.CreateChild<RequestAttachmentEntity>(new SingleCriteria<RequestAttachmentEntity, RequestEntity>((RequestEntity)Parent));
            Add(newAttachment);
            return newAttachment;
        }

        internal static RequestAttachmentEntityList NewRequestAttachmentEntityList()
        {
            return new RequestAttachmentEntityList();
        }

        internal static RequestAttachmentEntityList GetRequestAttachmentEntityList(Csla.Data.SafeDataReader reader)
        {
            return Csla.DataPortal.FetchChild<RequestAttachmentEntityList>(reader);
        }

        protected void Child_Fetch(Csla.Data.SafeDataReader reader)
        {
            // List-changed events are turned off while rows are added in bulk and turned back on
            // after the loop.
            RaiseListChangedEvents = false;
            // Each Read advances to the next row, and GetRequestAttachmentEntity loads one item
            // from it. An empty reader leaves the list empty.
            while (reader.Read())
                this.Add(RequestAttachmentEntity.GetRequestAttachmentEntity(reader));
            RaiseListChangedEvents = true;
        }
    }
}
