/*
 * Holds the dated rates of one ExchangeRateEntity as a child list. It creates new items with the
 * owning entity as criteria and appends them, and it fills itself from a reader, one item per row.
 */
using System;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;


namespace Albezo.BusinessServices.ExchangeRate
{
	
    [global::System.Serializable()]
	public class ExchangeRateItemEntityList : CPBusinessListBase<ExchangeRateItemEntityList, ExchangeRateItemEntity>
	{
		public ExchangeRateItemEntity NewExchangeRateItemEntity()
		{
			// Parent must already be the owning ExchangeRateEntity; the items' rules and saves go
			// through it.
			var item = DataPortal.CreateChild<ExchangeRateItemEntity>(new SingleCriteria<ExchangeRateItemEntity, Albezo.BusinessServices.ExchangeRate.ExchangeRateEntity>((ExchangeRateEntity)this.Parent));
			this.Add(item);
		    return item;
		}

        internal static ExchangeRateItemEntityList NewExchangeRateItemEntityList()
        {
            return new ExchangeRateItemEntityList();
        }

        public ExchangeRateItemEntityList()
		{
			MarkAsChild();
		}

		internal static ExchangeRateItemEntityList GetExchangeRateItemEntityList(SafeDataReader reader)
		{
			return DataPortal.FetchChild<ExchangeRateItemEntityList>(reader);
		}
		
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// List-changed events are turned off during the bulk load so bound views refresh once
			// instead of once per added row.
			RaiseListChangedEvents = false;
			while (reader.Read())
			{
				this.Add(ExchangeRateItemEntity.GetExchangeRateItemEntity(reader));
			}
			RaiseListChangedEvents = true;
		}
		
	}
}
