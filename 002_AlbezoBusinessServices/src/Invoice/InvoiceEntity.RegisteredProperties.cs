/*
 * Declares the CSLA property metadata for the invoice business object. Each public static field
 * registers one managed property by pointing a lambda at the matching instance property, and CSLA
 * reads the property name from that lambda once, when the class's static fields are initialised.
 * CSLA keys every managed value by its PropertyInfo, so reads and writes made through GetProperty,
 * SetProperty or LoadProperty with these fields all share the same registration. The first group
 * covers scalar invoice data: identifiers, dates, status, money totals, tax and contract-limit
 * values, and behaviour flags. The second group covers child collections and the record lock,
 * which the framework treats as child objects of the invoice.
 */
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Locking;
using Csla;
using Albezo.WebApi.Models;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Enumerations;


namespace Albezo.BusinessServices.Invoice
{
    public partial class InvoiceEntity : CPBusinessBase<InvoiceEntity>, IMetadata
    {
        #region Business Properties

        #region CPRowID

        /// <summary>
        /// RegisterProperty takes the property name from the member named in the lambda and returns
        /// one PropertyInfo that every InvoiceEntity instance shares. The per-instance value lives
        /// in each object's field manager, not in this static field. The lambda returns object, so
        /// the compiler does not check that long matches the declared type of CPRowID. A type
        /// change on the property must therefore be repeated here by hand.
        /// </summary>
        public static readonly PropertyInfo<long> CPRowIDProperty =
            RegisterProperty<long>(p => p.CPRowID);
        #endregion

        #region CustomerID

        /// <summary>
        /// CustomerID, like the other IdentityField&lt;Guid&gt; registrations, stores the wrapper
        /// rather than a bare Guid. Code reading it through this field gets an
        /// IdentityField&lt;Guid&gt;, unlike InvoiceID, MainEngagementId and MainContactId, which
        /// are registered as plain Guid.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CustomerIDProperty =
            RegisterProperty<IdentityField<Guid>>(p => p.CustomerID);
        #endregion

        #region EngagementID

        public static readonly PropertyInfo<IdentityField<Guid>> EngagementIDProperty =
            RegisterProperty<IdentityField<Guid>>(p => p.EngagementID);
        #endregion

        #region BillingOfficeID

        public static readonly PropertyInfo<IdentityField<Guid>> BillingOfficeIDProperty =
            RegisterProperty<IdentityField<Guid>>(p => p.BillingOfficeID);
        #endregion

        #region InvoiceID

        /// <summary>
        /// No default value is passed to RegisterProperty, so an unset InvoiceID reads as
        /// default(Guid), which is Guid.Empty and never null.
        /// </summary>
        public static readonly PropertyInfo<Guid> InvoiceIDProperty =
            RegisterProperty<Guid>(p => p.InvoiceID);
        #endregion

        #region InvoiceFormatId

        public static readonly PropertyInfo<IdentityField<Guid>> InvoiceFormatIdProperty =
            RegisterProperty<IdentityField<Guid>>(p => p.InvoiceFormatId);
        #endregion

        #region DisplayInvoiceID

        /// <summary>
        /// DisplayInvoiceID is registered separately from InvoiceID and as a string, so its text
        /// can differ from the Guid's own formatting. Nothing here links the two values.
        /// </summary>
        public static readonly PropertyInfo<string> DisplayInvoiceIDProperty =
            RegisterProperty<string>(p => p.DisplayInvoiceID);
        #endregion

        #region Description

        public static readonly PropertyInfo<string> DescriptionProperty =
            RegisterProperty<string>(p => p.Description);
        #endregion

        #region Updates

        public static readonly PropertyInfo<string> UpdatesProperty =
            RegisterProperty<string>(p => p.Updates);
        #endregion

        #region HistoryInDetails

        public static readonly PropertyInfo<string> HistoryInDetailsProperty =
            RegisterProperty<string>(p => p.HistoryInDetails);
        #endregion

        #region Status

        /// <summary>
        /// Status wraps a string, not an enumeration, so the registration itself places no
        /// restriction on which status values can be stored. StatusChangeDate, StatusChangedBy and
        /// StatusChangeReason are independent properties and are not updated by anything in this
        /// registration.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> StatusProperty =
            RegisterProperty<IdentityField<string>>(p => p.Status);
        #endregion

