/*
 * Holds the editable request-billing-rule children of an engagement, keyed by
 * EngRequestBillingRuleId. NewItem builds a child from the parent engagement and appends it, and
 * GetList loads rows through the child data portal into Child_Fetch. FindItem returns the first
 * child with a given id or null, and RemoveItems drops the children whose ids are absent from a
 * given list.
 */
using System;
using System.Collections.Generic;
using Csla;
using Csla.Core;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Engagement
{
    #region RequestBillingRule Business List

    /// <summary>
    /// RequestBillingRule collection.
    /// </summary>
    [Serializable]
	public class RequestBillingRuleEntityList : CPBusinessListBase<RequestBillingRuleEntityList, RequestBillingRuleEntity>
    {
		#region Factory Methods

        public RequestBillingRuleEntity NewItem()
        {
            // Requires the list to sit under an EngagementEntity parent, otherwise this cast
            // throws.
            RequestBillingRuleEntity item = RequestBillingRuleEntity.NewRequestBillingRuleEntity((EngagementEntity)this.Parent);
            this.Add(item);
            return item;
        }

        internal static RequestBillingRuleEntityList NewList()
        {
            return new RequestBillingRuleEntityList();
        }

        internal static RequestBillingRuleEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<RequestBillingRuleEntityList>(reader);
        }

        public RequestBillingRuleEntity FindItem(Guid EngRequestBillingRuleId)
        {
            foreach (RequestBillingRuleEntity item in this)
            {
                if (item.EngRequestBillingRuleId.Equals(EngRequestBillingRuleId))
                    return item;
            }

            return null;
        }

		public void RemoveItems(MobileList<Guid> lstEntityIds)
		{
	        // Iterates backwards so each RemoveAt leaves the indices still to be visited
	        // unchanged. When lstEntityIds is empty, the else branch clears the whole list instead
	        // of keeping nothing selectively.
	        for (var i = base.Items.Count; i > 0; i--)
			{
				if (lstEntityIds.Count > 0)
				{
					if (!lstEntityIds.Contains(base.Items[i - 1].EngRequestBillingRuleId))
					{
						this.RemoveAt(i - 1);
					}
				}
				else
				{
					this.RemoveAt(i - 1);
				}
			}
	    }

		#endregion

		#region Child Data Access

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Reads every remaining row of the caller's reader and leaves closing it to the
            // caller. Notifications stay off while rows are added.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(RequestBillingRuleEntity.GetItem(reader));
            }

            this.RaiseListChangedEvents = true;
        }

        #endregion
    }
    #endregion // RequestBillingRule Business List
}
