/*
 * Declares the inputs and outputs of a CSLA command object for budget work: a nested enum picks
 * which action a given run performs, and each public static readonly PropertyInfo field registers
 * one property with CSLA through RegisterProperty. Because the fields are static, registration
 * happens once for the type during static initialization and is shared by every instance. Each
 * instance then keeps its own values, which CSLA stores and looks up with these fields as keys. A
 * single command carries many unrelated properties, and any one action reads only the few it
 * needs. This file performs no action itself; it only declares the enum and the property metadata.
 */
using System;
using System.Data;
using Csla;
using System.ComponentModel.DataAnnotations;
using System.Data.SqlClient;
using System.Data.Common;
using System.Data.OleDb;

using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.Enumerations;

namespace Albezo.BusinessServices.Budget
{
    public partial class BudgetCommand : CPCommandBase<BudgetCommand>
    {
        #region Properties

        #region CommandType
        /// <summary>
        /// Holds the enum of the particular type of action that each execution of the command will take.
        /// </summary>
        public enum BudgetCommandType
        {
            /// <summary>
            /// No member has an explicit value, so the values run from CopyBudget = 0 up to
            /// SaveExtraProperties = 92 in declaration order. A command whose type was never set
            /// therefore holds CopyBudget, because that is default(BudgetCommandType). Inserting or
            /// reordering members changes the number of every later member, which matters anywhere
            /// the type is stored or sent as a number.
            /// </summary>
            CopyBudget,
            CreateBudgetFromOpportunity,
            GetCurrentRevision,
            DoesBudgetExist,
            CheckReplacePastEnabled,
            ReplacePastWithActuals,
            BudgetItemsExist,
            CheckServicesTotals,
            CheckServicesTotalsWithoutId,
            GetPreviousPeriodValues,
            CheckProductTotals,
            SaveRequestAssociation,
            GetRequestAssociation,
            FPBillingOfficeChange,
            ReviseBudget,
            GetExchangeRate,
            GetFiscalPeriod,
            DeleteFixedFeeRemainingFiscalPeriod,
            DoesRevisionCommited,
            DoesRevisionExists,
            BudgetFixedFeeUsedInService,
            BudgetFixedFeeUsedInExpense,
            ReviseFixedFeeItem,
            PopulateRatesToEngagement,
            ResHasRestriction,
            PopulateToProjectTeam,
            PopulateToProjectResource,
            AllowReplacePast,
            GetOppFixedFeesDataset,
            GetOppProductsDataset,
            GetOppServicesDataset,
            GetOppExpensesDataset,
            GetBillingType,
            GetTargetBudgetFields,
            GetSourceBudgetFields,
            DeleteRequestAssociation,
            GetRevisionItemAction,
            CheckFixedFeeProdImpact,
            UpdateFiscalRollup,
            CheckIfFPCanBeChanged,
            InsertFiscalRollup,
            HasPastFiscalPeriods,
            GetBudgetFixedFeeTotals,
            DeleteRevision,
            UpdateLastRevisionsInBudget,
            GetProductDefaults,
            GetResourceWorkgroup,
            GetProductDefaultPrice,
            FindExchangeRate,
            GetBudgetProductTotals,
            GetProjectFiscalOffice,
            BudgetItemsUseRevRecExist,
            FForPRODUseRevRecExist,
            ExpenseorSrvUseRevRecExist,
            RemoveUseRevRecRule,
            GetTasksForBS,
            RebalanceFP,
            ShouldRebalance,
            PopulateTaskAssignmentToBudget,
            GetFixedFeesForSelect,
            GetProductsForSelect,
            PopulateFixedFeesFromEngagement,
            PopulateProductsFromEngagement,
            GetProjectedResourcesForSelect,
            InsertProjectedResources,
            GetProjectTeamForSelect,
            InsertProjectTeam,
            DeleteBudgetItems,
            GetPastFPAmount,
            ReplacePastSingleBudget,
            PopulateFixedFeesToEngagement,
            PopulateProductsToEngagement,
            GetProjectStatus,
            CheckEngAccess,
            CheckRequestAccess,
            HasSubItems,
            HasSubItemsInPast,
            GetAotoScheduleTotal,
            GetAotoMilestoneTotal,
            GetItemMinBillingDate,
            CalculateActuals,
            CheckRevMethodAllowToChangeFromEng,
            AllowPrjResourceRequest,
            GetMinItemDate,
            UpdateSrvFPAfterExchRateChanged,
            UpdateExchangeRate,
            UpdateExpFPAfterExchRateChanged,
            GetFPItemCount,
            GetRequests,
            ReviseItemsWithFF,
            GetBudgetItemUDFDataset,
            IsBudgetOrBItemsAssociated,
            SaveExtraProperties,
        }