        #region StatusChangeDate

        /// <summary>
        /// SmartDate is a CSLA struct that can hold an empty date as well as real ones. An unset
        /// StatusChangeDate is therefore an empty SmartDate, never null, and the same holds for
        /// every SmartDate field here.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> StatusChangeDateProperty =
            RegisterProperty<SmartDate>(p => p.StatusChangeDate);
        #endregion

        #region StatusChangedBy

        /// <summary>
        /// The inner Guid? lets the wrapper carry a null user id. CreatedBy differs because it
        /// wraps a non-nullable Guid, while UpdatedBy and PrintedBy follow this nullable pattern.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> StatusChangedByProperty =
            RegisterProperty<IdentityField<Guid?>>(p => p.StatusChangedBy);
        #endregion

        #region InvoiceDate

        public static readonly PropertyInfo<SmartDate> InvoiceDateProperty =
            RegisterProperty<SmartDate>(p => p.InvoiceDate);
        #endregion

        #region InvoiceCurrency

        /// <summary>
        /// InvoiceCurrency is a wrapped string, and ExchangeApplied below is a bare string rather
        /// than a decimal. Any arithmetic with the applied exchange value needs a parse first.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> InvoiceCurrencyProperty =
            RegisterProperty<IdentityField<string>>(p => p.InvoiceCurrency);
        #endregion

        #region ExchangeApplied

        public static readonly PropertyInfo<string> ExchangeAppliedProperty =
            RegisterProperty<string>(p => p.ExchangeApplied);
        #endregion

        #region TimeTotal

        /// <summary>
        /// The totals use decimal, which keeps base-ten amounts such as 0.10 exact where double
        /// would not. The registrations enforce no relation between a total, its WO counterpart and
        /// its Adj adjustment.
        /// </summary>
        public static readonly PropertyInfo<decimal> TimeTotalProperty =
            RegisterProperty<decimal>(p => p.TimeTotal);
        #endregion

        #region WOTimeTotal

        public static readonly PropertyInfo<decimal> WOTimeTotalProperty =
            RegisterProperty<decimal>(p => p.WOTimeTotal);
        #endregion

        #region TimeTotalAdj

        public static readonly PropertyInfo<decimal> TimeTotalAdjProperty =
            RegisterProperty<decimal>(p => p.TimeTotalAdj);
        #endregion

        #region ExpenseTotal

        public static readonly PropertyInfo<decimal> ExpenseTotalProperty =
            RegisterProperty<decimal>(p => p.ExpenseTotal);
        #endregion

        #region WOExpenseTotal

        public static readonly PropertyInfo<decimal> WOExpenseTotalProperty =
            RegisterProperty<decimal>(p => p.WOExpenseTotal);
        #endregion

        #region ExpenseTotalAdj

        public static readonly PropertyInfo<decimal> ExpenseTotalAdjProperty =
            RegisterProperty<decimal>(p => p.ExpenseTotalAdj);
        #endregion

        #region FixedFeeTotal

        public static readonly PropertyInfo<decimal> FixedFeeTotalProperty =
            RegisterProperty<decimal>(p => p.FixedFeeTotal);
        #endregion

        #region AdditionalItemsTotal

        public static readonly PropertyInfo<decimal> AdditionalItemsTotalProperty =
            RegisterProperty<decimal>(p => p.AdditionalItemsTotal);
        #endregion

        #region AdditionalItemsAdj

        public static readonly PropertyInfo<decimal> AdditionalItemsAdjProperty =
            RegisterProperty<decimal>(p => p.AdditionalItemsAdj);
        #endregion

        #region TotalAdj

        /// <summary>
        /// TotalAdj and InvoiceTotal are stored values, not values computed here. For example, a
        /// TimeTotal of 100 and an ExpenseTotal of 20 do not make InvoiceTotal 120 by themselves;
        /// InvoiceTotal holds whatever was last set or loaded.
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalAdjProperty =
            RegisterProperty<decimal>(p => p.TotalAdj);
        #endregion

