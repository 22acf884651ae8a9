/*
 * Defines a CSLA editable business object for one budget service row: identifiers, dates, hours,
 * amounts, rates and currency data, plus a child list of fiscal period entries. Validation
 * combines metadata-driven rules with explicit rules whose messages come from page content, and
 * several of them compare current values with a snapshot cloned into OriginalServiceEntity at
 * fetch time. The data portal methods load the object from a data reader and insert or update its
 * row inside a transaction, then either run a fiscal period procedure or save the child list,
 * coordinated through the savedFPs field. Static helpers run rate, grid and totals queries, and
 * CallByName turns a named property into text through reflection. The data portal and query
 * methods read the LoggedInUser entry of ApplicationContext.GlobalContext as a GUID, so that entry
 * must hold a GUID string before any of them run.
 */
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla;
using Csla.Core;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices.BO.DataTypes;
using System.Collections.Generic;
using Albezo.BusinessServices.Opportunity;
using Newtonsoft.Json;
using Albezo.CommonServices.BO.Globalization;
using SmartDate = Csla.SmartDate;

namespace Albezo.BusinessServices.Budget
{

    /// <summary>
    /// Budget service business object; implementing IPNDMetadata through the MetaData property lets
    /// callers obtain the field metadata for the "BudgetServiceEntity" key. Properties using
    /// GetProperty and SetProperty go through CSLA authorization and rule checking and mark the
    /// object dirty, while LoadProperty, used by the data access code, sets values without running
    /// rules or marking it dirty.
    /// </summary>
    [Serializable()]
    public class ServiceEntity : CPBusinessBase<ServiceEntity>, Albezo.CommonServices.BO.IPNDMetadata
    {
        /// <summary>
        /// Set to true by SaveServiceFiscalPeriods when it runs the fiscal period procedure;
        /// DataPortal_Insert and Child_Update read it afterwards and call
        /// FieldManager.UpdateChildren only while it is false, so in one save either the procedure
        /// or the child list writes the fiscal periods.
        /// </summary>
        private bool savedFPs;

        #region Properties

