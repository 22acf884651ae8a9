using System;
using Albezo.CommonServices.BO;
using Csla;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;


namespace Albezo.BusinessServices.Engagement
{
/// <summary>
/// BillingRateHistoryEntityList (editable child list)<br/>
/// This is a generated <see cref="BillingRateHistoryEntityList"/> business object.
/// This class is a child collection.
/// </summary>
/// <remarks>
/// The items of the collection are <see cref="BillingRateHistoryEntity"/> objects.
/// </remarks>
	[Serializable]
	public class BillingRateHistoryEntityList : CPBusinessListBase<BillingRateHistoryEntityList, BillingRateHistoryEntity>
	{
		#region Factory Methods
    /// <summary>
    /// Creates the item through the child data portal with the parent billing rate as criteria, so
    /// this list must be attached to a BillingRateEntity parent or the cast fails.
    /// </summary>
    public BillingRateHistoryEntity NewItem()
    {
        // add a new item
        var newItem = DataPortal.CreateChild<BillingRateHistoryEntity>(new Csla.SingleCriteria<BillingRateHistoryEntity, BillingRateEntity>((BillingRateEntity)Parent));
        // Adding marks the new item as a child of this list, so it is saved with the parent's next
        // save.
        Add(newItem);

        return newItem;
    }

		internal static BillingRateHistoryEntityList NewList()
		{
			return new BillingRateHistoryEntityList();
		}

		internal static BillingRateHistoryEntityList GetList(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<BillingRateHistoryEntityList>(reader);
		}
    /// <summary>
    /// Find BillingRatesEffectiveDates child matching the indicated id
    /// </summary>
    /// <param name="id">The BillingRatesEffectiveDatesID to look for.</param>
    public BillingRateHistoryEntity FindBillingRateHistoryItem(Guid id)
    {
        // Linear scan; returns the first match, and null when no item has the given id.
        foreach (BillingRateHistoryEntity item in this)
            if (item.BillingRatesEffectiveDatesID.Equals(id))
                return (item);

        return null;
    }
    /// <summary>
		/// Used by child object to load all child objects children.
		/// </summary>
		/// <param name="reader">DataReader to use for loading data.</param>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// Suppresses a list-changed event per row while loading; turned back on after the
			// loop, but not if a row read throws.
			RaiseListChangedEvents = false;
			
			while (reader.Read())
			{
				// Each row advances the same reader, so items load in the order the query returned
				// them.
				Add(BillingRateHistoryEntity.GetItem(reader));
			}
			
			RaiseListChangedEvents = true;
		}
		
		#endregion

		#region Constructor

		/// <summary>
		/// Default ctor.
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic", Justification="Required for this business object")]
		public BillingRateHistoryEntityList()
		{ }
		#endregion
		
	}
}