        #region InvoiceTotal

        public static readonly PropertyInfo<decimal> InvoiceTotalProperty =
            RegisterProperty<decimal>(p => p.InvoiceTotal);
        #endregion

        #region Paid

        /// <summary>
        /// Paid, like every bool registration in this class, reads as false until it is set or
        /// loaded, because no default value is supplied.
        /// </summary>
        public static readonly PropertyInfo<bool> PaidProperty =
            RegisterProperty<bool>(p => p.Paid);
        #endregion

        #region StatusChangeReason

        public static readonly PropertyInfo<string> StatusChangeReasonProperty =
            RegisterProperty<string>(p => p.StatusChangeReason);
        #endregion

        #region UseAddress

        /// <summary>
        /// UseAddress is an int rather than a bool, so it can hold more than two choices. An unset
        /// value reads as 0.
        /// </summary>
        public static readonly PropertyInfo<int> UseAddressProperty =
            RegisterProperty<int>(p => p.UseAddress);
        #endregion

        #region SupportTotal

        public static readonly PropertyInfo<decimal> SupportTotalProperty =
            RegisterProperty<decimal>(p => p.SupportTotal);
        #endregion

        #region WOSupportTotal

        public static readonly PropertyInfo<decimal> WOSupportTotalProperty =
            RegisterProperty<decimal>(p => p.WOSupportTotal);
        #endregion

        #region SupportTotalAdj

        public static readonly PropertyInfo<decimal> SupportTotalAdjProperty =
            RegisterProperty<decimal>(p => p.SupportTotalAdj);
        #endregion

        #region ProductTotal

        public static readonly PropertyInfo<decimal> ProductTotalProperty =
            RegisterProperty<decimal>(p => p.ProductTotal);
        #endregion

        #region WOProductTotal

        public static readonly PropertyInfo<decimal> WOProductTotalProperty =
            RegisterProperty<decimal>(p => p.WOProductTotal);
        #endregion

        #region CreatedOn

        public static readonly PropertyInfo<SmartDate> CreatedOnProperty =
            RegisterProperty<SmartDate>(p => p.CreatedOn);
        #endregion

        #region CreatedBy

        /// <summary>
        /// CreatedBy wraps a non-nullable Guid, so an unset creator is a wrapper around Guid.Empty
        /// rather than around null.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty =
            RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        #endregion

        #region UpdatedOn

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty =
            RegisterProperty<SmartDate>(p => p.UpdatedOn);
        #endregion

        #region UpdatedBy

        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty =
            RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        #endregion

        #region Deleted

        /// <summary>
        /// Deleted is an ordinary data flag stored like any other property. It is separate from
        /// CSLA's own IsDeleted state, which MarkDeleted sets.
        /// </summary>
        public static readonly PropertyInfo<bool> DeletedProperty =
            RegisterProperty<bool>(p => p.Deleted);
        #endregion

        #region IncludeOvertime

        public static readonly PropertyInfo<bool> IncludeOvertimeProperty =
            RegisterProperty<bool>(p => p.IncludeOvertime);
        #endregion

        #region OvertimePercentage

        /// <summary>
        /// OvertimePercentage is stored apart from IncludeOvertime. Nothing here zeroes or ignores
        /// the percentage when the flag is false.
        /// </summary>
        public static readonly PropertyInfo<decimal> OvertimePercentageProperty =
            RegisterProperty<decimal>(p => p.OvertimePercentage);
        #endregion

        #region ProjectBillingContact

        public static readonly PropertyInfo<bool> ProjectBillingContactProperty =
            RegisterProperty<bool>(p => p.ProjectBillingContact);
        #endregion

        #region WorkPerformedFor

        public static readonly PropertyInfo<IdentityField<Guid>> WorkPerformedForProperty =
            RegisterProperty<IdentityField<Guid>>(p => p.WorkPerformedFor);
        #endregion

        #region BillingContactId

        public static readonly PropertyInfo<IdentityField<Guid>> BillingContactIdProperty =
            RegisterProperty<IdentityField<Guid>>(p => p.BillingContactId);
        #endregion

        #region OldTax

