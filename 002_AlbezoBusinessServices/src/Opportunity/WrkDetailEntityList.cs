/*
 * Holds an opportunity's detail entities as a child list that starts empty or is loaded from a
 * data reader one row at a time. New items are created through the data portal, with the parent
 * opportunity as criteria, and then appended.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;

namespace Albezo.BusinessServices.Opportunity
{
    [Serializable()]
    public class WrkDetailEntityList : Albezo.CommonServices.BO.CPBusinessListBase<WrkDetailEntityList,WrkDetailEntity>
    {
        protected override WrkDetailEntity AddNewCore()
        {
            // A parent of any other type makes this cast throw.
            WrkDetailEntity item = DataPortal.CreateChild<WrkDetailEntity>(
                new SingleCriteria<WrkDetailEntity, OpportunityEntity>((OpportunityEntity)this.Parent));
            Add(item);
            return item;
        }

        internal static WrkDetailEntityList NewList()
        {
           return new WrkDetailEntityList();
        }

        internal static WrkDetailEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WrkDetailEntityList>(reader);
        }

        public WrkDetailEntity FindWrkDetail(Guid id)
        {
            // Returns the first match, or null if no item has this id.
            return this.Where(s => s.OpportunityDetailId == id).FirstOrDefault();
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Turning off change events keeps listeners from getting one event per loaded row.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
                this.Add(WrkDetailEntity.GetItem(reader));

            this.RaiseListChangedEvents = true;
        }

    }
}
