/*
 * Holds the split-billing children of an engagement, each keyed by SplitEngagementId. NewItem
 * builds a NewSplitBillingEngagement request from the parent's EngagementId and the given split
 * id, then creates the child through the data portal before adding it. GetList, FindItem and
 * RemoveItems load, look up and prune children by SplitEngagementId.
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
    #region SplitBillingRuleEntity Business List

    /// <summary>
    /// SplitBillingRuleEntity collection.
    /// </summary>
    [Serializable]
	public class SplitBillingRuleEntityList : CPBusinessListBase<SplitBillingRuleEntityList, SplitBillingRuleEntity>
    {
        #region Factory Methods

        public SplitBillingRuleEntity NewItem(Guid sSplitEngagementId)
        {
			// Parent must be an EngagementEntity. With no parent, the cast yields null and reading
			// EngagementId throws.
			var engagementId = ((EngagementEntity)this.Parent).EngagementId;
			var req = new SplitBillingRuleEntity.NewSplitBillingEngagement(engagementId, sSplitEngagementId);
			// The data portal's CreateChild receives the request carrying both ids, rather than a
			// static factory on the entity being called.
			var item = DataPortal.CreateChild<SplitBillingRuleEntity>(req);
            this.Add(item);
            return item;
        }

        internal static SplitBillingRuleEntityList NewList()
        {
            return new SplitBillingRuleEntityList();
        }

        internal static SplitBillingRuleEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<SplitBillingRuleEntityList>(reader);
        }

        public SplitBillingRuleEntity FindItem(Guid SplitEngagementId)
        {
            foreach (SplitBillingRuleEntity item in this)
            {
                if (item.SplitEngagementId.Equals(SplitEngagementId))
                    return item;
            }

            return null;
        }

		public void RemoveItems(MobileList<Guid> lstEntityIds)
		{
			// Backward iteration keeps the remaining indices valid as items are removed. With ids
			// {X} and items whose split ids are X and Y, only the Y item is removed. An empty
			// lstEntityIds removes all items.
			for (var i = base.Items.Count; i > 0; i--)
			{
				if (lstEntityIds.Count > 0)
				{
					if (!lstEntityIds.Contains(base.Items[i - 1].SplitEngagementId))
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
            // Notifications are off while the caller's reader is drained row by row, and they are
            // switched back on afterwards.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(SplitBillingRuleEntity.GetItem(reader));
            }

            this.RaiseListChangedEvents = true;
        }

        #endregion
    }
    #endregion // SplitBillingRuleEntity Business List
}