        public static readonly PropertyInfo<bool> OldTaxProperty =
            RegisterProperty<bool>(p => p.OldTax);
        #endregion

        #region HtmlText

        public static readonly PropertyInfo<string> HtmlTextProperty =
            RegisterProperty<string>(p => p.HtmlText);
        #endregion

        #region Language

        public static readonly PropertyInfo<string> LanguageProperty =
            RegisterProperty<string>(p => p.Language);
        #endregion

        #region TaxExempt

        public static readonly PropertyInfo<bool> TaxExemptProperty =
            RegisterProperty<bool>(p => p.TaxExempt);
        #endregion

        #region SplitBillingPercent

        public static readonly PropertyInfo<decimal> SplitBillingPercentProperty =
            RegisterProperty<decimal>(p => p.SplitBillingPercent);
        #endregion

        #region PaymentDueDate

        /// <summary>
        /// PaymentDueDate and InvoicePostingDate are SmartDates with no link to InvoiceDate or
        /// DueDateCalc in these registrations.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> PaymentDueDateProperty =
            RegisterProperty<SmartDate>(p => p.PaymentDueDate);
        #endregion

        #region InvoicePostingDate

        public static readonly PropertyInfo<SmartDate> InvoicePostingDateProperty =
            RegisterProperty<SmartDate>(p => p.InvoicePostingDate);
        #endregion

        #region RemitToAddress

        public static readonly PropertyInfo<IdentityField<Guid>> RemitToAddressProperty =
            RegisterProperty<IdentityField<Guid>>(p => p.RemitToAddress);
        #endregion

        #region TaxOnRecordDate

        public static readonly PropertyInfo<bool> TaxOnRecordDateProperty =
            RegisterProperty<bool>(p => p.TaxOnRecordDate);
        #endregion

        #region TaxTotal

        public static readonly PropertyInfo<decimal> TaxTotalProperty =
            RegisterProperty<decimal>(p => p.TaxTotal);
        #endregion

        #region BillingType (Fee Computation Method)
        /// <summary>
        /// BillingType is a wrapped string, while ExpenseBillingType below is a bare string. Code
        /// comparing the fee method and the expense method therefore handles two different types.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> BillingTypeProperty = RegisterProperty<IdentityField<string>>(c => c.BillingType);
        #endregion

        #region ExpensePercentage (Expense Percentage)
        public static readonly PropertyInfo<decimal> ExpensePercentageProperty = RegisterProperty<decimal>(c => c.ExpensePercentage);
        #endregion

        #region ExpenseBillingType (Expense Computation Method)
        public static readonly PropertyInfo<string> ExpenseBillingTypeProperty = RegisterProperty<string>(c => c.ExpenseBillingType);
        #endregion

        #region MaximumAmount (Maximum amount)
        /// <summary>
        /// The nullable decimal lets "no maximum" (null) be told apart from a maximum of 0, and an
        /// unset value reads as null. InvoiceMaximum is a separate bool and is not tied to this
        /// value here.
        /// </summary>
        public static readonly PropertyInfo<decimal?> MaximumAmountProperty = RegisterProperty<decimal?>(c => c.MaximumAmount);
        #endregion

        #region InvoiceMaximum (Invoice Maximum)
        public static readonly PropertyInfo<bool> InvoiceMaximumProperty = RegisterProperty<bool>(c => c.InvoiceMaximum);
        #endregion

        #region FedAudit
        public static readonly PropertyInfo<bool> FedAuditProperty = RegisterProperty<bool>(c => c.FedAudit);
        #endregion

        #region PreventTaxChanges
        public static readonly PropertyInfo<bool> PreventTaxChangesProperty = RegisterProperty<bool>(c => c.PreventTaxChanges);
        #endregion

        #region OtherBillingInformation (Other Billing Information)
        public static readonly PropertyInfo<string> OtherBillingInformationProperty = RegisterProperty<string>(c => c.OtherBillingInformation);
        #endregion

        #region PaymentsTerms (Payment Terms)
        public static readonly PropertyInfo<string> PaymentsTermsProperty = RegisterProperty<string>(c => c.PaymentsTerms);
        #endregion