        /// <summary>
        /// The lambda c =&gt; c.CommandType gives CSLA the property name through an expression
        /// instead of a string literal. A rename through refactoring therefore updates this
        /// registration too, and the field stays the key for that property's value.
        /// </summary>
        public static readonly PropertyInfo<BudgetCommandType> CommandTypeProperty = RegisterProperty<BudgetCommandType>(c => c.CommandType);

        #endregion

        #region RevisionId

        /// <summary>
        /// A Guid cannot be null, so an id that was never set reads as Guid.Empty. Code that needs
        /// to tell "not supplied" apart from a real id must compare against Guid.Empty.
        /// </summary>
        public static readonly PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);

        #endregion

        #region BudgetId

        public static readonly PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);

        #endregion

        #region SourceBudgetId

        /// <summary>
        /// Held separately from BudgetId so that one command can refer to two budgets at the same
        /// time.
        /// </summary>
        public static readonly PropertyInfo<Guid> SourceBudgetIdProperty = RegisterProperty<Guid>(c => c.SourceBudgetId);

        #endregion

        #region BudgetFixedFeeId

        public static readonly PropertyInfo<Guid> BudgetFixedFeeIdProperty = RegisterProperty<Guid>(c => c.BudgetFixedFeeId);

        #endregion

        #region BudgetItemId

        public static readonly PropertyInfo<Guid> BudgetItemIdProperty = RegisterProperty<Guid>(c => c.BudgetItemId);

        #endregion

        #region Id

        public static readonly PropertyInfo<Guid> IdProperty = RegisterProperty<Guid>(c => c.Id);

        #endregion

        #region OpportunityId

        public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);

        #endregion

        #region TargetCustomerId

        /// <summary>
        /// This and the next two target ids are independent Guids, each Guid.Empty until set.
        /// Nothing in the registrations links them to each other or checks that they agree.
        /// </summary>
        public static readonly PropertyInfo<Guid> TargetCustomerIdProperty = RegisterProperty<Guid>(c => c.TargetCustomerId);

        #endregion

        #region TargetEngagmentId

        public static readonly PropertyInfo<Guid> TargetEngagmentIdProperty = RegisterProperty<Guid>(c => c.TargetEngagmentId);

        #endregion

        #region TargetProjectId

        public static readonly PropertyInfo<Guid> TargetProjectIdProperty = RegisterProperty<Guid>(c => c.TargetProjectId);

        #endregion

        #region BudgetName

        public static readonly PropertyInfo<string> BudgetNameProperty = RegisterProperty<string>(c => c.BudgetName);

        #endregion

        #region RevisionName

        public static readonly PropertyInfo<string> RevisionNameProperty = RegisterProperty<string>(c => c.RevisionName);

        #endregion

        #region New Revision Flag

        /// <summary>
        /// Plain bool, so it defaults to false unless the caller sets it.
        /// </summary>
        public static readonly PropertyInfo<bool> NewRevisionProperty = RegisterProperty<bool>(c => c.NewRevision);

        #endregion

        #region StaffingId

        public static readonly PropertyInfo<Guid> StaffingIdProperty = RegisterProperty<Guid>(c => c.StaffingId);

        #endregion

        #region CopyFiscalPeriods

        /// <summary>
        /// This flag and the four Copy flags below are separate bools, all false by default. Any
        /// combination of them can be set at once.
        /// </summary>
        public static readonly PropertyInfo<bool> CopyFiscalPeriodsProperty = RegisterProperty<bool>(c => c.CopyFiscalPeriods);

        #endregion

        #region SelectedAll

        public static readonly PropertyInfo<bool> SelectedAllProperty = RegisterProperty<bool>(c => c.SelectedAll);

        #endregion

        #region tableName

        /// <summary>
        /// The registered name comes from the lambda, so it is tableName with its lowercase first
        /// letter. Any code that refers to the property by name must use exactly that spelling.
        /// </summary>
        public static readonly PropertyInfo<string> tableNameProperty = RegisterProperty<string>(c => c.tableName);

        #endregion

        #region CopyServices

        public static readonly PropertyInfo<bool> CopyServicesProperty = RegisterProperty<bool>(c => c.CopyServices);

        #endregion

        #region CopyFixedFees

        public static readonly PropertyInfo<bool> CopyFixedFeesProperty = RegisterProperty<bool>(c => c.CopyFixedFees);

        #endregion

        #region CopyProducts

        public static readonly PropertyInfo<bool> CopyProductsProperty = RegisterProperty<bool>(c => c.CopyProducts);

        #endregion

        #region CopyExpenses

        public static readonly PropertyInfo<bool> CopyExpensesProperty = RegisterProperty<bool>(c => c.CopyExpenses);

        #endregion

        #region SrvNumberOfPeriods

        /// <summary>
        /// These four period counts are plain ints, so an unset count reads as 0. Zero and "not
        /// supplied" cannot be told apart.
        /// </summary>
        public static readonly PropertyInfo<int> SrvNumberOfPeriodsProperty = RegisterProperty<int>(c => c.SrvNumberOfPeriods);

        #endregion

        #region FFNumberOfPeriods

        public static readonly PropertyInfo<int> FFNumberOfPeriodsProperty = RegisterProperty<int>(c => c.FFNumberOfPeriods);

        #endregion

        #region ProdNumberOfPeriods

        public static readonly PropertyInfo<int> ProdNumberOfPeriodsProperty = RegisterProperty<int>(c => c.ProdNumberOfPeriods);

        #endregion

        #region ExpNumberOfPeriods

        public static readonly PropertyInfo<int> ExpNumberOfPeriodsProperty = RegisterProperty<int>(c => c.ExpNumberOfPeriods);

        #endregion

        #region ServicesList

        /// <summary>
        /// Each list travels as one string value rather than as a collection. These registrations
        /// do not fix any format or separator for it.
        /// </summary>
        public static readonly PropertyInfo<string> ServicesListProperty = RegisterProperty<string>(c => c.ServicesList);

        #endregion

        #region FixedFeesList

        public static readonly PropertyInfo<string> FixedFeesListProperty = RegisterProperty<string>(c => c.FixedFeesList);

        #endregion

        #region ProductsList

        public static readonly PropertyInfo<string> ProductsListProperty = RegisterProperty<string>(c => c.ProductsList);

        #endregion

        #region ExpensesList

        public static readonly PropertyInfo<string> ExpensesListProperty = RegisterProperty<string>(c => c.ExpensesList);

        #endregion

        #region ExchangeRateDateType

        /// <summary>
        /// Registered as Int16, so any value assigned must fit in the range -32768 to 32767.
        /// </summary>
        public static readonly PropertyInfo<Int16> ExchangeRateDateTypeProperty = RegisterProperty<Int16>(c => c.ExchangeRateDateType);

        #endregion

        #region ExchangeRateDate

        /// <summary>
        /// SmartDate is CSLA's date type, and unlike DateTime it can hold an empty date that is
        /// distinct from a real one.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ExchangeRateDateProperty = RegisterProperty<SmartDate>(c => c.ExchangeRateDate);
        #endregion

        #region FromCurrency

        /// <summary>
        /// Currencies are held as plain strings. The registrations apply no validation or case
        /// rules to them.
        /// </summary>
        public static readonly PropertyInfo<string> FromCurrencyProperty = RegisterProperty<string>(c => c.FromCurrency);
        #endregion

        #region ToCurrency

        public static readonly PropertyInfo<string> ToCurrencyProperty = RegisterProperty<string>(c => c.ToCurrency);
        #endregion

        #region ResourceId

        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

        #endregion

        #region Ids

        /// <summary>
        /// Ids is a single string, unlike the many single-Guid properties above, so several
        /// identifiers have to share one value here.
        /// </summary>
        public static readonly PropertyInfo<string> IdsProperty = RegisterProperty<string>(c => c.Ids);

        #endregion

        #region EngCurr

        /// <summary>
        /// Bool flag that defaults to false.
        /// </summary>
        public static readonly PropertyInfo<bool> EngCurrProperty = RegisterProperty<bool>(c => c.EngCurr);

        #endregion  

        #region LangId

        public static readonly PropertyInfo<string> LangIdProperty = RegisterProperty<string>(c => c.LangId);

        #endregion

        #region StartDate

        /// <summary>
        /// StartDate and EndDate use SmartDate. The RStartDate and REndDate properties below hold
        /// their dates as plain strings instead, so any parsing is left to the code that reads
        /// them.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(c => c.StartDate);

        #endregion

        #region EndDate

        public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(c => c.EndDate);

        #endregion

        #region GlobalString

        public static readonly PropertyInfo<string> GlobalStringProperty = RegisterProperty<string>(c => c.GlobalString);

        #endregion

        #region RStartDate

        /// <summary>
        /// Held as text, not as SmartDate, so no date checking happens when the value is set.
        /// </summary>
        public static readonly PropertyInfo<string> RStartDateProperty = RegisterProperty<string>(c => c.RStartDate);

        #endregion

        #region REndDate

        public static readonly PropertyInfo<string> REndDateProperty = RegisterProperty<string>(c => c.REndDate);

        #endregion

        #region Status

        public static readonly PropertyInfo<string> StatusProperty = RegisterProperty<string>(c => c.Status);

        #endregion

        #region searchFilter

        /// <summary>
        /// Registered under the lowercase name searchFilter, which is taken from the lambda as it
        /// stands.
        /// </summary>
        public static readonly PropertyInfo<string> searchFilterProperty = RegisterProperty<string>(c => c.searchFilter);

        #endregion

        #region GlobalWorkgroupId

        /// <summary>
        /// GlobalWorkgroupId and WorkgroupId are two independent Guids, each Guid.Empty until set.
        /// </summary>
        public static readonly PropertyInfo<Guid> GlobalWorkgroupIdProperty = RegisterProperty<Guid>(c => c.GlobalWorkgroupId);

        #endregion

        #region WorkgroupId

        public static readonly PropertyInfo<Guid> WorkgroupIdProperty = RegisterProperty<Guid>(c => c.WorkgroupId);

        #endregion

        #region bRROn Flag

        /// <summary>
        /// The four b-prefixed flags in this group are plain bools that default to false.
        /// </summary>
        public static readonly PropertyInfo<bool> bRROnProperty = RegisterProperty<bool>(c => c.bRROn);

        #endregion        
       
        #region bRRDel Flag

        public static readonly PropertyInfo<bool> bRRDelProperty = RegisterProperty<bool>(c => c.bRRDel);

        #endregion

        #region bMovePastToCurrentFP Flag

        public static readonly PropertyInfo<bool> bMovePastToCurrentFPProperty = RegisterProperty<bool>(c => c.bMovePastToCurrentFP);

        #endregion

        #region bMoveFutureToLastFP Flag

        public static readonly PropertyInfo<bool> bMoveFutureToLastFPProperty = RegisterProperty<bool>(c => c.bMoveFutureToLastFP);

        #endregion

        #region dbRRAF

        /// <summary>
        /// dbRRAF and LM are doubles, while the totals, price and exchange rate below are decimals.
        /// A double cannot store some decimal fractions exactly; for example, 0.1 is kept as a
        /// nearby binary value. Mixing these values with the decimal ones needs an explicit
        /// conversion.
        /// </summary>
        public static readonly PropertyInfo<double> dbRRAFProperty = RegisterProperty<double>(c => c.dbRRAF);

        #endregion

        #region LM

        public static readonly PropertyInfo<double> LMProperty = RegisterProperty<double>(c => c.LM);

        #endregion

        #region Output

        /// <summary>
        /// A single string value, empty of meaning until an action sets it.
        /// </summary>
        public static readonly PropertyInfo<string> OutputProperty = RegisterProperty<string>(c => c.Output);

        #endregion

        #region FiscalPeriodName

        /// <summary>
        /// Plain string holding a fiscal period name.
        /// </summary>
        public static readonly PropertyInfo<string> FiscalPeriodNameProperty = RegisterProperty<string>(c => c.FiscalPeriodName);

        #endregion

        #region bNew Flag

        /// <summary>
        /// bNew and bAll are bools that default to false.
        /// </summary>
        public static readonly PropertyInfo<bool> bNewProperty = RegisterProperty<bool>(c => c.bNew);

        #endregion

        #region bAll Flag

        public static readonly PropertyInfo<bool> bAllProperty = RegisterProperty<bool>(c => c.bAll);

        #endregion

        #region MovePast Flag

        /// <summary>
        /// Although the region is headed as a flag, MovePast is an int. It can therefore hold more
        /// than two states and defaults to 0.
        /// </summary>
        public static readonly PropertyInfo<int> MovePastProperty = RegisterProperty<int>(c => c.MovePast);

        #endregion

        #region ExcludeActuals Flag

        /// <summary>
        /// ExcludeActuals, Commited and ReplacePast are independent bools, each false until set.
        /// </summary>
        public static readonly PropertyInfo<bool> ExcludeActualsProperty = RegisterProperty<bool>(c => c.ExcludeActuals);

        #endregion

        #region Commited Flag

        public static readonly PropertyInfo<bool> CommitedProperty = RegisterProperty<bool>(c => c.Commited);

        #endregion

        #region ReplacePast Flag

        public static readonly PropertyInfo<bool> ReplacePastProperty = RegisterProperty<bool>(c => c.ReplacePast);

        #endregion

        #region LockedBy

        /// <summary>
        /// The lambda uses p rather than c as its parameter name. This has no effect, because only
        /// the property the expression names is used.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> LockedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.LockedBy);

        #endregion

        #region FPItemCount

        /// <summary>
        /// Plain int, so it reads 0 until set.
        /// </summary>
        public static readonly PropertyInfo<int> FPItemCountProperty = RegisterProperty<int>(c => c.FPItemCount);

        #endregion

        #region TotalHours

        /// <summary>
        /// The totals in this group are decimals and read 0 when nothing has been stored.
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalHoursProperty = RegisterProperty<decimal>(c => c.TotalHours);

        #endregion

        #region TotalCost

        public static readonly PropertyInfo<decimal> TotalCostProperty = RegisterProperty<decimal>(c => c.TotalCost);

        #endregion

        #region TotalBilling

        public static readonly PropertyInfo<decimal> TotalBillingProperty = RegisterProperty<decimal>(c => c.TotalBilling);

        #endregion

        #region TotalQuantity

        public static readonly PropertyInfo<decimal> TotalQuantityProperty = RegisterProperty<decimal>(c => c.TotalQuantity);

        #endregion

        #region ExchangeRate

        /// <summary>
        /// Held as a decimal, so a rate such as 1.2345 keeps its exact decimal digits.
        /// </summary>
        public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);

        #endregion

        #region Price

        /// <summary>
        /// Decimal price that defaults to 0.
        /// </summary>
        public static readonly PropertyInfo<decimal> PriceProperty = RegisterProperty<decimal>(c => c.Price);

        #endregion

        #region FiscalPeriodId

        /// <summary>
        /// The only nullable Guid in the command, so "no fiscal period" can be held as null instead
        /// of Guid.Empty.
        /// </summary>
        public static readonly PropertyInfo<Guid?> FiscalPeriodIdProperty = RegisterProperty<Guid?>(c => c.FiscalPeriodId);

        #endregion

        #region ReturnDate

        /// <summary>
        /// SmartDate, so an empty date can be returned as distinct from any real date.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ReturnDateProperty = RegisterProperty<SmartDate>(c => c.ReturnDate);

        #endregion

        #region OppFixedFees

        /// <summary>
        /// DataSet is a reference type, so this and the other DataSet properties below have null as
        /// their registered default. Code that reads them must allow for null when no data was
        /// loaded.
        /// </summary>
        public static readonly PropertyInfo<DataSet> OppFixedFeesProperty = RegisterProperty<DataSet>(c => c.OppFixedFees);

        #endregion

        #region OppProducts

        public static readonly PropertyInfo<DataSet> OppProductsProperty = RegisterProperty<DataSet>(c => c.OppProducts);

        #endregion

        #region OppServices

        public static readonly PropertyInfo<DataSet> OppServicesProperty = RegisterProperty<DataSet>(c => c.OppServices);

        #endregion

        #region OppExpenses

        public static readonly PropertyInfo<DataSet> OppExpensesProperty = RegisterProperty<DataSet>(c => c.OppExpenses);

        #endregion

        #region ReturnDataset

        /// <summary>
        /// A general DataSet slot, separate from the four opportunity-specific ones above.
        /// </summary>
        public static readonly PropertyInfo<DataSet> ReturnDatasetProperty = RegisterProperty<DataSet>(c => c.ReturnDataset);

        #endregion

        #region EntityType

        /// <summary>
        /// Plain string; these registrations put no limit on the values it may hold.
        /// </summary>
        public static readonly PropertyInfo<string> EntityTypeProperty = RegisterProperty<string>(c => c.EntityType);

        #endregion

        #endregion
    }
}
