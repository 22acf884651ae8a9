/*
 * Holds the history entries of one request as a child collection. New entries are created from the
 * parent RequestEntity and appended, and stored entries are loaded by walking a data reader row by
 * row.
 */
using System;

#region Albezo Using Statements

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using Csla.Data;

#endregion

namespace Albezo.BusinessServices.Request
{
    #region RequestHistoryEntityList
    [Serializable()]
    public class RequestHistoryEntityList : CPBusinessListBase<RequestHistoryEntityList, RequestHistoryEntity>, IMetadata
    {
        public MetaDataEntityList MetaData
        {
            //with built-in cache we rarely will pay for a trip to the database
            get
            {
                return new MetadataCache().Get("RequestHistoryEntity");
            }
        }

        #region Constructors
        public RequestHistoryEntityList()
        {
            MarkAsChild();
        }
        #endregion

        #region Methods

        public RequestHistoryEntity NewRequestHistoryItem()
        {
            RequestHistoryEntity requestHistoryItem =
                DataPortal.CreateChild<RequestHistoryEntity>(new SingleCriteria<RequestHistoryEntity, RequestEntity>((RequestEntity)Parent));
            Add(requestHistoryItem);
            return requestHistoryItem;
        }


        #endregion

        #region From Old RequestHistoryList

        internal static RequestHistoryEntityList NewRequestHistoryList()
        {
            return new RequestHistoryEntityList();
        }
        internal static RequestHistoryEntityList GetRequestHistoryEntityList(SafeDataReader reader)
        {
            return DataPortal.FetchChild<RequestHistoryEntityList>(reader);

        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List-change events are silenced during the bulk load so bound views are not notified
            // once per row, then they are turned back on.
            RaiseListChangedEvents = false;

            while (reader.Read())
            {
                Add(RequestHistoryEntity.GetRequestHistoryEntity(reader));
            }
            RaiseListChangedEvents = true;
        }


        #endregion
    }
    #endregion


}