        public static readonly PropertyInfo<string> UserActionProperty = RegisterProperty<string>(p => p.UserAction);
        public string UserAction
        {
            get { return GetProperty(UserActionProperty); }
            set { SetProperty(UserActionProperty, value); }
        }
        /// <summary>
        /// Backed by ReadProperty and LoadProperty, so reading skips authorization checks and
        /// assigning neither runs business rules nor marks the object dirty.
        /// </summary>
        public static readonly PropertyInfo<int> LastRowPosProperty = RegisterProperty<int>(c => c.LastRowPos);
        public int LastRowPos
        {
            get { return ReadProperty(LastRowPosProperty); }
            set { LoadProperty(LastRowPosProperty, value); }
        }
        /// <summary>
        /// Required by a GuidRequiredRule; it is also handed with the user id to
        /// TempDbUtility.ParseQueryForTempDb for every insert, update, delete and fiscal period
        /// command this object builds.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(p => p.BudgetId);
        public System.Guid BudgetId
        {
            get { return GetProperty(BudgetIdProperty); }
            set { SetProperty(BudgetIdProperty, value); }
        }
        public static readonly PropertyInfo<System.Guid> BudgetServiceIdProperty = RegisterProperty<System.Guid>(p => p.BudgetServiceId);
        public System.Guid BudgetServiceId
        {
            get { return GetProperty(BudgetServiceIdProperty); }
            set { SetProperty(BudgetServiceIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> TaskIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.TaskId);
        public IdentityField<Guid?> TaskId
        {
            get { return GetProperty(TaskIdProperty); }
            set { SetProperty(TaskIdProperty, value); }
        }
        /// <summary>
        /// Resource reference loaded with both "Name" and "AlternateName" columns.
        /// ValidateResourceAndBillingroleRule needs this or BillingRoleId to be non-empty; a change
        /// of its Id triggers the past-period checks and marks hours as changed for the fiscal
        /// period procedure.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> ResourceIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ResourceId);
        public IdentityField<Guid?> ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }
        /// <summary>
        /// Billing role reference; it satisfies ValidateResourceAndBillingroleRule on its own when
        /// ResourceId is empty, and its Name is saved to the BillingRole column.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> BillingRoleIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.BillingRoleId);
        public IdentityField<Guid?> BillingRoleId
        {
            get { return GetProperty(BillingRoleIdProperty); }
            set { SetProperty(BillingRoleIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> FixedFeeIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.FixedFeeId);
        public IdentityField<Guid?> FixedFeeId
        {
            get { return GetProperty(FixedFeeIdProperty); }
            set { SetProperty(FixedFeeIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> BudgetFixedFeeIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.BudgetFixedFeeId);
        public IdentityField<Guid?> BudgetFixedFeeId
        {
            get { return GetProperty(BudgetFixedFeeIdProperty); }
            set { SetProperty(BudgetFixedFeeIdProperty, value); }
        }
        /// <summary>
        /// Billing office stored on the service row, loaded with the non-nullable GetIdentityField.
        /// Its Id is one of the eight values ServiceEntityDataChangeRule compares with the
        /// snapshot; it is separate from FPBillingOfficeId, which drives the fiscal period logic.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> BillingOfficeIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.BillingOfficeId);
        public IdentityField<Guid> BillingOfficeId
        {
            get { return GetProperty(BillingOfficeIdProperty); }
            set { SetProperty(BillingOfficeIdProperty, value); }
        }
        /// <summary>
        /// Not read by Fetch, so it stays Guid.Empty until a caller assigns it. While it is empty
        /// both date range rules pass, CheckDates returns true, and insert and update skip
        /// SaveServiceFiscalPeriods and save the child list instead.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(p => p.FPBillingOfficeId);
        public System.Guid FPBillingOfficeId
        {
            get { return GetProperty(FPBillingOfficeIdProperty); }
            set { SetProperty(FPBillingOfficeIdProperty, value); }
        }
        public static readonly PropertyInfo<decimal> BillingRateProperty = RegisterProperty<decimal>(p => p.BillingRate);
        public decimal BillingRate
        {
            get { return GetProperty(BillingRateProperty); }
            set { SetProperty(BillingRateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> CostRateProperty = RegisterProperty<decimal>(p => p.CostRate);
        public decimal CostRate
        {
            get { return GetProperty(CostRateProperty); }
            set { SetProperty(CostRateProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> BudgetItemTypeProperty = RegisterProperty<IdentityField<Guid?>>(p => p.BudgetItemType);
        public IdentityField<Guid?> BudgetItemType
        {
            get { return GetProperty(BudgetItemTypeProperty); }
            set { SetProperty(BudgetItemTypeProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<System.Guid>> FunctionIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.FunctionId);
        public IdentityField<System.Guid> FunctionId
        {
            get { return GetProperty(FunctionIdProperty); }
            set { SetProperty(FunctionIdProperty, value); }
        }
        /// <summary>
        /// Checked against the billing office range and the current fiscal period start, and
        /// against EndDate by ServiceStartDateAndEndDateRule. A change from the snapshot makes
        /// SaveServiceFiscalPeriods mark hours, billing and cost rate as changed together.
        /// </summary>
        public static readonly PropertyInfo<Csla.SmartDate> StartDateProperty = RegisterProperty<SmartDate>(p => p.StartDate);
        public Csla.SmartDate StartDate
        {
            get { return GetProperty(StartDateProperty); }
            set { SetProperty(StartDateProperty, value); }
        }
        /// <summary>
        /// Checked against the billing office range and against StartDate; a change from the
        /// snapshot has the same all-flags effect in SaveServiceFiscalPeriods as a StartDate
        /// change.
        /// </summary>
        public static readonly PropertyInfo<Csla.SmartDate> EndDateProperty = RegisterProperty<SmartDate>(p => p.EndDate);
        public Csla.SmartDate EndDate
        {
            get { return GetProperty(EndDateProperty); }
            set { SetProperty(EndDateProperty, value); }
        }
        /// <summary>
        /// Bounded by a ValidateDecimalValueRule between -99999.99 and 99999.99, so 100000 fails
        /// it. CheckDates rejects values below the rounded total already funded in past periods,
        /// and a change from the snapshot sets hoursChanged.
        /// </summary>
        public static readonly PropertyInfo<decimal> HoursProperty = RegisterProperty<decimal>(p => p.Hours);
        public decimal Hours
        {
            get 
            {
                return GetProperty(HoursProperty);
            }
            set 
            {                
                SetProperty(HoursProperty, value);
            }
        }
        /// <summary>
        /// Bounded to ±999999999999999999999.99 by a decimal rule; CheckDates rejects a value below
        /// the past-period billing total rounded to two places when that total is above zero.
        /// </summary>
        public static readonly PropertyInfo<decimal> BillingAmountProperty = RegisterProperty<decimal>(p => p.BillingAmount);
        public decimal BillingAmount
        {
            get { return GetProperty(BillingAmountProperty); }
            set { SetProperty(BillingAmountProperty, value); }
        }
        /// <summary>
        /// Bounded like BillingAmount; CheckDates rejects a value below the past-period cost total
        /// rounded to two places, so with a funded total of 100.004 (rounded 100.00) a CostAmount
        /// of 100.00 passes and 99.99 fails.
        /// </summary>
        public static readonly PropertyInfo<decimal> CostAmountProperty = RegisterProperty<decimal>(p => p.CostAmount);
        public decimal CostAmount
        {
            get { return GetProperty(CostAmountProperty); }
            set { SetProperty(CostAmountProperty, value); }
        }
        /// <summary>
        /// Read from an integer "Capital" column through Convert.ToBoolean, so any non-zero value
        /// loads as true; saves send it as a boolean.
        /// </summary>
        public static readonly PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(p => p.Capital);
        public bool Capital
        {
            get { return GetProperty(CapitalProperty); }
            set { SetProperty(CapitalProperty, value); }
        }
        public static readonly PropertyInfo<bool> ContouredProperty = RegisterProperty<bool>(p => p.Contoured);
        public bool Contoured
        {
            get { return GetProperty(ContouredProperty); }
            set { SetProperty(ContouredProperty, value); }
        }
        /// <summary>
        /// One of the eight values ServiceEntityDataChangeRule compares with the snapshot, so
        /// toggling it alone runs the past-period checks.
        /// </summary>
        public static readonly PropertyInfo<bool> IncludedInTotalProperty = RegisterProperty<bool>(p => p.IncludedInTotal);
        public bool IncludedInTotal
        {
            get { return GetProperty(IncludedInTotalProperty); }
            set { SetProperty(IncludedInTotalProperty, value); }
        }
        /// <summary>
        /// Held between 0.0 and 9999999999999999.99 by a decimal rule; a negative rate fails
        /// validation.
        /// </summary>
        public static readonly PropertyInfo<decimal> BillingRoleRateProperty = RegisterProperty<decimal>(p => p.BillingRoleRate);
        public decimal BillingRoleRate
        {
            get { return GetProperty(BillingRoleRateProperty); }
            set { SetProperty(BillingRoleRateProperty, value); }
        }
        /// <summary>
        /// Held between 0.0 and 9999999999999999.99 by a decimal rule.
        /// </summary>
        public static readonly PropertyInfo<decimal> BillingRoleCostRateProperty = RegisterProperty<decimal>(p => p.BillingRoleCostRate);
        public decimal BillingRoleCostRate
        {
            get { return GetProperty(BillingRoleCostRateProperty); }
            set { SetProperty(BillingRoleCostRateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> ResourceRateProperty = RegisterProperty<decimal>(p => p.ResourceRate);
        public decimal ResourceRate
        {
            get { return GetProperty(ResourceRateProperty); }
            set { SetProperty(ResourceRateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> ResourceCostRateProperty = RegisterProperty<decimal>(p => p.ResourceCostRate);
        public decimal ResourceCostRate
        {
            get { return GetProperty(ResourceCostRateProperty); }
            set { SetProperty(ResourceCostRateProperty, value); }
        }
        public static readonly PropertyInfo<bool> UseTaskAssignmentProperty = RegisterProperty<bool>(p => p.UseTaskAssignment);
        public bool UseTaskAssignment
        {
            get { return GetProperty(UseTaskAssignmentProperty); }
            set { SetProperty(UseTaskAssignmentProperty, value); }
        }
        /// <summary>
        /// Not loaded by Fetch; Child_Update uses it with UseTaskAssignment so TaskAssignmentId
        /// becomes NULL when UseTaskAssignment is false and this flag is true, and keeps its stored
        /// value in the three other combinations.
        /// </summary>
        public static readonly PropertyInfo<bool> UseTaskAssignmentChangedProperty = RegisterProperty<bool>(p => p.UseTaskAssignmentChanged);
        public bool UseTaskAssignmentChanged
        {
            get { return GetProperty(UseTaskAssignmentChangedProperty); }
            set { SetProperty(UseTaskAssignmentChangedProperty, value); }
        }
        /// <summary>
        /// Read from the integer "RecRule" column through Convert.ToBoolean, so a non-zero value
        /// loads as true.
        /// </summary>
        public static readonly PropertyInfo<bool> UseRevRecRulesProperty = RegisterProperty<bool>(p => p.UseRevRecRules);
        public bool UseRevRecRules
        {
            get { return GetProperty(UseRevRecRulesProperty); }
            set { SetProperty(UseRevRecRulesProperty, value); }
        }
        /// <summary>
        /// Limited by a decimal rule to the range -99999999.99 to 100.00, so 100.01 fails while
        /// large negative values down to the lower bound pass.
        /// </summary>
        public static readonly PropertyInfo<decimal> DiscountPercentageProperty = RegisterProperty<decimal>(p => p.DiscountPercentage);
        public decimal DiscountPercentage
        {
            get { return GetProperty(DiscountPercentageProperty); }
            set { SetProperty(DiscountPercentageProperty, value); }
        }
        /// <summary>
        /// Limited to 0.0 through 9999999999999999.99 by a decimal rule.
        /// </summary>
        public static readonly PropertyInfo<decimal> StdBillingRoleRateProperty = RegisterProperty<decimal>(p => p.StdBillingRoleRate);
        public decimal StdBillingRoleRate
        {
            get { return GetProperty(StdBillingRoleRateProperty); }
            set { SetProperty(StdBillingRoleRateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> StdResourceRateProperty = RegisterProperty<decimal>(p => p.StdResourceRate);
        public decimal StdResourceRate
        {
            get { return GetProperty(StdResourceRateProperty); }
            set { SetProperty(StdResourceRateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> StdBillingRateProperty = RegisterProperty<decimal>(p => p.StdBillingRate);
        public decimal StdBillingRate
        {
            get { return GetProperty(StdBillingRateProperty); }
            set { SetProperty(StdBillingRateProperty, value); }
        }
        /// <summary>
        /// Loaded from the "RowNum" column; neither the insert nor the update command writes it.
        /// </summary>
        public static readonly PropertyInfo<int> RowNumProperty = RegisterProperty<int>(p => p.RowNum);
        public int RowNum
        {
            get { return GetProperty(RowNumProperty); }
            set { SetProperty(RowNumProperty, value); }
        }
        public static readonly PropertyInfo<int> RowPosProperty = RegisterProperty<int>(p => p.RowPos);
        public int RowPos
        {
            get { return GetProperty(RowPosProperty); }
            set { SetProperty(RowPosProperty, value); }
        }
        /// <summary>
        /// Fetch wraps the reader's Guid in a new Guid?, so after a fetch this property holds a
        /// value rather than null.
        /// </summary>
        public static readonly PropertyInfo<Guid?> DerivedFromIdProperty = RegisterProperty<Guid?>(p => p.DerivedFromId);
        public Guid? DerivedFromId
        {
            get { return GetProperty(DerivedFromIdProperty); }
            set { SetProperty(DerivedFromIdProperty, value); }
        }
        /// <summary>
        /// Read from an integer "Modified" column through Convert.ToBoolean and saved as a boolean.
        /// </summary>
        public static readonly PropertyInfo<bool> ModifiedProperty = RegisterProperty<bool>(p => p.Modified);
        public bool Modified
        {
            get { return GetProperty(ModifiedProperty); }
            set { SetProperty(ModifiedProperty, value); }
        }
        public static readonly PropertyInfo<System.Guid> RevisionIdProperty = RegisterProperty<System.Guid>(p => p.RevisionId);
        public System.Guid RevisionId
        {
            get { return GetProperty(RevisionIdProperty); }
            set { SetProperty(RevisionIdProperty, value); }
        }
        /// <summary>
        /// Loaded from and saved to the BO rate columns together with the three BO currency strings
        /// that follow; no rule in this class checks them.
        /// </summary>
        public static readonly PropertyInfo<decimal> BOBillRateProperty = RegisterProperty<decimal>(p => p.BOBillRate);
        public decimal BOBillRate
        {
            get { return GetProperty(BOBillRateProperty); }
            set { SetProperty(BOBillRateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> BORoleCostRateProperty = RegisterProperty<decimal>(p => p.BORoleCostRate);
        public decimal BORoleCostRate
        {
            get { return GetProperty(BORoleCostRateProperty); }
            set { SetProperty(BORoleCostRateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> BOResCostRateProperty = RegisterProperty<decimal>(p => p.BOResCostRate);
        public decimal BOResCostRate
        {
            get { return GetProperty(BOResCostRateProperty); }
            set { SetProperty(BOResCostRateProperty, value); }
        }
        public static readonly PropertyInfo<string> BOBillCurrProperty = RegisterProperty<string>(p => p.BOBillCurr);
        public string BOBillCurr
        {
            get { return GetProperty(BOBillCurrProperty); }
            set { SetProperty(BOBillCurrProperty, value); }
        }
        public static readonly PropertyInfo<string> BORoleCostCurrProperty = RegisterProperty<string>(p => p.BORoleCostCurr);
        public string BORoleCostCurr
        {
            get { return GetProperty(BORoleCostCurrProperty); }
            set { SetProperty(BORoleCostCurrProperty, value); }
        }
        public static readonly PropertyInfo<string> BOResCostCurrProperty = RegisterProperty<string>(p => p.BOResCostCurr);
        public string BOResCostCurr
        {
            get { return GetProperty(BOResCostCurrProperty); }
            set { SetProperty(BOResCostCurrProperty, value); }
        }
        /// <summary>
        /// Loaded from and saved to the HoursInDisplayUnit column alongside Hours; this class does
        /// not derive one from the other.
        /// </summary>
        public static readonly PropertyInfo<decimal> HoursInDisplayUnitProperty = RegisterProperty<decimal>(p => p.HoursInDisplayUnit);
        public decimal HoursInDisplayUnit
        {
            get { return GetProperty(HoursInDisplayUnitProperty); }
            set { SetProperty(HoursInDisplayUnitProperty, value); }
        }
        /// <summary>
        /// Validated for special characters using two page content texts;
        /// ValidateTaskAndAdHocTaskRule treats any value other than exactly String.Empty as
        /// supplied, so whitespace counts.
        /// </summary>
        public static readonly PropertyInfo<string> AdHocTaskProperty = RegisterProperty<string>(p => p.AdHocTask);
        public string AdHocTask
        {
            get { return GetProperty(AdHocTaskProperty); }
            set { SetProperty(AdHocTaskProperty, value); }
        }
        /// <summary>
        /// Validated for special characters with its own caption text and the same shared message
        /// text as AdHocTask.
        /// </summary>
        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(p => p.Comments);
        public string Comments
        {
            get { return GetProperty(CommentsProperty); }
            set { SetProperty(CommentsProperty, value); }
        }
        /// <summary>
        /// Written by insert and update but not read by Fetch, so a fetched object holds the
        /// default false until set.
        /// </summary>
        public static readonly PropertyInfo<bool> IsLinkedToFundingSourceProperty = RegisterProperty<bool>(p => p.IsLinkedToFundingSource);
        public bool IsLinkedToFundingSource
        {
            get { return GetProperty(IsLinkedToFundingSourceProperty); }
            set { SetProperty(IsLinkedToFundingSourceProperty, value); }
        }
        /// <summary>
        /// Loaded through Convert.ToBoolean of the raw column value and written by both insert and
        /// update.
        /// </summary>
        public static readonly PropertyInfo<bool> AllowReplacePastProperty = RegisterProperty<bool>(p => p.AllowReplacePast);
        public bool AllowReplacePast
        {
            get { return GetProperty(AllowReplacePastProperty); }
            set { SetProperty(AllowReplacePastProperty, value); }
        }
        public static readonly PropertyInfo<bool> PastReplacedProperty = RegisterProperty<bool>(p => p.PastReplaced);
        public bool PastReplaced
        {
            get { return GetProperty(PastReplacedProperty); }
            set { SetProperty(PastReplacedProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<string>> SelectedCurrencyProperty = RegisterProperty<IdentityField<string>>(p => p.SelectedCurrency);
        public IdentityField<string> SelectedCurrency
        {
            get { return GetProperty(SelectedCurrencyProperty); }
            set { SetProperty(SelectedCurrencyProperty, value); }
        }
        public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(p => p.ExchangeRate);
        public decimal ExchangeRate
        {
            get { return GetProperty(ExchangeRateProperty); }
            set { SetProperty(ExchangeRateProperty, value); }
        }
        public static readonly PropertyInfo<bool> EditPastProperty = RegisterProperty<bool>(c => c.EditPast);
        public bool EditPast
        {
            get { return ReadProperty(EditPastProperty); }
            set { LoadProperty(EditPastProperty, value); }
        }
        public static readonly PropertyInfo<bool> RateToUseProperty = RegisterProperty<bool>(c => c.RateToUse);
        public bool RateToUse
        {
            get { return ReadProperty(RateToUseProperty); }
            set { LoadProperty(RateToUseProperty, value); }
        }
        /// <summary>
        /// ReHours and the three Re values that follow are loaded by Fetch (the amounts from
        /// "ReSrvBillingAmt" and "ReSrvCostAmt") and are not written by insert or update.
        /// </summary>
        public static readonly PropertyInfo<decimal> ReHoursProperty = RegisterProperty<decimal>(p => p.ReHours);
        public decimal ReHours
        {
            get { return GetProperty(ReHoursProperty); }
            set { SetProperty(ReHoursProperty, value); }
        }
        public static readonly PropertyInfo<decimal> ReBillingAmountProperty = RegisterProperty<decimal>(p => p.ReBillingAmount);
        public decimal ReBillingAmount
        {
            get { return GetProperty(ReBillingAmountProperty); }
            set { SetProperty(ReBillingAmountProperty, value); }
        }
        public static readonly PropertyInfo<decimal> ReCostAmountProperty = RegisterProperty<decimal>(p => p.ReCostAmount);
        public decimal ReCostAmount
        {
            get { return GetProperty(ReCostAmountProperty); }
            set { SetProperty(ReCostAmountProperty, value); }
        }
        public static readonly PropertyInfo<decimal> ReHoursInDisplayUnitProperty = RegisterProperty<decimal>(p => p.ReHoursInDisplayUnit);
        public decimal ReHoursInDisplayUnit
        {
            get { return GetProperty(ReHoursInDisplayUnitProperty); }
            set { SetProperty(ReHoursInDisplayUnitProperty, value); }
        }
        /// <summary>
        /// Loaded with Convert.ToInt16 on the raw column value and not written back by insert or
        /// update.
        /// </summary>
        public static readonly PropertyInfo<short> TypeProperty = RegisterProperty<short>(p => p.Type);
        public short Type
        {
            get { return GetProperty(TypeProperty); }
            set { SetProperty(TypeProperty, value); }
        }
        public static readonly PropertyInfo<string> RequestNumberProperty = RegisterProperty<string>(c => c.RequestNumber);
        public string RequestNumber
        {
            get { return GetProperty(RequestNumberProperty); }
            set { SetProperty(RequestNumberProperty, value); }
        }
        /// <summary>
        /// When true, Child_Update skips SaveServiceFiscalPeriods; DataPortal_Insert does not look
        /// at it.
        /// </summary>
        public static readonly PropertyInfo<bool> ProcessFiscalPeriodsProperty = RegisterProperty<bool>(c => c.ProcessFiscalPeriods);
        public bool ProcessFiscalPeriods
        {
            get
            {
                return GetProperty(ProcessFiscalPeriodsProperty);
            }
            set
            {
                SetProperty(ProcessFiscalPeriodsProperty, value);
            }
        }
        public static readonly PropertyInfo<string> PNDUnitTypeProperty = RegisterProperty<string>(p => p.PNDUnitType);
        public string PNDUnitType
        {
            get
            {
                return GetProperty(PNDUnitTypeProperty);
            }
            set
            {
                SetProperty(PNDUnitTypeProperty, value);
            }
        }
        public static readonly PropertyInfo<int> WorkingDaysProperty = RegisterProperty<int>(p => p.WorkingDays);
        public int WorkingDays
        {
            get { return GetProperty(WorkingDaysProperty); }
            set { SetProperty(WorkingDaysProperty, value); }
        }
        /// <summary>
        /// Loaded from and saved to the ConversionToDay column; GetTmpServiceTotals takes a value
        /// of the same name as an argument.
        /// </summary>
        public static readonly PropertyInfo<decimal> ConversionToDayProperty = RegisterProperty<decimal>(p => p.ConversionToDay);
        public decimal ConversionToDay
        {
            get { return GetProperty(ConversionToDayProperty); }
            set { SetProperty(ConversionToDayProperty, value); }
        }
        /// <summary>
        /// Used by ServiceWorkingDaysRule as the id to count working days for when ResourceId is
        /// empty; not loaded by Fetch.
        /// </summary>
        public static readonly PropertyInfo<Guid> StaffingWorkgroupIdProperty = RegisterProperty<Guid>(c => c.StaffingWorkgroupId);
        public Guid StaffingWorkgroupId
        {
            get { return GetProperty(StaffingWorkgroupIdProperty); }
            set { SetProperty(StaffingWorkgroupIdProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> MinSDateProperty = RegisterProperty<SmartDate>(c => c.MinSDate);
        public SmartDate MinSDate
        {
            get { return GetProperty(MinSDateProperty); }
            set { SetProperty(MinSDateProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> MinEDateProperty = RegisterProperty<SmartDate>(c => c.MinEDate);
        public SmartDate MinEDate
        {
            get { return GetProperty(MinEDateProperty); }
            set { SetProperty(MinEDateProperty, value); }
        }

        /// <summary>
        /// BudgetCurrency, BudgetBillingType and the RR values below feed only the fiscal period
        /// procedure parameters; Fetch does not read them, so they stay at defaults unless a caller
        /// sets them before saving.
        /// </summary>
        public static readonly PropertyInfo<string> BudgetCurrencyProperty = RegisterProperty<string>(p => p.BudgetCurrency);
        public string BudgetCurrency
        {
            get { return GetProperty(BudgetCurrencyProperty); }
            set { SetProperty(BudgetCurrencyProperty, value); }
        }
        public static readonly PropertyInfo<string> BudgetBillingTypeProperty = RegisterProperty<string>(p => p.BudgetBillingType);
        public string BudgetBillingType
        {
            get { return GetProperty(BudgetBillingTypeProperty); }
            set { SetProperty(BudgetBillingTypeProperty, value); }
        }
        public static readonly PropertyInfo<decimal> RRAFProperty = RegisterProperty<decimal>(p => p.RRAF);
        public decimal RRAF
        {
            get { return GetProperty(RRAFProperty); }
            set { SetProperty(RRAFProperty, value); }
        }
        public static readonly PropertyInfo<decimal> RRLMProperty = RegisterProperty<decimal>(p => p.RRLM);
        public decimal RRLM
        {
            get { return GetProperty(RRLMProperty); }
            set { SetProperty(RRLMProperty, value); }
        }
        public static readonly PropertyInfo<bool> RRTimeChgProperty = RegisterProperty<bool>(p => p.RRTimeChg);
        public bool RRTimeChg
        {
            get { return GetProperty(RRTimeChgProperty); }
            set { SetProperty(RRTimeChgProperty, value); }
        }
        public static readonly PropertyInfo<decimal> RRMaxTandEProperty = RegisterProperty<decimal>(p => p.RRMaxTandE);
        public decimal RRMaxTandE
        {
            get { return GetProperty(RRMaxTandEProperty); }
            set { SetProperty(RRMaxTandEProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> ExchangeRateDateProperty = RegisterProperty<SmartDate>(p => p.ExchangeRateDate);
        public SmartDate ExchangeRateDate
        {
            get { return GetProperty(ExchangeRateDateProperty); }
            set { SetProperty(ExchangeRateDateProperty, value); }
        }
        public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(p => p.EngagementId);
        public Guid EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }
        public static readonly PropertyInfo<Guid?> ProjectIdProperty = RegisterProperty<Guid?>(p => p.ProjectId);
        public Guid? ProjectId
        {
            get { return GetProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }

        /// <summary>
        /// Snapshot of this object as fetched, created by Clone at the end of Child_Fetch.
        /// ServiceEntityDataChangeRule and SaveServiceFiscalPeriods compare current values against
        /// it; it is null on created objects, which makes that rule do nothing.
        /// </summary>
        public static readonly PropertyInfo<ServiceEntity> OriginalServiceEntityProperty = RegisterProperty<ServiceEntity>(c => c.OriginalServiceEntity);

        public ServiceEntity OriginalServiceEntity
        {
            get { return GetProperty(OriginalServiceEntityProperty); }
            set { SetProperty(OriginalServiceEntityProperty, value); }
        }

        #endregion

        #region Child Lists

        /// <summary>
        /// Registered by explicit name, which must stay equal to the property name "FiscalPeriods".
        /// InitializeLists gives it a new empty list, and FieldManager.UpdateChildren saves it when
        /// the fiscal period procedure did not run.
        /// </summary>
        public static readonly PropertyInfo<ServiceFiscalPeriodEntityList> FiscalPeriodsProperty = RegisterProperty(new PropertyInfo<ServiceFiscalPeriodEntityList>("FiscalPeriods"));
        public ServiceFiscalPeriodEntityList FiscalPeriods
        {
            get { return GetProperty(FiscalPeriodsProperty); }
            set { SetProperty(FiscalPeriodsProperty, value); }
        }

        #endregion

        #region IPNDMetadata Members

        /// <summary>
        /// Builds a new MetadataCache on each read and returns its entry for "BudgetServiceEntity",
        /// the same key the rule loader uses.
        /// </summary>
        public MetaDataEntityList MetaData
        {
            get { return new MetadataCache().Get("BudgetServiceEntity"); }
        }

        #endregion

        #region Business Rules

        /// <summary>
        /// Registers rules in two steps: the base rules first, then a single
        /// BusinessRulesLoaderCommand call that returns page content texts and field metadata,
        /// which AddRules turns into rule objects.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            //list all page content IDs that will be used in AddRules method below
            MobileList<string> pageContentIds = new MobileList<string>() {
                "91569","99998","70233","93683","70240","90767","93057","98715",
                "96211","98201","93703","93702","92196","79880","79881","99754","94831",
                "50981","99919","95261","91578","95260","52503","91567","98171","62314",
                "70339","70342","70244"
            };

            // Loads the texts for the listed page content ids and the metadata for
            // "BudgetServiceEntity" in one command, so the rule messages do not each need a
            // separate lookup here.
            var loader = BusinessRulesLoaderCommand.Execute(pageContentIds, "BudgetServiceEntity");
            AddRules(loader.PageContent, loader.MetaData);        
        }

        /// <summary>
        /// Encapsulating the rule addition lets us more easily add metadata to a test environment
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Metadata-driven rules are added in PlanningService mode and tied to this object's
            // rule set and field manager; with null metadata they are skipped and the explicit
            // rules below still apply.
            if (metaData != null)
            {
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager, CPMetadataMode.PlanningService);
            }

            // With null page content none of the explicit rules below are registered, leaving only
            // metadata and base rules.
            if (pc != null)
            {
                //Required Fields
                BusinessRules.AddRule(new GuidRequiredRule(BudgetServiceIdProperty, pc.GetPageContentValue("X-BudgetServiceId"), "60055", -9));
                // Both identifier rules take a caption text from page content, message id "60055"
                // and API error code -9, as most rules here use.
                BusinessRules.AddRule(new GuidRequiredRule(BudgetIdProperty, pc.GetPageContentValue("X-BudgetId"), "60055", -9));


                // Limits the selected currency to at most 3 characters.
                BusinessRules.AddRule(new StringMaxLengthRule(SelectedCurrencyProperty, pc.GetPageContentValue("X-SelectedCurrency"), 3));

                //Special Character Validations
                BusinessRules.AddRule(new ValidateSpecialCharRule(AdHocTaskProperty, pc.GetPageContentValue("98715"), pc.GetPageContentValue("96211"), -1));
                // AdHocTask and Comments use different caption texts but the same second text, id
                // "96211", and error code -1 instead of -9.
                BusinessRules.AddRule(new ValidateSpecialCharRule(CommentsProperty, pc.GetPageContentValue("98201"), pc.GetPageContentValue("96211"), -1));

                //Valid decimal values
                BusinessRules.AddRule(new ValidateDecimalValueRule(HoursProperty, "52503", (decimal)-99999.99, (decimal)99999.99, -9));
                // Decimal rules receive the page content id itself rather than looked-up text,
                // plus lower bound, upper bound and error code.
                BusinessRules.AddRule(new ValidateDecimalValueRule(DiscountPercentageProperty, "90767", (decimal)-99999999.99, (decimal)100.00, -9));

                //BusinessRole CostRate bounds check
                BusinessRules.AddRule(new ValidateDecimalValueRule(BillingRoleCostRateProperty, "93057", (decimal)0.0, 9999999999999999.99M, -9));
                // Rates are held non-negative: the lower bound 0.0 rejects any negative value
                // while allowing zero.
                BusinessRules.AddRule(new ValidateDecimalValueRule(BillingRoleRateProperty, "93703", (decimal)0.0, 9999999999999999.99M, -9));
                BusinessRules.AddRule(new ValidateDecimalValueRule(StdBillingRoleRateProperty, "93702", (decimal)0.0, 9999999999999999.99M, -9));
                BusinessRules.AddRule(new ValidateDecimalValueRule(CostAmountProperty, "79880", -999999999999999999999.99M, 999999999999999999999.99M, -9));
                BusinessRules.AddRule(new ValidateDecimalValueRule(BillingAmountProperty, "79881", -999999999999999999999.99M, 999999999999999999999.99M, -9));

                // The billing office range rule is attached to each date property separately, so
                // an error lands on whichever date is out of range.
                BusinessRules.AddRule(new ServiceDateWithinBODateRangeRule(StartDateProperty, pc.GetPageContentValue("x-Start date")));
                BusinessRules.AddRule(new ServiceDateWithinBODateRangeRule(EndDateProperty, pc.GetPageContentValue("x-End date")));
                // The fiscal period rule is attached to StartDate alone, so EndDate is not
                // compared with the current fiscal period start.
                BusinessRules.AddRule(new ServiceDateWithinFPDateRangeRule(StartDateProperty, pc.GetPageContentValue("x-start date")));


                //Other rules

                BusinessRules.AddRule(new ServiceStartDateAndEndDateRule(null, pc.GetPageContentValue("70240")));
                // Rules with a null primary property are object-level rules in CSLA: they run when
                // the whole object's rules are checked, such as the CheckRules calls in create and
                // fetch, and their errors belong to the object rather than a field.
                BusinessRules.AddRule(new ValidateResourceAndBillingroleRule(null, pc.GetPageContentValue("98171")));
                BusinessRules.AddRule(new ValidateTotalsRule(null, ""));
                BusinessRules.AddRule(new ValidateTaskAndAdHocTaskRule(null, pc.GetPageContentValue("92196")));
                // Runs the past-period protections of CheckDates when key values differ from the
                // fetched snapshot.
                BusinessRules.AddRule(new ServiceEntityDataChangeRule(null, pc.GetPageContentValue("91567")));
                // Runs only for new or dirty objects and needs a working day between the two
                // dates.
                BusinessRules.AddRule(new ServiceWorkingDaysRule(null, pc.GetPageContentValue("62314")));
            }
        }

        /// <summary>
        /// Rule to check that a resource or a billing role is supplied
        /// </summary>
        private class ValidateResourceAndBillingroleRule : CPBusinessRule
        {
            /// <summary>
            /// Default message id used when the rule is built with the two-argument constructor.
            /// </summary>
            private const string DEFAULT_PAGECONTENTID = "98171";          //Resource is required
            /// <summary>
            /// Fills in the default page content id and API error code -9; AddRules uses this form
            /// with a caption text.
            /// </summary>
            public ValidateResourceAndBillingroleRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }
            public ValidateResourceAndBillingroleRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            /// <summary>
            /// Adds an error unless at least one of BillingRoleId and ResourceId is non-empty; the
            /// object passes with either one or both set.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                ServiceEntity target = (ServiceEntity)context.Target;
                if (!target.BillingRoleId.IsEmpty || !target.ResourceId.IsEmpty)
                {
                }
                else
                {
                    // Loads the message text at execution time and formats it with the lower-cased
                    // singular caption for "Resource".
                    string message = PageContentNameValueList.GetStrings(new string[]
                    {
                        this.PageContentId
                    }).GetPageContentValue(this.PageContentId, new string[]
                    {
                        GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description.ToLower()
                    });
                    context.AddErrorResult(message);
                }
            }
        }

        /// <summary>
        /// Rule to check that a task and an ad hoc task are not both supplied
        /// </summary>
        private class ValidateTaskAndAdHocTaskRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "92196";
            public ValidateTaskAndAdHocTaskRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }
            public ValidateTaskAndAdHocTaskRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }
            /// <summary>
            /// Adds an error when a task is selected and AdHocTask is anything but exactly
            /// String.Empty; either one alone passes.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                ServiceEntity target = (ServiceEntity)context.Target;

                if (!target.TaskId.IsEmpty && target.AdHocTask != String.Empty)
                {
                    // The message is built the same way as in ValidateResourceAndBillingroleRule,
                    // with the lower-cased "Resource" caption as its argument.
                    string message = PageContentNameValueList.GetStrings(new string[]
                    {
                        this.PageContentId
                    }).GetPageContentValue(this.PageContentId, new string[]
                    {
                        GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description.ToLower()
                    });
                    context.AddErrorResult(message);
                }
            }
        }

        /// <summary>
        /// Determine whether or not the budget service can be updated
        /// </summary>
        private class ServiceEntityDataChangeRule : CPBusinessRule
        {
            /// <summary>
            /// Default message id for this rule; Execute shows instead the id chosen by CheckDates.
            /// </summary>
            private const string DEFAULT_PAGECONTENTID = "71242";           //This service cant be changed
            public ServiceEntityDataChangeRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }
            public ServiceEntityDataChangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            /// <summary>
            /// Returns false and sets pageContentId to the message id of the first failed check, or
            /// returns true. It uses the snapshot in OriginalServiceEntity, the service's start
            /// date, end date, hours and amounts, and totals already recorded for earlier periods.
            /// </summary>
            private bool CheckDates(ServiceEntity obj, ref string pageContentId)
            {
                SmartDate startDate;
                BudgetCommand previousPeriodCmd;
                decimal totalHours = 0.0M, totalCost = 0.0M, totalBilling = 0.0M;
                // Without a snapshot or a fiscal period billing office there is nothing to compare
                // against, so the service passes without any lookups.
                if (obj.OriginalServiceEntity == null || obj.FPBillingOfficeId == System.Guid.Empty)
                    return true;

                // The boundary date comes from the billing office start date when EditPast is set,
                // otherwise from the start of the current fiscal period for the same office.
                if (obj.EditPast)
                    startDate = OpportunityCommand.GetBillingOfficeDates(obj.FPBillingOfficeId).StartDate;
                else
                    startDate = OpportunityCommand.GetCurrentFiscalDates(obj.FPBillingOfficeId).CurrentFPStartDate;

                // Totals for earlier periods are fetched before the EditPast test, so they are
                // loaded even when the checks below are skipped.
                previousPeriodCmd = BudgetCommand.GetPreviousPeriodValues(obj.BudgetServiceId, obj.BudgetId);
                // Hours are rounded to three places and money to two before comparing, so tiny
                // fractions in the stored totals do not reject an equal entered value; TotalHours
                // 40.0004 becomes 40.000.
                totalHours = System.Math.Round(previousPeriodCmd.TotalHours, 3);
                totalCost = System.Math.Round(previousPeriodCmd.TotalCost, 2);
                totalBilling = System.Math.Round(previousPeriodCmd.TotalBilling, 2);

                //if start date this period is prior to current period - make sure nothing prior to period is being changed
                if (!(obj.EditPast))
                {
                    // All remaining checks apply only when the service now starts before the
                    // boundary; a service starting on or after it passes, and with EditPast set
                    // the method returns true after the lookups.
                    if (obj.StartDate < startDate)
                    {
                        // A service that both starts and ends before the boundary lies wholly in
                        // past periods and is rejected first.
                        if (obj.EndDate < startDate)
                        {
                            pageContentId = "94831";            //Cannot have dates in past fiscal periods
                            return false;
                        }

                        // Rejects moving the start date when the snapshot start was already before
                        // the boundary.
                        if ((obj.OriginalServiceEntity.StartDate != obj.StartDate) && (obj.OriginalServiceEntity.StartDate < startDate))
                        {
                            pageContentId = "50981";            //You are not allowed to change the start date for a service in a previous fiscal period.
                            return false;
                        }

                        if ((obj.OriginalServiceEntity.EndDate != obj.EndDate) && (obj.EndDate < startDate))
                        {
                            pageContentId = "91578";            //You are not allowed to change the end date for a service in a previous fiscal period.
                            return false;
                        }

                        // The snapshot started on or after the boundary, so the new start date
                        // moves the service into past periods. Example with boundary 1 Apr:
                        // snapshot start 10 Apr moved to 15 Mar, end 30 Jun, earlier TotalHours 8
                        // gives "50981".
                        if (obj.OriginalServiceEntity.StartDate >= startDate)
                        {
                            //you can add funding sources to a service that exist in historical fiscal periods, but are not already providing funding
                            if (previousPeriodCmd.TotalHours > 0.0M || previousPeriodCmd.TotalCost > 0.0M || previousPeriodCmd.TotalBilling > 0.0M)
                            {
                                // The earlier-period totals are compared here unrounded and
                                // strictly above zero, so any positive amount blocks the move
                                // while all-zero totals let it through.
                                pageContentId = "50981";
                                return false;
                            }
                        }
                        //check hours not less than previous hours
                        if (obj.Hours < totalHours && totalHours > 0.0M)
                        {
                            // Example with boundary 1 Apr: service from 1 Feb to 30 Jun with dates
                            // unchanged, rounded earlier hours 40 and Hours lowered from 50 to 30
                            // gives "99919"; with earlier hours of 0 the check does not apply.
                            pageContentId = "99919";            //You are not allowed to decrease hours that have already been funded in past periods
                            return false;
                        }
                        //check cost not less than previous cost
                        if (obj.CostAmount < totalCost && totalCost > 0.0M)
                        {
                            pageContentId = "95261";            //You are not allowed to decrease cost amount that have already been funded in past periods
                            return false;
                        }
                        //check billing not less than previous billing
                        if (obj.BillingAmount < totalBilling && totalBilling > 0.0M)
                        {
                            pageContentId = "95260";            //You are not allowed to decrease billing amount that have already been funded in past periods.
                            return false;
                        }
                    }
                }

                return true;
            }

            /// <summary>
            /// Does nothing for objects without a snapshot, so new services never get these errors.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                ServiceEntity target = (ServiceEntity)context.Target;

                if (target.OriginalServiceEntity != null)
                {
                    // Compares eight values with the snapshot: hours, both amounts, both dates,
                    // resource id, billing office id and IncludedInTotal. If only other fields
                    // changed, such as Comments, CheckDates is not called.
                    if (!(target.Hours != target.OriginalServiceEntity.Hours ||
                        target.BillingAmount != target.OriginalServiceEntity.BillingAmount ||
                        target.CostAmount != target.OriginalServiceEntity.CostAmount ||
                        target.StartDate != target.OriginalServiceEntity.StartDate ||
                        target.EndDate != target.OriginalServiceEntity.EndDate ||
                        target.ResourceId.Id != target.OriginalServiceEntity.ResourceId.Id ||
                        target.BillingOfficeId.Id != target.OriginalServiceEntity.BillingOfficeId.Id ||
                        target.IncludedInTotal != target.OriginalServiceEntity.IncludedInTotal))
                    {
                    }
                    else
                    {
                        // CheckDates fills in the id of the failed check through the ref
                        // parameter, and that id, not this rule's PageContentId, selects the
                        // message.
                        string pageContentId = string.Empty;
                        if (!CheckDates(target, ref pageContentId))
                        {
                            string message = PageContentNameValueList.GetStrings(new string[]
                            {
                                pageContentId
                            }).GetPageContentValue(pageContentId);
                            context.AddErrorResult(message);
                        }
                    }

                }
            }
        }

        /// <summary>
        /// Rule to check that there are working days between the service start date and end date
        /// </summary>
        private class ServiceWorkingDaysRule : CPBusinessRule
        {
            /// <summary>
            /// Default message id for this rule.
            /// </summary>
            private const string DEFAULT_PAGECONTENTID = "62314";           //There are no assigned days between Start Date and End Date.
            public ServiceWorkingDaysRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }
            public ServiceWorkingDaysRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }
            /// <summary>
            /// Adds an error when no working day exists for the service's resource or staffing
            /// workgroup between its dates; unchanged fetched objects, objects whose ExternalClient
            /// is not true, and objects missing either date are not checked.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                ServiceEntity target = (ServiceEntity)context.Target;

                if (target.IsNew || target.IsDirty)
                {
                    if (target.ExternalClient == true)
                    {
                        if (!target.StartDate.IsEmpty)
                        {
                            if (!target.EndDate.IsEmpty)
                            {
                                string guid = "00000000-0000-0000-0000-000000000000";
                                bool WorkingDayPresent = false;
                                string strGuid = string.Empty;

                                // ResourceId takes priority: the staffing workgroup is consulted
                                // only when the resource is empty.
                                if (!target.ResourceId.IsEmpty)
                                {
                                    strGuid = Convert.ToString(target.ResourceId);
                                }
                                else if (target.StaffingWorkgroupId != null)
                                {
                                    if (target.StaffingWorkgroupId.ToString() != guid)
                                    {
                                        strGuid = target.StaffingWorkgroupId.ToString();
                                    }
                                    else
                                    {
                                        strGuid = guid;
                                    }
                                }

                                // Counts working days for the chosen id over the service dates
                                // through PlanningInDays; a result of zero, for example a two-day
                                // service with no assigned days, leaves WorkingDayPresent false.
                                if (Convert.ToInt32(PlanningInDays.GetNumberofWorkingDay(new Guid(strGuid), target.StartDate, target.EndDate)) > 0)
                                {
                                    WorkingDayPresent = true;
                                }

                                // The message takes no arguments and is attached to the object
                                // rather than a field.
                                if (!WorkingDayPresent)
                                {
                                    string message = PageContentNameValueList.GetStrings(new string[]
                                    {
                                        this.PageContentId
                                    }).GetPageContentValue(this.PageContentId);

                                    context.AddErrorResult(message);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Verify service start date is less or equal to service end date
        /// </summary>
        private class ServiceStartDateAndEndDateRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "70240"; //Start Date cannot be after Service Date
            public ServiceStartDateAndEndDateRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }
            public ServiceStartDateAndEndDateRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            /// <summary>
            /// Adds an error when StartDate is later than EndDate; equal dates pass, so a one-day
            /// service is allowed.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                ServiceEntity target = (ServiceEntity)context.Target;

                if (!(target.StartDate > target.EndDate))
                {

                }
                else
                {
                    string message = PageContentNameValueList.GetStrings(new string[]
                    {
                        this.PageContentId
                    }).GetPageContentValue(this.PageContentId);
                    context.AddErrorResult(message);
                }
            }
        }

        /// <summary>
        /// Determine if the supplied date is within the billing office date range
        /// </summary>
        private class ServiceDateWithinBODateRangeRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "70339";     //Service dates are not within the Billing Office date range
            /// <summary>
            /// Declaring the primary property as an input property makes CSLA put its current value
            /// into context.InputPropertyValues, which Execute reads.
            /// </summary>
            public ServiceDateWithinBODateRangeRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }
            public ServiceDateWithinBODateRangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// Passes when no fiscal period billing office is set. Otherwise it fetches that
            /// office's start and end dates and requires the property's date, parsed from its text,
            /// to fall within them inclusively; with office range 1 Jan to 31 Dec, 15 Mar passes
            /// and 5 Jan of the next year fails.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                ServiceEntity target = (ServiceEntity)context.Target;
                bool result = false;

                if (target.FPBillingOfficeId == System.Guid.Empty)
                {
                    result = true;
                }
                else
                {
                    // The billing office dates are fetched on every execution, so each run of this
                    // rule makes a lookup.
                    var dates = OpportunityCommand.GetBillingOfficeDates(target.FPBillingOfficeId);
                    SmartDate boStart = dates.StartDate;
                    SmartDate boEnd = dates.EndDate;
                    // The value is read as text, so an empty date whose text is null or empty
                    // fails the rule rather than being skipped.
                    string pvalue = context.InputPropertyValues[PrimaryProperty].ToString();

                    if (string.IsNullOrEmpty(pvalue))
                    {
                        result = false;
                    }
                    else
                    {
                        DateTime tempDate;
                        result = DateTime.TryParse(pvalue, out tempDate);
                        result = (new Csla.SmartDate(tempDate) >= boStart && new Csla.SmartDate(tempDate) <= boEnd) ? true : false;
                    }
                }

                // The error is attached to the primary property, so a bad StartDate and a bad
                // EndDate are reported on their own fields.
                if (!result)
                {             //entering service dates that are out of range of the billing office dates; please check the dates entered
                    string message = PageContentNameValueList.GetStrings(new string[]
                    {
                        this.PageContentId
                    }).GetPageContentValue(this.PageContentId);
                    context.AddErrorResult(this.PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// Determine if the supplied date is a current fiscal period start date
        /// </summary>
        private class ServiceDateWithinFPDateRangeRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "70342";     //Service dates set to prior to current fiscal period. Please check the dates entered 
            /// <summary>
            /// Declaring the primary property as an input property puts its value into
            /// context.InputPropertyValues for Execute.
            /// </summary>
            public ServiceDateWithinFPDateRangeRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }
            public ServiceDateWithinFPDateRangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// Passes when no fiscal period billing office is set or EditPast is true; otherwise
            /// the date must be on or after the current fiscal period start. With a period starting
            /// 1 Apr, 1 Apr passes and 31 Mar fails.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                ServiceEntity target = (ServiceEntity)context.Target;
                bool result = false;

                if (target.FPBillingOfficeId == System.Guid.Empty || target.EditPast)
                {
                    result = true;
                }
                else
                {
                    var dates = OpportunityCommand.GetCurrentFiscalDates(target.FPBillingOfficeId);
                    SmartDate fpStart = dates.CurrentFPStartDate;
                    SmartDate fpEnd = dates.CurrentFPEndDate;

                    // An empty date text fails the rule rather than being skipped, as in the
                    // billing office rule.
                    string pvalue = context.InputPropertyValues[PrimaryProperty].ToString();
                    if (string.IsNullOrEmpty(pvalue))
                    {
                        result = false;
                    }
                    else
                    {
                        DateTime tempDate; result = DateTime.TryParse(pvalue, out tempDate);
                        result = (new Csla.SmartDate(tempDate) >= fpStart) ? true : false;
                    }

                }

                if (!result)
                {
                    string message = PageContentNameValueList.GetStrings(new string[]
                    {
                        this.PageContentId
                    }).GetPageContentValue(this.PageContentId);
                    context.AddErrorResult(this.PrimaryProperty, message);
                }

            }
        }

        private class ValidateTotalsRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "70240";
            public ValidateTotalsRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }
            public ValidateTotalsRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
            }
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Turns off IEditableObject handling, so BeginEdit, CancelEdit and EndEdit calls made
        /// through that interface by data binding do not take n-level undo snapshots of this
        /// object.
        /// </summary>
        public ServiceEntity()
        {
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Creates a new service through the data portal; the CriteriaCreateServiceEntity overload
        /// of DataPortal_Create assigns a fresh BudgetServiceId and the given budget and revision.
        /// </summary>
        public static ServiceEntity NewBudgetService(System.Guid budgetId, System.Guid revisionId)
        {
            return DataPortal.Create<ServiceEntity>(new CriteriaCreateServiceEntity(budgetId, revisionId));
        }

        /// <summary>
        /// Builds a child object from the reader's current row through FetchChild, which leads to
        /// Child_Fetch and its snapshot of the loaded values.
        /// </summary>
        internal static ServiceEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ServiceEntity>(reader);
        }

        /// <summary>
        /// Runs the database copy of an existing service under newServiceId through
        /// DataPortal_Create. The object returned is not loaded from the copied row: it carries
        /// identity field defaults and an empty fiscal period list.
        /// </summary>
        public static ServiceEntity CopyService(System.Guid budgetId, System.Guid originalBudgetServiceId, System.Guid newServiceId, bool editPast, bool copyAssociation)
        {
            return DataPortal.Create<ServiceEntity>(new CriteriaCopyService(budgetId, originalBudgetServiceId, newServiceId, editPast, copyAssociation));
        }

        /// <summary>
        /// Requests a root fetch keyed by the service id through SingleCriteria.
        /// </summary>
        public static ServiceEntity GetBudgetService(System.Guid id)
        {
            return DataPortal.Fetch<ServiceEntity>(new SingleCriteria<ServiceEntity, System.Guid>(id));
        }

        /// <summary>
        /// Requests a root delete with the budget, revision and service ids packed in
        /// CriteriaDeleteService.
        /// </summary>
        public static void DeleteBudgetService(System.Guid budgetId, System.Guid revisionId, System.Guid budgetServiceId)
        {
            DataPortal.Delete<ServiceEntity>(new CriteriaDeleteService(budgetId, revisionId, budgetServiceId));
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Uses LoadProperty so giving the object a new empty child list does not mark it dirty.
        /// </summary>
        protected void InitializeLists()
        {
            LoadProperty(FiscalPeriodsProperty, ServiceFiscalPeriodEntityList.NewList());
        }

        /// <summary>
        /// RunLocal keeps this create on the calling side. Unlike the DataPortal_Create overload
        /// with the same criteria, it does not generate a BudgetServiceId.
        /// </summary>
        [RunLocal]
        protected void Child_Create(CriteriaCreateServiceEntity criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            // Throws if the LoggedInUser entry is missing (NullReferenceException from ToString)
            // or is not a GUID string (FormatException).
            LoadProperty(PNDUnitTypeProperty, PlanningInDays.UserUnitType(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "BDG"));
            LoadProperty(BudgetIdProperty, criteria.BudgetId);
            LoadProperty(RevisionIdProperty, criteria.RevisionId);
            // Rules run after all values are loaded, so the new object starts with its validation
            // results set.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Root create: identity fields and the child list are initialized before values are
        /// loaded, then a new BudgetServiceId, the budget and the revision are set, and rules are
        /// checked last.
        /// </summary>
        [RunLocal]
        protected void DataPortal_Create(CriteriaCreateServiceEntity criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(PNDUnitTypeProperty, PlanningInDays.UserUnitType(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "BDG"));
            LoadProperty(BudgetServiceIdProperty, Guid.NewGuid());
            LoadProperty(BudgetIdProperty, criteria.BudgetId);
            LoadProperty(RevisionIdProperty, criteria.RevisionId);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Copies a service in the database inside a transaction; the copy procedure receives the
        /// user, source and target service ids and the EditPast and CopyAssociation flags, and
        /// nothing is read back into this object.
        /// </summary>
        protected void DataPortal_Create(CriteriaCopyService criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            // Uses a direct connection and transaction rather than the Enterprise Library helpers'
            // own connection handling, so the command must be attached to the transaction
            // explicitly.
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (SqlConnection cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();
                DbTransaction tx = cn.BeginTransaction();
                try
                {
                    // The procedure name goes through TempDbUtility.ParseQueryForTempDb with the
                    // logged-in user and the budget id before the command is built.
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, TempDbUtility.ParseQueryForTempDb("[~BGT_CopyBudgetService]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId, true)))
                    {
                        // A SqlCommand on a connection with an open transaction must be enlisted
                        // in that transaction, otherwise ExecuteNonQuery throws.
                        cmd.Connection = tx.Connection;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@UserID", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@BudgetServiceId", DbType.Guid, criteria.OriginalServiceId);
                        db.AddInParameter(cmd, "@NewBudgetServiceId", DbType.Guid, criteria.NewServiceId);
                        db.AddInParameter(cmd, "@EditPast", DbType.Boolean, criteria.EditPast);
                        db.AddInParameter(cmd, "@CopyAssociation", DbType.Boolean, criteria.CopyAssociation);
                        cmd.ExecuteNonQuery();
                    }
                    tx.Commit();
                }
                catch (Exception)
                {
                    // Any failure rolls the copy back and is rethrown with throw; so the original
                    // stack trace is kept for the caller.
                    tx.Rollback();
                    throw;
                }
                cn.Close();
            }
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Order matters: values are loaded and rules checked before Clone, so the snapshot in
        /// OriginalServiceEntity holds the fetched values, and it is taken while that property is
        /// still null, so the clone has no nested snapshot.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
            LoadProperty(OriginalServiceEntityProperty, Clone());
        }

        /// <summary>
        /// Copies the current reader row into properties with LoadProperty, so nothing is marked
        /// dirty and no rules run until Child_Fetch checks them. FPBillingOfficeId, EditPast, the
        /// revenue and currency fields for the fiscal period procedure, and the engagement and
        /// project ids are not read here.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(PNDUnitTypeProperty, PlanningInDays.UserUnitType(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "BDG"));
            LoadProperty(BudgetIdProperty, reader.GetGuid("BudgetId"));
            LoadProperty(RevisionIdProperty, reader.GetGuid("RevisionId"));
            // The column is "BudgetServicesId" while the property is BudgetServiceId.
            LoadProperty(BudgetServiceIdProperty, reader.GetGuid("BudgetServicesId"));
            LoadProperty(BudgetFixedFeeIdProperty, reader.GetNullableIdentityField("BudgetFixedFeeID", "DeliverableName"));
            LoadProperty(FixedFeeIdProperty, reader.GetNullableIdentityField("FixedFeeID", "FixedFee"));
            LoadProperty(TaskIdProperty, reader.GetNullableIdentityField("TaskId", "TaskName"));
            LoadProperty(BillingRoleIdProperty, reader.GetNullableIdentityField("BillingRoleId", "BillingRole"));
            // The resource field is built from three columns: id, "Name" and "AlternateName".
            LoadProperty(ResourceIdProperty, reader.GetNullableIdentityField("ResourceId", "Name", "AlternateName"));
            LoadProperty(StartDateProperty, reader.GetSmartDate("StartDate"));
            LoadProperty(EndDateProperty, reader.GetSmartDate("EndDate"));
            LoadProperty(HoursProperty, reader.GetDecimal("Hours"));
            LoadProperty(HoursInDisplayUnitProperty, reader.GetDecimal("HoursInDisplayUnit"));
            LoadProperty(BillingRateProperty, reader.GetDecimal("BillingRate"));
            LoadProperty(CostRateProperty, reader.GetDecimal("CostRate"));
            LoadProperty(BillingAmountProperty, reader.GetDecimal("BillingAmount"));
            LoadProperty(CostAmountProperty, reader.GetDecimal("CostAmount"));
            LoadProperty(ResourceRateProperty, reader.GetDecimal("ResourceRate"));
            LoadProperty(ResourceCostRateProperty, reader.GetDecimal("ResourceCostRate"));
            LoadProperty(BillingRoleRateProperty, reader.GetDecimal("BillingRoleRate"));
            LoadProperty(BillingRoleCostRateProperty, reader.GetDecimal("BillingRoleCostRate"));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(AdHocTaskProperty, reader.GetString("AdHocTask"));
            LoadProperty(IncludedInTotalProperty, reader.GetBoolean("IncludedInTotal"));
            // Capital, Modified and UseRevRecRules are stored as integers and converted with
            // Convert.ToBoolean, so any non-zero value becomes true.
            LoadProperty(CapitalProperty, Convert.ToBoolean(reader.GetInt32("Capital")));
            LoadProperty(ContouredProperty, reader.GetBoolean("Contoured"));
            LoadProperty(UseTaskAssignmentProperty, reader.GetBoolean("UseTaskAssignment"));
            LoadProperty(ModifiedProperty, Convert.ToBoolean(reader.GetInt32("Modified")));
            LoadProperty(BudgetItemTypeProperty, reader.GetNullableIdentityField("BudgetItemType", "BudgetItemTypeDescription"));
            LoadProperty(DiscountPercentageProperty, reader.GetDecimal("DiscountPercentage"));
            LoadProperty(FunctionIdProperty, reader.GetIdentityField("FunctionId", "FunctionName"));
            LoadProperty(BOBillRateProperty, reader.GetDecimal("BOBillRate"));
            LoadProperty(BORoleCostRateProperty, reader.GetDecimal("BORoleCostRate"));
            LoadProperty(BOResCostRateProperty, reader.GetDecimal("BOResCostRate"));
            LoadProperty(BOBillCurrProperty, reader.GetString("BOBillCurr"));
            LoadProperty(BORoleCostCurrProperty, reader.GetString("BORoleCostCurr"));
            LoadProperty(BOResCostCurrProperty, reader.GetString("BOResCostCurr"));
            LoadProperty(BillingOfficeIdProperty, reader.GetIdentityField("BillingOfficeId", "BillingOffice"));
            LoadProperty(StdBillingRateProperty, reader.GetDecimal("StdBillingRate"));
            LoadProperty(StdBillingRoleRateProperty, reader.GetDecimal("StdBillingRoleRate"));
            LoadProperty(StdResourceRateProperty, reader.GetDecimal("StdResourceRate"));
            LoadProperty(UseRevRecRulesProperty, Convert.ToBoolean(reader.GetInt32("RecRule")));
            LoadProperty(RowNumProperty, reader.GetInt32("RowNum"));
            LoadProperty(RowPosProperty, reader.GetInt32("RowPos"));
            LoadProperty(ConversionToDayProperty, reader.GetDecimal("ConversionToDay"));
            LoadProperty(WorkingDaysProperty, reader.GetInt32("WorkingDays"));
            LoadProperty(ReHoursProperty, reader.GetDecimal("ReHours"));
            LoadProperty(ReHoursInDisplayUnitProperty, reader.GetDecimal("ReHoursInDisplayUnit"));
            LoadProperty(ReBillingAmountProperty, reader.GetDecimal("ReSrvBillingAmt"));
            LoadProperty(ReCostAmountProperty, reader.GetDecimal("ReSrvCostAmt"));
            LoadProperty(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));
            // Type, AllowReplacePast and PastReplaced are read as raw values and converted, so the
            // column type may differ from the property type as long as the conversion succeeds.
            LoadProperty(TypeProperty, Convert.ToInt16(reader.GetValue("Type")));
            LoadProperty(RequestNumberProperty, reader.GetString("RequestNumber"));
            LoadProperty(AllowReplacePastProperty, Convert.ToBoolean(reader.GetValue("AllowReplacePast")));
            LoadProperty(PastReplacedProperty, Convert.ToBoolean(reader.GetValue("PastReplaced")));
            LoadProperty(DerivedFromIdProperty, new Guid?(reader.GetGuid("DerivedFromId")));
            // The currency is read as a code field pairing the "SelectedCurrency" code with its
            // "CurrencyDescription" text.
            LoadProperty(SelectedCurrencyProperty, reader.GetCodeField("SelectedCurrency", "CurrencyDescription"));
        }

        /// <summary>
        /// Inserts the service row and its fiscal period data in one transaction: the insert
        /// command runs first, then the fiscal period procedure when a fiscal period billing office
        /// is set, otherwise the child list is saved; any failure rolls everything back.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (SqlConnection cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();
                DbTransaction tx = cn.BeginTransaction();
                try
                {
                    // The insert name is prepared by TempDbUtility.ParseQueryForTempDb with the
                    // logged-in user and budget id and run through GetSqlStringCommand; its
                    // parameter names mirror the properties.
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, TempDbUtility.ParseQueryForTempDb("[~daBudgetService_Insert]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
                    {
                        // The command must join the connection and transaction opened above so the
                        // insert and the fiscal period work commit or roll back together.
                        cmd.Connection = tx.Connection;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                        db.AddInParameter(cmd, "@BudgetServiceId", DbType.Guid, ReadProperty(BudgetServiceIdProperty));
                        db.AddInParameter(cmd, "@TaskId", DbType.Guid, ReadProperty(TaskIdProperty).DBValue);
                        db.AddInParameter(cmd, "@TaskName", DbType.String, ReadProperty(TaskIdProperty).Name);
                        db.AddInParameter(cmd, "@AdHocTask", DbType.String, ReadProperty(AdHocTaskProperty));
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                        db.AddInParameter(cmd, "@ResourceName", DbType.String, ReadProperty(ResourceIdProperty).Name);
                        db.AddInParameter(cmd, "@BillingRoleId", DbType.Guid, ReadProperty(BillingRoleIdProperty).DBValue);
                        db.AddInParameter(cmd, "@BillingRole", DbType.String, ReadProperty(BillingRoleIdProperty).Name);
                        db.AddInParameter(cmd, "@FixedFeeId", DbType.Guid, ReadProperty(FixedFeeIdProperty).DBValue);
                        db.AddInParameter(cmd, "@FixedFee", DbType.String, ReadProperty(FixedFeeIdProperty).Name);
                        db.AddInParameter(cmd, "@BudgetFixedFeeId", DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty).Id);
                        db.AddInParameter(cmd, "@BudgetFixedFee", DbType.String, ReadProperty(BudgetFixedFeeIdProperty).Name);
                        db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty).DBValue);
                        db.AddInParameter(cmd, "@BillingOffice", DbType.String, ReadProperty(BillingOfficeIdProperty).Name);
                        db.AddInParameter(cmd, "@BudgetItemType", DbType.Guid, ReadProperty(BudgetItemTypeProperty).Id);
                        db.AddInParameter(cmd, "@BudgetItemTypeDescription", DbType.String, ReadProperty(BudgetItemTypeProperty).Name);
                        db.AddInParameter(cmd, "@FunctionId", DbType.Guid, ReadProperty(FunctionIdProperty).Id);
                        db.AddInParameter(cmd, "@FunctionName", DbType.String, ReadProperty(FunctionIdProperty).Name);
                        db.AddInParameter(cmd, "@StartDate", DbType.DateTime, ReadProperty(StartDateProperty).DBValue);
                        db.AddInParameter(cmd, "@EndDate", DbType.DateTime, ReadProperty(EndDateProperty).DBValue);
                        db.AddInParameter(cmd, "@Hours", DbType.Decimal, ReadProperty(HoursProperty));
                        db.AddInParameter(cmd, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                        db.AddInParameter(cmd, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                        db.AddInParameter(cmd, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
                        db.AddInParameter(cmd, "@Contoured", DbType.Boolean, ReadProperty(ContouredProperty));
                        db.AddInParameter(cmd, "@IncludedInTotal", DbType.Boolean, ReadProperty(IncludedInTotalProperty));
                        db.AddInParameter(cmd, "@BillingRoleRate", DbType.Decimal, ReadProperty(BillingRoleRateProperty));
                        db.AddInParameter(cmd, "@BillingRoleCostRate", DbType.Decimal, ReadProperty(BillingRoleCostRateProperty));
                        db.AddInParameter(cmd, "@ResourceRate", DbType.Decimal, ReadProperty(ResourceRateProperty));
                        db.AddInParameter(cmd, "@ResourceCostRate", DbType.Decimal, ReadProperty(ResourceCostRateProperty));
                        db.AddInParameter(cmd, "@UseTaskAssignment", DbType.Boolean, ReadProperty(UseTaskAssignmentProperty));
                        db.AddInParameter(cmd, "@UseRevRecRules", DbType.Boolean, ReadProperty(UseRevRecRulesProperty));
                        db.AddInParameter(cmd, "@DiscountPercentage", DbType.Decimal, ReadProperty(DiscountPercentageProperty));
                        db.AddInParameter(cmd, "@StdBillingRoleRate", DbType.Decimal, ReadProperty(StdBillingRoleRateProperty));
                        db.AddInParameter(cmd, "@StdResourceRate", DbType.Decimal, ReadProperty(StdResourceRateProperty));
                        db.AddInParameter(cmd, "@Modified", DbType.Boolean, ReadProperty(ModifiedProperty));
                        db.AddInParameter(cmd, "@DerivedFromId", DbType.Guid, ReadProperty(DerivedFromIdProperty));
                        db.AddInParameter(cmd, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));
                        db.AddInParameter(cmd, "@BOBillRate", DbType.Decimal, ReadProperty(BOBillRateProperty));
                        db.AddInParameter(cmd, "@BORoleCostRate", DbType.Decimal, ReadProperty(BORoleCostRateProperty));
                        db.AddInParameter(cmd, "@BOResCostRate", DbType.Decimal, ReadProperty(BOResCostRateProperty));
                        db.AddInParameter(cmd, "@BOBillCurr", DbType.String, ReadProperty(BOBillCurrProperty));
                        db.AddInParameter(cmd, "@CurrencyDescription", DbType.String, ReadProperty(SelectedCurrencyProperty).Name);
                        db.AddInParameter(cmd, "@BORoleCostCurr", DbType.String, ReadProperty(BORoleCostCurrProperty));
                        db.AddInParameter(cmd, "@BOResCostCurr", DbType.String, ReadProperty(BOResCostCurrProperty));
                        db.AddInParameter(cmd, "@HoursInDisplayUnit", DbType.Decimal, ReadProperty(HoursInDisplayUnitProperty));
                        db.AddInParameter(cmd, "@ConversionToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));
                        db.AddInParameter(cmd, "@WorkingDays", DbType.Int32, ReadProperty(WorkingDaysProperty));
                        db.AddInParameter(cmd, "@IsLinkedToFundingSource", DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));
                        db.AddInParameter(cmd, "@UserAction", DbType.String, ReadProperty(UserActionProperty));
                        db.AddInParameter(cmd, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                        db.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));
                        db.AddInParameter(cmd, "@AllowReplacePast", DbType.Boolean, ReadProperty(AllowReplacePastProperty));
                        db.AddInParameter(cmd, "@BillingRate", DbType.Decimal, ReadProperty(BillingRateProperty));
                        db.AddInParameter(cmd, "@CostRate", DbType.Decimal, ReadProperty(CostRateProperty));
                        db.AddInParameter(cmd, "@StdBillingRate", DbType.Decimal, ReadProperty(StdBillingRateProperty));
                        db.AddInParameter(cmd, "@SelectedCurrency", DbType.String, ReadProperty(SelectedCurrencyProperty).DBValue);
                        db.AddInParameter(cmd, "@DisplayOrder", DbType.Int32, ReadProperty(RowPosProperty));
                        cmd.ExecuteNonQuery();
                    }
                    // With newRecord true, SaveServiceFiscalPeriods marks all three change flags
                    // and runs its procedure, which sets savedFPs.
                    if (ReadProperty(FPBillingOfficeIdProperty) != Guid.Empty)
                    {
                        SaveServiceFiscalPeriods(tx, true);
                    }
                    // Child fiscal period entries are written through FieldManager.UpdateChildren
                    // in the same transaction only when the procedure did not run.
                    if (!savedFPs)
                    {
                        FieldManager.UpdateChildren(tx);
                    }
                    tx.Commit();
                }
                catch (Exception)
                {
                    // Rolls back the row insert and any fiscal period changes together, then
                    // rethrows.
                    tx.Rollback();
                    throw;
                }
                cn.Close();
            }
        }

        /// <summary>
        /// Decides which of hours, billing rate and cost rate changed and runs the fiscal period
        /// procedure inside the caller's transaction when any did or RateToUse is set. For an
        /// existing row (newRecord false) it needs OriginalServiceEntity, since every branch
        /// compares with it.
        /// </summary>
        private void SaveServiceFiscalPeriods(DbTransaction tx, bool newRecord)
        {
            bool hoursChanged = false;
            bool billingRateChanged = false;
            bool costRateChanged = false;

            // A new record has no earlier state, so every flag is set and the procedure always
            // runs.
            if (newRecord)
            {
                hoursChanged = true;
                billingRateChanged = true;
                costRateChanged = true;
            }
            else if (StartDate != OriginalServiceEntity.StartDate || EndDate != OriginalServiceEntity.EndDate)
            {
                // A start or end date change counts as a change to hours and both rates, since any
                // of them may now fall in different periods.
                hoursChanged = true;
                billingRateChanged = true;
                costRateChanged = true;
            }
            else
            {
                // With the dates unchanged, the flags are set one by one: a new hours value or
                // resource marks hours, and each rate marks only its own flag. If BillingRate
                // alone moves from 100 to 110, only billingRateChanged becomes true.
                if (Hours != OriginalServiceEntity.Hours)
                {
                    hoursChanged = true;
                }
                if (ResourceId.Id != OriginalServiceEntity.ResourceId.Id)
                {
                    hoursChanged = true;
                }
                if (BillingRate != OriginalServiceEntity.BillingRate)
                {
                    billingRateChanged = true;
                }
                if (CostRate != OriginalServiceEntity.CostRate)
                {
                    costRateChanged = true;
                }
            }

            // With no detected change and RateToUse false the procedure is skipped and savedFPs
            // keeps its value, so the caller saves the child list instead.
            if (hoursChanged || billingRateChanged || costRateChanged || RateToUse)
            {
                // Set before the command runs, so if the procedure throws, the caller's rollback
                // still happens but the flag stays true on this instance.
                savedFPs = true;
                SqlDatabase db = CPUtilities.CreateDatabase();
                // The procedure uses its own SqlDatabase object but runs on the caller's
                // connection and transaction, assigned below, so it commits or rolls back with the
                // row save.
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, TempDbUtility.ParseQueryForTempDb("[~BGT_SaveServicesFiscalPeriods]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
                {
                    cmd.Connection = tx.Connection;
                    cmd.Transaction = tx;
                    db.AddInParameter(cmd, "@BudgetID", DbType.Guid, ReadProperty(BudgetIdProperty));
                    db.AddInParameter(cmd, "@RevisionID", DbType.Guid, ReadProperty(RevisionIdProperty));
                    db.AddInParameter(cmd, "@BillingOfficeID", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                    db.AddInParameter(cmd, "@BudgetServicesID", DbType.Guid, ReadProperty(BudgetServiceIdProperty));
                    db.AddInParameter(cmd, "@EngagementID", DbType.Guid, ReadProperty(EngagementIdProperty));
                    db.AddInParameter(cmd, "@ProjectID", DbType.Guid, ReadProperty(ProjectIdProperty));
                    db.AddInParameter(cmd, "@BillingCurrency", DbType.String, ReadProperty(BudgetCurrencyProperty));
                    db.AddInParameter(cmd, "@BillingType", DbType.String, ReadProperty(BudgetBillingTypeProperty));
                    db.AddInParameter(cmd, "@RRAF", DbType.Decimal, ReadProperty(RRAFProperty));
                    db.AddInParameter(cmd, "@LM", DbType.Decimal, ReadProperty(RRLMProperty));
                    db.AddInParameter(cmd, "@RRTimeChg", DbType.Boolean, ReadProperty(RRTimeChgProperty));
                    db.AddInParameter(cmd, "@TotalTandERevenue", DbType.Decimal, ReadProperty(RRMaxTandEProperty));
                    // An empty ExchangeRateDate is sent as a null @ExDate instead of an empty
                    // SmartDate.
                    if (ExchangeRateDate.IsEmpty)
                    {
                        db.AddInParameter(cmd, "@ExDate", DbType.Date, null);
                    }
                    else
                    {
                        db.AddInParameter(cmd, "@ExDate", DbType.Date, ReadProperty(ExchangeRateDateProperty));
                    }
                    db.AddInParameter(cmd, "@RateToUse", DbType.Boolean, ReadProperty(RateToUseProperty));
                    db.AddInParameter(cmd, "@HoursChanged", DbType.Boolean, hoursChanged);
                    db.AddInParameter(cmd, "@BillingRateChanged", DbType.Boolean, billingRateChanged);
                    db.AddInParameter(cmd, "@CostRateChanged", DbType.Boolean, costRateChanged);
                    db.AddInParameter(cmd, "@UnitUsed", DbType.String, ReadProperty(PNDUnitTypeProperty));
                    db.AddInParameter(cmd, "@UserID", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    // The EditPast flag is passed to a parameter declared as Int32.
                    db.AddInParameter(cmd, "@bAddPastFP", DbType.Int32, ReadProperty(EditPastProperty));
                    db.AddInParameter(cmd, "@NewRecord", DbType.Boolean, newRecord);
                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Updates the service row by its BudgetServiceId with a parameterized UPDATE, then runs
        /// the fiscal period procedure or saves the child list in the same transaction, rolling
        /// back and rethrowing on any failure.
        /// </summary>
        protected void Child_Update()
        {
            StringBuilder sql = new StringBuilder();
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (SqlConnection cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();
                DbTransaction tx = cn.BeginTransaction();
                try
                {
                    // The table name is written with the same bracketed "~" prefix as the
                    // procedures, and the whole statement goes through
                    // TempDbUtility.ParseQueryForTempDb before execution.
                    sql.Append("UPDATE [~BudgetWrkServices] ");
                    sql.Append("SET TaskId = @TaskId ");
                    sql.Append("     ,TaskName = @TaskName ");
                    sql.Append("     ,AdHocTask = @AdHocTask ");
                    sql.Append("     ,ResourceId = @ResourceId ");
                    sql.Append("     ,ResourceName = @ResourceName ");
                    sql.Append("     ,BillingRoleId = @BillingRoleId ");
                    sql.Append("     ,BillingRole = @BillingRole ");
                    sql.Append("     ,FixedFeeId = @FixedFeeId ");
                    sql.Append("     ,FixedFee = @FixedFee ");
                    sql.Append("     ,BudgetFixedFeeId = @BudgetFixedFeeId ");
                    sql.Append("     ,BudgetFixedFee = @BudgetFixedFee ");
                    sql.Append("     ,BillingOfficeId = @BillingOfficeId ");
                    sql.Append("     ,BillingOffice = @BillingOffice ");
                    sql.Append("     ,BudgetItemType = @BudgetItemType ");
                    sql.Append("     ,BudgetItemTypeDescription = @BudgetItemTypeDescription ");
                    sql.Append("     ,FunctionId = @FunctionId ");
                    sql.Append("     ,[FunctionName] = @FunctionName ");
                    sql.Append("     ,StartDate = @StartDate ");
                    sql.Append("     ,EndDate = @EndDate ");
                    sql.Append("     ,Hours = @Hours ");
                    sql.Append("     ,BillingAmount = @BillingAmount ");
                    sql.Append("     ,CostAmount = @CostAmount ");
                    sql.Append("     ,Capital = @Capital ");
                    sql.Append("     ,Contoured =@Contoured ");
                    sql.Append("     ,IncludedInTotal = @IncludedInTotal ");
                    sql.Append("     ,BillingRoleRate = @BillingRoleRate ");
                    sql.Append("     ,BillingRoleCostRate = @BillingRoleCostRate ");
                    sql.Append("     ,ResourceRate = @ResourceRate ");
                    sql.Append("     ,ResourceCostRate =@ResourceCostRate ");
                    sql.Append("     ,UseTaskAssignment = @UseTaskAssignment ");
                    // TaskAssignmentId is cleared only when task assignment is off and flagged as
                    // changed; in every other case the column keeps its stored value.
                    sql.Append("     ,TaskAssignmentId = CASE WHEN @UseTaskAssignment=0 AND @UseTaskAssignmentChanged=1 THEN NULL ELSE TaskAssignmentId END ");
                    sql.Append("     ,UseRevRecRules = @UseRevRecRules ");
                    sql.Append("     ,DiscountPercentage = @DiscountPercentage ");
                    sql.Append("     ,StdBillingRoleRate = @StdBillingRoleRate ");
                    sql.Append("     ,StdResourceRate = @StdResourceRate ");
                    sql.Append("     ,Modified = @Modified ");
                    sql.Append("     ,DerivedFromId = @DerivedFromId ");
                    sql.Append("     ,BOBillRate = @BOBillRate ");
                    sql.Append("     ,BORoleCostRate =@BORoleCostRate ");
                    sql.Append("     ,BOResCostRate = @BOResCostRate ");
                    sql.Append("     ,BOBillCurr = @BOBillCurr ");
                    sql.Append("     ,Currency = @CurrencyDescription ");
                    sql.Append("     ,BORoleCostCurr = @BORoleCostCurr ");
                    sql.Append("     ,BOResCostCurr =@BOResCostCurr ");
                    sql.Append("     ,HoursInDisplayUnit =@HoursInDisplayUnit ");
                    sql.Append("     ,ConversionToDay = @ConversionToDay ");
                    sql.Append("     ,WorkingDays = @WorkingDays ");
                    sql.Append("     ,IsLinkedToFundingSource = @IsLinkedToFundingSource ");
                    // A stored UserAction of 'I' is kept, so updating a row marked 'I' does not
                    // replace that mark with the new action.
                    sql.Append("     ,UserAction = CASE WHEN UserAction='I' THEN UserAction ELSE @UserAction END ");
                    sql.Append("     ,Comments = @Comments ");
                    sql.Append("     ,ExchangeRate = @ExchangeRate ");
                    sql.Append("     ,AllowReplacePast = @AllowReplacePast ");
                    sql.Append("     ,PastReplaced = @PastReplaced ");
                    sql.Append("     ,BillingRate = @BillingRate ");
                    sql.Append("     ,CostRate = @CostRate ");
                    sql.Append("     ,StdBillingRate = @StdBillingRate ");
                    sql.Append("     ,SelectedCurrency = @SelectedCurrency ");
                    // The WHERE clause uses the BudgetServicesId column with the BudgetServiceId
                    // parameter; every other value is passed as a parameter, none concatenated
                    // into the text.
                    sql.Append(" WHERE BudgetServicesId=@BudgetServiceId  ");

                    // The command joins the transaction opened above so the row update and fiscal
                    // period work commit together.
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, TempDbUtility.ParseQueryForTempDb(sql.ToString(), new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
                    {
                        cmd.Connection = tx.Connection;
                        cmd.Transaction = tx;

                        // An empty or null action defaults to "U" before it is sent.
                        string userAction = ReadProperty(UserActionProperty);
                        if (string.IsNullOrEmpty(userAction))
                        {
                            userAction = "U";
                        }

                        db.AddInParameter(cmd, "@BudgetServiceId", DbType.Guid, ReadProperty(BudgetServiceIdProperty));
                        db.AddInParameter(cmd, "@TaskId", DbType.Guid, ReadProperty(TaskIdProperty).DBValue);
                        db.AddInParameter(cmd, "@TaskName", DbType.String, ReadProperty(TaskIdProperty).Name);
                        db.AddInParameter(cmd, "@AdHocTask", DbType.String, ReadProperty(AdHocTaskProperty));
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                        db.AddInParameter(cmd, "@ResourceName", DbType.String, ReadProperty(ResourceIdProperty).Name);
                        db.AddInParameter(cmd, "@BillingRoleId", DbType.Guid, ReadProperty(BillingRoleIdProperty).DBValue);
                        db.AddInParameter(cmd, "@BillingRole", DbType.String, ReadProperty(BillingRoleIdProperty).Name);
                        db.AddInParameter(cmd, "@FixedFeeId", DbType.Guid, ReadProperty(FixedFeeIdProperty).DBValue);
                        db.AddInParameter(cmd, "@FixedFee", DbType.String, ReadProperty(FixedFeeIdProperty).Name);
                        db.AddInParameter(cmd, "@BudgetFixedFeeId", DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty).Id);
                        db.AddInParameter(cmd, "@BudgetFixedFee", DbType.String, ReadProperty(BudgetFixedFeeIdProperty).Name);
                        db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty).DBValue);
                        db.AddInParameter(cmd, "@BillingOffice", DbType.String, ReadProperty(BillingOfficeIdProperty).Name);
                        db.AddInParameter(cmd, "@BudgetItemType", DbType.Guid, ReadProperty(BudgetItemTypeProperty).Id);
                        db.AddInParameter(cmd, "@BudgetItemTypeDescription", DbType.String, ReadProperty(BudgetItemTypeProperty).Name);
                        db.AddInParameter(cmd, "@FunctionId", DbType.Guid, ReadProperty(FunctionIdProperty).Id);
                        db.AddInParameter(cmd, "@FunctionName", DbType.String, ReadProperty(FunctionIdProperty).Name);
                        db.AddInParameter(cmd, "@StartDate", DbType.DateTime, ReadProperty(StartDateProperty).DBValue);
                        db.AddInParameter(cmd, "@EndDate", DbType.DateTime, ReadProperty(EndDateProperty).DBValue);
                        db.AddInParameter(cmd, "@Hours", DbType.Decimal, ReadProperty(HoursProperty));
                        db.AddInParameter(cmd, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                        db.AddInParameter(cmd, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                        db.AddInParameter(cmd, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
                        db.AddInParameter(cmd, "@Contoured", DbType.Boolean, ReadProperty(ContouredProperty));
                        db.AddInParameter(cmd, "@IncludedInTotal", DbType.Boolean, ReadProperty(IncludedInTotalProperty));
                        db.AddInParameter(cmd, "@BillingRoleRate", DbType.Decimal, ReadProperty(BillingRoleRateProperty));
                        db.AddInParameter(cmd, "@BillingRoleCostRate", DbType.Decimal, ReadProperty(BillingRoleCostRateProperty));
                        db.AddInParameter(cmd, "@ResourceRate", DbType.Decimal, ReadProperty(ResourceRateProperty));
                        db.AddInParameter(cmd, "@ResourceCostRate", DbType.Decimal, ReadProperty(ResourceCostRateProperty));
                        db.AddInParameter(cmd, "@UseTaskAssignment", DbType.Boolean, ReadProperty(UseTaskAssignmentProperty));
                        db.AddInParameter(cmd, "@UseTaskAssignmentChanged", DbType.Boolean, ReadProperty(UseTaskAssignmentChangedProperty));
                        db.AddInParameter(cmd, "@UseRevRecRules", DbType.Boolean, ReadProperty(UseRevRecRulesProperty));
                        db.AddInParameter(cmd, "@DiscountPercentage", DbType.Decimal, ReadProperty(DiscountPercentageProperty));
                        db.AddInParameter(cmd, "@StdBillingRoleRate", DbType.Decimal, ReadProperty(StdBillingRoleRateProperty));
                        db.AddInParameter(cmd, "@StdResourceRate", DbType.Decimal, ReadProperty(StdResourceRateProperty));
                        db.AddInParameter(cmd, "@Modified", DbType.Boolean, ReadProperty(ModifiedProperty));
                        db.AddInParameter(cmd, "@DerivedFromId", DbType.Guid, ReadProperty(DerivedFromIdProperty));
                        db.AddInParameter(cmd, "@BOBillRate", DbType.Decimal, ReadProperty(BOBillRateProperty));
                        db.AddInParameter(cmd, "@BORoleCostRate", DbType.Decimal, ReadProperty(BORoleCostRateProperty));
                        db.AddInParameter(cmd, "@BOResCostRate", DbType.Decimal, ReadProperty(BOResCostRateProperty));
                        db.AddInParameter(cmd, "@BOBillCurr", DbType.String, ReadProperty(BOBillCurrProperty));
                        db.AddInParameter(cmd, "@CurrencyDescription", DbType.String, ReadProperty(SelectedCurrencyProperty).Name);
                        db.AddInParameter(cmd, "@BORoleCostCurr", DbType.String, ReadProperty(BORoleCostCurrProperty));
                        db.AddInParameter(cmd, "@BOResCostCurr", DbType.String, ReadProperty(BOResCostCurrProperty));
                        db.AddInParameter(cmd, "@ConversionToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));
                        db.AddInParameter(cmd, "@WorkingDays", DbType.Int32, ReadProperty(WorkingDaysProperty));
                        db.AddInParameter(cmd, "@IsLinkedToFundingSource", DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));
                        db.AddInParameter(cmd, "@UserAction", DbType.String, userAction);
                        db.AddInParameter(cmd, "@AllowReplacePast", DbType.Boolean, ReadProperty(AllowReplacePastProperty));
                        db.AddInParameter(cmd, "@PastReplaced", DbType.Boolean, ReadProperty(PastReplacedProperty));
                        db.AddInParameter(cmd, "@HoursInDisplayUnit", DbType.Decimal, ReadProperty(HoursInDisplayUnitProperty));
                        db.AddInParameter(cmd, "@BillingRate", DbType.Decimal, ReadProperty(BillingRateProperty));
                        db.AddInParameter(cmd, "@CostRate", DbType.Decimal, ReadProperty(CostRateProperty));
                        db.AddInParameter(cmd, "@StdBillingRate", DbType.Decimal, ReadProperty(StdBillingRateProperty));
                        db.AddInParameter(cmd, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                        db.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));
                        db.AddInParameter(cmd, "@SelectedCurrency", DbType.String, ReadProperty(SelectedCurrencyProperty).DBValue);
                        cmd.ExecuteNonQuery();
                    }
                    // The fiscal period procedure runs only when a fiscal period billing office is
                    // set and ProcessFiscalPeriods is false; with newRecord false it compares
                    // against OriginalServiceEntity.
                    if (ReadProperty(FPBillingOfficeIdProperty) != Guid.Empty && !ReadProperty(ProcessFiscalPeriodsProperty))
                    {
                        SaveServiceFiscalPeriods(tx, false);
                    }
                    // Child fiscal period entries are saved through UpdateChildren only when the
                    // procedure did not run.
                    if (!savedFPs)
                    {
                        FieldManager.UpdateChildren(tx);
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
        /// Deletes this child by passing its own BudgetServiceId as criteria to Child_Delete.
        /// </summary>
        protected void Child_DeleteSelf()
        {
            Child_Delete(new SingleCriteria<ServiceEntity, Guid>(ReadProperty(BudgetServiceIdProperty)));
        }

        protected void Child_Delete(SingleCriteria<ServiceEntity, Guid> criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (SqlConnection cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();
                // The command text is prepared by TempDbUtility.ParseQueryForTempDb for the
                // logged-in user and this object's budget, like the other data access commands.
                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, TempDbUtility.ParseQueryForTempDb("[~BGT_DeleteBudgetService]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
                {
                    cmd.Connection = cn;
                    db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                    db.AddInParameter(cmd, "@Id", DbType.Guid, ReadProperty(BudgetServiceIdProperty));
                    cmd.ExecuteNonQuery();
                }
                cn.Close();
            }
        }

        #endregion

        #region Static Helpers

        /// <summary>
        /// Queries the FT_BU_GetServicesRates table-valued function and returns the result as a
        /// DataSet. Empty id arguments are sent as DBNull, an empty ExDate as null, and the user's
        /// workgroup and global workgroup ids are added from a lookup on the logged-in user.
        /// </summary>
        public static DataSet GetServicesRates(System.Guid EngagementID, System.Guid BillingRoleID, System.Guid ResourceID, SmartDate StartDate, string BillingType, string BillCurr, SmartDate ExDate, System.Guid ProjectID)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            // The workgroup lookup runs before the query, so a missing or non-GUID LoggedInUser
            // entry throws here before any SQL runs.
            OpportunityCommand workgroup = OpportunityCommand.GetResourceWorkgroup(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            // The tenth function argument is a literal null, so the function takes eleven
            // arguments with one not supplied by this method.
            sql.Append("SELECT * FROM dbo.FT_BU_GetServicesRates(@EngagementID,@BillingRoleID,@ResourceID,@StartDate,@BillingType,@BillCurr,@UserWId,@UserGWID,@ExDate,null,@ProjectId) ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@EngagementID", DbType.Guid, EngagementID);
                // Guid.Empty stands for no billing role and is sent as DBNull.Value; ResourceID
                // and ProjectID follow the same pattern below.
                if (BillingRoleID == Guid.Empty)
                {
                    db.AddInParameter(cmd, "@BillingRoleID", DbType.Guid, DBNull.Value);
                }
                else
                {
                    db.AddInParameter(cmd, "@BillingRoleID", DbType.Guid, BillingRoleID);
                }
                if (ResourceID == Guid.Empty)
                {
                    db.AddInParameter(cmd, "@ResourceID", DbType.Guid, DBNull.Value);
                }
                else
                {
                    db.AddInParameter(cmd, "@ResourceID", DbType.Guid, ResourceID);
                }
                db.AddInParameter(cmd, "@StartDate", DbType.DateTime, StartDate);
                db.AddInParameter(cmd, "@BillingType", DbType.String, BillingType);
                db.AddInParameter(cmd, "@BillCurr", DbType.String, BillCurr);
                db.AddInParameter(cmd, "@UserWId", DbType.Guid, workgroup.WorkgroupId);
                db.AddInParameter(cmd, "@UserGWID", DbType.Guid, workgroup.GlobalWorkgroupId);
                // An empty SmartDate exchange date is sent as null instead of the SmartDate value.
                if (ExDate.IsEmpty)
                {
                    db.AddInParameter(cmd, "@ExDate", DbType.DateTime, null);
                }
                else
                {
                    db.AddInParameter(cmd, "@ExDate", DbType.DateTime, ExDate);
                }
                if (ProjectID == Guid.Empty)
                {
                    db.AddInParameter(cmd, "@ProjectID", DbType.Guid, DBNull.Value);
                }
                else
                {
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ProjectID);
                }
                // ExecuteDataSet opens and closes its own connection for the command, since none
                // is assigned here.
                return db.ExecuteDataSet(cmd);
            }
        }

        public static DataSet GetServicesForGrid(System.Guid BudgetId, System.Guid ProjectId, System.Guid RevisionId, System.Guid BillingOfficeId, int iStart, int iEnd, bool bTotals, string UnitUsed)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, TempDbUtility.ParseQueryForTempDb("[~BGT_LoadServices]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), BudgetId, true)))
            {
                db.AddInParameter(cmd, "@BudgetId", DbType.Guid, BudgetId);
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ProjectId);
                db.AddInParameter(cmd, "@RevisionId", DbType.Guid, RevisionId);
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, BillingOfficeId);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@StartPosition", DbType.Int32, iStart);
                db.AddInParameter(cmd, "@EndPosition", DbType.Int32, iEnd);
                db.AddInParameter(cmd, "@bProjectTotal", DbType.Boolean, bTotals);
                db.AddInParameter(cmd, "@UnitUsed", DbType.String, UnitUsed);
                return db.ExecuteDataSet(cmd);
            }
        }

        /// <summary>
        /// Recalculates totals for one service through "[~BGT_RecalculateTotals]" using the given
        /// dates, conversion factor, editable period start, replace-past flag and modified fiscal
        /// period, and returns the result as a DataSet.
        /// </summary>
        public static DataSet GetTmpServiceTotals(System.Guid serviceId, System.Guid budgetId, System.Guid resourceId, System.Guid staffingWgId, SmartDate startDate, SmartDate endDate, decimal conversionToDay, SmartDate periodStartDate, bool replacePast, System.Guid modifiedFPId, string unitUsed, string billingType)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, TempDbUtility.ParseQueryForTempDb("[~BGT_RecalculateTotals]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), budgetId, true)))
            {
                db.AddInParameter(cmd, "@BudgetServicesId", DbType.Guid, serviceId);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                db.AddInParameter(cmd, "@StaffingWorkgroupId", DbType.Guid, staffingWgId);
                db.AddInParameter(cmd, "@StartDate", DbType.DateTime, startDate);
                db.AddInParameter(cmd, "@EndDate", DbType.DateTime, endDate);
                db.AddInParameter(cmd, "@ConversionToDay", DbType.Decimal, conversionToDay);
                db.AddInParameter(cmd, "@EditablePeriodStartDate", DbType.DateTime, periodStartDate);
                db.AddInParameter(cmd, "@ReplacePastWithActuals", DbType.Boolean, replacePast);
                db.AddInParameter(cmd, "@ModifiedFiscalPeriodId", DbType.Guid, modifiedFPId);
                db.AddInParameter(cmd, "@UnitUsed", DbType.String, unitUsed);
                // Billing type is reduced to two codes: "D" and "MD" become "D", and any other
                // value, including null, becomes "H"; so "MD" sends "D" and "X" sends "H".
                db.AddInParameter(cmd, "@BillingType", DbType.String, (billingType == "D" || billingType == "MD") ? "D" : "H");
                return db.ExecuteDataSet(cmd);
            }
        }

        /// <summary>
        /// Returns a property's value as text through CallByName. The result is cast to string, so
        /// it works for properties CallByName converts and for string properties; other types, such
        /// as the short Type, make the cast throw InvalidCastException.
        /// </summary>
        public string FindPropertyValue(string propertyName, string propertyType = "")
        {
            return (string)CallByName(this, propertyName, propertyType);
        }

        /// <summary>
        /// Reads a public instance property by exact, case-sensitive name through reflection and
        /// converts known types to text: for identity fields propertyType "Id" selects the id and
        /// any other value selects the name. An unknown property name makes GetProperty return null
        /// and the GetValue call throw NullReferenceException.
        /// </summary>
        public static object CallByName(object target, string Name, string propertyType)
        {
            object value = target.GetType().GetProperty(Name).GetValue(target, null);
            // A null property value returns an empty string before any type test.
            if (value == null)
            {
                return "";
            }

            System.Type valueType = value.GetType();
            // Types are matched exactly with Equals, so a subclass of a listed type falls through
            // unchanged.
            if (valueType.Equals(typeof(IdentityField<string>)))
            {
                value = propertyType == "Id" ? ((IdentityField<string>)value).Id : ((IdentityField<string>)value).Name;
            }
            else if (valueType.Equals(typeof(IdentityField<Guid>)))
            {
                value = propertyType == "Id" ? ((IdentityField<Guid>)value).Id.ToString() : ((IdentityField<Guid>)value).Name;
            }
            else if (valueType.Equals(typeof(IdentityField<Guid?>)))
            {
                // For a nullable id with no value, ToString yields an empty string, so
                // ("ResourceId", "Id") on an empty resource returns "", while ("ResourceId", "")
                // returns its Name.
                value = propertyType == "Id" ? ((IdentityField<Guid?>)value).Id.ToString() : ((IdentityField<Guid?>)value).Name;
            }
            else if (valueType.Equals(typeof(IdentityField<int>)))
            {
                value = propertyType == "Id" ? ((IdentityField<int>)value).Id.ToString() : ((IdentityField<int>)value).Name;
            }
            else if (valueType.Equals(typeof(IdentityField<int?>)))
            {
                value = propertyType == "Id" ? ((IdentityField<int?>)value).Id.ToString() : ((IdentityField<int?>)value).Name;
            }
            else if (valueType.Equals(typeof(Guid)))
            {
                // Guid, bool, SmartDate, decimal and int become text with their own ToString: a
                // bool gives "True" or "False", and decimal and int use the current culture's
                // format.
                value = ((Guid)value).ToString();
            }
            else if (valueType.Equals(typeof(bool)))
            {
                value = ((bool)value).ToString();
            }
            else if (valueType.Equals(typeof(SmartDate)))
            {
                value = ((SmartDate)value).ToString();
            }
            else if (valueType.Equals(typeof(decimal)))
            {
                value = ((decimal)value).ToString();
            }
            else if (valueType.Equals(typeof(int)))
            {
                value = ((int)value).ToString();
            }

            // Catches a null Id or Name from an identity field, so the caller gets "" rather than
            // null.
            if (value == null)
            {
                value = "";
            }
            return value;
        }

        #endregion

        #region Criteria

        /// <summary>
        /// Criteria for DataPortal_Create and Child_Create carrying the budget and revision ids;
        /// their values are stored as CSLA managed properties so the object can cross the data
        /// portal.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCreateServiceEntity : CPCriteriaBase<CriteriaCreateServiceEntity>
        {
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);
            internal Guid RevisionId
            {
                get { return ReadProperty(RevisionIdProperty); }
                set { LoadProperty(RevisionIdProperty, value); }
            }

            internal CriteriaCreateServiceEntity()
            {
            }

            /// <summary>
            /// Sets both ids through the internal properties, which load values without running
            /// rules.
            /// </summary>
            internal CriteriaCreateServiceEntity(Guid budgetId, Guid revisionId)
            {
                BudgetId = budgetId;
                RevisionId = revisionId;
            }
        }

        /// <summary>
        /// Criteria for DeleteBudgetService, carrying budget, revision and service ids.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaDeleteService : CPCriteriaBase<CriteriaDeleteService>
        {
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<Guid> ServiceIdProperty = RegisterProperty<Guid>(c => c.ServiceId);
            internal Guid ServiceId
            {
                get { return ReadProperty(ServiceIdProperty); }
                set { LoadProperty(ServiceIdProperty, value); }
            }

            internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);
            internal Guid RevisionId
            {
                get { return ReadProperty(RevisionIdProperty); }
                set { LoadProperty(RevisionIdProperty, value); }
            }

            internal CriteriaDeleteService()
            {
            }

            internal CriteriaDeleteService(Guid budgetId, Guid revisionId, Guid serviceId)
            {
                BudgetId = budgetId;
                RevisionId = revisionId;
                ServiceId = serviceId;
            }
        }

        /// <summary>
        /// Criteria for CopyService: the target budget, source and new service ids, and the
        /// EditPast and CopyAssociation flags passed to the copy procedure.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCopyService : CPCriteriaBase<CriteriaCopyService>
        {
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<Guid> OriginalServiceIdProperty = RegisterProperty<Guid>(c => c.OriginalServiceId);
            internal Guid OriginalServiceId
            {
                get { return ReadProperty(OriginalServiceIdProperty); }
                set { LoadProperty(OriginalServiceIdProperty, value); }
            }

            internal static PropertyInfo<Guid> NewServiceIdProperty = RegisterProperty<Guid>(c => c.NewServiceId);
            internal Guid NewServiceId
            {
                get { return ReadProperty(NewServiceIdProperty); }
                set { LoadProperty(NewServiceIdProperty, value); }
            }

            internal static PropertyInfo<bool> EditPastProperty = RegisterProperty<bool>(c => c.EditPast);
            internal bool EditPast
            {
                get { return ReadProperty(EditPastProperty); }
                set { LoadProperty(EditPastProperty, value); }
            }

            internal static PropertyInfo<bool> CopyAssociationProperty = RegisterProperty<bool>(c => c.CopyAssociation);
            internal bool CopyAssociation
            {
                get { return ReadProperty(CopyAssociationProperty); }
                set { LoadProperty(CopyAssociationProperty, value); }
            }

            internal CriteriaCopyService()
            {
            }

            /// <summary>
            /// The serviceEntityId argument becomes OriginalServiceId, the source row of the copy.
            /// </summary>
            internal CriteriaCopyService(Guid budgetId, Guid serviceEntityId, Guid newServiceId, bool editPast, bool copyAssociation)
            {
                BudgetId = budgetId;
                OriginalServiceId = serviceEntityId;
                NewServiceId = newServiceId;
                EditPast = editPast;
                CopyAssociation = copyAssociation;
            }
        }

        #endregion
    }
}
