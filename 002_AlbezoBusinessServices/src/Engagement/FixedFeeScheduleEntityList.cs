/*
 * Holds the fixed-fee schedule entries of a parent FixedFeeEntity as a CSLA child list. Items are
 * created through the child data portal with that parent in the criteria, or loaded row by row
 * from a data reader. Lookups match on FixedFeeID and return the entry, its milestones or its
 * split-bill overrides. An extension method reports broken rules from the first invalid entry.
 */
using System;
using System.Linq;
using Csla;
using Csla.Core;
using Csla.Rules;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Engagement
{
    [Serializable]
    public class FixedFeeScheduleEntityList : CPBusinessListBase<FixedFeeScheduleEntityList, FixedFeeScheduleEntity>
    {
        #region Factory Methods

        public FixedFeeScheduleEntity NewItem()
        {
            // The Parent of this list must be a FixedFeeEntity, or this cast throws; the new child
            // is appended after creation.
            var newItem = Csla.DataPortal.CreateChild<FixedFeeScheduleEntity>(new SingleCriteria<FixedFeeScheduleEntity, FixedFeeEntity>((FixedFeeEntity)this.Parent));
            this.Add(newItem);
            return newItem;
        }

        public FixedFeeScheduleEntity NewItem(Guid fixedFeeId)
        {
            // Same as above, but the criteria also carry the given fixed-fee ID.
            var newItem = Csla.DataPortal.CreateChild<FixedFeeScheduleEntity>(new FixedFeeScheduleEntity.CriteriaCreateByXML((FixedFeeEntity)this.Parent, fixedFeeId));
            this.Add(newItem);
            return newItem;
        }

        internal static FixedFeeScheduleEntityList NewList()
        {
            return new FixedFeeScheduleEntityList();
        }

        internal static FixedFeeScheduleEntityList GetList(CPSafeDataReader reader)
        {
            return Csla.DataPortal.FetchChild<FixedFeeScheduleEntityList>(reader);
        }

        #endregion

        #region Find Methods

        /// <summary>
        /// Linear scan in which the first entry with a matching FixedFeeID wins. Returns null when
        /// nothing matches.
        /// </summary>
        public FixedFeeScheduleEntity FindFixedFeeScheduleItem(Guid id)
        {
            foreach (FixedFeeScheduleEntity obj in this)
            {
                if (obj.FixedFeeID.Equals(id))
                    return obj;
            }
            return null;
        }

        public FixedFeeMilestoneEntityList FindFixedFeeScheduleMilestoneList(Guid fixedFeeId)
        {
            foreach(FixedFeeScheduleEntity obj in this)
            {
                if (obj.FixedFeeID.Equals(fixedFeeId))
                    return obj.ScheduleMilestones;
            }
            return null; 
        }

        public FixedFeeSplitBillOverrideEntityList FindScheduleSplitBillOverrideList(Guid engagementFixedFeeId)
        {
            foreach (FixedFeeScheduleEntity obj in this)
            {
                if (obj.FixedFeeID.Equals(engagementFixedFeeId))
                    return obj.ScheduleSplitBillOverrides;
            }
            return null;
        }

		#endregion

        /// <summary>
        /// Keeps only entries whose FixedFeeID is in the list, and an empty list removes every
        /// entry.
        /// </summary>
        public void RemoveItems(MobileList<Guid> lstEntityIds)
        {
            // Walks backwards so RemoveAt never shifts an unvisited index. For IDs A, B and C with
            // a keep list of [B], C is removed at index 2 and then A at index 0.
            for (int i = Items.Count; i > 0; i--)
            {
                if (lstEntityIds.Count > 0)
                {
                    if (!lstEntityIds.Contains(Items[i - 1].FixedFeeID))
                    {
                        RemoveAt(i - 1);
                    }
                }
                else
                {
                    RemoveAt(i - 1);
                }
            }
        }

        #region DataAccess
        protected void Child_Fetch(CPSafeDataReader reader)
        {

            // Suppresses ListChanged events while rows are added in bulk, and turns them back on
            // after the reader is exhausted.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(FixedFeeScheduleEntity.GetItem(reader));
            }
            this.RaiseListChangedEvents = true;
        }
        #endregion
    }

    public static class FixedFeeScheduleEntityListUtility
    {
        /// <summary>
        /// Returns the message for the first entry with broken rules only. A null list, or one
        /// without broken rules, gives an empty string.
        /// </summary>
        public static String RenderBrokenRulesMessages(this FixedFeeScheduleEntityList entityRef)
        {
            if (! (entityRef is null))
            {
                foreach (FixedFeeScheduleEntity entity in entityRef)
                {
                    BrokenRulesCollection br = entity.GetAllBrokenRules();

                    if (br.Count > 0)
                    {
                        return CPBusinessRule.GetBrokenRulesMessage(br, false);
                    }
                }
            }

            return string.Empty;
        }
    }
}
