/*
 * Holds one fiscal-period line of an opportunity service as a CSLA editable child. Child_Fetch
 * fills it from a data reader, and Child_Insert, Child_Update and Child_DeleteSelf write the
 * OpportunityWrkSrvFiscalPeriods table on a transaction passed in. Three static helpers send a
 * criteria object through DataPortal.Create, and the overload matching that criteria type runs one
 * stored procedure on its own connection and transaction. Rules are built from page-content
 * captions, and the two date-window rules act only after PropertyHasChanged sets the shared
 * changeRule_Changed flag. PNDUnitType, resolved per logged-in user, picks which estimated-time
 * display value is written back.
 */
using System;
using System.Linq;
using System.Text;
using System.Data.SqlClient;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Csla;
using Csla.Core;
using Csla.Data;
using FluentValidation;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.DbCache;
using Albezo.BusinessServices.Shared;




namespace Albezo.BusinessServices.Opportunity
{
	#region " WrkServiceFiscalPeriodEntity "

	/// <summary>
		/// WrkServiceFiscalPeriodEntity (editable child object).
	/// </summary>
	[Serializable]
	public partial class WrkServiceFiscalPeriodEntity : CPBusinessBase<WrkServiceFiscalPeriodEntity>, IPNDMetadata
	{
		/// <summary>
		/// PropertyHasChanged sets this true when SStartDate or SEndDate is edited.
		/// ServiceStartDateMinRule and ServiceEndDateMaxRule skip their checks while it is false,
		/// so values loaded by Child_Fetch or Child_Create are not range-checked until a date
		/// changes through its setter. It is a plain field, not a registered property, so
		/// LoadProperty never touches it.
		/// </summary>
		private bool changeRule_Changed;

		#region " Properties "
		
		/// <summary>
		/// Child_Create and Fetch load this from the logged-in user's unit setting, not from the
		/// row. Child_Insert and Child_Update switch on it: "H", "D" and "F" choose
		/// PNDHEstimatedTime, PNDDEstimatedTime or PNDFEstimatedTime as the value stored in
		/// EstimatedTimeDisplay.
		/// </summary>
		public static readonly PropertyInfo<string> PNDUnitTypeProperty = RegisterProperty<string>(p => p.PNDUnitType);
		public string  PNDUnitType
		{
			get { return GetProperty(PNDUnitTypeProperty); }
			set { SetProperty(PNDUnitTypeProperty, value); }
		}

		    

		public static readonly PropertyInfo<System.Guid> OpportunityServiceIdProperty = RegisterProperty<System.Guid>(p => p.OpportunityServiceId);
		public System.Guid  OpportunityServiceId
		{
			get { return GetProperty(OpportunityServiceIdProperty); }
			set { SetProperty(OpportunityServiceIdProperty, value); }
		}

		    

		public static readonly PropertyInfo<System.Guid> FiscalPeriodIdProperty = RegisterProperty<System.Guid>(p => p.FiscalPeriodId);
		public System.Guid  FiscalPeriodId
		{
			get { return GetProperty(FiscalPeriodIdProperty); }
			set { SetProperty(FiscalPeriodIdProperty, value); }
		}

		    

		/// <summary>
		/// Fetch does not load this property, so on a fetched object it keeps default(Guid) unless
		/// a caller sets it. Child_Update then leaves the stored column alone through its NULLIF
		/// test, while Child_Insert writes whatever value it holds.
		/// </summary>
		public static readonly PropertyInfo<System.Guid> FiscalYearIdProperty = RegisterProperty<System.Guid>(p => p.FiscalYearId);
		public System.Guid  FiscalYearId
		{
			get { return GetProperty(FiscalYearIdProperty); }
			set { SetProperty(FiscalYearIdProperty, value); }
		}

		    

