#region "Code Smarter Designer Region"
// SMARTER SYSTEMS GENERATED CODE SECTION: DO NOT EDIT THIS REGION!
// !!! WARNING !!! - Anything you change in this designer region will be lost when regenerated. 
// To view the source properties and other information related to this business object open the 
// "ServiceFiscalPeriodEntityList.codesmarter" file and add a new entry, or modify an existing one to 
// generate new code for this business object.

namespace Albezo.BusinessServices.Budget
{
    using System;
    using System.Data;
    using System.Linq;
    using Albezo.CommonServices.Extensions;
    using Csla;
    using Csla.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Albezo.CommonServices.BO.Rules;

	[Serializable()]
	public class ServiceFiscalPeriodEntityList : CPBusinessListBase<ServiceFiscalPeriodEntityList, ServiceFiscalPeriodEntity> 
	{	
		#region "Additional Properties"
		
        /// <summary>
        /// Create a new ServiceFiscalPeriodEntity
        /// </summary>
        public ServiceFiscalPeriodEntity NewItem()
        {
            var item = DataPortal.CreateChild<ServiceFiscalPeriodEntity>(new SingleCriteria<ServiceFiscalPeriodEntity, ServiceEntity>((ServiceEntity)Parent));
            Add(item);
            return item;
        }
        
        /// <summary>
        /// Create new list
        /// </summary>
        internal static ServiceFiscalPeriodEntityList NewList() 
        {
	        return new ServiceFiscalPeriodEntityList();
        }
        
        /// <summary>
        ///  Find a child item within this list
        /// </summary>
        public ServiceFiscalPeriodEntity FindWrkServiceFiscalPeriod(Guid id)
        {
            return this.Where(s => s.FiscalPeriodId == id).FirstOrDefault();
        }

        #endregion

		#region "Data Access & Factory Methods"

         #region "Factory Methods"

		/// <summary>
		/// Get list
		/// </summary>
		internal static ServiceFiscalPeriodEntityList GetList(CPSafeDataReader reader)
		{
            return DataPortal.FetchChild<ServiceFiscalPeriodEntityList>(reader);
		}		
		#endregion

		#region "Data Access"

		protected void Child_Fetch(CPSafeDataReader reader)
		{
			this.RaiseListChangedEvents = false;

			// read the data from the passed in SafeDataReader
			while (reader.Read())		
			{
                Add(ServiceFiscalPeriodEntity.GetItem(reader));
			}

			this.RaiseListChangedEvents = true;

		}
        
		#endregion
         #endregion
	 }
}
#endregion "Code Smarter Designer Region"
