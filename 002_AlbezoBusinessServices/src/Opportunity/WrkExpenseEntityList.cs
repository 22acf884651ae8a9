/*
 * Keeps an opportunity's expense items as a CSLA child list, filled from a data reader row by row,
 * with new items created for the parent opportunity and lookup by expense id.
 */
using System;
using System.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Enumerations;
using Csla;
using Csla.Data;
using System.Data;


namespace Albezo.BusinessServices.Opportunity
{
	[Serializable]
	public class WrkExpenseEntityList : Albezo.CommonServices.BO.CPBusinessListBase<WrkExpenseEntityList, WrkExpenseEntity>
	{
		#region Methods

		protected override WrkExpenseEntity AddNewCore()
		{
			// Casts Parent to OpportunityEntity, so the list must belong to an opportunity or the
			// cast throws.
			WrkExpenseEntity item = DataPortal.CreateChild<WrkExpenseEntity>(new SingleCriteria<WrkExpenseEntity, OpportunityEntity>((OpportunityEntity)this.Parent));
			Add(item);
			return item;
		}

		internal static WrkExpenseEntityList NewList()
		{
			return new WrkExpenseEntityList();
		}

		#endregion Methods

		#region Data Access Methods



		internal static WrkExpenseEntityList GetList(CPSafeDataReader reader)
		{ 
			return DataPortal.FetchChild<WrkExpenseEntityList>(reader);
		}

		#endregion Data Access Methods



		public WrkExpenseEntity FindWrkDetail(Guid id)
		{
			// Returns null when no item has that id.
			return this.Where(e => e.OpportunityExpensesId == id).FirstOrDefault<WrkExpenseEntity>();
		}

		#region Child Data Access

		protected void Child_Fetch(CPSafeDataReader reader)
		{

			// Turns off list-change events during the bulk load; they come back on after the last
			// row.
			this.RaiseListChangedEvents = false;
			while (reader.Read())
			{
				Add(WrkExpenseEntity.GetItem(reader));
			}
			this.RaiseListChangedEvents = true;

		}

		#endregion Child Data Access

	}
}
