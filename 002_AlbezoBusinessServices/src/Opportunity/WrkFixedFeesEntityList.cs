/*
 * Holds an opportunity's working fixed-fee entries as a CSLA child list. New entries are created
 * through the data portal from criteria wrapping the parent opportunity, then appended. A fetched
 * list is filled with one entry per row read from a data reader. Entries can be found by fixed-fee
 * id, or have Delete called on them when their id is not in a keep list.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices;
using System.Linq;
using Albezo.CommonServices.DbCache;

namespace Albezo.BusinessServices.Opportunity
{
    [Serializable()]
    public class WrkFixedFeesEntityList : CPBusinessListBase<WrkFixedFeesEntityList, WrkFixedFeesEntity>
    {
        #region Business Methods

        public WrkFixedFeesEntity NewItem()
        {
            // The cast requires the list's parent to be an OpportunityEntity.
            var item = DataPortal.CreateChild<WrkFixedFeesEntity>(new SingleCriteria<WrkFixedFeesEntity, OpportunityEntity>((OpportunityEntity)this.Parent));
            Add(item);
            return item;
        }

        /// <summary>
        /// Used when data binding adds a row; it builds the entry the same way as NewItem.
        /// </summary>
        protected override WrkFixedFeesEntity AddNewCore()
        {
            var item = DataPortal.CreateChild<WrkFixedFeesEntity>(new SingleCriteria<WrkFixedFeesEntity, OpportunityEntity>((OpportunityEntity)this.Parent));
            Add(item);
            return item;
        }

        internal static WrkFixedFeesEntityList NewList()
        {
            return new WrkFixedFeesEntityList();
        }
        
        internal static WrkFixedFeesEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WrkFixedFeesEntityList>(reader);
        }
        /// <summary>
        /// Scans in order and returns the first entry with a matching id, or null if none matches.
        /// </summary>
        public WrkFixedFeesEntity FindItem(Guid FixedFeeID)
        {
            foreach (var fixedFee in this)
            {
                if (fixedFee.OpportunityFixedFeeId.Equals(FixedFeeID))
                {
                    return fixedFee;
                }
            }
            return null;
        }

        /// <summary>
        /// Calls Delete on each entry whose id string is absent from lstEntityIds, and on every
        /// entry when the list is empty. For example, ids {A} with entries A and B affects only B.
        /// Always returns null.
        /// </summary>
        public WrkFixedFeesEntity RemoveItems(Csla.Core.MobileList<string> lstEntityIds)
        {
            foreach (var fixedFee in this)
            {
                if (lstEntityIds.Count > 0)
                {
                    if (!(lstEntityIds.Contains(fixedFee.OpportunityFixedFeeId.ToString())))
                    {
                        fixedFee.Delete();
                    }
                }
                else
                {
                    fixedFee.Delete();
                }
            }
            return null;
        }

        #endregion

        #region fetch child
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Change events are off while rows are added in bulk and are turned back on
            // afterwards.
            RaiseListChangedEvents = false;
            while (reader.Read())
                this.Add(WrkFixedFeesEntity.GetItem(reader));
            RaiseListChangedEvents = true;
        }


        #endregion
    }
}
