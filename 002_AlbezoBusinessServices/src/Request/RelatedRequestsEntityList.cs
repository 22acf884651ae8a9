/*
 * Holds the parent-request links of one request as a child list. Links come from one of three
 * sources: a reader, one entity per row; NewRelatedRequestItem, which creates a link for the
 * owning RequestEntity; or CopyRelatedRequests, which moves existing links onto another request.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;

namespace Albezo.BusinessServices.Request
{
    /// <summary>
    /// Business object wrapper for RelatedRequestsEntityList.
    /// </summary>
    /// 
    [Serializable]
    public class RelatedRequestsEntityList : CPBusinessListBase<RelatedRequestsEntityList, RelatedRequestsEntity>
    {
        #region Factory Methods

        public static RelatedRequestsEntityList CopyRelatedRequests(RequestEntity  sourceRequest ,RequestEntity destinationRequest)
        {
            RelatedRequestsEntityList relatedRequestList = new RelatedRequestsEntityList ();
            // List-changed events stay off through the loop and AddRange so listeners get no
            // per-item notifications.
            relatedRequestList.RaiseListChangedEvents = false ;
            RelatedRequestsEntity[] itemsInList = new RelatedRequestsEntity[sourceRequest.RelatedRequests.Count];
            // CopyTo fills the array with the source list's items, and the loop sets
            // destinationRequest's RequestId on those same items before they are added here.
            sourceRequest.RelatedRequests.CopyTo(itemsInList,0);
            for (int i = 0; i < itemsInList.Length; i++)
            {
                itemsInList[i].RequestId  = destinationRequest.RequestId ;                
            }
            relatedRequestList.AddRange(itemsInList);
            relatedRequestList.RaiseListChangedEvents = true ;
            return relatedRequestList;
        }
        public RelatedRequestsEntityList()
        {
            MarkAsChild();
        }
        /// <summary>
        /// Parent must be the owning RequestEntity, because it is cast and passed as the criteria
        /// from which the new link takes its RequestId; the item is added to the list before being
        /// returned.
        /// </summary>
        public RelatedRequestsEntity NewRelatedRequestItem()
        {
            var item = DataPortal.CreateChild<RelatedRequestsEntity>( new SingleCriteria<RelatedRequestsEntity, RequestEntity>((RequestEntity)this.Parent));
            Add(item);
                
            return item;
        }
        internal static RelatedRequestsEntityList NewRelatedRequestsList() 
        { 
            return new RelatedRequestsEntityList(); 
        }


        internal static RelatedRequestsEntityList GetRelatedRequests(SafeDataReader reader)
        {
            return DataPortal.FetchChild<RelatedRequestsEntityList>(reader);
        }

        /// <summary>
        /// Loops until Read returns false, building one RelatedRequestsEntity from each row;
        /// notifications are suppressed while loading and turned back on at the end.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            RaiseListChangedEvents = false;
            while(reader.Read())
            {
                Add(RelatedRequestsEntity.GetRelatedRequestsEntity(reader));
            }
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}
