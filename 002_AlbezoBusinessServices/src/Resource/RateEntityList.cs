/*
 * Keeps a resource's rate items as a CSLA child list, adding new items tied to the owning resource
 * and filling itself row by row from a data reader.
 */
namespace Albezo.BusinessServices.Resource
{
	using System;
	using Csla;
	using Albezo.CommonServices.BO;
	using Albezo.CommonServices.BO.Data;
  	using Albezo.CommonServices.MetaDataV2;

	[Serializable()]
	public class RateEntityList : CPBusinessListBase<RateEntityList,RateEntity>,IMetadata
	{
      	public MetaDataEntityList MetaData {
          get {
             return new MetadataCache().Get("RateEntity");
          }  
        }
		
		public RateEntity NewItem()
		{
			// The list's parent is cast to ResourceEntity and passed as criteria, so the new rate
			// knows its resource; a non-resource parent throws here.
			var t = Csla.DataPortal.CreateChild<RateEntity>(new SingleCriteria<RateEntity, ResourceEntity>((ResourceEntity) this.Parent));
			this.Add(t);
			return t;
		}

		internal static RateEntityList NewList() 
		{ 
			return new RateEntityList(); 
		}
		
		internal static RateEntityList GetList(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<RateEntityList>(reader);
		}

		protected void Child_Fetch(CPSafeDataReader reader)
        {
			// Events stay off during the bulk load so each added row raises no change notice.
			this.RaiseListChangedEvents = false;
			// Reads until the reader is exhausted; an empty reader leaves the list empty.
			while (reader.Read())
            {
				this.Add(RateEntity.GetItem(reader));
			}
			this.RaiseListChangedEvents = true;
		}
	}
}
