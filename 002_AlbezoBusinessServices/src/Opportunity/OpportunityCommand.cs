/*
 * Runs one of many small opportunity-related database lookups or updates as a single CSLA command
 * object. Each static factory creates a fresh OpportunityCommand, stores only the inputs that one
 * operation needs, and sets the operation's OpportunityCommandType. It then passes the command to
 * DataPortal.Execute, which runs DataPortal_Execute. That method switches on the type, runs inline
 * SQL or a stored procedure, and loads the answers back into properties of the same object, which
 * callers read from the returned instance. Several properties are reused with different meanings
 * by different operations, so a property's value only means something for the command type that
 * filled it.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;

namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// Marked serializable because the CSLA data portal can serialize the command, run
    /// DataPortal_Execute on the server side and send the finished object back. Every value stored
    /// in its properties, including the nested result object, travels with it.
    /// </summary>
    [Serializable()]
    public class OpportunityCommand : CPCommandBase<OpportunityCommand>
    {
        /// <summary>
        /// Read-only bundle of five error flags produced by the OverrideWrkFiscalPeriods command.
        /// It is filled only through its five-argument constructor, from the first row the stored
        /// procedure returns, and is serializable itself so it can travel back on the command
        /// through the data portal.
        /// </summary>
        [Serializable]
        public class OverrideErrorsResultObject : CPReadOnlyBase<OverrideErrorsResultObject>
        {
            /// <summary>
            /// Total effort exceeds Max Value, or Total Effort is not positive.
            /// </summary>
            public bool TotalEffortError
            {
                // GetProperty goes through CSLA's property read authorization, unlike the
                // ReadProperty calls used by the outer command's properties. The same get/load
                // pattern repeats for all five flags.
                get { return GetProperty(TotalEffortErrorProperty); }
                // The private setter uses LoadProperty, which stores the value without running
                // business rules, so code outside the type can only set a flag through the
                // constructor.
                private set { LoadProperty(TotalEffortErrorProperty, value); }
            }
            /// <summary>
            /// Registered through a lambda, so the property name is taken from TotalEffortError
            /// itself and a rename keeps the registration and the accessor in step.
            /// </summary>
            public static readonly PropertyInfo<bool> TotalEffortErrorProperty =
                RegisterProperty<bool>(c => c.TotalEffortError);

            /// <summary>
            /// Negative Billing Amount, or Override Billing Rate exceeds Max Value
            /// </summary>
            public bool BillingRateError
            {
                get { return GetProperty(BillingRateErrorProperty); }
                private set { LoadProperty(BillingRateErrorProperty, value); }
            }
            public static readonly PropertyInfo<bool> BillingRateErrorProperty =
                RegisterProperty<bool>(c => c.BillingRateError);

            /// <summary>
            /// Negative Cost Amount, or Override Cost Rate exceeds Max Value.
            /// </summary>
            public bool CostRateError
            {
                get { return GetProperty(CostRateErrorProperty); }
                private set { LoadProperty(CostRateErrorProperty, value); }
            }
            public static readonly PropertyInfo<bool> CostRateErrorProperty =
                RegisterProperty<bool>(c => c.CostRateError);

            /// <summary>
            /// Discount Percentage exceeed Max Value.
            /// </summary>
            public bool DiscountError
            {
                get { return GetProperty(DiscountErrorProperty); }
                private set { LoadProperty(DiscountErrorProperty, value); }
            }
            public static readonly PropertyInfo<bool> DiscountErrorProperty =
                RegisterProperty<bool>(c => c.DiscountError);

            /// <summary>
            /// Carries the FiscalPeriodCountError column of the stored procedure's result row; what
            /// counts as an error is decided by that procedure, not by anything in this class.
            /// </summary>
            public bool FiscalPeriodCountError
            {
                get { return GetProperty(FiscalPeriodCountErrorProperty); }
                private set { LoadProperty(FiscalPeriodCountErrorProperty, value); }
            }
            public static readonly PropertyInfo<bool> FiscalPeriodCountErrorProperty =
                RegisterProperty<bool>(c => c.FiscalPeriodCountError);

            /// <summary>
            /// Leaves all five flags at false, so an instance built this way reports no errors. The
            /// command itself always uses the five-argument constructor.
            /// </summary>
            public OverrideErrorsResultObject() { }

            /// <summary>
            /// All five arguments are bool, so the compiler cannot catch a swapped order. Callers
            /// must pass the values in exactly this sequence: total effort, billing rate, cost
            /// rate, discount, fiscal period count.
            /// </summary>
            public OverrideErrorsResultObject(bool totalEffortError, bool billingRateError, bool costRateError, bool discountError, bool fiscalPeriodCountError)
            {
                this.TotalEffortError = totalEffortError;
                this.BillingRateError = billingRateError;
                this.CostRateError = costRateError;
                this.DiscountError = discountError;
                this.FiscalPeriodCountError = fiscalPeriodCountError;
            }
        }

        /// <summary>
        /// Selects which branch of DataPortal_Execute runs. Every member has a matching case, and
        /// the switch has no default, so a member added without a case would execute nothing and
        /// leave all result properties at their defaults. IsOpportunityStatusAllowOverwrite is the
        /// first member, so it is the enum's zero value, the value an unset enum property holds.
        /// </summary>
        public enum OpportunityCommandType
        {
            IsOpportunityStatusAllowOverwrite,
            IsOpportunityDeleted,
            IsCustomerHistoryTracking,
            IsAssociatedToProject,
            IsCustomerAllowEngagement,
            AreAllItemsDistributed,
            IsFiscalPeriodsCanBeChanged,
            IsFPBillingOfficeHasGap,
            GetRDDefaultBillingOffice,
            GetNumberOfWorkDay,
            AutoDistrubuteAllItems,
            GetBillingOfficeDates,
            GetCurrentFiscalDates,
            UpdateOpportunityTmpFiscalPeriods,
            IsFixedFeeExists,
            IsFixedFeeAssociatedToService,
            IsCopyFiscalPeriodsAvailable,
            GetResourceById,
            GetCostRateToUse,
            GetServicePastValues,
            GetProductDefaults,
            GetResourceWorkgroup,
            GetResourceWorkgroupInfo,
            FindExchangeRate,
            GetProductDefaultPrice,
            DeleteServicesFixedFees,
            IsOppExpensesExistsInTmp,
            IsExpensesExists,
            IsDateInFiscalPeriods,
            GetUserAction,
            GetResourceInfo,
            GetOpportunityStatusInfo,
            GetRequestInfo,
            GetRequestPriorityInfo,
            GetProductInfo,
            GetDailyType,
            IsBillingOfficeDeleted,
            IsAssociatedToFixedFee,
            IsExpenseCategoryType,
            IsOpportunityExpenseId,
            GetExpenseCategoryByType,
            GetExpenseTypeDefaultValues,
            IsServiceExists,
            IsProductExists,
            IsProductAvailable,
            ApplyEffectiveDateRates,
            GetTmpServiceTotals,
            CheckSaleRepWorkgroupAccess,
            CheckCustomerAllowEngagement,
            IsBillingOfficeInactiveOrDeleted,
            IsAssociatedToFiscalYear,
            PopulateOpportunityTmpFiscalPeriods,
            hasContact,
            hasRelatedProject,
            hasRelatedEngagement,
            GetCustomerName,
            GetCustomerId,
            GetItemsCountWithAllocation,
            IsOppServiceExists,
            OverrideWrkFiscalPeriods   
        }


        #region PropertyInfo

        public static readonly PropertyInfo<System.Guid> RequestIdProperty =
            RegisterProperty<System.Guid>(c => c.RequestId);
        /// <summary>
        /// Gets or sets the RequestId value.
        /// </summary>
        public System.Guid RequestId
        {
            get { return ReadProperty(RequestIdProperty); }
            set { LoadProperty(RequestIdProperty, value); }
        }

        /// <summary>
        /// Input for CheckSaleRepWorkgroupAccess only. It names the resource whose current
        /// workgroup memberships are tested against the workgroups ResourceId may access.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> SalesRepIdProperty =
            RegisterProperty<System.Guid>(c => c.SalesRepId);
        public System.Guid SalesRepId
        {
            get { return ReadProperty(SalesRepIdProperty); }
            set { LoadProperty(SalesRepIdProperty, value); }
        }

        /// <summary>
        /// Input shared by IsOpportunityExpenseId, IsOppExpensesExistsInTmp, IsExpensesExists and
        /// GetUserAction. The first and third check the OpportunityExpenses table, while the second
        /// and fourth read OpportunityWrkExpenses.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> OpportunityExpensesIdProperty =
            RegisterProperty<System.Guid>(c => c.OpportunityExpensesId);
        public System.Guid OpportunityExpensesId
        {
            get { return ReadProperty(OpportunityExpensesIdProperty); }
            set { LoadProperty(OpportunityExpensesIdProperty, value); }
        }

        /// <summary>
        /// Sent as the DeleteService flag of Opp_DeleteTmpServicesFixedFees. Together with
        /// DeleteFixedFees it tells the procedure which kinds of rows to remove.
        /// </summary>
        public static readonly PropertyInfo<bool> DeleteServicesProperty =
            RegisterProperty<bool>(c => c.DeleteServices);
        public bool DeleteServices
        {
            get { return ReadProperty(DeleteServicesProperty); }
            set { LoadProperty(DeleteServicesProperty, value); }
        }

        /// <summary>
        /// Companion flag to DeleteServices, sent as DeleteFixedFee. Both start false on a new
        /// command, so the factory sets each one explicitly from its arguments.
        /// </summary>
        public static readonly PropertyInfo<bool> DeleteFixedFeesProperty =
            RegisterProperty<bool>(c => c.DeleteFixedFees);
        public bool DeleteFixedFees
        {
            get { return ReadProperty(DeleteFixedFeesProperty); }
            set { LoadProperty(DeleteFixedFeesProperty, value); }
        }

        public static readonly PropertyInfo<string> ExpenseCurrencyProperty =
            RegisterProperty<string>(c => c.ExpenseCurrency);
        public string ExpenseCurrency
        {
            get { return ReadProperty(ExpenseCurrencyProperty); }
            set { LoadProperty(ExpenseCurrencyProperty, value); }
        }

        public static readonly PropertyInfo<string> InvoiceCurrencyProperty =
            RegisterProperty<string>(c => c.InvoiceCurrency);
        public string InvoiceCurrency
        {
            get { return ReadProperty(InvoiceCurrencyProperty); }
            set { LoadProperty(InvoiceCurrencyProperty, value); }
        }

        /// <summary>
        /// Date at which FindExchangeRate asks for the rate. It is sent as a DateTime argument to
        /// dbo.F_FindInvoiceExchangeRate.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ExpenseDateProperty =
            RegisterProperty<SmartDate>(c => c.ExpenseDate);
        public SmartDate ExpenseDate
        {
            get { return ReadProperty(ExpenseDateProperty); }
            set { LoadProperty(ExpenseDateProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> ProductIdProperty =
            RegisterProperty<System.Guid>(c => c.ProductId);
        public System.Guid ProductId
        {
            get { return ReadProperty(ProductIdProperty); }
            set { LoadProperty(ProductIdProperty, value); }
        }

        /// <summary>
        /// The field is named DetailProperty, but the lambda registers DetailId, so CSLA knows this
        /// value as DetailId. IsProductExists matches it against OpportunityDetails.DetailId.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> DetailProperty =
            RegisterProperty<System.Guid>(c => c.DetailId);
        public System.Guid DetailId
        {
            get { return ReadProperty(DetailProperty); }
            set { LoadProperty(DetailProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> OpportunityServiceIdProperty =
            RegisterProperty<System.Guid>(c => c.OpportunityServiceId);
        public System.Guid OpportunityServiceId
        {
            get { return ReadProperty(OpportunityServiceIdProperty); }
            set { LoadProperty(OpportunityServiceIdProperty, value); }
        }

        /// <summary>
        /// Billing office used by GetDailyType, FindExchangeRate, IsBillingOfficeDeleted,
        /// IsBillingOfficeInactiveOrDeleted, IsDateInFiscalPeriods and ApplyEffectiveDateRates. It
        /// is separate from FPBillingOfficeId: ApplyEffectiveDateRates sends both, and the
        /// fiscal-date lookups use only FPBillingOfficeId.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> BillingOfficeIdProperty =
            RegisterProperty<System.Guid>(c => c.BillingOfficeId);
        public System.Guid BillingOfficeId
        {
            get { return ReadProperty(BillingOfficeIdProperty); }
            set { LoadProperty(BillingOfficeIdProperty, value); }
        }

        /// <summary>
        /// The PropertyInfo is public but the property is private, so only this class, through its
        /// factories, can choose which operation runs.
        /// </summary>
        public static readonly PropertyInfo<OpportunityCommandType> CommandTypeProperty =
            RegisterProperty<OpportunityCommandType>(c => c.CommandType);
        private OpportunityCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        /// <summary>
        /// Private input for IsOpportunityStatusAllowOverwrite and GetOpportunityStatusInfo. Both
        /// compare it with OpportunityStatus.Code, so it carries a status code Guid rather than a
        /// row id.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> OpportunityStatusProperty =
            RegisterProperty<System.Guid>(c => c.OpportunityStatus);
        private System.Guid OpportunityStatus
        {
            get { return ReadProperty(OpportunityStatusProperty); }
            set { LoadProperty(OpportunityStatusProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> OpportunityIdProperty =
            RegisterProperty<System.Guid>(c => c.OpportunityId);
        public System.Guid OpportunityId
        {
            get { return ReadProperty(OpportunityIdProperty); }
            set { LoadProperty(OpportunityIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> FPBillingOfficeIdProperty =
            RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
        public System.Guid FPBillingOfficeId
        {
            get { return ReadProperty(FPBillingOfficeIdProperty); }
            set { LoadProperty(FPBillingOfficeIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> ResourceIdProperty =
            RegisterProperty<System.Guid>(c => c.ResourceId);
        public System.Guid ResourceId
        {
            get { return ReadProperty(ResourceIdProperty); }
            set { LoadProperty(ResourceIdProperty, value); }
        }

        public static readonly PropertyInfo<bool> IsOutsideFiscalPeriodsProperty =
            RegisterProperty<bool>(c => c.IsOutsideFiscalPeriods);
        public bool IsOutsideFiscalPeriods
        {
            get { return ReadProperty(IsOutsideFiscalPeriodsProperty); }
            set { LoadProperty(IsOutsideFiscalPeriodsProperty, value); }
        }

        /// <summary>
        /// Second output of Opp_CheckIfFPCanBeChanged. DeleteServicesFixedFees reports its own lock
        /// flag through bServiceLocked instead, so the two similarly named properties never hold
        /// each other's result.
        /// </summary>
        public static readonly PropertyInfo<bool> ServicesLockedProperty =
            RegisterProperty<bool>(c => c.ServicesLocked);
        public bool ServicesLocked
        {
            get { return ReadProperty(ServicesLockedProperty); }
            set { LoadProperty(ServicesLockedProperty, value); }
        }

        /// <summary>
        /// Input for IsCustomerAllowEngagement, CheckCustomerAllowEngagement, GetCustomerId and
        /// GetCustomerName; all four match it against Customer.CustomerId.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> CustomerIdProperty =
            RegisterProperty<System.Guid>(c => c.CustomerId);
        public System.Guid CustomerId
        {
            get { return ReadProperty(CustomerIdProperty); }
            set { LoadProperty(CustomerIdProperty, value); }
        }

        /// <summary>
        /// Input for AutoDistrubuteAllItems, ApplyEffectiveDateRates and GetTmpServiceTotals. It is
        /// also an output of GetItemsCountWithAllocation, which loads the procedure's BillingType
        /// column into it.
        /// </summary>
        public static readonly PropertyInfo<string> BillingTypeProperty =
            RegisterProperty<string>(c => c.BillingType);
        public string BillingType
        {
            get { return ReadProperty(BillingTypeProperty); }
            set { LoadProperty(BillingTypeProperty, value); }
        }


        public static readonly PropertyInfo<bool> bIncludeWeekendsProperty =
            RegisterProperty<bool>(c => c.bIncludeWeekends);
        public bool bIncludeWeekends
        {
            get { return ReadProperty(bIncludeWeekendsProperty); }
            set { LoadProperty(bIncludeWeekendsProperty, value); }
        }

        /// <summary>
        /// Start of the input range for GetNumberOfWorkDay, IsDateInFiscalPeriods and
        /// GetTmpServiceTotals. GetBillingOfficeDates writes the earliest fiscal period start into
        /// it, replacing any input.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> StartDateProperty =
            RegisterProperty<SmartDate>(c => c.StartDate);
        public SmartDate StartDate
        {
            get { return ReadProperty(StartDateProperty); }
            set { LoadProperty(StartDateProperty, value); }
        }

        /// <summary>
        /// End of the range for the same commands as StartDate. GetServicePastValues reuses it as
        /// the cut-off date passed by its caller, and GetBillingOfficeDates writes the latest
        /// fiscal period end here.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> EndDateProperty =
            RegisterProperty<SmartDate>(c => c.EndDate);
        public SmartDate EndDate
        {
            get { return ReadProperty(EndDateProperty); }
            set { LoadProperty(EndDateProperty, value); }
        }

        /// <summary>
        /// Start of the fiscal period containing today, loaded by GetCurrentFiscalDates. When no
        /// period of the office contains today, both this and CurrentFPEndDate become today's date.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CurrentFPStartDateProperty =
            RegisterProperty<SmartDate>(c => c.CurrentFPStartDate);
        public SmartDate CurrentFPStartDate
        {
            get { return ReadProperty(CurrentFPStartDateProperty); }
            set { LoadProperty(CurrentFPStartDateProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> CurrentFPEndDateProperty =
            RegisterProperty<SmartDate>(c => c.CurrentFPEndDate);
        public SmartDate CurrentFPEndDate
        {
            get { return ReadProperty(CurrentFPEndDateProperty); }
            set { LoadProperty(CurrentFPEndDateProperty, value); }
        }

        /// <summary>
        /// The four nullable counts FFNum, SNum, ENum and PNum flow both ways.
        /// IsCopyFiscalPeriodsAvailable sends them, with null becoming a database NULL.
        /// GetItemsCountWithAllocation reads them back from Opp_HasAllocations, where a NULL column
        /// stays null.
        /// </summary>
        public static readonly PropertyInfo<int?> FFNumProperty =
            RegisterProperty<int?>(c => c.FFNum);
        public int? FFNum
        {
            get { return ReadProperty(FFNumProperty); }
            set { LoadProperty(FFNumProperty, value); }
        }

        public static readonly PropertyInfo<int?> SNumProperty =
            RegisterProperty<int?>(c => c.SNum);
        public int? SNum
        {
            get { return ReadProperty(SNumProperty); }
            set { LoadProperty(SNumProperty, value); }
        }

        public static readonly PropertyInfo<int?> ENumProperty =
            RegisterProperty<int?>(c => c.ENum);
        public int? ENum
        {
            get { return ReadProperty(ENumProperty); }
            set { LoadProperty(ENumProperty, value); }
        }

        public static readonly PropertyInfo<int?> PNumProperty =
            RegisterProperty<int?>(c => c.PNum);
        public int? PNum
        {
            get { return ReadProperty(PNumProperty); }
            set { LoadProperty(PNumProperty, value); }
        }

        public static readonly PropertyInfo<bool> bEditPastPeriodsProperty =
            RegisterProperty<bool>(c => c.bEditPastPeriods);
        public bool bEditPastPeriods
        {
            get { return ReadProperty(bEditPastPeriodsProperty); }
            set { LoadProperty(bEditPastPeriodsProperty, value); }
        }

        public static readonly PropertyInfo<bool> ExternalClientProperty =
            RegisterProperty<bool>(c => c.ExternalClient);
        public bool ExternalClient
        {
            get { return ReadProperty(ExternalClientProperty); }
            set { LoadProperty(ExternalClientProperty, value); }
        }

        /// <summary>
        /// Output-only text with a private setter. GetOpportunityStatusInfo writes the status
        /// description, GetCustomerId writes UserDefinedCustomerId and GetCustomerName writes the
        /// customer name, so what it holds depends on which command ran.
        /// </summary>
        public static readonly PropertyInfo<string> DescriptionProperty =
            RegisterProperty<string>(c => c.Description);
        public string Description
        {
            get { return ReadProperty(DescriptionProperty); }
            private set { LoadProperty(DescriptionProperty, value); }
        }

        /// <summary>
        /// RequestType and the other Request properties here are filled by GetRequestInfo from the
        /// first row its query returns. They stay at their defaults when the request id matches
        /// nothing.
        /// </summary>
        public static readonly PropertyInfo<string> RequestTypeProperty =
            RegisterProperty<string>(c => c.RequestType);
        public string RequestType
        {
            get { return ReadProperty(RequestTypeProperty); }
            set { LoadProperty(RequestTypeProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> RequestProductProperty =
            RegisterProperty<System.Guid>(c => c.RequestProduct);
        public System.Guid RequestProduct
        {
            get { return ReadProperty(RequestProductProperty); }
            set { LoadProperty(RequestProductProperty, value); }
        }

        /// <summary>
        /// Both an output of GetRequestInfo and the input of GetRequestPriorityInfo. In the latter
        /// it is matched against RequestPriority.Code among rows that are not deleted.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> RequestPriorityProperty =
            RegisterProperty<System.Guid>(c => c.RequestPriority);
        public System.Guid RequestPriority
        {
            get { return ReadProperty(RequestPriorityProperty); }
            set { LoadProperty(RequestPriorityProperty, value); }
        }

        public static readonly PropertyInfo<string> RequestNumberProperty =
            RegisterProperty<string>(c => c.RequestNumber);
        public string RequestNumber
        {
            get { return ReadProperty(RequestNumberProperty); }
            set { LoadProperty(RequestNumberProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> RequestResourceIdProperty =
            RegisterProperty<System.Guid>(c => c.RequestResourceId);
        public System.Guid RequestResourceId
        {
            get { return ReadProperty(RequestResourceIdProperty); }
            set { LoadProperty(RequestResourceIdProperty, value); }
        }

        public static readonly PropertyInfo<string> RequestDetailProperty =
            RegisterProperty<string>(c => c.RequestDetail);
        public string RequestDetail
        {
            get { return ReadProperty(RequestDetailProperty); }
            set { LoadProperty(RequestDetailProperty, value); }
        }

        /// <summary>
        /// Written by GetRequestInfo with the request's own description and, separately, by
        /// GetRequestPriorityInfo with the priority's description. Callers must read it from the
        /// command that ran the lookup they want.
        /// </summary>
        public static readonly PropertyInfo<string> RequestDescriptionProperty =
            RegisterProperty<string>(c => c.RequestDescription);
        public string RequestDescription
        {
            get { return ReadProperty(RequestDescriptionProperty); }
            set { LoadProperty(RequestDescriptionProperty, value); }
        }

        /// <summary>
        /// EffectProbability and Probability come from the OpportunityStatus row chosen by
        /// GetOpportunityStatusInfo; both stay at their defaults for an unknown status code.
        /// </summary>
        public static readonly PropertyInfo<bool> EffectProbabilityProperty =
            RegisterProperty<bool>(c => c.EffectProbability);
        public bool EffectProbability
        {
            get { return ReadProperty(EffectProbabilityProperty); }
            set { LoadProperty(EffectProbabilityProperty, value); }
        }

        public static readonly PropertyInfo<decimal> ProbabilityProperty =
            RegisterProperty<decimal>(c => c.Probability);
        public decimal Probability
        {
            get { return ReadProperty(ProbabilityProperty); }
            set { LoadProperty(ProbabilityProperty, value); }
        }

        public static readonly PropertyInfo<int> iPastFPExistsProperty =
            RegisterProperty<int>(c => c.iPastFPExists);
        public int iPastFPExists
        {
            get { return ReadProperty(iPastFPExistsProperty); }
            set { LoadProperty(iPastFPExistsProperty, value); }
        }

        /// <summary>
        /// FixedFeesCount, ProductsCount, ExpensesCount and ServiceCount receive the matching
        /// output parameters of Opp_InsertTmpFiscalPeriods.
        /// </summary>
        public static readonly PropertyInfo<Int32> FixedFeesCountProperty =
                RegisterProperty<Int32>(c => c.FixedFeesCount);
        public Int32 FixedFeesCount
        {
            get { return ReadProperty(FixedFeesCountProperty); }
            set { LoadProperty(FixedFeesCountProperty, value); }
        }

        public static readonly PropertyInfo<Int32> ProductsCountProperty =
                RegisterProperty<Int32>(c => c.ProductsCount);
        public Int32 ProductsCount
        {
            get { return ReadProperty(ProductsCountProperty); }
            set { LoadProperty(ProductsCountProperty, value); }
        }

        public static readonly PropertyInfo<Int32> ExpensesCountProperty =
                RegisterProperty<Int32>(c => c.ExpensesCount);
        public Int32 ExpensesCount
        {
            get { return ReadProperty(ExpensesCountProperty); }
            set { LoadProperty(ExpensesCountProperty, value); }
        }

        /// <summary>
        /// Besides the count from Opp_InsertTmpFiscalPeriods, IsOppServiceExists stores 1 here when
        /// the opportunity has any service row and 0 otherwise, instead of using bReturn.
        /// </summary>
        public static readonly PropertyInfo<Int32> ServiceCountProperty =
                RegisterProperty<Int32>(c => c.ServiceCount);
        public Int32 ServiceCount
        {
            get { return ReadProperty(ServiceCountProperty); }
            set { LoadProperty(ServiceCountProperty, value); }
        }

        /// <summary>
        /// The main yes/no answer for most commands. It starts false on a new command. Some cases
        /// only ever set it to true (hasContact, hasRelatedEngagement, hasRelatedProject), so for
        /// them false means no row came back. The data-changing procedures set it to true once
        /// ExecuteNonQuery returns.
        /// </summary>
        public static readonly PropertyInfo<Boolean> bReturnProperty =
            RegisterProperty<Boolean>(c => c.bReturn);
        public Boolean bReturn
        {
            get { return ReadProperty(bReturnProperty); }
            set { LoadProperty(bReturnProperty, value); }
        }

        /// <summary>
        /// Integer answer of IsCopyFiscalPeriodsAvailable, taken from the first column of the first
        /// row. It stays 0 if the procedure returns no row.
        /// </summary>
        public static readonly PropertyInfo<Int32> iReturnProperty =
            RegisterProperty<Int32>(c => c.iReturn);
        public Int32 iReturn
        {
            get { return ReadProperty(iReturnProperty); }
            set { LoadProperty(iReturnProperty, value); }
        }

        // Property for getting Number of working days between start and end dates
        public static readonly PropertyInfo<int> NumberOfWorkDaysProperty =
            RegisterProperty<int>(c => c.NumberOfWorkDays);
        /// <summary>
        /// Set by GetNumberOfWorkDay from its output parameter and by GetTmpServiceTotals from the
        /// WorkingDays column.
        /// </summary>
        public int NumberOfWorkDays
        {
            get { return ReadProperty(NumberOfWorkDaysProperty); }
            set { LoadProperty(NumberOfWorkDaysProperty, value); }
        }

        // Property for getting default billing office
        public static readonly PropertyInfo<System.Guid> RDDefaultBillingOfficeIdProperty =
            RegisterProperty<System.Guid>(c => c.RDDefaultBillingOfficeId);
        public System.Guid RDDefaultBillingOfficeId
        {
            get { return ReadProperty(RDDefaultBillingOfficeIdProperty); }
            set { LoadProperty(RDDefaultBillingOfficeIdProperty, value); }
        }

        // Property for getting default billing office description
        public static readonly PropertyInfo<string> RDDefaultBillingOfficeDescriptionProperty =
            RegisterProperty<string>(c => c.RDDefaultBillingOfficeDescription);
        public string RDDefaultBillingOfficeDescription
        {
            get { return ReadProperty(RDDefaultBillingOfficeDescriptionProperty); }
            set { LoadProperty(RDDefaultBillingOfficeDescriptionProperty, value); }
        }

        // OpportunityFixedFee property
        public static readonly PropertyInfo<System.Guid> OpportunityFixedFeeIdProperty =
            RegisterProperty<System.Guid>(c => c.OpportunityFixedFeeId);
        public System.Guid OpportunityFixedFeeId
        {
            get { return ReadProperty(OpportunityFixedFeeIdProperty); }
            set { LoadProperty(OpportunityFixedFeeIdProperty, value); }
        }


        // Resource property to return the new resource details
        public static readonly PropertyInfo<string> ResourceNameProperty =
            RegisterProperty<string>(c => c.ResourceName);
        /// <summary>
        /// GetResourceById writes the name joined with the alternate name. GetResourceInfo writes
        /// the plain Name column and puts AlternateName in ResourceAltName.
        /// </summary>
        public string ResourceName
        {
            get { return ReadProperty(ResourceNameProperty); }
            set { LoadProperty(ResourceNameProperty, value); }
        }

        public static readonly PropertyInfo<string> ResourceAltNameProperty =
            RegisterProperty<string>(c => c.ResourceAltName);
        public string ResourceAltName
        {
            get { return ReadProperty(ResourceAltNameProperty); }
            set { LoadProperty(ResourceAltNameProperty, value); }
        }

        public static readonly PropertyInfo<bool> CostRateToUseProperty =
            RegisterProperty<bool>(c => c.CostRateToUse);
        /// <summary>
        /// Loaded by GetCostRateToUse. It stays false when the opportunity has no matching billing
        /// office that is not deleted.
        /// </summary>
        public bool CostRateToUse
        {
            get { return ReadProperty(CostRateToUseProperty); }
            set { LoadProperty(CostRateToUseProperty, value); }
        }

        public static readonly PropertyInfo<decimal> HoursProperty =
            RegisterProperty<decimal>(c => c.Hours);
        /// <summary>
        /// Written by GetServicePastValues from the summed EstimatedTime and by GetTmpServiceTotals
        /// from its EstimatedTime column.
        /// </summary>
        public decimal Hours
        {
            get { return ReadProperty(HoursProperty); }
            set { LoadProperty(HoursProperty, value); }
        }

        public static readonly PropertyInfo<decimal> HoursDisplayProperty =
            RegisterProperty<decimal>(c => c.HoursDisplay);
        /// <summary>
        /// Only GetTmpServiceTotals fills this, from the EstimatedTimeDisplay column.
        /// </summary>
        public decimal HoursDisplay
        {
            get { return ReadProperty(HoursDisplayProperty); }
            set { LoadProperty(HoursDisplayProperty, value); }
        }

        public static readonly PropertyInfo<decimal> BillingAmountProperty =
            RegisterProperty<decimal>(c => c.BillingAmount);
        public decimal BillingAmount
        {
            get { return ReadProperty(BillingAmountProperty); }
            set { LoadProperty(BillingAmountProperty, value); }
        }

        public static readonly PropertyInfo<decimal> CostAmountProperty =
            RegisterProperty<decimal>(c => c.CostAmount);
        /// <summary>
        /// Output of GetServicePastValues, which stores the summed cost, and of
        /// GetTmpServiceTotals, which stores the CostAmount column.
        /// </summary>
        public decimal CostAmount
        {
            get { return ReadProperty(CostAmountProperty); }
            set { LoadProperty(CostAmountProperty, value); }
        }

        // Product property to return the new product details
        public static readonly PropertyInfo<string> ProductDescriptionProperty =
            RegisterProperty<string>(c => c.ProductDescription);
        /// <summary>
        /// GetProductInfo writes the ProductName column here, while GetProductDefaults writes the
        /// ProductDescription column, so the two commands put different text in the same property.
        /// </summary>
        public string ProductDescription
        {
            get { return ReadProperty(ProductDescriptionProperty); }
            set { LoadProperty(ProductDescriptionProperty, value); }
        }

        public static readonly PropertyInfo<decimal> ProductUnitCostProperty =
            RegisterProperty<decimal>(c => c.ProductUnitCost);
        public decimal ProductUnitCost
        {
            get { return ReadProperty(ProductUnitCostProperty); }
            set { LoadProperty(ProductUnitCostProperty, value); }
        }

        public static readonly PropertyInfo<string> ProductCurrencyProperty =
            RegisterProperty<string>(c => c.ProductCurrency);
        /// <summary>
        /// Output of GetProductDefaults and input of GetProductDefaultPrice. The price query
        /// upper-cases the stored Code but not this value, so the value must already be upper case
        /// to match. Otherwise no row returns and ProductPrice stays 0.
        /// </summary>
        public string ProductCurrency
        {
            get { return ReadProperty(ProductCurrencyProperty); }
            set { LoadProperty(ProductCurrencyProperty, value); }
        }

        // Resource property to return the new resource details
        public static readonly PropertyInfo<System.Guid> GlobalWorkgroupIdProperty =
            RegisterProperty<System.Guid>(c => c.GlobalWorkgroupId);
        public System.Guid GlobalWorkgroupId
        {
            get { return ReadProperty(GlobalWorkgroupIdProperty); }
            set { LoadProperty(GlobalWorkgroupIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> WorkgroupIdProperty =
            RegisterProperty<System.Guid>(c => c.WorkgroupId);
        public System.Guid WorkgroupId
        {
            get { return ReadProperty(WorkgroupIdProperty); }
            set { LoadProperty(WorkgroupIdProperty, value); }
        }

        public static readonly PropertyInfo<string> WorkgroupNameProperty =
            RegisterProperty<string>(c => c.WorkgroupName);
        public string WorkgroupName
        {
            get { return ReadProperty(WorkgroupNameProperty); }
            set { LoadProperty(WorkgroupNameProperty, value); }
        }

        public static readonly PropertyInfo<string> WorkgroupAltNameProperty =
            RegisterProperty<string>(c => c.WorkgroupAltName);
        public string WorkgroupAltName
        {
            get { return ReadProperty(WorkgroupAltNameProperty); }
            set { LoadProperty(WorkgroupAltNameProperty, value); }
        }

        public static readonly PropertyInfo<decimal> ExchangeRateProperty =
            RegisterProperty<decimal>(c => c.ExchangeRate);
        /// <summary>
        /// Result of dbo.F_FindInvoiceExchangeRate for FindExchangeRate. It stays 0 if the query
        /// returns no row.
        /// </summary>
        public decimal ExchangeRate
        {
            get { return ReadProperty(ExchangeRateProperty); }
            set { LoadProperty(ExchangeRateProperty, value); }
        }

        public static readonly PropertyInfo<decimal> ProductPriceProperty =
            RegisterProperty<decimal>(c => c.ProductPrice);
        /// <summary>
        /// Price from ProductCurrency for GetProductDefaultPrice. A NULL price comes back as 0
        /// because the query wraps it in ISNULL.
        /// </summary>
        public decimal ProductPrice
        {
            get { return ReadProperty(ProductPriceProperty); }
            set { LoadProperty(ProductPriceProperty, value); }
        }

        public static readonly PropertyInfo<bool> bServiceLockedProperty =
            RegisterProperty<bool>(c => c.bServiceLocked);
        public bool bServiceLocked
        {
            get { return ReadProperty(bServiceLockedProperty); }
            set { LoadProperty(bServiceLockedProperty, value); }
        }

        public static readonly PropertyInfo<string> UserActionProperty =
            RegisterProperty<string>(c => c.UserAction);
        public string UserAction
        {
            get { return ReadProperty(UserActionProperty); }
            set { LoadProperty(UserActionProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> CategoryIdProperty =
            RegisterProperty<System.Guid>(c => c.CategoryId);
        public System.Guid CategoryId
        {
            get { return ReadProperty(CategoryIdProperty); }
            set { LoadProperty(CategoryIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> ExpenseTypeIdProperty =
            RegisterProperty<System.Guid>(c => c.ExpenseTypeId);
        public System.Guid ExpenseTypeId
        {
            get { return ReadProperty(ExpenseTypeIdProperty); }
            set { LoadProperty(ExpenseTypeIdProperty, value); }
        }

        public static readonly PropertyInfo<decimal> UnitCostProperty =
            RegisterProperty<decimal>(c => c.UnitCost);
        /// <summary>
        /// UnitCost and Quantity are the ExpenseType defaults loaded by
        /// GetExpenseTypeDefaultValues. NULL values come back as 0 because the query wraps them in
        /// ISNULL.
        /// </summary>
        public decimal UnitCost
        {
            get { return ReadProperty(UnitCostProperty); }
            set { LoadProperty(UnitCostProperty, value); }
        }

        public static readonly PropertyInfo<decimal> QuantityProperty =
            RegisterProperty<decimal>(c => c.Quantity);
        public decimal Quantity
        {
            get { return ReadProperty(QuantityProperty); }
            set { LoadProperty(QuantityProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> FiscalPeriodIdProperty =
            RegisterProperty<System.Guid>(c => c.FiscalPeriodId);
        public System.Guid FiscalPeriodId
        {
            get { return ReadProperty(FiscalPeriodIdProperty); }
            set { LoadProperty(FiscalPeriodIdProperty, value); }
        }

        public static readonly PropertyInfo<string> XMLProperty =
            RegisterProperty<string>(c => c.XML);
        public string XML
        {
            get { return ReadProperty(XMLProperty); }
            set { LoadProperty(XMLProperty, value); }
        }

        public static readonly PropertyInfo<OverrideErrorsResultObject> OverrideErrorsResultProperty =
            RegisterProperty<OverrideErrorsResultObject> (c => c.OverrideErrorsResult);
        /// <summary>
        /// Null until OverrideWrkFiscalPeriods gets a row back, so callers check for null before
        /// reading the flags.
        /// </summary>
        public OverrideErrorsResultObject OverrideErrorsResult
        {
            get { return ReadProperty(OverrideErrorsResultProperty); }
            set { LoadProperty(OverrideErrorsResultProperty, value); }
        }

        #endregion

        #region Factory Methods

        public static OpportunityCommand hasRelatedProject(System.Guid opportunityId)
        {
            // Each factory builds a new command, so no value from an earlier call can carry over.
            // Only OpportunityId is needed here because this query applies no access filter.
            OpportunityCommand data = new OpportunityCommand();
            data.OpportunityId = opportunityId;
            data.CommandType = OpportunityCommandType.hasRelatedProject;

            // bReturn comes back true when at least one project that is not deleted references the
            // opportunity. The answer must be read from the returned object.
            return DataPortal.Execute(data);
        }

        public static OpportunityCommand hasRelatedEngagement(System.Guid opportunityId, System.Guid resourceId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.OpportunityId = opportunityId;
            // ResourceId drives the engagement access function, so bReturn is true only when an
            // engagement of the opportunity is both not deleted and accessible to that resource.
            data.ResourceId = resourceId;
            data.CommandType = OpportunityCommandType.hasRelatedEngagement;

            return DataPortal.Execute(data);
        }

        public static OpportunityCommand hasContact(System.Guid opportunityId, System.Guid resourceId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.OpportunityId = opportunityId;
            data.ResourceId = resourceId;
            data.CommandType = OpportunityCommandType.hasContact;

            // bReturn becomes true when the opportunity's primary contact is not deleted and the
            // resource-to-customer access function yields a row for it.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if a Fixed Fee is associated to a Service or not
        /// </summary>
        /// <param name="fixedFeeId"></param>
        public static OpportunityCommand IsAssociatedToFixedFee(System.Guid fixedFeeId, System.Guid opportunityId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsAssociatedToFixedFee;
            data.OpportunityFixedFeeId = fixedFeeId;
            data.OpportunityId = opportunityId;

            // Unlike IsFixedFeeAssociatedToService, this check also limits the
            // OpportunityWrkServices rows to OpportunityId, so both ids must be supplied.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if an Expense Type is associated to a Expense Category
        /// </summary>
        /// <param name="categoryId"></param>
        /// <param name="expenseTypeId"></param>
        public static OpportunityCommand IsExpenseCategoryType(System.Guid categoryId, System.Guid expenseTypeId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsExpenseCategoryType;
            data.CategoryId = categoryId;
            data.ExpenseTypeId = expenseTypeId;

            // bReturn is true when ExpenseType holds a row with exactly this category and type
            // pair.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if a Expense is associated to an opportunity or not
        /// </summary>
        /// <param name="opportunityExpensesId"></param>
        public static OpportunityCommand IsOpportunityExpenseId(System.Guid opportunityExpensesId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsOpportunityExpenseId;
            data.OpportunityExpensesId = opportunityExpensesId;
            // bReturn is true when the id exists in OpportunityExpenses, the same table that
            // IsExpensesExists checks.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Populate temp FP
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <param name="fpBillingOfficeId"></param>
        /// <param name="resourceId"></param>
        /// <param name="bExternal"></param>
        public static OpportunityCommand PopulateOpportunityTmpFiscalPeriods(System.Guid opportunityId, System.Guid fpBillingOfficeId, System.Guid resourceId, bool bExternal)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.OpportunityId = opportunityId;
            data.FPBillingOfficeId = fpBillingOfficeId;
            data.ResourceId = resourceId;
            data.ExternalClient = bExternal;
            data.CommandType = OpportunityCommandType.PopulateOpportunityTmpFiscalPeriods;
            
            // After execution ServiceCount, FixedFeesCount, ProductsCount, ExpensesCount and
            // iPastFPExists hold the procedure's outputs.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if an Opportunity is associated to a FiscalYear or not
        /// </summary>
        /// <param name="opportunityId"></param>
        public static OpportunityCommand IsAssociatedToFiscalYear(System.Guid opportunityId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.OpportunityId = opportunityId;
            data.CommandType = OpportunityCommandType.IsAssociatedToFiscalYear;
            // bReturn is true only when the opportunity's first OpportunityFiscalPeriods row has a
            // FiscalYearId that is neither NULL nor Guid.Empty.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if resource have access to the sale rep workgroup or not.
        /// </summary>
        /// <param name="salesRepId"></param>
        /// <param name="ResourceId"></param>
        public static OpportunityCommand CheckSaleRepWorkgroupAccess(System.Guid salesRepId, System.Guid ResourceId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.SalesRepId = salesRepId;
            data.ResourceId = ResourceId;
            data.CommandType = OpportunityCommandType.CheckSaleRepWorkgroupAccess;
            // bReturn is true when at least one current workgroup of the sales rep is in the set
            // the access function returns for ResourceId.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if an Customer is allowable for Engagement or not
        /// </summary>
        /// <param name="customerId"></param>
        public static OpportunityCommand CheckCustomerAllowEngagement(System.Guid customerId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CustomerId = customerId;
            data.CommandType = OpportunityCommandType.CheckCustomerAllowEngagement;
            // Returns false for an unknown customer. IsCustomerAllowEngagement instead casts a
            // scalar and throws when no customer row matches.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if billing office is deleted or not
        /// </summary>
        /// <param name="billingOfficeId"></param>
        /// <param name="currency"></param>
        public static OpportunityCommand IsBillingOfficeDeleted(System.Guid billingOfficeId, string currency)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.ExpenseCurrency = currency;
            data.BillingOfficeId = billingOfficeId;
            data.CommandType = OpportunityCommandType.IsBillingOfficeDeleted;
            // bReturn is inverted compared with most checks: it is true when no billing office
            // with this id exists that is not deleted. This also covers an id that is not in the
            // table at all.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if the Billing Office has been deleted or inactive.
        /// </summary>
        /// <param name="billingOfficeId"></param>
        public static OpportunityCommand IsBillingOfficeInactiveOrDeleted(System.Guid billingOfficeId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.BillingOfficeId = billingOfficeId;
            data.CommandType = OpportunityCommandType.IsBillingOfficeInactiveOrDeleted;
            // bReturn is true only for an existing office that is deleted or inactive. An unknown
            // id gives false, the opposite of IsBillingOfficeDeleted.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Gets Request Priority Description
        /// </summary>
        /// <param name="RequestPriority"></param>
        public static OpportunityCommand GetRequestPriorityInfo(System.Guid RequestPriority)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.RequestPriority = RequestPriority;
            data.CommandType = OpportunityCommandType.GetRequestPriorityInfo;
            // The description is stored in RequestDescription, the same property that
            // GetRequestInfo fills.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Gets Daily Type 
        /// </summary>
        /// <param name="BillingOfficeId"></param>
        public static OpportunityCommand GetDailyType(System.Guid BillingOfficeId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.BillingOfficeId = BillingOfficeId;
            data.CommandType = OpportunityCommandType.GetDailyType;
            // bReturn starts true. Only a real office id with zero DailyRateSetup rows turns it
            // false; Guid.Empty skips the query entirely.
            return DataPortal.Execute(data);
        }


        /// <summary>
        /// Gets Product Description
        /// </summary>
        /// <param name="ProductId"></param>
        public static OpportunityCommand GetProductInfo(System.Guid ProductId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.ProductId = ProductId;
            data.CommandType = OpportunityCommandType.GetProductInfo;
            // ProductDescription receives the product name only when both the product and its
            // category are not deleted.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Gets Request Info
        /// </summary>
        /// <param name="RequestId"></param>
        public static OpportunityCommand GetRequestInfo(System.Guid RequestId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.RequestId = RequestId;
            data.CommandType = OpportunityCommandType.GetRequestInfo;
            // Fills the Request properties. The query unions initiators found among resources with
            // those found among contacts, and the first row returned decides which one is
            // reported.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Gets Opportunity Status Info
        /// </summary>
        /// <param name="status"></param>
        public static OpportunityCommand GetOpportunityStatusInfo(System.Guid status)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.OpportunityStatus = status;
            data.CommandType = OpportunityCommandType.GetOpportunityStatusInfo;
            // Loads Probability, EffectProbability, bReturn (from the AllowOveride column) and
            // Description in one query.
            return DataPortal.Execute(data);
        }

        #region Opportunity

        /// <summary>
        /// Check if Opp Status is allow overwrite or not.
        /// </summary>
        /// <param name="status"></param>
        public static OpportunityCommand IsOpportunityStatusAllowOverwrite(System.Guid status)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.OpportunityStatus = status;
            data.CommandType = OpportunityCommandType.IsOpportunityStatusAllowOverwrite;
            // bReturn carries the status's AllowOveride flag and stays false when the code matches
            // no status.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check set Opportunity Id
        /// </summary>
        /// <param name="opportunityId"></param>
        public static OpportunityCommand IsOpportunityDeleted(System.Guid opportunityId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.OpportunityId = opportunityId;
            data.CommandType = OpportunityCommandType.IsOpportunityDeleted;
            // bReturn is true only for a row that exists and is marked deleted. An id not in the
            // table gives false.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// check if Customer History Tracking or not
        /// </summary>
        public static OpportunityCommand IsCustomerHistoryTracking()
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsCustomerHistoryTracking;
            // Needs no input, because the answer is a server-wide setting.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if Opporutnity is associated to a Project
        /// </summary>
        public static OpportunityCommand IsAssocatedToProject(System.Guid opportunityId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsAssociatedToProject;
            data.OpportunityId = opportunityId;
            // bReturn is true when a project that is not deleted points to the opportunity;
            // hasRelatedProject runs an equivalent test.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if an Customer is allowable for Engagement or not
        /// </summary>
        /// <param name="customerId"></param>
        public static OpportunityCommand IsCustomerAllowEngagement(Guid customerId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsCustomerAllowEngagement;
            data.CustomerId = customerId;
            // The command casts the scalar straight to bool, so it throws if no customer matches
            // or the column is NULL. CheckCustomerAllowEngagement returns false in those cases
            // instead.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if fiscalperiod can be changed or not
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <param name="fpBillingOfficeId"></param>
        /// <param name="resourceId"></param>
        public static OpportunityCommand IsFiscalPeriodsCanBeChanged(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsFiscalPeriodsCanBeChanged;
            data.OpportunityId = opportunityId;
            data.FPBillingOfficeId = fpBillingOfficeId;
            data.ResourceId = resourceId;
            // The caller reads IsOutsideFiscalPeriods and ServicesLocked afterwards. A Guid.Empty
            // billing office is sent to the procedure as NULL.
            return DataPortal.Execute(data);
        }
        #endregion

        #region Fiscal Period
        /// <summary>
        /// Verifies if Billing Office is available to be set in fiscal period
        /// would check if Fiscal Period has any gap.
        /// </summary>
        /// <param name="fpBillingOfficeId"></param>
        public static OpportunityCommand IsFPBillingOfficeHasGap(System.Guid fpBillingOfficeId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsFPBillingOfficeHasGap;
            data.FPBillingOfficeId = fpBillingOfficeId;
            // bReturn is true when the office's fiscal years that are not deleted do not form one
            // unbroken span, and also when the office has no such fiscal years.
            return DataPortal.Execute(data);
        }

        public static OpportunityCommand AreAllItemsDistributed(System.Guid opportunityId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.AreAllItemsDistributed;
            data.OpportunityId = opportunityId;
            // bReturn is true when the opportunity has no details, expenses, fixed fees or
            // services. It is also true when it has some of them and at least one
            // OpportunityFiscalPeriods row. It is false only when items exist without fiscal
            // periods.
            return DataPortal.Execute(data);
        }

        public static OpportunityCommand GetRDDefaultBillingOffice()
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetRDDefaultBillingOffice;
            // Results arrive in RDDefaultBillingOfficeId and RDDefaultBillingOfficeDescription.
            // Both stay at their defaults when the setting points at no billing office.
            return DataPortal.Execute(data);
        }


        public static OpportunityCommand GetNumberOfWorkDay(System.Guid resourceId, SmartDate start, SmartDate end, bool includeWeekends)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetNumberOfWorkDay;
            data.ResourceId = resourceId;
            data.StartDate = start;
            data.EndDate = end;
            data.bIncludeWeekends = includeWeekends;
            // NumberOfWorkDays holds the procedure's count afterwards. The two dates are sent as
            // Date parameters.
            return DataPortal.Execute(data);
        }

        public static OpportunityCommand AutoDistrubuteAllItems(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, string billingType)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.AutoDistrubuteAllItems;
            data.OpportunityId = opportunityId;
            data.FPBillingOfficeId = fpBillingOfficeId;
            data.ResourceId = resourceId;
            data.BillingType = billingType;
            // Runs Opp_AutoDistributeAllItems for its side effects. bReturn becomes true once the
            // procedure completes; a database error surfaces as an exception instead.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Retrieve the Min and Max start and end date of all the available fiscal periods for the selected office
        /// </summary>
        /// <param name="fpBillingOfficeId"></param>
        public static OpportunityCommand GetBillingOfficeDates(Guid fpBillingOfficeId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetBillingOfficeDates;
            data.FPBillingOfficeId = fpBillingOfficeId;
            // Results land in StartDate and EndDate, overwriting whatever those properties held.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Get current fiscal dates
        /// </summary>
        /// <param name="fpBillingOfficeId"></param>
        public static OpportunityCommand GetCurrentFiscalDates(Guid fpBillingOfficeId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetCurrentFiscalDates;
            data.FPBillingOfficeId = fpBillingOfficeId;
            // When no period contains today, CurrentFPStartDate and CurrentFPEndDate both fall
            // back to today, so callers always receive dates.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Update Temp Fiscal periods with billable value.
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <param name="fpBillingOfficeId"></param>
        /// <param name="resourceId"></param>
        public static OpportunityCommand UpdateOpportunityTmpFiscalPeriods(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.UpdateOpportunityTmpFiscalPeriods;
            data.OpportunityId = opportunityId;
            data.FPBillingOfficeId = fpBillingOfficeId;
            data.ResourceId = resourceId;
            // Runs Opp_OnFPBillingOfficeChange; bReturn is true after it completes.
            return DataPortal.Execute(data);
        }
        #endregion



        #region FIXED FEE

        /// <summary>
        /// Check if the fixed fee associated to a service or not
        /// </summary>
        public static OpportunityCommand IsFixedFeeAssociatedToService(Guid opportunityFixedFeeId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsFixedFeeAssociatedToService;
            data.OpportunityFixedFeeId = opportunityFixedFeeId;
            // bReturn is true when any OpportunityWrkServices row, in any opportunity, references
            // the fixed fee with FixedFee set and a RowNum other than -1.
            return DataPortal.Execute(data);
        }


        /// <summary>
        /// Verifies if the fixed fee exists or not.
        /// </summary>
        public static OpportunityCommand IsFixedFeeExists(Guid opportunityFixedFeeId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsFixedFeeExists;
            data.OpportunityFixedFeeId = opportunityFixedFeeId;
            // bReturn is true when the id exists in OpportunityFixedFees.
            return DataPortal.Execute(data);
        }
        #endregion

        #region MassChange
        /// <summary>
        /// Verifies if Copy fiscal period are available or not.
        /// </summary>
        public static OpportunityCommand IsCopyFiscalPeriodsAvailable(System.Guid opportunityId, string ffNum, string sNum, string eNum, string pNum, bool bMpp)
        {
            OpportunityCommand command = new OpportunityCommand();
            command.CommandType = OpportunityCommandType.IsCopyFiscalPeriodsAvailable;
            command.OpportunityId = opportunityId;
            // Each number is stored only when its string is not empty, so an empty string leaves
            // the property null and the procedure receives NULL. A null string passes this test,
            // and Convert.ToInt32 turns it into 0. A non-numeric string throws FormatException
            // before any database work. Example: ffNum "" gives FFNum null, and sNum "3" gives
            // SNum 3.
            if (ffNum != "")
                command.FFNum = Convert.ToInt32(ffNum);
            if (sNum != "")
                command.SNum = Convert.ToInt32(sNum);
            if (eNum != "")
                command.ENum = Convert.ToInt32(eNum);
            if (pNum != "")
                command.PNum = Convert.ToInt32(pNum);
            // bMpp is stored as bEditPastPeriods and reaches the procedure as @MPP.
            command.bEditPastPeriods = bMpp;
            // The returned object is assigned back, so the caller gets the instance that carries
            // iReturn.
            command = DataPortal.Execute(command);
            return command;
        }

        #endregion
        

        #region Resources
        /// <summary>
        /// Get's selected resource details
        /// </summary>
        /// <param name="resourceId"></param>
        public static OpportunityCommand GetResourceById(System.Guid resourceId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetResourceById;
            data.ResourceId = resourceId;
            // ResourceName receives the display name built from Name and AlternateName, using the
            // separator rules in the GetResourceById branch of DataPortal_Execute.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// GetResourceInfo
        /// </summary>
        public static OpportunityCommand GetResourceInfo(System.Guid resourceId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetResourceInfo;
            data.ResourceId = resourceId;
            // Fills ResourceName and ResourceAltName separately, without the separator handling of
            // GetResourceById.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if the Cost Rate should be used when estimating Engagement Profitability or not
        /// </summary>
        /// <param name="OpportunityId"></param>
        public static OpportunityCommand GetCostRateToUse(System.Guid OpportunityId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetCostRateToUse;
            data.OpportunityId = OpportunityId;
            // CostRateToUse comes from the billing office attached to the opportunity.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Get Service actuals sum
        /// </summary>
        /// <param name="oppServiceId"></param>
        /// <param name="currentFPStartEnddate"></param>
        public static OpportunityCommand GetServicePastValues(Guid oppServiceId, SmartDate currentFPStartEnddate)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetServicePastValues;
            data.OpportunityServiceId = oppServiceId;
            // The date argument is stored in EndDate. Only fiscal periods ending strictly before
            // it are summed into Hours, BillingAmount and CostAmount.
            data.EndDate = currentFPStartEnddate;
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Get Product Defaults
        /// </summary>
        /// <param name="productId"></param>
        public static OpportunityCommand GetProductDefaults(Guid productId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetProductDefaults;
            data.ProductId = productId;
            // Fills ProductDescription, ProductUnitCost and ProductCurrency from the product row.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Get's selected resource details
        /// </summary>
        /// <param name="resourceId"></param>
        public static OpportunityCommand GetResourceWorkgroup(System.Guid resourceId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetResourceWorkgroup;
            data.ResourceId = resourceId;
            // Loads GlobalWorkgroupId and WorkgroupId of the resource's current, non-historical
            // membership.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Get Workgroup values
        /// </summary>
        /// <param name="resourceId"></param>
        public static OpportunityCommand GetResourceWorkgroupInfo(System.Guid resourceId) {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetResourceWorkgroupInfo;
            data.ResourceId = resourceId;
            // Loads WorkgroupId, WorkgroupName and WorkgroupAltName from the resource's current
            // workgroup.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Find Exchange Rate
        /// </summary>
        /// <param name="billingOfficeId"></param>
        /// <param name="gWGId"></param>
        /// <param name="WGId"></param>
        /// <param name="expenseCurrency"></param>
        /// <param name="invoiceCurrency"></param>
        /// <param name="expenseDate"></param>
        public static OpportunityCommand FindExchangeRate(Guid billingOfficeId, Guid gWGId, Guid WGId, string expenseCurrency, string invoiceCurrency, SmartDate expenseDate)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.FindExchangeRate;
            data.BillingOfficeId = billingOfficeId;
            data.GlobalWorkgroupId = gWGId;
            data.WorkgroupId = WGId;
            data.ExpenseCurrency = expenseCurrency;
            data.InvoiceCurrency = invoiceCurrency;
            data.ExpenseDate = expenseDate;
            // ExchangeRate holds the database function's result afterwards. A Guid.Empty billing
            // office is passed to the function as NULL.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Get product default price
        /// </summary>
        /// <param name="productId"></param>
        /// <param name="code"></param>
        public static OpportunityCommand GetProductDefaultPrice(Guid productId, string code)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetProductDefaultPrice;
            data.ProductId = productId;
            data.ProductCurrency = code;
            // code must already be upper case, since the query compares it with UPPER(Code)
            // without upper-casing it.
            return DataPortal.Execute(data);
        }
        #endregion

        #region ServicesFixedFees
        /// <summary>
        /// Delete services and fixed fees based on condition
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <param name="resourceId"></param>
        /// <param name="bDeleteServices"></param>
        /// <param name="bDeleteFixedFees"></param>
        public static OpportunityCommand DeleteServicesFixedFees(Guid opportunityId, Guid resourceId, bool bDeleteServices, bool bDeleteFixedFees)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.DeleteServicesFixedFees;
            data.OpportunityId = opportunityId;
            data.ResourceId = resourceId;
            data.DeleteServices = bDeleteServices;
            data.DeleteFixedFees = bDeleteFixedFees;
            // bServiceLocked holds the procedure's lock output after execution.
            return DataPortal.Execute(data);
        }
        #endregion

        #region Expenses
        /// <summary>
        /// Verifies if Expense exists in Tmp or not.
        /// </summary>
        public static OpportunityCommand IsOppExpensesExistsInTmp(Guid opportunityExpenseId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.OpportunityExpensesId = opportunityExpenseId;
            data.CommandType = OpportunityCommandType.IsOppExpensesExistsInTmp;
            // Checks OpportunityWrkExpenses, not OpportunityExpenses; IsExpensesExists checks the
            // latter.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Verifies if Expense exist in DB or not.
        /// </summary>
        /// <param name="opportunityExpenseId"></param>
        public static OpportunityCommand IsExpensesExists(Guid opportunityExpenseId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.OpportunityExpensesId = opportunityExpenseId;
            data.CommandType = OpportunityCommandType.IsExpensesExists;
            // bReturn is true when the id exists in OpportunityExpenses.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Check if expense date falls in Fiscal period date range.
        /// </summary>
        /// <param name="billingOfficeId"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        public static OpportunityCommand IsDateInFiscalPeriods(Guid billingOfficeId, Csla.SmartDate startDate, Csla.SmartDate endDate)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.BillingOfficeId = billingOfficeId;
            data.StartDate = startDate;
            data.EndDate = endDate;
            data.CommandType = OpportunityCommandType.IsDateInFiscalPeriods;

            // bReturn is true only when a single period of the office, not deleted, covers the
            // whole range. A range spanning two adjacent periods gives false even though every day
            // lies in some period.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Get's User action
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <param name="expenseId"></param>
        /// <param name="resourceId"></param>
        public static OpportunityCommand GetUserAction(Guid opportunityId, Guid expenseId, Guid resourceId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.OpportunityId = opportunityId;
            data.OpportunityExpensesId = expenseId;
            data.ResourceId = resourceId;
            data.CommandType = OpportunityCommandType.GetUserAction;
            // UserAction is read from the OpportunityWrkExpenses row for this opportunity, expense
            // and resource. It stays at its default when no such row exists.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Get Category Id by ExpenseType id.
        /// </summary>
        /// <param name="expenseTypeId"></param>
        public static OpportunityCommand GetExpenseCategoryByType(System.Guid expenseTypeId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetExpenseCategoryByType;
            data.ExpenseTypeId = expenseTypeId;
            // CategoryId is overwritten with the type's category. It stays Guid.Empty for an
            // unknown type.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Get Expense UnitCost and Quantity
        /// </summary>
        /// <param name="expenseTypeId"></param>
        public static OpportunityCommand GetExpenseTypeDefaultValues(System.Guid expenseTypeId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetExpenseTypeDefaultValues;
            data.ExpenseTypeId = expenseTypeId;
            // UnitCost and Quantity receive the type's defaults, with 0 where the columns are
            // NULL.
            return DataPortal.Execute(data);
        }

        #endregion

        #region Opportunity Services

        /// <summary>
        /// Verifies if Opp services exist or not.
        /// </summary>
        public static OpportunityCommand IsServiceExists(Guid opportunityServiceId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsServiceExists;
            data.OpportunityServiceId = opportunityServiceId;
            // The id is matched against OpportunityServices.ServicesId.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Verifies if Opp services exist or not.
        /// </summary>
        public static OpportunityCommand IsOppServiceExists(Guid opportunityId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsOppServiceExists;
            data.OpportunityId = opportunityId;
            // The answer comes back in ServiceCount as 1 or 0, not in bReturn.
            return DataPortal.Execute(data);
        }
        #endregion

        #region Products

        /// <summary>
        /// Verifies if a product exists or not.
        /// </summary>
        public static OpportunityCommand IsProductExists(Guid detailId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsProductExists;
            data.DetailId = detailId;
            // bReturn is true when an OpportunityDetails row has this DetailId.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Verifies if Product availlable or not
        /// </summary>
        /// <param name="productId"></param>
        public static OpportunityCommand IsProductAvailable(Guid productId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.IsProductAvailable;
            data.ProductId = productId;
            // bReturn is true when the product is not deleted, is flagged ShowOnOpp, and today
            // falls within its optional open and close dates.
            return DataPortal.Execute(data);
        }

        #endregion

        #region Effective


        /// <summary>
        /// Refresh temp services and rates in the grid to reflect changesagainst rates setup.
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <param name="opportunityServiceId"></param>
        /// <param name="billingType"></param>
        /// <param name="costCenterId"></param>
        /// <param name="billingOfficeId"></param>
        /// <param name="currencyId"></param>
        /// <param name="fpBillingOfficeId"></param>
        /// <param name="resourceId"></param>
        /// <param name="editPast"></param>
        public static OpportunityCommand ApplyEffectiveDateRates(Guid opportunityId, Guid opportunityServiceId, string billingType, Guid costCenterId, Guid billingOfficeId, string currencyId, Guid fpBillingOfficeId, Guid resourceId, bool editPast)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.ApplyEffectiveDateRates;
            data.OpportunityId = opportunityId;
            data.OpportunityServiceId = opportunityServiceId;
            data.BillingType = billingType;
            data.CategoryId = costCenterId;
            data.BillingOfficeId = billingOfficeId;
            data.ExpenseCurrency = currencyId;
            data.FPBillingOfficeId = fpBillingOfficeId;
            data.ResourceId = resourceId;
            data.bEditPastPeriods = editPast;
            // Arguments are mapped by meaning, not by name. costCenterId travels in CategoryId and
            // currencyId in ExpenseCurrency, which DataPortal_Execute sends as @CostCenterId and
            // @BillingCurrency. bReturn is true after the procedure completes.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Calculates service totals
        /// </summary>
        /// <param name="opportunityServiceId"></param>
        /// <param name="resourceId"></param>
        /// <param name="staffingWorkgroupId"></param>
        /// <param name="fiscalPeriodId"></param>
        /// <param name="conversionToDay"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <param name="billingType"></param>
        /// <param name="unitUsed"></param>
        public static OpportunityCommand GetTmpServiceTotals(Guid opportunityServiceId, Guid resourceId, Guid staffingWorkgroupId, Guid fiscalPeriodId, decimal conversionToDay, SmartDate startDate, SmartDate endDate, string billingType, string unitUsed)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.GetTmpServiceTotals;
            data.OpportunityServiceId = opportunityServiceId;
            data.ResourceId = resourceId;
            data.WorkgroupId = staffingWorkgroupId;
            data.FiscalPeriodId = fiscalPeriodId;
            data.BillingAmount = conversionToDay;
            data.StartDate = startDate;
            data.EndDate = endDate;
            data.BillingType = billingType;
            data.UserAction = unitUsed;
            // conversionToDay travels in BillingAmount and unitUsed in UserAction. When the
            // procedure returns a row, BillingAmount is replaced by the computed total, so the
            // input value no longer appears on the returned command.
            return DataPortal.Execute(data);
        }
        #endregion

        #region Customer


        /// <summary>
        /// Get Customer ID from Customer data base id
        /// </summary>
        /// <param name="customerId"></param>
        public static OpportunityCommand GetCustomerId(System.Guid customerId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CustomerId = customerId;
            data.CommandType = OpportunityCommandType.GetCustomerId;
            // The user-defined customer id is returned in Description; CustomerId keeps the Guid
            // that was passed in.
            return DataPortal.Execute(data);
        }

        /// <summary>
        /// Get Customer Name 
        /// </summary>
        /// <param name="customerId"></param>
        public static OpportunityCommand GetCustomerName(System.Guid customerId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CustomerId = customerId;
            data.CommandType = OpportunityCommandType.GetCustomerName;
            // The customer name is returned in Description.
            return DataPortal.Execute(data);
        }

        #endregion

        #region Opp_MassChange


        public static OpportunityCommand GetItemsCountWithAllocation(Guid opportunityId)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.OpportunityId = opportunityId;
            data.CommandType = OpportunityCommandType.GetItemsCountWithAllocation;
            // Fills FFNum, ENum, SNum, PNum and BillingType from the first row of
            // Opp_HasAllocations.
            return DataPortal.Execute(data);
        }

        #endregion

        #region Opp_EstMassChange

        /// <summary>
        /// Override fiscal period
        /// </summary>
        /// <param name="fpBillingOfficeId"></param>
        /// <param name="staffingWorkgroupId"></param>
        /// <param name="opportunityServiceId"></param>
        /// <param name="xml"></param>
        public static OpportunityCommand OverrideWrkFiscalPeriods(Guid fpBillingOfficeId, Guid staffingWorkgroupId, Guid opportunityServiceId, string xml)
        {
            OpportunityCommand data = new OpportunityCommand();
            data.CommandType = OpportunityCommandType.OverrideWrkFiscalPeriods;
            data.FPBillingOfficeId = fpBillingOfficeId;
            data.WorkgroupId = staffingWorkgroupId;
            data.OpportunityServiceId = opportunityServiceId;
            data.XML = xml;
            // OverrideErrorsResult is set from the procedure's first row and stays null if no row
            // comes back.
            return DataPortal.Execute(data);
        }

        #endregion

        #endregion

        #region Overrides

        /// <summary>
        /// Runs on the data portal's server side for every factory. Each call creates its own
        /// Database object and an empty StringBuilder. The chosen case appends its SQL or names a
        /// stored procedure, binds parameters from the properties its factory set, executes, and
        /// writes results back through setters or LoadProperty. Database errors are not caught here
        /// and reach the caller through DataPortal.Execute.
        /// </summary>
        protected override void DataPortal_Execute()
        {
            Database database = CPUtilities.CreateDatabase();
            // Only one case runs per call, so the builder is always empty when the chosen case
            // starts. Cases that call stored procedures never use it.
            StringBuilder commandText = new StringBuilder();

            // There is no default branch, so a CommandType without a case returns the command
            // unchanged.
            switch (CommandType)
            {
                #region Opportunity

                case OpportunityCommandType.IsOpportunityStatusAllowOverwrite:
                    commandText.Append("SELECT AllowOveride ");
                    commandText.Append("FROM OpportunityStatus  WITH (NOLOCK) ");
                    commandText.Append("WHERE Code = @status ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@status", DbType.Guid, this.OpportunityStatus);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            // Only the first matching row is read; with no matching status bReturn
                            // keeps its initial false.
                            if (dr.Read())
                            {
                                bReturn = dr.GetBoolean("AllowOveride");
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetOpportunityStatusInfo:
                    commandText.Append("SELECT Probability, EffectProbability, AllowOveride, Description ");
                    commandText.Append("FROM OpportunityStatus  WITH (NOLOCK) ");
                    commandText.Append("WHERE Code = @status ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@status", DbType.Guid, this.OpportunityStatus);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                this.Probability = dr.GetDecimal("Probability");
                                this.EffectProbability = dr.GetBoolean("EffectProbability");
                                this.bReturn = dr.GetBoolean("AllowOveride");
                                this.Description = dr.GetString("Description");
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetRequestInfo:
                    // Two joins are combined with UNION ALL. The first finds the request when its
                    // initiator is a resource, the second when the initiator is a contact. Either
                    // id comes back in the shared resourceid column.
                    commandText.Append(" SELECT r.requestid,r.description,r.details,r.requestNum, re.resourceid as resourceid, r.RequestPriority, r.Product, r.RequestType ");
                    commandText.Append(" FROM Request r WITH (NOLOCK),resources re WITH (NOLOCK) ");
                    commandText.Append(" WHERE re.resourceid = r.initiator AND RequestId = @RequestId");
                    commandText.Append(" UNION ALL");
                    commandText.Append(" SELECT r.requestid,r.description,r.details,r.requestNum, c.contactid as resourceid, r.RequestPriority, r.Product, r.RequestType ");
                    commandText.Append(" FROM Request r WITH (NOLOCK),contact c WITH (NOLOCK) ");
                    commandText.Append(" WHERE c.contactid = r.initiator AND RequestId= @RequestId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@RequestId", DbType.Guid, this.RequestId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            // Only the first row is read. UNION ALL keeps both halves and the
                            // query has no ORDER BY, so if both halves match, the reported row is
                            // whichever the server returns first.
                            if (dr.Read())
                            {
                                this.RequestDescription = dr.GetString("description");
                                this.RequestDetail = dr.GetString("details");
                                this.RequestNumber = dr.GetString("requestNum");
                                // GetValueOrDefault maps a NULL id to Guid.Empty, so callers test
                                // these three ids against Guid.Empty rather than null.
                                this.RequestResourceId = dr.GetNullableGuid("resourceid").GetValueOrDefault();
                                this.RequestPriority = dr.GetNullableGuid("RequestPriority").GetValueOrDefault();
                                this.RequestProduct = dr.GetNullableGuid("Product").GetValueOrDefault();
                                this.RequestType = dr.GetString("RequestType");
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetDailyType:
                    // Preset to true so that an empty BillingOfficeId, which skips the query,
                    // answers true.
                    bReturn = true;
                    if (!this.BillingOfficeId.Equals(Guid.Empty))
                    {
                        commandText.Append("SELECT COUNT(*) FROM DailyRateSetup WHERE BillingOfficeId = @BillingOfficeId ");
                    }

                    // The builder is only non-empty when an office id was given, so this test is
                    // what skips the database for Guid.Empty.
                    if (commandText.Length > 0)
                    {
                        using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                        {
                            database.AddInParameter(command, "@BillingOfficeId", DbType.Guid, this.BillingOfficeId);
                            using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                            {
                                // COUNT(*) always returns one row, and bReturn turns false only
                                // when that count is 0. Example: 2 setup rows leave it true, and 0
                                // rows make it false.
                                if (dr.Read() && dr.GetInt32(0) == 0)
                                {
                                    bReturn = false;
                                }
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetProductInfo:
                    commandText.Append(" SELECT P.ProductName FROM Product P WITH (NOLOCK), ProductCategory PC WITH (NOLOCK) ");
                    // 0x0 compares the Deleted bit columns with binary zero, so both the product
                    // and its category must be not deleted.
                    commandText.Append(" WHERE P.ProductCategoryId = PC.ProductCategoryId AND PC.Deleted = 0x0 ");
                    commandText.Append(" AND P.Deleted = 0x0 AND ProductId = @ProductId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@ProductId", DbType.Guid, this.ProductId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                ProductDescription = dr.GetString("ProductName");
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetRequestPriorityInfo:
                    commandText.Append(" SELECT Description FROM RequestPriority WITH (NOLOCK) ");
                    commandText.Append(" WHERE Deleted = 0x0 AND Code = @code");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@code", DbType.Guid, RequestPriority);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                RequestDescription = dr.GetString("Description");
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsOpportunityDeleted:
                    commandText.Append("SELECT          OpportunityId ");
                    commandText.Append("FROM            Opportunity WITH (NOLOCK) ");
                    commandText.Append("WHERE           OpportunityId = @OpportunityId ");
                    commandText.Append("AND             deleted = CAST(1 AS BIT) ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, this.OpportunityId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            // Any returned row means the opportunity exists and is flagged
                            // deleted; no row covers both a live opportunity and an unknown id.
                            if (dr.Read())
                            {
                                bReturn = true;
                            }
                            else
                            {
                                bReturn = false;
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsCustomerHistoryTracking:
                    // The query has no WHERE clause, so the scalar is the CustomerHistoryTracking
                    // value of the first row serverSettings returns.
                    commandText.Append("SELECT          CustomerHistoryTracking ");
                    commandText.Append("FROM            serverSettings WITH (NOLOCK) ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, this.OpportunityId);
                        // The direct (bool) cast throws if the table is empty, because
                        // ExecuteScalar then returns null, or if the column is NULL.
                        this.bReturn = (bool)database.ExecuteScalar(command);
                    }
                    break;

                case OpportunityCommandType.IsAssociatedToProject:
                    commandText.Append("SELECT PROJECTID ");
                    commandText.Append("FROM PROJECT  WITH (NOLOCK) ");
                    commandText.Append("WHERE OPPORTUNITYID = @OpportunityId ");
                    commandText.Append("AND DELETED = CAST(0 AS BIT) ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, this.OpportunityId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            // Any non-deleted project row for the opportunity is enough; its id is
                            // not kept.
                            if (dr.Read())
                            {
                                this.LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                this.LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsCustomerAllowEngagement:
                    commandText.Append("SELECT AllowEngagement ");
                    commandText.Append("FROM Customer WITH (NOLOCK) ");
                    commandText.Append("WHERE CustomerId = @CustomerId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@CustomerId", DbType.Guid, this.CustomerId);
                        // ExecuteScalar returns null when no customer matches, and the cast then
                        // throws; a NULL AllowEngagement also fails the cast.
                        this.bReturn = (bool)database.ExecuteScalar(command);
                    }
                    break;

                case OpportunityCommandType.AreAllItemsDistributed:
                    // The first four SELECTs are joined by UNION into one result set, which is
                    // non-empty when the opportunity has any detail, expense, fixed fee or
                    // service. The fifth SELECT has no UNION before it, so it forms a second
                    // result set, reached through NextResult.
                    commandText.Append("SELECT TOP 1 1 FROM OpportunityDetails WITH (NOLOCK) WHERE OpportunityId = @OpportunityId ");
                    commandText.Append("UNION SELECT TOP 1 1 FROM OpportunityExpenses WITH (NOLOCK) WHERE OpportunityId = @OpportunityId ");
                    commandText.Append("UNION SELECT TOP 1 1 FROM OpportunityFixedFees WITH (NOLOCK) WHERE OpportunityId = @OpportunityId ");
                    commandText.Append("UNION SELECT TOP 1 1 FROM OpportunityServices WITH (NOLOCK) WHERE OpportunityId = @OpportunityId ");
                    commandText.Append("SELECT TOP 1 1 FROM OpportunityFiscalPeriods WITH (NOLOCK) WHERE OpportunityId = @OpportunityId");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, this.OpportunityId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            // Example: an opportunity with two services and no fiscal period rows
                            // gives a row in the first set and an empty second set, so bReturn is
                            // false. With no items at all the first set is empty, so bReturn is
                            // true without looking at fiscal periods.
                            if (dr.Read())
                            {
                                // Moves to the OpportunityFiscalPeriods result set; its Read
                                // decides the answer when items exist.
                                dr.NextResult();
                                if (dr.Read())
                                {
                                    bReturn = true;
                                }
                                else
                                {
                                    bReturn = false;
                                }
                            }
                            else
                            {
                                bReturn = true;
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsFiscalPeriodsCanBeChanged:
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_CheckIfFPCanBeChanged"))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, this.OpportunityId);

                        // Guid.Empty is replaced by NULL for this parameter only; ResourceId and
                        // OpportunityId are sent as given.
                        if (this.FPBillingOfficeId == Guid.Empty)
                        {
                            database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, DBNull.Value);
                        }
                        else
                        {
                            database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, this.FPBillingOfficeId);
                        }

                        database.AddInParameter(command, "@ResourceId", DbType.Guid, this.ResourceId);
                        // Both outputs are declared before execution and read by name after
                        // ExecuteNonQuery; GetParameterValue is given the names without the @
                        // prefix.
                        database.AddOutParameter(command, "@IsOutsideFiscalPeriods", DbType.Boolean, 1);
                        database.AddOutParameter(command, "@ServicesLocked", DbType.Boolean, 1);

                        database.ExecuteNonQuery(command);
                        // If the procedure leaves an output NULL, Convert.ToBoolean receives
                        // DBNull and throws.
                        this.IsOutsideFiscalPeriods = Convert.ToBoolean(database.GetParameterValue(command, "IsOutsideFiscalPeriods"));
                        this.ServicesLocked = Convert.ToBoolean(database.GetParameterValue(command, "ServicesLocked"));
                    }
                    break;

                case OpportunityCommandType.IsFPBillingOfficeHasGap:
                    commandText.Append("SELECT CASE WHEN   ");
                    // Each fiscal year's length in days is rounded from the hours between
                    // StartDate and EndDate moved to 23:59; the lengths are summed and compared
                    // with the rounded length from the earliest start to the latest end. Example:
                    // two adjacent years of 365 days each sum to 730, and the overall span is also
                    // 730, so HasGap is 0. A 10-day gap makes the span 740, so HasGap is 1.
                    // Overlapping years make the sum exceed the span, which also gives 1.
                    commandText.Append("SUM(ROUND(CAST(DATEDIFF(hh, StartDate, DATEADD(mi,59, DATEADD(hh, 23,EndDate))) AS FLOAT)/24,0)) =   ");
                    commandText.Append("ROUND(CAST(DATEDIFF(hh, MIN(StartDate), DATEADD(mi,59, DATEADD(hh, 23,MAX(EndDate)))) AS FLOAT)/24,0)  ");
                    commandText.Append("THEN 0  ELSE 1  END AS HasGap ");
                    commandText.Append("FROM fiscalyear  ");
                    commandText.Append("WHERE deleted = CAST(0 AS BIT) AND billingofficeid=@FPBillingOfficeId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, this.FPBillingOfficeId);
                        // The CASE yields 0 or 1, converted to false or true. With no fiscal years
                        // both sides are NULL, the equality is not true, the ELSE branch gives 1,
                        // and bReturn is true.
                        this.bReturn = Convert.ToBoolean(database.ExecuteScalar(command));
                    }
                    break;

                case OpportunityCommandType.GetRDDefaultBillingOffice:
                    commandText.Append("SELECT s.RD_DefaultBillingOffice, bo.Description  ");
                    // The INNER JOIN returns no row when RD_DefaultBillingOffice is NULL or names
                    // no billing office; the two properties then keep Guid.Empty and null.
                    commandText.Append("FROM ServerSettings s WITH(NOLOCK) ");
                    commandText.Append("INNER JOIN BillingOffice bo WITH(NOLOCK) ");
                    commandText.Append("ON bo.BillingOfficeId = s.RD_DefaultBillingOffice");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                this.LoadProperty(RDDefaultBillingOfficeIdProperty, dr.GetGuid("RD_DefaultBillingOffice"));
                                this.LoadProperty(RDDefaultBillingOfficeDescriptionProperty, dr.GetString("Description"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetNumberOfWorkDay:
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "GetNumberOfWorkDay"))
                    {
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, this.ResourceId);
                        database.AddInParameter(command, "@DStart", DbType.Date, StartDate);
                        database.AddInParameter(command, "@DEnd", DbType.Date, EndDate);
                        database.AddInParameter(command, "@bIncludeWeekends", DbType.Boolean, bIncludeWeekends);
                        database.AddOutParameter(command, "@NumOfWorkDay", DbType.Int32, 10);

                        database.ExecuteNonQuery(command);
                        // The count is read by name after the procedure runs; a NULL output would
                        // make Convert.ToInt32 throw.
                        this.NumberOfWorkDays = Convert.ToInt32(database.GetParameterValue(command, "NumOfWorkDay"));
                    }
                    break;

                case OpportunityCommandType.AutoDistrubuteAllItems:
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_AutoDistributeAllItems"))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, this.OpportunityId);
                        database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, this.FPBillingOfficeId);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, this.ResourceId);
                        database.AddInParameter(command, "@BillingType", DbType.String, this.BillingType);
                        database.ExecuteNonQuery(command);
                        // Reached only if ExecuteNonQuery did not throw, so true here means the
                        // procedure finished.
                        bReturn = true;
                    }
                    break;

                case OpportunityCommandType.GetBillingOfficeDates:
                    commandText.Append("SELECT Min(StartDate) AS StartDate, Max(EndDate) AS EndDate ");
                    commandText.Append("FROM FiscalPeriod WITH (NOLOCK) ");
                    commandText.Append("WHERE BillingOfficeId = @BillingOfficeId ");
                    commandText.Append("AND Deleted = CAST(0 AS BIT)");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@BillingOfficeId", DbType.Guid, this.FPBillingOfficeId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            // MIN and MAX without GROUP BY always return exactly one row, so this
                            // branch runs even for an office with no non-deleted periods, and the
                            // columns are NULL in that case.
                            if (dr.Read())
                            {
                                LoadProperty(StartDateProperty, dr.GetSmartDate("StartDate"));
                                LoadProperty(EndDateProperty, dr.GetSmartDate("EndDate"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetCurrentFiscalDates:
                    commandText.Append("SELECT StartDate, EndDate ");
                    commandText.Append("FROM FiscalPeriod WITH (NOLOCK) ");
                    commandText.Append("WHERE BillingOfficeId = @BillingOfficeId ");
                    commandText.Append("AND Deleted = CAST(0 AS BIT) ");
                    // A period counts as current when its start and end surround the database
                    // server's current date after dbo.F_DropTime is applied to GETDATE(). If
                    // periods overlap, the first row returned wins.
                    commandText.Append("AND StartDate <= dbo.F_DropTime(GetDate()) AND EndDate >= dbo.F_DropTime(GetDate()) ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@BillingOfficeId", DbType.Guid, FPBillingOfficeId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(CurrentFPStartDateProperty, dr.GetSmartDate("StartDate"));
                                LoadProperty(CurrentFPEndDateProperty, dr.GetSmartDate("EndDate"));
                            }
                            else
                            {
                                // DateTime.Today is the date on the machine running
                                // DataPortal_Execute, which can differ from the database server's
                                // GETDATE() used in the query.
                                LoadProperty(CurrentFPStartDateProperty, new SmartDate(DateTime.Today));
                                LoadProperty(CurrentFPEndDateProperty, new SmartDate(DateTime.Today));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.UpdateOpportunityTmpFiscalPeriods:
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_OnFPBillingOfficeChange"))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, OpportunityId);
                        database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, FPBillingOfficeId);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ResourceId);
                        database.ExecuteNonQuery(command);
                        // Reached only after the procedure completed without an exception.
                        bReturn = true;
                    }
                    break;

                #endregion

                #region FixedFee

                case OpportunityCommandType.IsFixedFeeAssociatedToService:
                    commandText.Append("SELECT top 1 1 ");
                    commandText.Append("FROM OpportunityWrkServices  WITH (NOLOCK) ");
                    commandText.Append("WHERE FixedFeeId=@FixedFeeId AND FixedFee = CAST(1 AS BIT) ");
                    // Rows whose RowNum is -1 are left out, so only the remaining rows count as an
                    // association.
                    commandText.Append("AND RowNum !=-1 ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@FixedFeeId", DbType.Guid, OpportunityFixedFeeId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsFixedFeeExists:
                    commandText.Append("SELECT OpportunityFixedFeeId ");
                    commandText.Append("FROM OpportunityFixedFees  WITH (NOLOCK) ");
                    commandText.Append("WHERE OpportunityFixedFeeId = @OpportunityFixedFeeId");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityFixedFeeId", DbType.Guid, OpportunityFixedFeeId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                #endregion

                #region MassChange

                case OpportunityCommandType.IsCopyFiscalPeriodsAvailable:
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_CheckCopyFiscalPeriods"))
                    {
                        // Each nullable count becomes either its value or DBNull.Value. The
                        // parameters are declared Int16, so the values are sent as that type.
                        database.AddInParameter(command, "@SourceOpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                        if (ReadProperty(FFNumProperty).HasValue)
                            database.AddInParameter(command, "@FFNum", DbType.Int16, ReadProperty(FFNumProperty).Value);
                        else
                            database.AddInParameter(command, "@FFNum", DbType.Int16, DBNull.Value);
                        if (ReadProperty(SNumProperty).HasValue)
                            database.AddInParameter(command, "@SNum", DbType.Int16, ReadProperty(SNumProperty).Value);
                        else
                            database.AddInParameter(command, "@SNum", DbType.Int16, DBNull.Value);
                        if (ReadProperty(ENumProperty).HasValue)
                            database.AddInParameter(command, "@ENum", DbType.Int16, ReadProperty(ENumProperty).Value);
                        else
                            database.AddInParameter(command, "@ENum", DbType.Int16, DBNull.Value);
                        if (ReadProperty(PNumProperty).HasValue)
                            database.AddInParameter(command, "@PNum", DbType.Int16, ReadProperty(PNumProperty).Value);
                        else
                            database.AddInParameter(command, "@PNum", DbType.Int16, DBNull.Value); ;
                        // bEditPastPeriods is sent under the name @MPP.
                        database.AddInParameter(command, "@MPP", DbType.Boolean, ReadProperty(bEditPastPeriodsProperty));
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                // GetInt32(0) reads the first column regardless of its name.
                                LoadProperty(iReturnProperty, dr.GetInt32(0));
                            }
                        }
                    }
                    break;

                #endregion

                #region Resources

                case OpportunityCommandType.GetResourceById:
                    // Declared inside this switch section, but C# scopes it to the whole switch,
                    // so no other case can declare another local named concat.
                    string concat = string.Empty;

                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, "SELECT AlternateNameSeparator FROM ServerSettings"))
                    {
                        // Convert.ToString turns both null, returned for an empty table, and
                        // DBNull into an empty string, so concat is never null.
                        concat = Convert.ToString(database.ExecuteScalar(command));
                    }

                    // Starts the builder from empty before the resource query is composed.
                    commandText.Clear();
                    commandText.Append("SELECT ResourceId, ");
                    // In SQL Server, LEN ignores trailing spaces, so a separator made only of
                    // spaces counts as empty and just Name is returned. Example: Name 'Alpha',
                    // AlternateName 'A1' and separator ' - ' give 'Alpha - A1'. With AlternateName
                    // NULL or empty the result is just 'Alpha'.
                    commandText.Append("    CASE WHEN LEN(@ConCat) > 0 AND LEN(ISNULL(AlternateName, '')) > 0 ");
                    commandText.Append("    THEN Name + @ConCat + AlternateName ");
                    commandText.Append("    ELSE Name END AS Name ");
                    commandText.Append("FROM Resources WITH (NOLOCK) ");
                    commandText.Append("WHERE ResourceId = @ResourceId");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@ConCat", DbType.String, concat);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, this.ResourceId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                // ResourceId is reloaded from the row, where it equals the input
                                // because the WHERE clause matches on it. Without a row,
                                // ResourceName keeps its default.
                                this.LoadProperty(ResourceIdProperty, dr.GetGuid("ResourceId"));
                                this.LoadProperty(ResourceNameProperty, dr.GetString("Name"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetCostRateToUse:
                    commandText.Append(" SELECT CostRateToUse ");
                    commandText.Append(" FROM BillingOffice b WITH (NOLOCK)  ");
                    // The INNER JOIN from BillingOffice to the opportunity, together with the
                    // Deleted filter, means an opportunity whose office is deleted returns no row,
                    // which leaves CostRateToUse false.
                    commandText.Append(" INNER JOIN Opportunity o WITH (NOLOCK) ON b.BillingOfficeId=o.BillingOfficeId ");
                    commandText.Append(" WHERE o.OpportunityId = @OpportunityId ");
                    commandText.Append("    AND b.Deleted = CAST(0 AS BIT) ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, OpportunityId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                this.LoadProperty(CostRateToUseProperty, dr.GetBoolean("CostRateToUse"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetServicePastValues:
                    commandText.Append("SELECT SUM(OS.EstimatedTime) AS Hours, SUM(OS.BillingAmount) AS Billing, ");
                    commandText.Append("    SUM(OS.CostAmount) AS Cost ");
                    commandText.Append("FROM OpportunityWrkSrvFiscalPeriods OS WITH (NOLOCK) ");
                    commandText.Append("INNER JOIN FiscalPeriod FP WITH (NOLOCK) ON OS.FiscalPeriodId = FP.FiscalPeriodId ");
                    // The date and service filters sit in the INNER JOIN's ON clause, which
                    // filters an inner join exactly as a WHERE clause would. Only periods ending
                    // strictly before @EndDate count. Example: with EndDate set to the first day
                    // of the current period, a period ending the day before is summed and the
                    // current one is not.
                    commandText.Append("AND FP.EndDate < @EndDate AND OS.OpportunityServiceId = @OpportunityServiceId");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@EndDate", DbType.DateTime, EndDate);
                        database.AddInParameter(command, "@OpportunityServiceId", DbType.Guid, OpportunityServiceId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            // SUM over no matching rows still produces one row, with NULL in all
                            // three columns.
                            if (dr.Read())
                            {
                                this.LoadProperty(HoursProperty, dr.GetDecimal("Hours"));
                                this.LoadProperty(BillingAmountProperty, dr.GetDecimal("Billing"));
                                this.LoadProperty(CostAmountProperty, dr.GetDecimal("Cost"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetProductDefaults:
                    // Only ProductUnitCost is wrapped in ISNULL. The category join is an INNER
                    // JOIN, so a product with no matching category returns nothing.
                    commandText.Append("SELECT P.ProductDescription, ISNULL(P.ProductUnitCost,0) AS ProductUnitCost, ");
                    commandText.Append("    P.ProductCurrency ");
                    commandText.Append(" FROM Product P  WITH (NOLOCK) ");
                    commandText.Append("    INNER JOIN ProductCategory PC  WITH (NOLOCK) ");
                    commandText.Append("    ON P.ProductCategoryid = PC.ProductCategoryid ");
                    commandText.Append(" WHERE ProductId = @ProductId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@ProductId", DbType.Guid, ProductId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                this.LoadProperty(ProductDescriptionProperty, dr.GetString("ProductDescription"));
                                this.LoadProperty(ProductUnitCostProperty, dr.GetDecimal("ProductUnitCost"));
                                this.LoadProperty(ProductCurrencyProperty, dr.GetString("ProductCurrency"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetResourceWorkgroup:
                    commandText.Append("SELECT GlobalWorkgroupId, WorkgroupId ");
                    commandText.Append("FROM WorkgroupMember ");
                    // Historical = 0 keeps only current memberships. With several current rows, no
                    // ORDER BY fixes which one is read.
                    commandText.Append("WHERE ResourceId = @ResourceId AND Historical = 0 ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, this.ResourceId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                this.LoadProperty(GlobalWorkgroupIdProperty, dr.GetGuid("GlobalWorkgroupId"));
                                this.LoadProperty(WorkgroupIdProperty, dr.GetGuid("WorkgroupId"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetResourceWorkgroupInfo:
                    commandText.Append("SELECT W.Name, W.AlternateName, W.WorkgroupId  ");
                    commandText.Append("FROM Workgroup W  WITH (NOLOCK) ");
                    commandText.Append("INNER JOIN WorkgroupMember WM  WITH (NOLOCK) ");
                    // The Historical and resource filters are in the join condition, so only
                    // workgroups the resource currently belongs to are returned.
                    commandText.Append("ON WM.WorkgroupId = W.WorkgroupID AND WM.Historical = 0  ");
                    commandText.Append("AND WM.ResourceID = @ResourceId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, this.ResourceId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                this.LoadProperty(WorkgroupIdProperty, dr.GetGuid("WorkgroupId"));
                                this.LoadProperty(WorkgroupNameProperty, dr.GetString("Name"));
                                this.LoadProperty(WorkgroupAltNameProperty, dr.GetString("AlternateName"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.FindExchangeRate:
                    // The whole lookup happens inside the scalar database function
                    // dbo.F_FindInvoiceExchangeRate; this code only supplies its six arguments in
                    // order.
                    commandText.Append("SELECT dbo.F_FindInvoiceExchangeRate(@BillingOfficeId, @GWkgpId, @WkgpId, @ExpenseCurrency, @InvoiceCurrency, @ExpenseDate)");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        // Guid.Empty is replaced by NULL for the billing office only; the two
                        // workgroup ids are passed as they are.
                        if (BillingOfficeId == Guid.Empty)
                        {
                            database.AddInParameter(command, "@BillingOfficeId", DbType.Guid, DBNull.Value);
                        }
                        else
                        {

                            database.AddInParameter(command, "@BillingOfficeId", DbType.Guid, BillingOfficeId);
                        }
                        database.AddInParameter(command, "@GWkgpId", DbType.Guid, GlobalWorkgroupId);
                        database.AddInParameter(command, "@WkgpId", DbType.Guid, WorkgroupId);
                        database.AddInParameter(command, "@ExpenseCurrency", DbType.String, ExpenseCurrency);
                        database.AddInParameter(command, "@InvoiceCurrency", DbType.String, InvoiceCurrency);
                        database.AddInParameter(command, "@ExpenseDate", DbType.DateTime, ExpenseDate);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(ExchangeRateProperty, dr.GetDecimal(0));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetProductDefaultPrice:
                    commandText.Append("SELECT ISNULL(Price,0) AS Price FROM ProductCurrency  WITH (NOLOCK) ");
                    // UPPER is applied to the stored Code only, so @Code must already be upper
                    // case to match.
                    commandText.Append("WHERE ProductID = @ProductID AND UPPER(Code) = @Code ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@ProductID", DbType.Guid, ProductId);
                        database.AddInParameter(command, "@Code", DbType.String, ProductCurrency);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                this.LoadProperty(ProductPriceProperty, dr.GetDecimal("Price"));
                            }
                        }
                    }
                    break;

                #endregion

                #region ServicesFixedFees

                case OpportunityCommandType.DeleteServicesFixedFees:
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_DeleteTmpServicesFixedFees"))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, OpportunityId);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ResourceId);
                        database.AddInParameter(command, "DeleteService", DbType.Boolean, this.DeleteServices);
                        database.AddInParameter(command, "DeleteFixedFee", DbType.Boolean, this.DeleteFixedFees);
                        database.AddOutParameter(command, "@ServicesLocked", DbType.Boolean, 10);

                        database.ExecuteNonQuery(command);
                        // The lock flag is read after ExecuteNonQuery; a NULL output would make
                        // Convert.ToBoolean throw.
                        this.bServiceLocked = Convert.ToBoolean(database.GetParameterValue(command, "ServicesLocked"));
                    }
                    break;

                #endregion

                #region Expenses

                case OpportunityCommandType.IsOppExpensesExistsInTmp:
                    commandText.Append("SELECT OpportunityExpensesId ");
                    commandText.Append("FROM OpportunityWrkExpenses WITH (NOLOCK) ");
                    commandText.Append("WHERE OpportunityExpensesId = @OpportunityExpensesId");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityExpensesId", DbType.Guid, OpportunityExpensesId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            // Any row means the id is present in OpportunityWrkExpenses.
                            if (dr.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsExpensesExists:
                    commandText.Append("SELECT OpportunityExpensesId ");
                    commandText.Append("FROM OpportunityExpenses WITH (NOLOCK) ");
                    commandText.Append("WHERE OpportunityExpensesId = @OpportunityExpensesId");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityExpensesId", DbType.Guid, OpportunityExpensesId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsDateInFiscalPeriods:
                    commandText.Append("SELECT Top 1 FiscalPeriodId FROM FiscalPeriod WITH (NOLOCK) ");
                    commandText.Append("WHERE BillingOfficeId = @BillingOfficeId and Deleted = CAST(0 AS BIT) ");
                    // The period must start on or before StartDate and end on or after EndDate.
                    // Example: for a period from day 1 to day 31, the range day 5 to day 10 gives
                    // true. The range day 25 to day 35 crosses into the next period, so no single
                    // row qualifies and the answer is false.
                    commandText.Append("AND StartDate<=@StartDate AND EndDate>= @EndDate ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@BillingOfficeId", DbType.Guid, BillingOfficeId);
                        database.AddInParameter(command, "@StartDate", DbType.DateTime, StartDate);
                        database.AddInParameter(command, "@EndDate", DbType.DateTime, EndDate);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetUserAction:
                    commandText.Append("SELECT UserAction ");
                    commandText.Append("FROM dbo.OpportunityWrkExpenses WITH (NOLOCK) ");
                    commandText.Append("WHERE opportunityId=@opportunityId");
                    // All three ids must match; ResourceId is compared with the UserResourceId
                    // column.
                    commandText.Append("   AND OpportunityExpensesId=@OpportunityExpensesId and UserResourceId=@UserResourceId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@opportunityId", DbType.Guid, OpportunityId);
                        database.AddInParameter(command, "@OpportunityExpensesId", DbType.Guid, OpportunityExpensesId);
                        database.AddInParameter(command, "@UserResourceId", DbType.Guid, ResourceId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(UserActionProperty, dr.GetString("UserAction"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetResourceInfo:
                    commandText.Append("SELECT Name, AlternateName ");
                    commandText.Append("FROM Resources WITH (NOLOCK) ");
                    commandText.Append("WHERE ResourceId = @ResourceId");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ResourceId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(ResourceNameProperty, dr.GetString("Name"));
                                LoadProperty(ResourceAltNameProperty, dr.GetString("AlternateName"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.CheckSaleRepWorkgroupAccess:
                    commandText.Append("SELECT WorkgroupId FROM WorkgroupMember WITH (NOLOCK) ");
                    commandText.Append("WHERE ResourceId = @salesRepId AND Historical = 0 ");
                    // dbo.FT_AccessCheckWorkgroup is called with ResourceId and the constant 1.
                    // The check passes when any current workgroup of the sales rep is in that
                    // function's result.
                    commandText.Append("AND WorkgroupId IN (SELECT WorkgroupId FROM dbo.FT_AccessCheckWorkgroup(@ResourceId, 1))");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@salesRepId", DbType.Guid, SalesRepId);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ResourceId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.CheckCustomerAllowEngagement:
                    commandText.Append("SELECT AllowEngagement FROM Customer  WITH (NOLOCK) ");
                    commandText.Append("WHERE CustomerId = @CustomerId  ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@CustomerId", DbType.Guid, CustomerId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                // GetBoolean(0) reads AllowEngagement by position; with no
                                // customer row the answer is false.
                                LoadProperty(bReturnProperty, dr.GetBoolean(0));
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsBillingOfficeDeleted:
                    commandText.Append(" Select BO.BillingOfficeId ");
                    commandText.Append(" From BillingOffice BO WITH (NOLOCK) ");
                    commandText.Append(" Where BO.BillingOfficeId = @BillingOfficeId And BO.Deleted = 0x0 ");
                    commandText.Append(" Order By Description ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@BillingOfficeId", DbType.Guid, BillingOfficeId);
                        using (CPSafeDataReader data = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            // Mapping is inverted: finding an office that is not deleted means it
                            // is not deleted, so bReturn is false.
                            if (data.Read())
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsBillingOfficeInactiveOrDeleted:
                    commandText.Append(" SELECT BillingOfficeId, Deleted, Active FROM BillingOffice  WITH (NOLOCK) ");
                    // A row comes back only when the office is deleted or inactive, so any row
                    // means true.
                    commandText.Append(" WHERE BillingOfficeId = @BillingOfficeId AND (Deleted = CAST(1 AS BIT) OR Active = CAST(0 AS BIT) )");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@BillingOfficeId", DbType.Guid, BillingOfficeId);
                        using (CPSafeDataReader data = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (data.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsAssociatedToFiscalYear:
                    commandText.Append(" SELECT FiscalYearId ");
                    commandText.Append(" FROM OpportunityFiscalPeriods WITH (NOLOCK) ");
                    commandText.Append(" WHERE OpportunityId = @OpportunityId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, OpportunityId);
                        using (CPSafeDataReader data = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            // Only the first row is checked. A NULL or Guid.Empty FiscalYearId
                            // there answers false even if a later row has a real id.
                            Boolean blnReturn = false;
                            if (data.Read())
                            {
                                if (!data.IsDBNull(0))
                                {
                                    if (!data.GetGuid(0).Equals(Guid.Empty))
                                    {
                                        blnReturn = true;
                                    }
                                }
                            }
                            LoadProperty(bReturnProperty, blnReturn);
                        }
                    }
                    break;

                case OpportunityCommandType.PopulateOpportunityTmpFiscalPeriods:
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_InsertTmpFiscalPeriods"))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, this.OpportunityId);
                        database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, this.FPBillingOfficeId);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, this.ResourceId);
                        database.AddInParameter(command, "@bExternal", DbType.Boolean, this.ExternalClient);
                        // The five outputs are declared before execution and read by name
                        // afterwards; a NULL in any of them would make its Convert call throw.
                        database.AddOutParameter(command, "@ServicesCount", DbType.Int32, 10);
                        database.AddOutParameter(command, "@FixedFeesCount", DbType.Int32, 10);
                        database.AddOutParameter(command, "@ProductsCount", DbType.Int32, 10);
                        database.AddOutParameter(command, "@ExpensesCount", DbType.Int32, 10);
                        database.AddOutParameter(command, "@PastFPValueExist", DbType.Boolean, 1);

                        database.ExecuteNonQuery(command);
                        this.ServiceCount = Convert.ToInt32(database.GetParameterValue(command, "ServicesCount"));
                        this.FixedFeesCount = Convert.ToInt32(database.GetParameterValue(command, "FixedFeesCount"));
                        this.ProductsCount = Convert.ToInt32(database.GetParameterValue(command, "ProductsCount"));
                        this.ExpensesCount = Convert.ToInt32(database.GetParameterValue(command, "ExpensesCount"));
                        // The Boolean output is converted to an int, giving 1 for true and 0 for
                        // false.
                        this.iPastFPExists = Convert.ToInt32(database.GetParameterValue(command, "PastFPValueExist"));
                    }
                    break;

                case OpportunityCommandType.IsAssociatedToFixedFee:
                    commandText.Append("SELECT top 1 1 ");
                    commandText.Append("FROM OpportunityWrkServices WITH (NOLOCK) ");
                    // Same test as IsFixedFeeAssociatedToService, narrowed to one opportunity.
                    // FixedFee=1 is the same bit test written without a CAST.
                    commandText.Append("WHERE FixedFeeId=@FixedFeeId AND FixedFee=1 ");
                    commandText.Append("AND RowNum!=-1 and OpportunityId=@OpportunityId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@FixedFeeId", DbType.Guid, OpportunityFixedFeeId);
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, OpportunityId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsExpenseCategoryType:
                    commandText.Append("SELECT top 1 1 ");
                    commandText.Append("FROM ExpenseType WITH (NOLOCK) ");
                    commandText.Append("WHERE CategoryId=@CategoryId ");
                    commandText.Append("AND ExpenseTypeId=@ExpenseTypeId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@CategoryId", DbType.Guid, CategoryId);
                        database.AddInParameter(command, "@ExpenseTypeId", DbType.Guid, ExpenseTypeId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsOpportunityExpenseId:
                    commandText.Append("SELECT top 1 1 ");
                    commandText.Append("FROM OpportunityExpenses WITH (NOLOCK) ");
                    commandText.Append("WHERE OpportunityExpensesId=@OpportunityExpensesId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityExpensesId", DbType.Guid, OpportunityExpensesId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetExpenseCategoryByType:
                    commandText.Append("SELECT CategoryId ");
                    commandText.Append("FROM ExpenseType WITH (NOLOCK) ");
                    commandText.Append("WHERE ExpenseTypeId=@ExpenseTypeId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@ExpenseTypeId", DbType.Guid, ExpenseTypeId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(CategoryIdProperty, dr.GetGuid("CategoryId"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetExpenseTypeDefaultValues:
                    commandText.Append("SELECT ISNULL(UnitCost,0) AS UnitCost, ISNULL(Quantity,0) AS Quantity  ");
                    commandText.Append("FROM ExpenseType  WITH (NOLOCK) ");
                    commandText.Append("WHERE ExpenseTypeId = @ExpenseTypeId ");
                    // ORDER BY only matters if several rows share the ExpenseTypeId; then the
                    // first one by Description is read.
                    commandText.Append("ORDER BY Description ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@ExpenseTypeId", DbType.Guid, ExpenseTypeId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(UnitCostProperty, dr.GetDecimal("UnitCost"));
                                LoadProperty(QuantityProperty, dr.GetDecimal("Quantity"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsServiceExists:
                    commandText.Append("SELECT ServicesId ");
                    commandText.Append("FROM OpportunityServices WITH (NOLOCK) ");
                    commandText.Append("WHERE ServicesId = @ServicesId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@ServicesId", DbType.Guid, OpportunityServiceId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsOppServiceExists:
                    commandText.Append("SELECT TOP 1 1 ");
                    commandText.Append("FROM OpportunityServices WITH (NOLOCK) ");
                    commandText.Append("WHERE OpportunityId = @OpportunityId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, OpportunityId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            // Stored as a 0 or 1 count in ServiceCount; bReturn is not touched by
                            // this command.
                            if (dr.Read())
                                ServiceCount = 1;
                            else
                                ServiceCount = 0;
                        }
                    }
                    break;

                case OpportunityCommandType.IsProductExists:
                    commandText.Append("SELECT 1 ");
                    commandText.Append("FROM OpportunityDetails WITH (NOLOCK) ");
                    commandText.Append("WHERE DetailId = @DetailId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@DetailId", DbType.Guid, DetailId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.IsProductAvailable:
                    commandText.Append("SELECT ProductId FROM Product ");
                    commandText.Append("       WHERE ProductId = @ProductId ");
                    commandText.Append("       AND ((ProductOpenDate IS NULL AND ProductCloseDate IS NULL) ");
                    // Each date is compared at day granularity with DATEDIFF(DAY, GETDATE(),
                    // date). A value of 0 or more means the close date is today or later; 0 or
                    // less means the open date is today or earlier. The four branches cover no
                    // dates, only a close date, only an open date, and both. Example: opened 3
                    // days ago and closing in 5 days gives -3 and 5, so the product is available;
                    // closed yesterday gives -1, so it is not.
                    commandText.Append("             OR (ProductOpenDate IS NULL AND DATEDIFF(DAY, GETDATE(), ProductCloseDate) >= 0) ");
                    commandText.Append("             OR (ProductCloseDate IS NULL AND DATEDIFF(DAY, GETDATE(), ProductOpenDate) <= 0) ");
                    commandText.Append("             OR (ProductOpenDate IS NOT NULL AND ProductCloseDate IS NOT NULL ");
                    commandText.Append("                 AND DATEDIFF(DAY, GETDATE(), ProductOpenDate) <= 0 ");
                    commandText.Append("                 AND DATEDIFF(DAY, GETDATE(), ProductCloseDate) >= 0)) ");
                    // The product must also be not deleted and flagged ShowOnOpp. Failing any
                    // condition returns no row and bReturn false.
                    commandText.Append("       AND DELETED = 0 And ShowOnOpp = 1");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@ProductId", DbType.Guid, ProductId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(bReturnProperty, true);
                            }
                            else
                            {
                                LoadProperty(bReturnProperty, false);
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.ApplyEffectiveDateRates:
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_ApplyEffectiveDateRates"))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, OpportunityId);
                        database.AddInParameter(command, "@OpportunityServiceId", DbType.Guid, OpportunityServiceId);
                        database.AddInParameter(command, "@BillingType", DbType.String, BillingType);
                        // CategoryId carries the cost center and ExpenseCurrency the billing
                        // currency here, as stored by the factory.
                        database.AddInParameter(command, "@CostCenterId", DbType.Guid, CategoryId);
                        database.AddInParameter(command, "@BillingOfficeId", DbType.Guid, BillingOfficeId);
                        database.AddInParameter(command, "@BillingCurrency", DbType.String, ExpenseCurrency);
                        database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, FPBillingOfficeId);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ResourceId);
                        database.AddInParameter(command, "@EditPast", DbType.Boolean, bEditPastPeriods);
                        database.ExecuteNonQuery(command);
                        bReturn = true;
                    }
                    break;

                case OpportunityCommandType.GetTmpServiceTotals:
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "OPP_GetTmpServiceTotals"))
                    {
                        database.AddInParameter(command, "@OpportunityServiceId", DbType.Guid, OpportunityServiceId);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ResourceId);
                        database.AddInParameter(command, "@StaffingWorkgroupId", DbType.Guid, WorkgroupId);
                        database.AddInParameter(command, "@ModifiedFiscalPeriodId", DbType.Guid, FiscalPeriodId);
                        // BillingAmount is read here as the conversion factor, before the reader
                        // below overwrites it with the computed billing amount.
                        database.AddInParameter(command, "@ConversionToDay", DbType.Decimal, BillingAmount);
                        database.AddInParameter(command, "@StartDate", DbType.DateTime, StartDate);
                        database.AddInParameter(command, "@EndDate", DbType.DateTime, EndDate);
                        database.AddInParameter(command, "@BillingType", DbType.String, BillingType);
                        database.AddInParameter(command, "@UnitUsed", DbType.String, UserAction);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                // Values are assigned only when the procedure returns a row.
                                // Otherwise BillingAmount keeps the conversion factor that was
                                // sent.
                                Hours = dr.GetDecimal("EstimatedTime");
                                HoursDisplay = dr.GetDecimal("EstimatedTimeDisplay");
                                NumberOfWorkDays = dr.GetInt32("WorkingDays");
                                BillingAmount = dr.GetDecimal("BillingAmount");
                                CostAmount = dr.GetDecimal("CostAmount");
                            }
                        }
                    }
                    break;

                #endregion

                #region OverrideOppServices

                #region hasContact

                case OpportunityCommandType.hasContact:
                    commandText.Append(" SELECT co.ContactId, co.Prefix, isnull(co.Name,'') FullName, co.Title,   ");
                    commandText.Append(" co.Suffix, co.Email1, co.BusinessPhone, co.ContactType, ct.Description, co.AvailableToAll, co.CreatedBy,     ");
                    commandText.Append(" f.Accessible as ContAccess  ");
                    commandText.Append(" FROM Contact co  WITH (NOLOCK)   ");
                    commandText.Append(" INNER JOIN Opportunity o  WITH (NOLOCK) ON co.ContactId=o.PrimaryContactId   ");
                    // CROSS APPLY keeps the contact row only when the access function yields a row
                    // for the resource and the contact's customer. Its Accessible value is carried
                    // along as ContAccess.
                    commandText.Append(" CROSS APPLY FT_AccessCheckResourceToCustomer(@ResourceId ,co.CustomerId) f    ");
                    commandText.Append(" LEFT OUTER JOIN ContactType ct WITH (NOLOCK) ON ct.Code = co.ContactType ");
                    commandText.Append(" WHERE o.OpportunityId = @OpportunityId  ");
                    commandText.Append(" AND co.Deleted=0  ");
                    commandText.Append(" ORDER BY isnull(co.Name,''), co.Suffix ");

                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, OpportunityId);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ResourceId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            // Any returned row sets bReturn true; with none it keeps its initial
                            // false.
                            if (dr.Read())
                            {
                                LoadProperty(OpportunityCommand.bReturnProperty, true);
                            }
                        }
                    }
                    break;

                #endregion

                #region hasEngagements

                case OpportunityCommandType.hasRelatedEngagement:
                    commandText.Append(" SELECT e.EngagementId, e.Name, e.alternateName, e.Description, e.CreatedBy ");
                    commandText.Append("       ,r.Name as ResourceName, r.AlternateName ");
                    commandText.Append("FROM Engagement  e WITH (NOLOCK) ");
                    commandText.Append("LEFT OUTER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = e.CreatedBy ");
                    commandText.Append("CROSS APPLY FT_AccessCheckResourceToEngagement(@ResourceId ,EngagementId) f  ");
                    commandText.Append("WHERE opportunityId = @opportunityId  AND e.deleted = CAST(0 AS BIT)  ");
                    // Engagements count only when they are not deleted and the access function
                    // marks them Accessible for the resource.
                    commandText.Append("   AND f.Accessible = CAST(1 AS BIT)  ");
                    commandText.Append("ORDER BY Name ");

                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, OpportunityId);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ResourceId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(OpportunityCommand.bReturnProperty, true);
                            }
                        }
                    }
                    break;

                #endregion

                #region hasRelatedProject

                case OpportunityCommandType.hasRelatedProject:
                    commandText.Append("SELECT p.projectId, p.Name Name, p.Description, p.CreatedBy, r.Name ResourceName ");
                    commandText.Append("   FROM project p WITH (NOLOCK) ");
                    commandText.Append("   LEFT OUTER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = p.CreatedBy ");
                    // No access function is applied, so any project that is not deleted and is
                    // linked to the opportunity sets bReturn.
                    commandText.Append("   WHERE opportunityId=@opportunityId AND p.deleted = CAST(0 AS BIT) ");
                    commandText.Append("   ORDER BY Name");

                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, OpportunityId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(OpportunityCommand.bReturnProperty, true);
                            }
                        }
                    }
                    break;

                #endregion

                #region Customer

                case OpportunityCommandType.GetCustomerId:
                    commandText.Append("SELECT  UserDefinedCustomerId ");
                    commandText.Append("FROM    Customer WITH (NOLOCK) ");
                    commandText.Append("WHERE   CustomerId = @CustomerId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@CustomerId", DbType.Guid, CustomerId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                // The user-defined id text goes into Description, not into
                                // CustomerId, which keeps the Guid.
                                LoadProperty(OpportunityCommand.DescriptionProperty, dr.GetString("UserDefinedCustomerId"));
                            }
                        }
                    }
                    break;

                case OpportunityCommandType.GetCustomerName:
                    commandText.Append("SELECT  Name ");
                    commandText.Append("FROM    Customer WITH (NOLOCK) ");
                    commandText.Append("WHERE   CustomerId = @CustomerId ");
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
                    {
                        database.AddInParameter(command, "@CustomerId", DbType.Guid, CustomerId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (dr.Read())
                            {
                                LoadProperty(OpportunityCommand.DescriptionProperty, dr.GetString("Name"));
                            }
                        }
                    }
                    break;

                #endregion

                #region Opp_MassChange

                case OpportunityCommandType.GetItemsCountWithAllocation:
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_HasAllocations"))
                    {
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, this.ReadProperty(OpportunityIdProperty));
                        using (CPSafeDataReader data = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (data.Read())
                            {
                                // Nullable reads keep NULL counts as null, so callers can tell an
                                // absent count from 0.
                                this.LoadProperty(FFNumProperty, data.GetNullableInt32("FFNum"));
                                this.LoadProperty(ENumProperty, data.GetNullableInt32("ENum"));
                                this.LoadProperty(SNumProperty, data.GetNullableInt32("SNum"));
                                this.LoadProperty(PNumProperty, data.GetNullableInt32("PNum"));
                                this.LoadProperty(BillingTypeProperty, data.GetString("BillingType"));
                            }
                        }
                    }
                    break;

                #endregion

                #region Opp_EstMassChange

                case OpportunityCommandType.OverrideWrkFiscalPeriods:
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_OverrideWrkSrvFiscalPeriods"))
                    {
                        database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, this.ReadProperty(FPBillingOfficeIdProperty));
                        database.AddInParameter(command, "@OpportunityServiceId", DbType.Guid, this.ReadProperty(OpportunityServiceIdProperty));
                        database.AddInParameter(command, "@StaffingWorkgroupId", DbType.Guid, this.ReadProperty(WorkgroupIdProperty));
                        database.AddInParameter(command, "@XML", DbType.String, this.ReadProperty(XMLProperty));
                        using (CPSafeDataReader data = new CPSafeDataReader(database.ExecuteReader(command)))
                        {
                            if (data.Read())
                            {
                                // Only the first row is read, and the five column reads follow the
                                // constructor's parameter order.
                                this.OverrideErrorsResult = new OverrideErrorsResultObject(
                                    data.GetBoolean("TotalEffortError"),
                                    data.GetBoolean("BillingRateError"),
                                    data.GetBoolean("CostRateError"),
                                    data.GetBoolean("DiscountError"),
                                    data.GetBoolean("FiscalPeriodCountError"));
                            }
                            // The reader is closed explicitly before the using block disposes it.
                            data.Close();
                        }
                    }
                    break;

                #endregion

                #endregion

            }
        }
        #endregion

    }
}