        #region DueDateCalc
        /// <summary>
        /// DueDateCalc is a plain int that reads as 0 when unset. The registration does not
        /// restrict its range.
        /// </summary>
        public static readonly PropertyInfo<int> DueDateCalcProperty = RegisterProperty<int>(c => c.DueDateCalc);
        #endregion

        #region PreventInvoiceDateChanges
        public static readonly PropertyInfo<bool> PreventInvoiceDateChangesProperty = RegisterProperty<bool>(c => c.PreventInvoiceDateChanges);
        #endregion

        #region PreventInvoiceModifications
        public static readonly PropertyInfo<bool> PreventInvoiceModificationsProperty = RegisterProperty<bool>(c => c.PreventInvoiceModifications);
        #endregion
        #region AdditionalItem
        public static readonly PropertyInfo<bool> AdditionalItemProperty = RegisterProperty<bool>(c => c.AdditionalItem);
        #endregion
        #region PreventPaymentDueDateChange
        public static readonly PropertyInfo<bool> PreventPaymentDueDateChangeProperty = RegisterProperty<bool>(c => c.PreventPaymentDueDateChange);
        #endregion

        #region PreventInvoiceDistribution (Prevent invoice distribution)
        public static readonly PropertyInfo<bool> PreventInvoiceDistributionProperty = RegisterProperty<bool>(c => c.PreventInvoiceDistribution);
        #endregion

        #region PreventWriteUps (Prevent Write Ups)
        public static readonly PropertyInfo<bool> PreventWriteUpsProperty = RegisterProperty<bool>(c => c.PreventWriteUps);
        #endregion

        #region MainEngagementId
        /// <summary>
        /// MainEngagementId is a bare Guid while EngagementID is an IdentityField&lt;Guid&gt;.
        /// Comparing the two needs the inner value of the wrapper, not the wrapper itself.
        /// </summary>
        public static readonly PropertyInfo<Guid> MainEngagementIdProperty = RegisterProperty<Guid>(c => c.MainEngagementId);
        #endregion

        #region SplitBilling
        public static readonly PropertyInfo<bool> SplitBillingProperty = RegisterProperty<bool>(c => c.SplitBilling);
        #endregion

        #region MainContactId
        /// <summary>
        /// MainContactId is a bare Guid, unlike BillingContactId and WorkPerformedFor, which are
        /// wrapped.
        /// </summary>
        public static readonly PropertyInfo<Guid> MainContactIdProperty = RegisterProperty<Guid>(c => c.MainContactId);
        #endregion

        #region PrintDate (Print date)
        /// <summary>
        /// PrintDate reads as an empty SmartDate when unset. PrintedBy, below, wraps a nullable
        /// Guid, so both can express "not printed" without a sentinel value.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> PrintDateProperty =
            RegisterProperty<SmartDate>(p => p.PrintDate);
        #endregion

        #region PrintedBy (Printed by)
        public static readonly PropertyInfo<IdentityField<Guid?>> PrintedByProperty =
            RegisterProperty<IdentityField<Guid?>>(p => p.PrintedBy);
        #endregion

        #region SubmitComments
        public static readonly PropertyInfo<string> SubmitCommentsProperty = RegisterProperty<string>(p => p.SubmitComments);
        #endregion
        #region UseBODailyConversion
        public static readonly PropertyInfo<bool> UseBODailyConversionProperty = RegisterProperty<bool>(c => c.UseBODailyConversion);
        #endregion

        #region GroupByProjectResourceAndRate
        public static readonly PropertyInfo<bool> GroupByProjectResourceAndRateProperty = RegisterProperty<bool>(c => c.GroupByProjectResourceAndRate);
        #endregion

        #region UseExpenseReportCurrency
        public static readonly PropertyInfo<bool> UseExpenseReportCurrencyProperty = RegisterProperty<bool>(c => c.UseExpenseReportCurrency);
        #endregion

        #region TaxOnSum
        public static readonly PropertyInfo<bool> TaxOnSumProperty = RegisterProperty<bool>(c => c.TaxOnSum);
        #endregion