		/// <summary>
		/// Handled the same way as FiscalYearId: Fetch does not read it, insert writes it as it is,
		/// and update keeps the database value when the property still holds default(Guid).
		/// </summary>
		public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(p => p.OpportunityId);
		public System.Guid  OpportunityId
		{
			get { return GetProperty(OpportunityIdProperty); }
			set { SetProperty(OpportunityIdProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> EstimatedTimeProperty = RegisterProperty<decimal>(p => p.EstimatedTime);
		public decimal  EstimatedTime
		{
			get { return GetProperty(EstimatedTimeProperty); }
			set { SetProperty(EstimatedTimeProperty, value); }
		}

		    

		/// <summary>
		/// Fetch fills this property and the two after it from the same EstimatedTimeDisplay
		/// column, so all three start equal, and only the one named by PNDUnitType is saved. Only
		/// this one gets min and max rules in AddRules, so values put into the D or F variants are
		/// not range-checked.
		/// </summary>
		public static readonly PropertyInfo<decimal> PNDHEstimatedTimeProperty = RegisterProperty<decimal>(p => p.PNDHEstimatedTime);
		public decimal  PNDHEstimatedTime
		{
			get { return GetProperty(PNDHEstimatedTimeProperty); }
			set { SetProperty(PNDHEstimatedTimeProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> PNDDEstimatedTimeProperty = RegisterProperty<decimal>(p => p.PNDDEstimatedTime);
		public decimal  PNDDEstimatedTime
		{
			get { return GetProperty(PNDDEstimatedTimeProperty); }
			set { SetProperty(PNDDEstimatedTimeProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> PNDFEstimatedTimeProperty = RegisterProperty<decimal>(p => p.PNDFEstimatedTime);
		public decimal  PNDFEstimatedTime
		{
			get { return GetProperty(PNDFEstimatedTimeProperty); }
			set { SetProperty(PNDFEstimatedTimeProperty, value); }
		}


		public static readonly PropertyInfo<decimal> BillingRateProperty = RegisterProperty<decimal>(p => p.BillingRate);
		public decimal  BillingRate
		{
			get { return GetProperty(BillingRateProperty); }
			set { SetProperty(BillingRateProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> CostRateProperty = RegisterProperty<decimal>(p => p.CostRate);
		public decimal  CostRate
		{
			get { return GetProperty(CostRateProperty); }
			set { SetProperty(CostRateProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> BillingAmountProperty = RegisterProperty<decimal>(p => p.BillingAmount);
		public decimal  BillingAmount
		{
			get { return GetProperty(BillingAmountProperty); }
			set { SetProperty(BillingAmountProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> CostAmountProperty = RegisterProperty<decimal>(p => p.CostAmount);
		public decimal  CostAmount
		{
			get { return GetProperty(CostAmountProperty); }
			set { SetProperty(CostAmountProperty, value); }
		}

		    

		public static readonly PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
		public string  sXML
		{
			get { return GetProperty(sXMLProperty); }
			set { SetProperty(sXMLProperty, value); }
		}

		    

		public static readonly PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
		public System.Guid  FPBillingOfficeId
		{
			get { return GetProperty(FPBillingOfficeIdProperty); }
			set { SetProperty(FPBillingOfficeIdProperty, value); }
		}

		    

		public static readonly PropertyInfo<int> TypeProperty = RegisterProperty<int>(c => c.Type);
		public int  Type
		{
			get { return GetProperty(TypeProperty); }
			set { SetProperty(TypeProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> MarginProperty = RegisterProperty<decimal>(c => c.Margin);
		public decimal  Margin
		{
			get { return GetProperty(MarginProperty); }
			set { SetProperty(MarginProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> ReEstimatedTimeProperty = RegisterProperty<decimal>(c => c.ReEstimatedTime);
		public decimal  ReEstimatedTime
		{
			get { return GetProperty(ReEstimatedTimeProperty); }
			set { SetProperty(ReEstimatedTimeProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> ReBillingAmountProperty = RegisterProperty<decimal>(c => c.ReBillingAmount);
		public decimal  ReBillingAmount
		{
			get { return GetProperty(ReBillingAmountProperty); }
			set { SetProperty(ReBillingAmountProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> ReCostAmountProperty = RegisterProperty<decimal>(c => c.ReCostAmount);
		public decimal  ReCostAmount
		{
			get { return GetProperty(ReCostAmountProperty); }
			set { SetProperty(ReCostAmountProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> ReMarginProperty = RegisterProperty<decimal>(c => c.ReMargin);
		public decimal  ReMargin
		{
			get { return GetProperty(ReMarginProperty); }
			set { SetProperty(ReMarginProperty, value); }
		}

		    

		public static readonly PropertyInfo<Csla.SmartDate> FPStartDateProperty = RegisterProperty<Csla.SmartDate>(c => c.FPStartDate);
		public Csla.SmartDate  FPStartDate
		{
			get { return GetProperty(FPStartDateProperty); }
			set { SetProperty(FPStartDateProperty, value); }
		}

		    

		public static readonly PropertyInfo<Csla.SmartDate> FPEndDateProperty = RegisterProperty<Csla.SmartDate>(c => c.FPEndDate);
		public Csla.SmartDate  FPEndDate
		{
			get { return GetProperty(FPEndDateProperty); }
			set { SetProperty(FPEndDateProperty, value); }
		}

		    

		/// <summary>
		/// Fetch fills this and the other IdentityField properties from an id column paired with a
		/// display-name column, for example BillingRoleId with BillingRole. The Guid? type allows a
		/// null id.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid?>> BillingRoleIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.BillingRoleId);
		public IdentityField<Guid?>  BillingRoleId
		{
			get { return GetProperty(BillingRoleIdProperty); }
			set { SetProperty(BillingRoleIdProperty, value); }
		}

		    

		public static readonly PropertyInfo<IdentityField<Guid?>> ResourceIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.ResourceId);
		public IdentityField<Guid?>  ResourceId
		{
			get { return GetProperty(ResourceIdProperty); }
			set { SetProperty(ResourceIdProperty, value); }
		}

		    

		public static readonly PropertyInfo<IdentityField<Guid?>> FunctionIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.FunctionId);
		public IdentityField<Guid?>  FunctionId
		{
			get { return GetProperty(FunctionIdProperty); }
			set { SetProperty(FunctionIdProperty, value); }
		}

		    

		public static readonly PropertyInfo<IdentityField<Guid?>> BillingOfficeIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.BillingOfficeId);
		public IdentityField<Guid?>  BillingOfficeId
		{
			get { return GetProperty(BillingOfficeIdProperty); }
			set { SetProperty(BillingOfficeIdProperty, value); }
		}

		    

		public static readonly PropertyInfo<Csla.SmartDate> SStartDateProperty = RegisterProperty<Csla.SmartDate>(c => c.SStartDate);
		public Csla.SmartDate  SStartDate
		{
			get { return GetProperty(SStartDateProperty); }
			set { SetProperty(SStartDateProperty, value); }
		}

		    

		public static readonly PropertyInfo<Csla.SmartDate> SEndDateProperty = RegisterProperty<Csla.SmartDate>(c => c.SEndDate);
		public Csla.SmartDate  SEndDate
		{
			get { return GetProperty(SEndDateProperty); }
			set { SetProperty(SEndDateProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> DiscountProperty = RegisterProperty<decimal>(c => c.Discount);
		public decimal  Discount
		{
			get { return GetProperty(DiscountProperty); }
			set { SetProperty(DiscountProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> StandardBillingRateProperty = RegisterProperty<decimal>(c => c.StandardBillingRate);
		public decimal  StandardBillingRate
		{
			get { return GetProperty(StandardBillingRateProperty); }
			set { SetProperty(StandardBillingRateProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> StandardCostRateProperty = RegisterProperty<decimal>(c => c.StandardCostRate);
		public decimal  StandardCostRate
		{
			get { return GetProperty(StandardCostRateProperty); }
			set { SetProperty(StandardCostRateProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> ResourceCostRateProperty = RegisterProperty<decimal>(c => c.ResourceCostRate);
		public decimal  ResourceCostRate
		{
			get { return GetProperty(ResourceCostRateProperty); }
			set { SetProperty(ResourceCostRateProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> RoleCostRateProperty = RegisterProperty<decimal>(c => c.RoleCostRate);
		public decimal  RoleCostRate
		{
			get { return GetProperty(RoleCostRateProperty); }
			set { SetProperty(RoleCostRateProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> BOBillRateProperty = RegisterProperty<decimal>(c => c.BOBillRate);
		public decimal  BOBillRate
		{
			get { return GetProperty(BOBillRateProperty); }
			set { SetProperty(BOBillRateProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> BORoleCostRateProperty = RegisterProperty<decimal>(c => c.BORoleCostRate);
		public decimal  BORoleCostRate
		{
			get { return GetProperty(BORoleCostRateProperty); }
			set { SetProperty(BORoleCostRateProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> BOResCostRateProperty = RegisterProperty<decimal>(c => c.BOResCostRate);
		public decimal  BOResCostRate
		{
			get { return GetProperty(BOResCostRateProperty); }
			set { SetProperty(BOResCostRateProperty, value); }
		}

		    

		/// <summary>
		/// GetCodeField fills this from the BOBillCurr and BillingCurrency columns, so it holds a
		/// string code rather than a Guid id.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<string>> BOBillCurrProperty = RegisterProperty<IdentityField<string>>(c => c.BOBillCurr);
		public IdentityField<string>  BOBillCurr
		{
			get { return GetProperty(BOBillCurrProperty); }
			set { SetProperty(BOBillCurrProperty, value); }
		}

		    

		/// <summary>
		/// Read from an integer column and turned into a bool by Convert.ToBoolean, as are
		/// FixedFee, Capital, ManualRecord and IsLinkedToFundingSource.
		/// </summary>
		public static readonly PropertyInfo<bool> DailyAllocationChangedProperty = RegisterProperty<bool>(c => c.DailyAllocationChanged);
		public bool  DailyAllocationChanged
		{
			get { return GetProperty(DailyAllocationChangedProperty); }
			set { SetProperty(DailyAllocationChangedProperty, value); }
		}

		    

		public static readonly PropertyInfo<System.Guid> LockResourceIdProperty = RegisterProperty<System.Guid>(c => c.LockResourceId);
		public System.Guid  LockResourceId
		{
			get { return GetProperty(LockResourceIdProperty); }
			set { SetProperty(LockResourceIdProperty, value); }
		}

		    

		public static readonly PropertyInfo<bool> FixedFeeProperty = RegisterProperty<bool>(c => c.FixedFee);
		public bool  FixedFee
		{
			get { return GetProperty(FixedFeeProperty); }
			set { SetProperty(FixedFeeProperty, value); }
		}

		    

		public static readonly PropertyInfo<System.Guid> FixedFeeIdProperty = RegisterProperty<System.Guid>(c => c.FixedFeeId);
		public System.Guid  FixedFeeId
		{
			get { return GetProperty(FixedFeeIdProperty); }
			set { SetProperty(FixedFeeIdProperty, value); }
		}

		    

		public static readonly PropertyInfo<string> DeliverableProperty = RegisterProperty<string>(c => c.Deliverable);
		public string  Deliverable
		{
			get { return GetProperty(DeliverableProperty); }
			set { SetProperty(DeliverableProperty, value); }
		}

		    

		public static readonly PropertyInfo<decimal> FFAmountProperty = RegisterProperty<decimal>(c => c.FFAmount);
		public decimal  FFAmount
		{
			get { return GetProperty(FFAmountProperty); }
			set { SetProperty(FFAmountProperty, value); }
		}

		    

		public static readonly PropertyInfo<Csla.SmartDate> FFDateProperty = RegisterProperty<Csla.SmartDate>(c => c.FFDate);
		public Csla.SmartDate  FFDate
		{
			get { return GetProperty(FFDateProperty); }
			set { SetProperty(FFDateProperty, value); }
		}

		    

		public static readonly PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(c => c.Capital);
		public bool  Capital
		{
			get { return GetProperty(CapitalProperty); }
			set { SetProperty(CapitalProperty, value); }
		}

		    

		public static readonly PropertyInfo<bool> ManualRecordProperty = RegisterProperty<bool>(c => c.ManualRecord);
		public bool  ManualRecord
		{
			get { return GetProperty(ManualRecordProperty); }
			set { SetProperty(ManualRecordProperty, value); }
		}

		    

		public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(c => c.Comments);
		public string  Comments
		{
			get { return GetProperty(CommentsProperty); }
			set { SetProperty(CommentsProperty, value); }
		}

		    

		public static readonly PropertyInfo<int> RowPosProperty = RegisterProperty<int>(c => c.RowPos);
		public int  RowPos
		{
			get { return GetProperty(RowPosProperty); }
			set { SetProperty(RowPosProperty, value); }
		}

		    

		/// <summary>
		/// MinSDate and MinEDate bound the window that ServiceStartDateMinRule accepts for
		/// SStartDate, with both ends inclusive.
		/// </summary>
		public static readonly PropertyInfo<Csla.SmartDate> MinSDateProperty = RegisterProperty<Csla.SmartDate>(c => c.MinSDate);
		public Csla.SmartDate  MinSDate
		{
			get { return GetProperty(MinSDateProperty); }
			set { SetProperty(MinSDateProperty, value); }
		}

		    

		public static readonly PropertyInfo<Csla.SmartDate> MinEDateProperty = RegisterProperty<Csla.SmartDate>(c => c.MinEDate);
		public Csla.SmartDate  MinEDate
		{
			get { return GetProperty(MinEDateProperty); }
			set { SetProperty(MinEDateProperty, value); }
		}

		    

		/// <summary>
		/// MaxSDate and MaxEDate bound the window that ServiceEndDateMaxRule accepts for SEndDate,
		/// with both ends inclusive.
		/// </summary>
		public static readonly PropertyInfo<Csla.SmartDate> MaxSDateProperty = RegisterProperty<Csla.SmartDate>(c => c.MaxSDate);
		public Csla.SmartDate  MaxSDate
		{
			get { return GetProperty(MaxSDateProperty); }
			set { SetProperty(MaxSDateProperty, value); }
		}

		    

		public static readonly PropertyInfo<Csla.SmartDate> MaxEDateProperty = RegisterProperty<Csla.SmartDate>(c => c.MaxEDate);
		public Csla.SmartDate  MaxEDate
		{
			get { return GetProperty(MaxEDateProperty); }
			set { SetProperty(MaxEDateProperty, value); }
		}

		    

		public static readonly PropertyInfo<Csla.SmartDate> RMinSDateProperty = RegisterProperty<Csla.SmartDate>(c => c.RMinSDate);
		public Csla.SmartDate  RMinSDate
		{
			get { return GetProperty(RMinSDateProperty); }
			set { SetProperty(RMinSDateProperty, value); }
		}

		    

		public static readonly PropertyInfo<Csla.SmartDate> RMinEDateProperty = RegisterProperty<Csla.SmartDate>(c => c.RMinEDate);
		public Csla.SmartDate  RMinEDate
		{
			get { return GetProperty(RMinEDateProperty); }
			set { SetProperty(RMinEDateProperty, value); }
		}

		    

		public static readonly PropertyInfo<Csla.SmartDate> RMaxSDateProperty = RegisterProperty<Csla.SmartDate>(c => c.RMaxSDate);
		public Csla.SmartDate  RMaxSDate
		{
			get { return GetProperty(RMaxSDateProperty); }
			set { SetProperty(RMaxSDateProperty, value); }
		}

		    

		public static readonly PropertyInfo<Csla.SmartDate> RMaxEDateProperty = RegisterProperty<Csla.SmartDate>(c => c.RMaxEDate);
		public Csla.SmartDate  RMaxEDate
		{
			get { return GetProperty(RMaxEDateProperty); }
			set { SetProperty(RMaxEDateProperty, value); }
		}

		    

		public static readonly PropertyInfo<int> RowsCountProperty = RegisterProperty<int>(c => c.RowsCount);
		public int  RowsCount
		{
			get { return GetProperty(RowsCountProperty); }
			set { SetProperty(RowsCountProperty, value); }
		}

		    

		public static readonly PropertyInfo<string> LockedFromProperty = RegisterProperty<string>(c => c.LockedFrom);
		public string  LockedFrom
		{
			get { return GetProperty(LockedFromProperty); }
			set { SetProperty(LockedFromProperty, value); }
		}

		    

		public static readonly PropertyInfo<bool> IsLinkedToFundingSourceProperty = RegisterProperty<bool>(c => c.IsLinkedToFundingSource);
		public bool  IsLinkedToFundingSource
		{
			get { return GetProperty(IsLinkedToFundingSourceProperty); }
			set { SetProperty(IsLinkedToFundingSourceProperty, value); }
		}

		    

		
		/// <summary>
		/// Fetch loads WorkingDays and ConversionToDay from the row, and Child_Insert and
		/// Child_Update write them back unchanged.
		/// </summary>
		public static readonly PropertyInfo<int> WorkingDaysProperty = RegisterProperty<int>(p => p.WorkingDays);
        public int WorkingDays
        {
            get { return GetProperty(WorkingDaysProperty); }
            set { SetProperty(WorkingDaysProperty, value); }
        }

        public static readonly PropertyInfo<decimal> ConversionToDayProperty = RegisterProperty<decimal>(p => p.ConversionToDay);
        public decimal ConversionToDay
        {
            get { return GetProperty(ConversionToDayProperty); }
            set { SetProperty(ConversionToDayProperty, value); }
        }

        public static readonly PropertyInfo<decimal> ReEstimatedTimeDisplayProperty = RegisterProperty<decimal>(p => p.ReEstimatedTimeDisplay);
        public decimal ReEstimatedTimeDisplay
        {
            get { return GetProperty(ReEstimatedTimeDisplayProperty); }
            set { SetProperty(ReEstimatedTimeDisplayProperty, value); }
        }

        public static readonly PropertyInfo<bool> FPChangedProperty = RegisterProperty<bool>(p => p.FPChanged);
        public bool FPChanged
        {
            get { return GetProperty(FPChangedProperty); }
            set { SetProperty(FPChangedProperty, value); }
        }

		#endregion
		
		#region " Business Rules "

		/// <summary>
		/// CSLA builds business rules per type rather than per instance, so the captions fetched
		/// here are shared by every instance. The four IDs are requested in one loader call, and
		/// its PageContent and MetaData results go straight to AddRules.
		/// </summary>
		protected override void AddBusinessRules()
		{
			base.AddBusinessRules();
			// May be configured by Business Analyst.
            MobileList<string> PageContentIds = new MobileList<string>();
            PageContentIds.Add("99999");
            PageContentIds.Add("99998");
            PageContentIds.Add("93683");
            PageContentIds.Add("97739");
            var loaderCommand = BusinessRulesLoaderCommand.Execute(PageContentIds, /*customLocalizedMessages:*/string.Empty);
            AddRules(loaderCommand.PageContent, loaderCommand.MetaData);
        }

        /// <summary>
        /// Registers the rules only when pc is not null. With a null pc no rule is added at all, so
        /// objects of this type would report valid whatever they hold.
        /// </summary>
        void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            if (pc != null)
            {
                // Requires OpportunityServiceId, one half of the key that Child_Update and
                // Child_DeleteSelf match on. The caption comes from the "X-OpportunityServiceId"
                // page-content entry, and "60055" and -9 are passed through unchanged.
                BusinessRules.AddRule(new GuidRequiredRule(
                                                     OpportunityServiceIdProperty,
					                                pc.GetPageContentValue("X-OpportunityServiceId"),
                                                     "60055", -9)
                );

                // This min rule and the max rule after it keep PNDHEstimatedTime between 0 and
                // 99999.99. A value of 100000 breaks the max rule, -0.5 breaks the min rule, and
                // 40 passes both. Both use the caption found under "93683".
                BusinessRules.AddRule(new MinValueRule<decimal>(
                                                PNDHEstimatedTimeProperty,
                                                pc.GetPageContentValue("93683"),
                                                "70216", 0));

                BusinessRules.AddRule(new MaxValueRule<decimal>(
                                                PNDHEstimatedTimeProperty,
                                                pc.GetPageContentValue("93683"),
                                                "70216", 99999.99M, string.Empty, -9));

                // BillingAmount gets a wider bound, 0 to 99999999.99, so 100000000 breaks the max
                // rule while 5000000 passes both.
                BusinessRules.AddRule(new MinValueRule<decimal>(
                                                BillingAmountProperty,
                                                pc.GetPageContentValue("93683"),
                                                "70217", 0));

                BusinessRules.AddRule(new MaxValueRule<decimal>(
                                                BillingAmountProperty,
                                                pc.GetPageContentValue("93683"),
                                                "70217", 99999999.99M, string.Empty, -9));

                // CostAmount shares the BillingAmount bounds, caption and "70217" argument.
                BusinessRules.AddRule(new MinValueRule<decimal>(
                                                CostAmountProperty,
                                                pc.GetPageContentValue("93683"),
                                                "70217", 0));

                BusinessRules.AddRule(new MaxValueRule<decimal>(
                                                CostAmountProperty,
                                                pc.GetPageContentValue("93683"),
                                                "70217", 99999999.99M, string.Empty, -9));

                // The two-argument constructor supplies the rule's own default page-content ID for
                // the error text, so pc only provides the caption here.
                BusinessRules.AddRule(new ServiceStartDateMinRule(SStartDateProperty,
                                                pc.GetPageContentValue("97739")));

                // Follows the same two-argument pattern for SEndDate, with the caption looked up
                // under "97826".
                BusinessRules.AddRule(new ServiceEndDateMaxRule(SEndDateProperty,
                                                pc.GetPageContentValue("97826")));

                // A null primary property registers this check against the whole object instead of
                // one date. It therefore runs with full CheckRules calls, such as those in
                // Child_Create and Child_Fetch, rather than when a single date changes.
                BusinessRules.AddRule(new ServiceStartDateAndEndDateRule(null,
                                                pc.GetPageContentValue("70240")));
            }

        }

		#endregion

        #region " Factory Methods & Look-up methods"

        /// <summary>
        /// Setting DisableIEditableObject turns off CSLA's IEditableObject support, so data-bound
        /// grids that call BeginEdit, CancelEdit or EndEdit do not snapshot or restore this
        /// object's fields.
        /// </summary>
        public WrkServiceFiscalPeriodEntity()
        {
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Runs the worksheet save procedure for an opportunity without loading or returning an
        /// entity. DataPortal.Create routes the criteria to the DataPortal_Create overload that
        /// takes CriteriaServiceUpdateFromGrid, and the object it produces is discarded. If the
        /// procedure fails, the error reaches the caller as an exception after the transaction has
        /// been rolled back.
        /// </summary>
        public static void UpdateTmpServiceFromGrid(System.Guid opportunityId, System.Guid fpBillingOfficeId, System.Guid resourceId, string sXML, System.Guid staffingWorkgroupId, string billingType, string unitUsed)
        {
            DataPortal.Create<WrkServiceFiscalPeriodEntity>(new CriteriaServiceUpdateFromGrid(opportunityId, fpBillingOfficeId, resourceId, sXML, staffingWorkgroupId, billingType, unitUsed));
        }

		/// DO NOT USE - FOR FEDERATION ONLY
        internal static WrkServiceFiscalPeriodEntity GetItem(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
        {
            // Builds one child from the reader's current row through DataPortal.FetchChild, which
            // calls Child_Fetch. The reader must already be positioned on a row.
            return DataPortal.FetchChild <WrkServiceFiscalPeriodEntity> (reader);
        }

        /// <summary>
        /// Fills temporary service rows for an opportunity through Opp_InsertTmpServices, using the
        /// same pattern as UpdateTmpServiceFromGrid: DataPortal.Create runs the procedure and the
        /// result is discarded.
        /// </summary>
        public static void InsertTmpServices(System.Guid opportunityId, System.Guid fpBillingOfficeId, System.Guid resourceId, bool fpChanged, string billingType, bool bExternal)
        {
            // The criteria constructor takes resourceId before fpBillingOfficeId, the reverse of
            // this method's parameter order. Both are Guids, so swapping them here would still
            // compile and would send each value to the other procedure parameter.
            CriteriaInsertTmpServices c = new CriteriaInsertTmpServices(opportunityId, resourceId, fpBillingOfficeId, fpChanged, billingType, bExternal);
            DataPortal.Create<WrkServiceFiscalPeriodEntity>(c);
        }

        /// <summary>
        /// Sends one service id and an XML string to Opp_OverrideTmpSrvFiscalPeriods through the
        /// matching DataPortal_Create overload; nothing is returned.
        /// </summary>
        public static void OverrideFiscalPeriods(System.Guid opportunityServiceId, string sXML)
        {
            CriteriaOverrideFiscalPeriods c = new CriteriaOverrideFiscalPeriods(opportunityServiceId, sXML);
            DataPortal.Create<WrkServiceFiscalPeriodEntity>(c);
        }

		#endregion

		# region "Create / Fetch / Insert / Update / Delete"
        protected void InitializeLists() { }

        /// <summary>
        /// CSLA calls this when a parent creates a new child; the SingleCriteria argument is not
        /// read. It sets up identity fields, loads PNDUnitType for the current user, then runs
        /// every rule so the new object starts with its broken-rule state known.
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<WrkServiceFiscalPeriodEntity, OpportunityEntity> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            // Reads the user id from the CSLA GlobalContext entry "LoggedInUser". If that entry is
            // absent or its text is not a Guid, the ToString call or the Guid constructor throws
            // and the child is not created. LoadProperty sets the value without running rules or
            // marking the object dirty.
            LoadProperty(PNDUnitTypeProperty, PlanningInDays.UserUnitType(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "OPP"));

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Runs Opp_SaveTmpSrvWorkSheet with all seven criteria values in one transaction: it
        /// commits on success and rolls back and rethrows on any exception, so from this side the
        /// procedure's work is all or nothing.
        /// </summary>
        protected void DataPortal_Create(CriteriaServiceUpdateFromGrid criteria)
        {
            var db = CPUtilities.CreateDatabase();
			// The cast requires the configured database to return a SqlConnection. Any other
			// provider fails here with InvalidCastException before the connection opens.
			using (var cn = (SqlConnection)db.CreateConnection())
			{
				cn.Open();
				var tx = cn.BeginTransaction();
				try
				{
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_SaveTmpSrvWorkSheet"))
                    {
                        cmd.Connection = cn;
                        // The command must be enlisted in the transaction explicitly. ADO.NET
                        // throws InvalidOperationException when a command runs on a connection
                        // with a pending local transaction and its Transaction property is not
                        // set.
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                        db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                        db.AddInParameter(cmd, "@sXML", DbType.String, criteria.sXML);
                        db.AddInParameter(cmd, "@StaffingWorkgroupId", DbType.Guid, criteria.StaffingWorkgroupId);
                        db.AddInParameter(cmd, "@BillingType", DbType.String, criteria.BillingType);
                        db.AddInParameter(cmd, "@UnitUsed", DbType.String, criteria.UnitUsed);
						cmd.ExecuteNonQuery();
                    }

					tx.Commit();
				}
				catch (Exception)
				{
					// The rollback runs before the bare throw, which rethrows the original
					// exception with its stack trace so the caller sees the real failure.
					tx.Rollback();
					throw;
				}
				// Close is reached only after a commit. On the exception path the using block
				// still disposes, and so closes, the connection.
				cn.Close();
			}
        }

        /// <summary>
        /// Uses the same transaction pattern as the grid save, calling
        /// Opp_OverrideTmpSrvFiscalPeriods with the service id and the XML text.
        /// </summary>
        protected void DataPortal_Create(CriteriaOverrideFiscalPeriods criteria)
        {
            var db = CPUtilities.CreateDatabase();
			using (var cn = (SqlConnection)db.CreateConnection())
			{
				cn.Open();
				var tx = cn.BeginTransaction();
				try
				{
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_OverrideTmpSrvFiscalPeriods"))
                    {
                        cmd.Connection = cn;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, criteria.OpportunityServiceId);
                        db.AddInParameter(cmd, "@sXML", DbType.String, criteria.sXML);
						cmd.ExecuteNonQuery();
                    }

					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}
				cn.Close();
			}
        }

        protected void DataPortal_Create(CriteriaInsertTmpServices criteria)
        {
            var db = CPUtilities.CreateDatabase();
			using (var cn = (SqlConnection)db.CreateConnection())
			{
				cn.Open();
				var tx = cn.BeginTransaction();
				try
				{
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_InsertTmpServices"))
                    {
                        cmd.Connection = cn;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                        // UserResourceId holds the resourceId argument the factory received, so
                        // that value arrives here as @ResourceId.
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.UserResourceId);
                        db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                        db.AddInParameter(cmd, "@PeriodsChanged", DbType.Boolean, criteria.FPChanged);
                        db.AddInParameter(cmd, "@BillingType", DbType.String, criteria.BillingType);
                        db.AddInParameter(cmd, "@bExternal", DbType.Boolean, criteria.ExternalClient);
						cmd.ExecuteNonQuery();
                    }

					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}
				cn.Close();
			}
        }
			
		/// <summary>
		/// CSLA calls this through FetchChild. The rule check runs after every property is loaded,
		/// and because changeRule_Changed is still false at that point the two date-window rules
		/// add no errors. The amount, time, required-id and date-order rules do apply to the loaded
		/// values.
		/// </summary>
		protected void Child_Fetch(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			InitializeIdentityFields();
			InitializeLists();
			Fetch(reader);
			BusinessRules.CheckRules();
		}
		
		private void Fetch(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			// PNDUnitType comes from the current user, not the row, so the same row can be written
			// back through a different display field for different users.
			LoadProperty(PNDUnitTypeProperty, PlanningInDays.UserUnitType(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "OPP"));
			LoadProperty(OpportunityServiceIdProperty, reader.GetGuid("OpportunityServiceId"));
			LoadProperty(FiscalPeriodIdProperty, reader.GetGuid("FiscalPeriodId"));
			LoadProperty(EstimatedTimeProperty, reader.GetDecimal("EstimatedTime"));
            // All three display properties take the single EstimatedTimeDisplay value. If the row
            // holds 7.5, each reads 7.5, and the save methods later write back only the one
            // matching PNDUnitType.
            LoadProperty(PNDHEstimatedTimeProperty, reader.GetDecimal("EstimatedTimeDisplay"));
            LoadProperty(PNDDEstimatedTimeProperty, reader.GetDecimal("EstimatedTimeDisplay"));
            LoadProperty(PNDFEstimatedTimeProperty, reader.GetDecimal("EstimatedTimeDisplay"));
			LoadProperty(BillingRateProperty, reader.GetDecimal("BillingRate"));
			LoadProperty(CostRateProperty, reader.GetDecimal("CostRate"));
			LoadProperty(BillingAmountProperty, reader.GetDecimal("BillingAmount"));
			LoadProperty(CostAmountProperty, reader.GetDecimal("CostAmount"));

            LoadProperty(WorkingDaysProperty, reader.GetInt32("WorkingDays"));
            LoadProperty(ConversionToDayProperty, reader.GetDecimal("ConversionToDay"));

            // Type, RowPos and RowsCount are read as Int32 and passed through Convert.ToInt32,
            // which returns them unchanged.
            LoadProperty(TypeProperty, Convert.ToInt32(reader.GetInt32("Type")));
            LoadProperty(MarginProperty, reader.GetDecimal("Margin"));
            LoadProperty(ReEstimatedTimeProperty, reader.GetDecimal("ReEstimatedTime"));
            LoadProperty(ReEstimatedTimeDisplayProperty, reader.GetDecimal("ReEstimatedTimeDisplay"));
            LoadProperty(ReBillingAmountProperty, reader.GetDecimal("ReBillingAmount"));
            LoadProperty(ReCostAmountProperty, reader.GetDecimal("ReCostAmount"));
            LoadProperty(ReMarginProperty, reader.GetDecimal("ReMargin"));
            LoadProperty(FPStartDateProperty, reader.GetDateTime("FPStartDate"));
            LoadProperty(FPEndDateProperty, reader.GetDateTime("FPEndDate"));
            // Each IdentityField is built from an id column and a display column, such as
            // ResourceId with ResourceName, so the entity carries both the key and its text.
            LoadProperty(BillingRoleIdProperty, reader.GetNullableIdentityField("BillingRoleId", "BillingRole"));
            LoadProperty(ResourceIdProperty, reader.GetNullableIdentityField("ResourceId","ResourceName"));
            LoadProperty(FunctionIdProperty, reader.GetNullableIdentityField("FunctionId", "FunctionName"));
            LoadProperty(BillingOfficeIdProperty, reader.GetNullableIdentityField("BillingOfficeId", "BODescription"));
            LoadProperty(SStartDateProperty, reader.GetDateTime("SStartDate"));
            LoadProperty(SEndDateProperty, reader.GetDateTime("SEndDate"));
            LoadProperty(DiscountProperty, Convert.ToDecimal(reader.GetDecimal("Discount")));
            LoadProperty(StandardBillingRateProperty, Convert.ToDecimal(reader.GetDecimal("StandardBillingRate")));
            LoadProperty(StandardCostRateProperty, Convert.ToDecimal(reader.GetDecimal("StandardCostRate")));
            LoadProperty(ResourceCostRateProperty, Convert.ToDecimal(reader.GetDecimal("ResourceCostRate")));
            LoadProperty(RoleCostRateProperty, Convert.ToDecimal(reader.GetDecimal("RoleCostRate")));
            LoadProperty(BOBillRateProperty, Convert.ToDecimal(reader.GetDecimal("BOBillRate")));
            LoadProperty(BORoleCostRateProperty, Convert.ToDecimal(reader.GetDecimal("BORoleCostRate")));
            LoadProperty(BOResCostRateProperty, Convert.ToDecimal(reader.GetDecimal("BOResCostRate")));
            LoadProperty(BOBillCurrProperty, reader.GetCodeField("BOBillCurr", "BillingCurrency"));
            // Flags are stored as integers: Convert.ToBoolean turns 0 into false and any other
            // value, such as 1 or 2, into true.
            LoadProperty(DailyAllocationChangedProperty, Convert.ToBoolean(reader.GetInt32("DailyAllocationChanged")));
            LoadProperty(LockResourceIdProperty, reader.GetGuid("LockResourceId"));
            LoadProperty(FixedFeeProperty, Convert.ToBoolean(reader.GetInt32("FixedFee")));
            LoadProperty(FixedFeeIdProperty, reader.GetGuid("FixedFeeId"));
            LoadProperty(DeliverableProperty, reader.GetString("Deliverable"));
            LoadProperty(FFAmountProperty, Convert.ToDecimal(reader.GetDecimal("FFAmount")));
            LoadProperty(FFDateProperty, reader.GetDateTime("FFDate"));
            LoadProperty(CapitalProperty, Convert.ToBoolean(reader.GetInt32("Capital")));
            LoadProperty(ManualRecordProperty, Convert.ToBoolean(reader.GetInt32("ManualRecord")));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(RowPosProperty, Convert.ToInt32(reader.GetInt32("RowPos")));
            LoadProperty(MinSDateProperty, reader.GetDateTime("MinSDate"));
            LoadProperty(MinEDateProperty, reader.GetDateTime("MinEDate"));
            LoadProperty(MaxSDateProperty, reader.GetDateTime("MaxSDate"));
            LoadProperty(MaxEDateProperty, reader.GetDateTime("MaxEDate"));
            LoadProperty(RMinSDateProperty, reader.GetDateTime("RMinSDate"));
            LoadProperty(RMinEDateProperty, reader.GetDateTime("RMinEDate"));
            LoadProperty(RMaxSDateProperty, reader.GetDateTime("RMaxSDate"));
            LoadProperty(RMaxEDateProperty, reader.GetDateTime("RMaxEDate"));
            LoadProperty(RowsCountProperty, Convert.ToInt32(reader.GetInt32("RowsCount")));
            LoadProperty(LockedFromProperty, reader.GetString("LockedFrom"));
            LoadProperty(IsLinkedToFundingSourceProperty, Convert.ToBoolean(reader.GetInt32("IsLinkedToFundingSource")));
        }

        /// <summary>
        /// Inserts this row's twelve columns on the caller's transaction, then saves any managed
        /// child objects on that same transaction, so a failure anywhere lets the caller roll back
        /// the whole save. Values are read with ReadProperty, which skips CSLA authorization
        /// checks.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder s = new StringBuilder();
                          s.Append("INSERT INTO  [OpportunityWrkSrvFiscalPeriods] (");
                          s.Append("             OpportunityServiceId ");
                          s.Append("            ,FiscalPeriodId ");
                          s.Append("            ,FiscalYearId ");
                          s.Append("            ,OpportunityId ");
                          s.Append("            ,EstimatedTime ");
                          s.Append("            ,BillingRate ");
                          s.Append("            ,CostRate ");
                          s.Append("            ,BillingAmount ");
                          s.Append("            ,CostAmount ");
                          s.Append("            ,EstimatedTimeDisplay ");
                          s.Append("            ,ConversionToDay ");
                          s.Append("            ,WorkingDays ");
                          s.Append(") VALUES (");
                          s.Append("             @OpportunityServiceId ");
                          s.Append("            ,@FiscalPeriodId ");
                          s.Append("            ,@FiscalYearId ");
                          s.Append("            ,@OpportunityId ");
                          s.Append("            ,@EstimatedTime ");
                          s.Append("            ,@BillingRate ");
                          s.Append("            ,@CostRate ");
                          s.Append("            ,@BillingAmount ");
                          s.Append("            ,@CostAmount ");
                          s.Append("            ,@EstimatedTimeDisplay ");
                          s.Append("            ,@ConversionToDay ");
                          s.Append("            ,@WorkingDays ");
                          s.Append(")");

            // The values reach the server as typed parameters rather than as text spliced into the
            // statement.
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, s.ToString()))
            {
                // The command takes its connection from the transaction passed in, so it runs
                // inside whatever transaction the parent opened.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, ReadProperty(OpportunityServiceIdProperty));
                db.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                db.AddInParameter(cmd, "@FiscalYearId", DbType.Guid, ReadProperty(FiscalYearIdProperty));
                db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                db.AddInParameter(cmd, "@EstimatedTime", DbType.Decimal, ReadProperty(EstimatedTimeProperty));
                db.AddInParameter(cmd, "@BillingRate", DbType.Decimal, ReadProperty(BillingRateProperty));
                db.AddInParameter(cmd, "@CostRate", DbType.Decimal, ReadProperty(CostRateProperty));
                db.AddInParameter(cmd, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                db.AddInParameter(cmd, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                // PNDUnitType must be "H", "D" or "F". For any other value, null included, no
                // @EstimatedTimeDisplay parameter is added, and SQL Server rejects the statement
                // because that variable is undeclared.
                switch (ReadProperty(PNDUnitTypeProperty))
                {
                    case "H":
                        db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDHEstimatedTimeProperty));
                        break;
                    case "D":
                        db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDDEstimatedTimeProperty));
                        break;
                    case "F":
                        db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDFEstimatedTimeProperty));
                        break;
                }

                db.AddInParameter(cmd, "@ConversionToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));
                db.AddInParameter(cmd, "@WorkingDays", DbType.Int32, ReadProperty(WorkingDaysProperty));

                cmd.ExecuteNonQuery();
            }

            // Passes the same transaction to the child objects managed by the field manager so
            // they save inside it and commit or roll back with this row.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Save uses this when the object is saved on its own. It runs the worksheet procedure in
        /// its own transaction with OpportunityId, FPBillingOfficeId, ResourceId and sXML, and
        /// issues no statement against OpportunityWrkSrvFiscalPeriods itself.
        /// </summary>
        protected override void DataPortal_Update()
        {
            var db = CPUtilities.CreateDatabase();
			using (SqlConnection cn = (SqlConnection)db.CreateConnection())
			{
				cn.Open();
                SqlTransaction tx = cn.BeginTransaction();
				try
				{
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_SaveTmpSrvWorkSheet"))
                    {
                        cmd.Connection = cn;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                        db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                        // ResourceId is an IdentityField, so its Id, a Guid?, is what gets sent. A
                        // null ResourceId object would throw NullReferenceException here.
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).Id);
                        db.AddInParameter(cmd, "@sXML", DbType.String, ReadProperty(sXMLProperty));
						cmd.ExecuteNonQuery();
                    }

					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}
				cn.Close();
			}
        }

        /// <summary>
        /// Updates the row matched by OpportunityServiceId and FiscalPeriodId on the caller's
        /// transaction, then saves managed children on it. Every amount, rate and time column is
        /// overwritten from the properties. FiscalYearId and OpportunityId are replaced only when
        /// their parameter differs from the all-zero Guid in the SQL.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder s = new StringBuilder();
                          s.Append("UPDATE  [OpportunityWrkSrvFiscalPeriods] ");
                          // NULLIF returns NULL when @FiscalYearId equals the all-zero Guid
                          // literal, and ISNULL then falls back to the column itself, leaving it
                          // unchanged; any other Guid overwrites the column. Fetch never loads
                          // FiscalYearId or OpportunityId, so a fetched and edited object keeps
                          // the stored values unless a caller assigns new ones.
                          s.Append("SET     FiscalYearId = ISNULL(NULLIF(@FiscalYearId, '00000000-0000-0000-0000-000000000000'), FiscalYearId) ");
                          s.Append("       ,OpportunityId = ISNULL(NULLIF(@OpportunityId, '00000000-0000-0000-0000-000000000000'), OpportunityId) ");
                          s.Append("       ,EstimatedTime = @EstimatedTime ");
                          s.Append("       ,BillingRate = @BillingRate ");
                          s.Append("       ,CostRate = @CostRate ");
                          s.Append("       ,BillingAmount = @BillingAmount ");
                          s.Append("       ,CostAmount = @CostAmount ");
                          s.Append("       ,EstimatedTimeDisplay = @EstimatedTimeDisplay ");
                          s.Append("       ,ConversionToDay = @ConversionToDay ");
                          s.Append("       ,WorkingDays = @WorkingDays ");
                          // The pair OpportunityServiceId and FiscalPeriodId identifies the row.
                          // If no row matches, nothing changes and no error is raised, because the
                          // row count from ExecuteNonQuery is ignored.
                          s.Append("WHERE   OpportunityServiceId = @OpportunityServiceId ");
                          s.Append("AND     FiscalPeriodId = @FiscalPeriodId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, s.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, ReadProperty(OpportunityServiceIdProperty));
                db.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                db.AddInParameter(cmd, "@FiscalYearId", DbType.Guid, ReadProperty(FiscalYearIdProperty));
                db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                db.AddInParameter(cmd, "@EstimatedTime", DbType.Decimal, ReadProperty(EstimatedTimeProperty));
                db.AddInParameter(cmd, "@BillingRate", DbType.Decimal, ReadProperty(BillingRateProperty));
                db.AddInParameter(cmd, "@CostRate", DbType.Decimal, ReadProperty(CostRateProperty));
                db.AddInParameter(cmd, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                db.AddInParameter(cmd, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                // Same unit-type precondition as in Child_Insert: only "H", "D" or "F" supplies
                // the @EstimatedTimeDisplay parameter.
                switch (ReadProperty(PNDUnitTypeProperty))
                {
                    case "H":
                        db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDHEstimatedTimeProperty));
                        break;
                    case "D":
                        db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDDEstimatedTimeProperty));
                        break;
                    case "F":
                        db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDFEstimatedTimeProperty));
                        break;
                }

                db.AddInParameter(cmd, "@ConversionToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));
                db.AddInParameter(cmd, "@WorkingDays", DbType.Int32, ReadProperty(WorkingDaysProperty));

                cmd.ExecuteNonQuery();
            }

            FieldManager.UpdateChildren(tx);
        }

        // Self deletion
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            // Deletes by the same two-column key as Child_Update, on the caller's transaction.
            // Unlike insert and update, it does not pass the transaction on to child objects, and
            // a missing row is not an error.
            var db = CPUtilities.CreateDatabase();
			StringBuilder s = new StringBuilder();
			              s.Append("DELETE FROM OpportunityWrkSrvFiscalPeriods ");
			              s.Append("WHERE  OpportunityServiceId = @OpportunityServiceId ");
			              s.Append("       AND FiscalPeriodId = @FiscalPeriodId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, s.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, ReadProperty(OpportunityServiceIdProperty));
                db.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                cmd.ExecuteNonQuery();
            }
        }
		
		#region " Additional Csla Methods "
		
		/// <summary>
		/// Runs after a property value changes through SetProperty. The base call comes first. For
		/// SStartDate and SEndDate the flag is then set and that date's rules run again, so the
		/// window rule sees the flag even on the first edit; any check the base call made ran while
		/// the flag was still false.
		/// </summary>
		protected override void PropertyHasChanged(IPropertyInfo property)
		{
			base.PropertyHasChanged(property);
            switch (property.Name)
            {
                case "SStartDate":
                    // The flag is set before CheckRules so that ServiceStartDateMinRule sees it as
                    // true during this check.
                    changeRule_Changed = true;
                    BusinessRules.CheckRules(SStartDateProperty);
                    break;
                case "SEndDate":
                    changeRule_Changed = true;
                    BusinessRules.CheckRules(SEndDateProperty);
                    break;
            }
		}
		
	    /// <summary>
	    /// Saves this object by inserting, updating or 
	    /// deleting database data as appropriate.
	    /// </summary>
	    /// <returns>A new version of the object that contains any
	    /// data updated during the save operation.</returns>
	    public WrkServiceFiscalPeriodEntity Save()
	    {
	    	// Lets this child be saved directly, with CSLA's usual guards: it refuses while an
	    	// edit level is open, while invalid unless marked deleted, or while busy. A clean
	    	// object is returned as it is without a data-portal call, and OnSaved fires in both
	    	// cases.
	    	WrkServiceFiscalPeriodEntity result = this;
	    	
	    	// An EditLevel above zero means an undo level opened by BeginEdit is still active.
	    	if (EditLevel > 0)
                throw new InvalidOperationException(Csla.Properties.Resources.NoSaveEditingException);
	    	// Invalid objects are rejected unless they are marked deleted; a deleted object passes
	    	// this guard even with broken rules.
	    	if (!IsValid && !IsDeleted)
                throw new Csla.Rules.ValidationException(Csla.Properties.Resources.NoSaveInvalidException);
	    	if (IsBusy)
                throw new InvalidOperationException(Csla.Properties.Resources.BusyObjectsMayNotBeSaved);
	    	
	    	// DataPortal.Update may return a different instance from this one, so callers must
	    	// keep using the returned object rather than the one they called Save on.
	    	if (IsDirty)
	    		result = DataPortal.Update <WrkServiceFiscalPeriodEntity> (this);
	    	else
	    		result = this;
	    	
			// Raises the Saved event with the result and no exception, on both the update path and
			// the no-change path.
			OnSaved(result, null, null);
	    	return result;
	    }
        #endregion
		#endregion

	}//WrkServiceFiscalPeriodEntity

	#endregion // WrkServiceFiscalPeriodEntity
    #region "Child Rules"

    /// <summary>
    /// ServiceStartDateMinRule
    /// </summary>
    partial class WrkServiceFiscalPeriodEntity
    {
        /// <summary>
        /// Checks that SStartDate lies between MinSDate and MinEDate, both ends inclusive, but only
        /// once the target's changeRule_Changed flag is set.
        /// </summary>
        private class ServiceStartDateMinRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "97739";

            /// <summary>
            /// AddRules uses this constructor: it takes the caption and fixes the page-content ID
            /// to DEFAULT_PAGECONTENTID and the last argument to -9.
            /// </summary>
            public ServiceStartDateMinRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }

            /// <summary>
            /// Lets a caller choose the page-content ID and the final numeric argument; the error
            /// message is then looked up by that page-content ID.
            /// </summary>
            public ServiceStartDateMinRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                WrkServiceFiscalPeriodEntity target = (WrkServiceFiscalPeriodEntity)context.Target;
                // While the flag is false the rule adds no result at all, so loaded or newly
                // created objects pass it whatever their dates are.
                if (target.changeRule_Changed)
                {
                    // For a window from the first to the last day of one month, a start on the
                    // 15th passes, a start on either boundary day passes, and a start on the first
                    // day of the next month fails.
                    bool validStartDate = (target.SStartDate >= target.MinSDate && target.SStartDate <= target.MinEDate) ? true : false;
                    if (!validStartDate)
                    {
                        // When the rule fails, the message text is looked up by PageContentId; it
                        // is not taken from the caption given to the constructor.
                        string message = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
                        context.AddErrorResult(message);
                    }
                }
            }
        }
    }

    /// <summary>
    /// ServiceEndDateMaxRule
    /// </summary>
    partial class WrkServiceFiscalPeriodEntity
    {
        /// <summary>
        /// Checks that SEndDate lies between MaxSDate and MaxEDate, both ends inclusive, again only
        /// after a date has been edited on this instance.
        /// </summary>
        private class ServiceEndDateMaxRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "97826";

            public ServiceEndDateMaxRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }

            public ServiceEndDateMaxRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                WrkServiceFiscalPeriodEntity target = (WrkServiceFiscalPeriodEntity)context.Target;
                
                if (target.changeRule_Changed)
                {
                    // With MaxSDate and MaxEDate spanning one month, an end date equal to MaxSDate
                    // or MaxEDate passes, and an end date one day after MaxEDate fails.
                    bool validEndDate = (target.SEndDate >= target.MaxSDate && target.SEndDate <= target.MaxEDate) ? true : false;
                    if (!validEndDate)
                    {
                        string message = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
                        context.AddErrorResult(message);
                    }
                }
            }
        }
    }
    /// <summary>
    /// ServiceStartDateAndEndDateRule
    /// </summary>
    partial class WrkServiceFiscalPeriodEntity
    {
        /// <summary>
        /// Checks only that SStartDate is not after SEndDate. Unlike the window rules it ignores
        /// changeRule_Changed, so it applies to fetched and newly created objects too.
        /// </summary>
        private class ServiceStartDateAndEndDateRule : CPBusinessRule
        {
            /// <summary>
            /// The page-content ID the two-argument constructor uses to look up this rule's error
            /// message.
            /// </summary>
            private const string DEFAULT_PAGECONTENTID = "70240";

            public ServiceStartDateAndEndDateRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }

            public ServiceStartDateAndEndDateRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                WrkServiceFiscalPeriodEntity target = (WrkServiceFiscalPeriodEntity)context.Target;

                // Equal dates pass, so a service that starts and ends on the same day is valid; a
                // start one day after the end fails.
                bool validServiceDates = target.SStartDate <= target.SEndDate ? true : false;
                if (!validServiceDates)
                {
                    string message = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
                    context.AddErrorResult(message);
                }
            }
        }
    }
    #endregion

    #region " Criteria "

    partial class WrkServiceFiscalPeriodEntity
    {
        /// <summary>
        /// Carries the seven values UpdateTmpServiceFromGrid passes to Opp_SaveTmpSrvWorkSheet. Its
        /// type is what selects the matching DataPortal_Create overload.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaServiceUpdateFromGrid : CPCriteriaBase<CriteriaServiceUpdateFromGrid>
        {
            #region " Criteria "

            /// <summary>
            /// The criteria properties are internal and use ReadProperty and LoadProperty, so
            /// setting them runs no rules or authorization checks, and only code inside the
            /// assembly can reach them.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
            internal System.Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
            internal System.Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
            internal string sXML
            {
                get { return ReadProperty(sXMLProperty); }
                set { LoadProperty(sXMLProperty, value); }
            }


            public static readonly PropertyInfo<System.Guid> StaffingWorkgroupIdProperty = RegisterProperty<System.Guid>(c => c.StaffingWorkgroupId);
            internal System.Guid StaffingWorkgroupId
            {
                get { return ReadProperty(StaffingWorkgroupIdProperty); }
                set { LoadProperty(StaffingWorkgroupIdProperty, value); }
            }


            public static readonly PropertyInfo<string> BillingTypeProperty = RegisterProperty<string>(c => c.BillingType);
            internal string BillingType
            {
                get { return ReadProperty(BillingTypeProperty); }
                set { LoadProperty(BillingTypeProperty, value); }
            }
            public static readonly PropertyInfo<string> UnitUsedProperty = RegisterProperty<string>(c => c.UnitUsed);
            internal string UnitUsed
            {
                get { return ReadProperty(UnitUsedProperty); }
                set { LoadProperty(UnitUsedProperty, value); }
            }

            #endregion

            internal CriteriaServiceUpdateFromGrid() 
            { 
                /* Require use of factory methods */ 
            }

            /// <summary>
            /// Copies each argument into its matching property, in the same order as the factory's
            /// parameters.
            /// </summary>
            internal CriteriaServiceUpdateFromGrid(System.Guid opportunityId, System.Guid fpBillingOfficeId, System.Guid resourceId, string sXML, System.Guid staffingWorkgroupId, string billingType, string unitUsed)
            {
                this.OpportunityId = opportunityId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.ResourceId = resourceId;
                this.sXML = sXML;
                this.StaffingWorkgroupId = staffingWorkgroupId;
                this.BillingType = billingType;
                this.UnitUsed = unitUsed;
            }
        }

        /// <summary>
        /// Carries the six values InsertTmpServices passes to Opp_InsertTmpServices; its type
        /// selects the DataPortal_Create overload that runs that procedure.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaInsertTmpServices : CPCriteriaBase<CriteriaInsertTmpServices>
        {
            #region " Criteria "

            public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
            internal System.Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> UserResourceIdProperty = RegisterProperty<System.Guid>(c => c.UserResourceId);
            internal System.Guid UserResourceId
            {
                get { return ReadProperty(UserResourceIdProperty); }
                set { LoadProperty(UserResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
            internal System.Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<bool> FPChangedProperty = RegisterProperty<bool>(c => c.FPChanged);
            internal bool FPChanged
            {
                get { return ReadProperty(FPChangedProperty); }
                set { LoadProperty(FPChangedProperty, value); }
            }

            public static readonly PropertyInfo<string> BillingTypeProperty = RegisterProperty<string>(c => c.BillingType);
            internal string BillingType
            {
                get { return ReadProperty(BillingTypeProperty); }
                set { LoadProperty(BillingTypeProperty, value); }
            }

            public static readonly PropertyInfo<bool> ExternalClientProperty = RegisterProperty<bool>(c => c.ExternalClient);
            internal bool ExternalClient
            {
                get { return ReadProperty(ExternalClientProperty); }
                set { LoadProperty(ExternalClientProperty, value); }
            }

            #endregion

            internal CriteriaInsertTmpServices() 
            { 
                /* Require use of factory methods */ 
            }

            /// <summary>
            /// The parameter order is opportunity, resource, billing office, which differs from
            /// InsertTmpServices, so the resource id must be passed second.
            /// </summary>
            internal CriteriaInsertTmpServices(System.Guid opportunityId, System.Guid resourceId, System.Guid fpBillingOfficeId, bool fpChanged, string billingType, bool bExternal)
            {
                this.OpportunityId = opportunityId;
                this.UserResourceId = resourceId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.FPChanged = fpChanged;
                this.BillingType = billingType;
                this.ExternalClient = bExternal;

            }
        }

        /// <summary>
        /// Carries the service id and XML for OverrideFiscalPeriods, and it has only the
        /// two-argument constructor.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaOverrideFiscalPeriods : CPCriteriaBase<CriteriaOverrideFiscalPeriods>
        {
            #region " Criteria "
            public static readonly PropertyInfo<System.Guid> OpportunityServiceIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityServiceId);
            internal System.Guid OpportunityServiceId
            {
                get { return ReadProperty(OpportunityServiceIdProperty); }
                set { LoadProperty(OpportunityServiceIdProperty, value); }
            }

            public static readonly PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
            internal string sXML
            {
                get { return ReadProperty(sXMLProperty); }
                set { LoadProperty(sXMLProperty, value); }
            }

            #endregion

            internal CriteriaOverrideFiscalPeriods(System.Guid opportunityServiceId, string xml)
            {
                this.OpportunityServiceId = opportunityServiceId;
                this.sXML = xml;
            }
        }
    }
    #endregion
}//Albezo.BusinessServices.Opportunity
