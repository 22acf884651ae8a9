/*
 * Keeps a parent's fixed-fee split-bill override children, which start empty, load from a data
 * reader or grow one item at a time. NewItem takes the fixed-fee ID from the parent and creates
 * the child through the data portal with it. FindSplitBillOverride looks up an override by fixed
 * fee and customer.
 */
using System;
using System.Data.SqlClient;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Engagement
{
	/// <summary>
	/// FixedFeeSplitBillOverrideEntityList
	/// </summary>
	[Serializable()]
    public class FixedFeeSplitBillOverrideEntityList : CPBusinessListBase<FixedFeeSplitBillOverrideEntityList, FixedFeeSplitBillOverrideEntity>
	{
		#region Business Methods
		public FixedFeeSplitBillOverrideEntity NewItem()
		{
			// Only a parent whose runtime type name is exactly FixedFeeEntity takes the first
			// branch. Any other parent is cast to FixedFeeScheduleEntity, so a parent of neither
			// type throws InvalidCastException.
			Guid fixedFeeId = ((object)Parent).GetType().Name == "FixedFeeEntity" ? ((FixedFeeEntity)(object)Parent).FixedFeeID : ((FixedFeeScheduleEntity)(object)Parent).FixedFeeID;

            FixedFeeSplitBillOverrideEntity item = DataPortal.CreateChild<FixedFeeSplitBillOverrideEntity>(fixedFeeId);
			Add(item);
			return item;
		}

        /// <summary>
        /// Scans in list order and returns the first item that matches both IDs. Returns null when
        /// nothing matches or the list is empty.
        /// </summary>
        public FixedFeeSplitBillOverrideEntity FindSplitBillOverride(Guid fixedFeeId, Guid customerId)
        {
            foreach (FixedFeeSplitBillOverrideEntity splitBillOverride in this)
            {
                if (splitBillOverride.EngagementFixedFeeId.Equals(fixedFeeId))
                {
                    if (splitBillOverride.CustomerId.Id.Equals(customerId))
                    {
                        return splitBillOverride;
                    }
                }
            }

            return null;
        }
		#endregion

		#region Factory Methods

		internal static FixedFeeSplitBillOverrideEntityList NewList()
		{
			return new FixedFeeSplitBillOverrideEntityList();
		}

		/// <summary>
		/// Child_Fetch reads every remaining row of the reader, so the reader must be positioned
		/// before the first row to be loaded.
		/// </summary>
		internal static FixedFeeSplitBillOverrideEntityList GetList(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<FixedFeeSplitBillOverrideEntityList>(reader);
		}

		#endregion

		#region Data Access

		protected void Child_Fetch(CPSafeDataReader reader)
		{
            // List-changed events are off during the bulk load, so listeners are not notified once
            // per row. They are turned back on after the last row.
            RaiseListChangedEvents = false;
            while (reader.Read())
                Add(FixedFeeSplitBillOverrideEntity.GetItem(reader));
            RaiseListChangedEvents = true;
		}

		#endregion
	}
}
