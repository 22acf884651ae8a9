#region "Code Smarter Designer Region"
// SMARTER SYSTEMS GENERATED CODE SECTION: DO NOT EDIT THIS REGION!
// !!! WARNING !!! - Anything you change in this designer region will be lost when regenerated. 
// To view the source properties and other information related to this business object open the 
// "ExpenseFiscalPeriodEntityList.codesmarter" file and add a new entry, or modify an existing one to 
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
	public class ExpenseFiscalPeriodEntityList : CPBusinessListBase<ExpenseFiscalPeriodEntityList, ExpenseFiscalPeriodEntity> 
	{	
		#region "Additional Properties"
		
        /// <summary>
        /// Create a new ExpenseFiscalPeriodEntity
        /// </summary>
        public ExpenseFiscalPeriodEntity NewItem()
        {
            var item = DataPortal.CreateChild<ExpenseFiscalPeriodEntity>(new SingleCriteria<ExpenseFiscalPeriodEntity, ExpenseEntity>((ExpenseEntity)Parent));
            Add(item);
            return item;
        }
        
        /// <summary>
        /// Create new list
        /// </summary>
        public static ExpenseFiscalPeriodEntityList NewList() 
        {
	        return new ExpenseFiscalPeriodEntityList();
        }

        #endregion

		#region "Data Access & Factory Methods"

         #region "Factory Methods"

		/// <summary>
		/// Get list
		/// </summary>
		internal static ExpenseFiscalPeriodEntityList GetList(CPSafeDataReader reader)
		{
            return DataPortal.FetchChild<ExpenseFiscalPeriodEntityList>(reader);
		}        
		#endregion

		#region "Data Access"
        
        /// <summary>
        /// Finds the item for the given fiscal period within this list.
        /// </summary>
        public ExpenseFiscalPeriodEntity FindExpenseFiscalPeriod(Guid fiscalPeriodId)
        {
            return this.Where(s => s.FiscalPeriodId == fiscalPeriodId).FirstOrDefault();
        }

		protected void Child_Fetch(CPSafeDataReader reader)
		{
			this.RaiseListChangedEvents = false;

			// read the data from the passed in SafeDataReader
			while (reader.Read())		
			{
                Add(ExpenseFiscalPeriodEntity.GetItem(reader));
			}

			this.RaiseListChangedEvents = true;

		}
        
		#endregion
         #endregion
	 }
}
#endregion "Code Smarter Designer Region"
