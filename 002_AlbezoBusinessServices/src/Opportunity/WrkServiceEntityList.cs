/*
 * Holds the WrkServiceEntity children of an OpportunityEntity, creating them empty or filling them
 * from a data reader through the CSLA child data portal, and finds items by OpportunityServiceId.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using System;

namespace Albezo.BusinessServices.Opportunity
{
    [Serializable()]
    public class WrkServiceEntityList : CPBusinessListBase<WrkServiceEntityList, WrkServiceEntity>
    {
        protected override WrkServiceEntity AddNewCore()
        {
            // The new child gets its owning opportunity through the criteria, so Parent must be an
            // OpportunityEntity or the cast throws.
            var item = DataPortal.CreateChild<WrkServiceEntity>(new SingleCriteria<WrkServiceEntity, OpportunityEntity>((OpportunityEntity)Parent));
            Add(item);

            return item;
        }

        internal static WrkServiceEntityList NewList()
        {
            return new WrkServiceEntityList();
        }

        internal static WrkServiceEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WrkServiceEntityList>(reader);
        }

        public WrkServiceEntity FindWrkService(Guid id)
        {
            // Linear scan that returns the first match, or null when no item has that id.
            foreach (WrkServiceEntity item in this)
            {
                if (item.OpportunityServiceId.Equals(id))
                {
                    return item;
                }
            }

            return null;
        }

        /// <summary>
        /// Loads the Business object from the database.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List-changed notifications are paused while rows are added one by one, then turned
            // back on after the last row.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(WrkServiceEntity.GetItem(reader));
            }
            this.RaiseListChangedEvents = true;
        }
    }
}