        #region TaxableAmount
        /// <summary>
        /// TaxableAmount is stored separately from TaxTotal and the tax child lists. The
        /// registrations do not keep these amounts consistent with each other.
        /// </summary>
        public static readonly PropertyInfo<decimal> TaxableAmountProperty =
           RegisterProperty<decimal>(p => p.TaxableAmount);
        #endregion

        #region AllowPostingDateChangeOnNonDraftInv
        public static readonly PropertyInfo<bool> AllowPostingDateChangeOnNonDraftInvProperty = RegisterProperty<bool>(c => c.AllowPostingDateChangeOnNonDraftInv);
        #endregion
        #region AllowItemsDescriptionChange
        public static readonly PropertyInfo<bool> AllowItemsDescriptionChangeProperty = RegisterProperty<bool>(c => c.AllowItemsDescriptionChange);
        #endregion
        #region ContractLimitAllItemsAmount
        /// <summary>
        /// Every ContractLimit value from here through ContractLimitAdditionalItemsAmount is
        /// registered as a string, not a number. Amounts, efforts and quantities arrive as text, so
        /// any arithmetic or comparison on them needs parsing first, including handling for empty
        /// text and the parsing culture.
        /// </summary>
        public static readonly PropertyInfo<string> ContractLimitAllItemsAmountProperty = RegisterProperty<string>(p => p.ContractLimitAllItemsAmount);
        #endregion
        #region ContractLimitTimeAmount
        public static readonly PropertyInfo<string> ContractLimitTimeAmountProperty = RegisterProperty<string>(p => p.ContractLimitTimeAmount);
        #endregion
        #region ContractLimitTimeEffort
        public static readonly PropertyInfo<string> ContractLimitTimeEffortProperty = RegisterProperty<string>(p => p.ContractLimitTimeEffort);
        #endregion
        #region ContractLimitRequestTimeAmount
        public static readonly PropertyInfo<string> ContractLimitRequestTimeAmountProperty = RegisterProperty<string>(p => p.ContractLimitRequestTimeAmount);
        #endregion
        #region ContractLimitRequestTimeEffort
        public static readonly PropertyInfo<string> ContractLimitRequestTimeEffortProperty = RegisterProperty<string>(p => p.ContractLimitRequestTimeEffort);
        #endregion
        #region ContractLimitProductAmount
        public static readonly PropertyInfo<string> ContractLimitProductAmountProperty = RegisterProperty<string>(p => p.ContractLimitProductAmount);
        #endregion
        #region ContractLimitProductQuantity
        public static readonly PropertyInfo<string> ContractLimitProductQuantityProperty = RegisterProperty<string>(p => p.ContractLimitProductQuantity);
        #endregion
        #region ContractLimitExpenseAmount
        public static readonly PropertyInfo<string> ContractLimitExpenseAmountProperty = RegisterProperty<string>(p => p.ContractLimitExpenseAmount);
        #endregion
        #region ContractLimitExpenseQuantity
        public static readonly PropertyInfo<string> ContractLimitExpenseQuantityProperty = RegisterProperty<string>(p => p.ContractLimitExpenseQuantity);
        #endregion
        #region ContractLimitFixedFeeAmount
        public static readonly PropertyInfo<string> ContractLimitFixedFeeAmountProperty = RegisterProperty<string>(p => p.ContractLimitFixedFeeAmount);
        #endregion
        #region ContractLimitAdditionalItemsAmount
        public static readonly PropertyInfo<string> ContractLimitAdditionalItemsAmountProperty = RegisterProperty<string>(p => p.ContractLimitAdditionalItemsAmount);
        #endregion
        #region SelectTimeWithFixedFee
        public static readonly PropertyInfo<bool> SelectTimeWithFixedFeeProperty = RegisterProperty<bool>(c => c.SelectTimeWithFixedFee);
        #endregion
        #region InvoiceLanguage
        /// <summary>
        /// This field's name starts with a lower-case letter, but it registers InvoiceLanguage.
        /// Code elsewhere must refer to it as invoiceLanguageProperty. It is separate from the bare
        /// string Language property above.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> invoiceLanguageProperty = RegisterProperty<IdentityField<string>>(p => p.InvoiceLanguage);
        #endregion
        #region SaveTimeXML
        /// <summary>
        /// SaveTimeXML, SaveRequestTimeXML and SaveExpenseXML are plain strings. The registration
        /// neither parses nor checks them as XML, so any text set on them is stored as given.
        /// </summary>
        public static readonly PropertyInfo<string> SaveTimeXMLProperty =
           RegisterProperty<string>(p => p.SaveTimeXML);
        #endregion

