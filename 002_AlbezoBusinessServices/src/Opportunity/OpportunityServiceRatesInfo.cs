/*
 * Holds a read-only set of rates, a date range, hours and a function identity, all loaded from one
 * reader row. A caller with an open reader calls GetItem, which goes through the data portal's
 * child fetch to Child_Fetch and then Fetch. Values are set only there, with LoadProperty, because
 * every property exposes just a getter.
 */
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Csla.Core;
using Albezo.CommonServices.Enumerations;
using System.Data.SqlClient;

namespace Albezo.BusinessServices.Opportunity
{
	[Serializable()]
	public class OpportunityServiceRatesInfo : CPReadOnlyBase<OpportunityServiceRatesInfo>
	{
		
		/// <summary>
		/// Like the other rate properties, this is read-only to callers and is filled from the
		/// column of the same name in Fetch.
		/// </summary>
		public decimal BillRate
		{
			get { return GetProperty(BillRateProperty); }
		}
		
		public decimal CostRate
		{
			get { return GetProperty(CostRateProperty); }
		}
		
		public decimal ResourceCostRate
		{
			get { return GetProperty(ResourceCostRateProperty); }
		}
		
		public decimal RoleCostRate
		{
			get { return GetProperty(RoleCostRateProperty); }
		}

        public decimal BOBillRate
        {
            get { return GetProperty(BOBillRateProperty); }
        }

        public decimal BOResCostRate
        {
            get { return GetProperty(BOResCostRateProperty); }
        }

        public decimal BORoleCostRate
        {
            get { return GetProperty(BORoleCostRateProperty); }
        }

        public SmartDate StartDate
        {
            get { return GetProperty(StartDateProperty); }
        }

        public SmartDate EndDate
        {
            get { return GetProperty(EndDateProperty); }
        }

        /// <summary>
        /// Loaded from the HR column, the only property whose column name differs from its own.
        /// </summary>
        public decimal Hours
        {
            get { return GetProperty(HoursProperty); }
        }

        /// <summary>
        /// Combines the FunctionId column as the identifier with FunctionDesc as the text.
        /// </summary>
        public IdentityField<System.Guid> FunctionId
        {
            get { return GetProperty(FunctionIdProperty); }
        }

        /// <summary>
        /// Registered descriptors under which Fetch stores each value and from which the getters
        /// read it.
        /// </summary>
        public static readonly PropertyInfo<decimal> BillRateProperty = RegisterProperty<decimal>(c => c.BillRate);
		public static readonly PropertyInfo<decimal> CostRateProperty = RegisterProperty<decimal>(c => c.CostRate);
		public static readonly PropertyInfo<decimal> ResourceCostRateProperty = RegisterProperty<decimal>(c => c.ResourceCostRate);
		public static readonly PropertyInfo<decimal> RoleCostRateProperty = RegisterProperty<decimal>(c => c.RoleCostRate);
		public static readonly PropertyInfo<decimal> BOBillRateProperty = RegisterProperty<decimal>(c => c.BOBillRate);
        public static readonly PropertyInfo<decimal> BOResCostRateProperty = RegisterProperty<decimal>(c => c.BOResCostRate);
        public static readonly PropertyInfo<decimal> BORoleCostRateProperty = RegisterProperty<decimal>(c => c.BORoleCostRate);
        public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(c => c.StartDate);
        public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(c => c.EndDate);
        public static readonly PropertyInfo<decimal> HoursProperty = RegisterProperty<decimal>(c => c.Hours);
        public static readonly PropertyInfo<IdentityField<System.Guid>> FunctionIdProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.FunctionId);

        /// <summary>
        /// Reads only the reader's current row; the caller advances the reader and decides how many
        /// items to build.
        /// </summary>
        internal static OpportunityServiceRatesInfo GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<OpportunityServiceRatesInfo>(reader);
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            Fetch(reader);
        }

        /// <summary>
        /// Expects twelve named columns for eleven properties, since FunctionId takes both
        /// FunctionId and FunctionDesc; each value is stored with LoadProperty, so no change
        /// tracking or rules run.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(BillRateProperty, reader.GetDecimal("BillRate"));
            LoadProperty(CostRateProperty, reader.GetDecimal("CostRate"));
            LoadProperty(ResourceCostRateProperty, reader.GetDecimal("ResourceCostRate"));
            LoadProperty(RoleCostRateProperty, reader.GetDecimal("RoleCostRate"));
            LoadProperty(BOBillRateProperty, reader.GetDecimal("BOBillRate"));
            LoadProperty(BOResCostRateProperty, reader.GetDecimal("BOResCostRate"));
            LoadProperty(BORoleCostRateProperty, reader.GetDecimal("BORoleCostRate"));
            LoadProperty(StartDateProperty, reader.GetSmartDate("StartDate"));
            LoadProperty(EndDateProperty, reader.GetSmartDate("EndDate"));
            LoadProperty(HoursProperty, reader.GetDecimal("HR"));
            LoadProperty(FunctionIdProperty, reader.GetIdentityField("FunctionId", "FunctionDesc"));
        }

        #region Factory Methods

        /// <summary>
        /// Parameterless constructor used when the data portal creates the object before calling
        /// Child_Fetch.
        /// </summary>
        public OpportunityServiceRatesInfo()
        { 
        }

        #endregion
    }
}