        #region SaveRequestTimeXML
        public static readonly PropertyInfo<string> SaveRequestTimeXMLProperty =
           RegisterProperty<string>(p => p.SaveRequestTimeXML);
        #endregion
        #region SaveExpenseXML
        public static readonly PropertyInfo<string> SaveExpenseXMLProperty =
           RegisterProperty<string>(p => p.SaveExpenseXML);
        #endregion
        #endregion
        #region Child Lists

        #region Fixed Fees

        /// <summary>
        /// In CSLA, an editable business object held in a registered property is managed as a child
        /// by the field manager. Its changes count toward the invoice's IsDirty, its validity
        /// toward IsValid, and it is saved and serialised with the parent. Being a reference type
        /// with no default, an unset list reads as null until it is created or loaded.
        /// </summary>
        public static readonly PropertyInfo<InvoicedFixedFeeEntityList> FixedFeesProperty =
            RegisterProperty<InvoicedFixedFeeEntityList>(c => c.FixedFees);
        #endregion
        #region Tax Schedule

        public static readonly PropertyInfo<InvoiceTaxScheduleEntityList> TaxScheduleProperty =
            RegisterProperty<InvoiceTaxScheduleEntityList>(c => c.TaxSchedule);
        #endregion
        #region Taxes

        public static readonly PropertyInfo<InvoiceTaxEntityList> TaxesProperty =
            RegisterProperty<InvoiceTaxEntityList>(c => c.Taxes);
        #endregion
        #region Times

        public static readonly PropertyInfo<InvoicedTimeEntityList> TimesProperty =
            RegisterProperty<InvoicedTimeEntityList>(c => c.Times);
        #endregion
        #region Request Times

        public static readonly PropertyInfo<InvoicedRequestTimeEntityList> RequestTimesProperty =
            RegisterProperty<InvoicedRequestTimeEntityList>(c => c.RequestTimes);
        #endregion
        #region Expenses

        public static readonly PropertyInfo<InvoicedExpensesEntityList> ExpensesProperty =
            RegisterProperty<InvoicedExpensesEntityList>(c => c.Expenses);
        #endregion

        #region Products

        public static readonly PropertyInfo<InvoicedProductEntityList> ProductsProperty =
            RegisterProperty<InvoicedProductEntityList>(c => c.Products);
        #endregion

        #region Additional Items

        public static readonly PropertyInfo<AdditionalItemsEntityList> AdditionalItemsProperty =
            RegisterProperty<AdditionalItemsEntityList>(c => c.AdditionalItems);
        #endregion
        #region History

        /// <summary>
        /// History and Audit are registered the same way as the editable lists above. Whether they
        /// join dirty and validity tracking depends on whether their list types implement CSLA's
        /// editable interfaces.
        /// </summary>
        public static readonly PropertyInfo<InvoiceHistoryInfoList> HistoryProperty =
            RegisterProperty<InvoiceHistoryInfoList>(c => c.History);
        #endregion
        #region Audit

        public static readonly PropertyInfo<InvoiceAuditInfoList> AuditProperty =
            RegisterProperty<InvoiceAuditInfoList>(c => c.Audit);
        #endregion
        #region Distributions

        public static readonly PropertyInfo<InvoiceDistributionEntityList> DistributionsProperty =
            RegisterProperty<InvoiceDistributionEntityList>(c => c.Distributions);
        #endregion

        #region RecordLock
        /// <summary>
        /// The record lock is held in a managed property like the child lists, so it is serialised
        /// together with the invoice. Its type comes from the Locking namespace imported at the
        /// top.
        /// </summary>
        public static readonly PropertyInfo<RecordLockEntity> RecordLockProperty =
            RegisterProperty<RecordLockEntity>(p => p.RecordLock);
        #endregion
        #endregion
        
    }

}
