/*
 * Fills an InvoiceEntity from the current row of a CPSafeDataReader by copying each column into
 * its registered Csla property through LoadProperty. LoadProperty sets the stored value without
 * raising change notification or running the business rules that a normal property setter would.
 * The caller opens the reader and positions it on a row before calling Fetch, which reads exactly
 * that one row and never advances the reader. Every column name used here has to appear in the
 * result set, including the display-name columns that accompany each identity and code field.
 */
using System.Text;
using Csla;
using Csla.Serialization;
using Csla.Data;
using System.ComponentModel.DataAnnotations;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla.Rules;
using System.Data.Common;
using Csla.Rules.CommonRules;

namespace Albezo.BusinessServices.Invoice
{
    public partial class InvoiceEntity : CPBusinessBase<InvoiceEntity>, IMetadata
    {
        /// <summary>
        /// Reads the row that the reader is currently positioned on. Because Fetch never calls
        /// Read, a caller loading several invoices must advance the reader and create a fresh
        /// entity for each row. The property values are not checked against each other here, so the
        /// row's values are taken as they are.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(CPRowIDProperty, reader.GetInt64("CPRowID"));
            // Identity fields combine an ID column with one or two name columns into a single
            // property value. For example, CustomerID is paired with CustomerName and
            // CustomerAlternateName, so the query must return all three.
            LoadProperty(CustomerIDProperty, reader.GetIdentityField("CustomerID", "CustomerName", "CustomerAlternateName"));
            LoadProperty(EngagementIDProperty, reader.GetIdentityField("EngagementID", "EngagementName", "EngagementAlternateName"));
            // MainEngagementID is read as a bare Guid, separate from the EngagementID identity
            // field above, so the two values come from different columns and can differ.
            LoadProperty(MainEngagementIdProperty, reader.GetGuid("MainEngagementID"));
            LoadProperty(BillingOfficeIDProperty, reader.GetIdentityField("BillingOfficeID", "BillingOfficeName"));
            LoadProperty(InvoiceIDProperty, reader.GetGuid("InvoiceID"));
            LoadProperty(InvoiceFormatIdProperty, reader.GetIdentityField("InvoiceFormatId", "InvoiceFormatName"));
            LoadProperty(DisplayInvoiceIDProperty, reader.GetString("DisplayInvoiceID"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            // Code fields pair a code column with its description column, here Status with
            // StatusDescription. The same pattern is used for InvoiceCurrency and BillingType.
            LoadProperty(StatusProperty, reader.GetCodeField("Status", "StatusDescription"));
            // Dates are read as Csla SmartDate values rather than DateTime, which is the same for
            // every date column in this method.
            LoadProperty(StatusChangeDateProperty, reader.GetSmartDate("StatusChangeDate"));
            // StatusChangedBy, UpdatedBy and PrintedBy use GetNullableIdentityField, while
            // CreatedBy and the other identity fields use GetIdentityField. Each property's
            // declared type must match what its reader method returns.
            LoadProperty(StatusChangedByProperty, reader.GetNullableIdentityField("StatusChangedBy", "StatusChangedByName", "StatusChangedByAlternateName"));
            LoadProperty(InvoiceDateProperty, reader.GetSmartDate("InvoiceDate"));
            LoadProperty(InvoiceCurrencyProperty, reader.GetCodeField("InvoiceCurrency", "CurrencyDescription"));
            LoadProperty(ExchangeAppliedProperty, reader.GetString("ExchangeApplied"));
            // The time, expense, fixed fee, additional item, support and product totals are loaded
            // as stored. They are not recomputed here, so InvoiceTotal reflects the database value
            // rather than a sum of these columns.
            LoadProperty(TimeTotalProperty, reader.GetDecimal("TimeTotal"));
            LoadProperty(WOTimeTotalProperty, reader.GetDecimal("WOTimeTotal"));
            LoadProperty(TimeTotalAdjProperty, reader.GetDecimal("TimeTotalAdj"));
            LoadProperty(ExpenseTotalProperty, reader.GetDecimal("ExpenseTotal"));
            LoadProperty(WOExpenseTotalProperty, reader.GetDecimal("WOExpenseTotal"));
            LoadProperty(ExpenseTotalAdjProperty, reader.GetDecimal("ExpenseTotalAdj"));
            LoadProperty(FixedFeeTotalProperty, reader.GetDecimal("FixedFeeTotal"));
            LoadProperty(AdditionalItemsTotalProperty, reader.GetDecimal("AdditionalItemsTotal"));
            LoadProperty(AdditionalItemsAdjProperty, reader.GetDecimal("AdditionalItemsAdj"));
            LoadProperty(TotalAdjProperty, reader.GetDecimal("TotalAdj"));
            LoadProperty(InvoiceTotalProperty, reader.GetDecimal("InvoiceTotal"));
            // Paid is copied as a flag only; no payment amounts are read in this method.
            LoadProperty(PaidProperty, reader.GetBoolean("Paid"));
            LoadProperty(StatusChangeReasonProperty, reader.GetString("StatusChangeReason"));
            LoadProperty(UseAddressProperty, reader.GetInt32("UseAddress"));
            LoadProperty(SupportTotalProperty, reader.GetDecimal("SupportTotal"));
            LoadProperty(WOSupportTotalProperty, reader.GetDecimal("WOSupportTotal"));
            LoadProperty(SupportTotalAdjProperty, reader.GetDecimal("SupportTotalAdj"));
            LoadProperty(ProductTotalProperty, reader.GetDecimal("ProductTotal"));
            LoadProperty(WOProductTotalProperty, reader.GetDecimal("WOProductTotal"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
            LoadProperty(IncludeOvertimeProperty, reader.GetBoolean("IncludeOvertime"));
            // OvertimePercentage is loaded next to IncludeOvertime, and neither is checked against
            // the other, so a percentage can be present while the flag is false.
            LoadProperty(OvertimePercentageProperty, reader.GetDecimal("OvertimePercentage"));
            LoadProperty(ProjectBillingContactProperty, reader.GetBoolean("ProjectBillingContact"));
            LoadProperty(WorkPerformedForProperty, reader.GetIdentityField("WorkPerformedFor", "WorkPerformedForName", "WorkPerformedForAlternateName"));
            LoadProperty(BillingContactIdProperty, reader.GetIdentityField("BillingContactId", "BillingContactName"));
            LoadProperty(OldTaxProperty, reader.GetBoolean("OldTax"));
            LoadProperty(HtmlTextProperty, reader.GetString("HtmlText"));
            LoadProperty(LanguageProperty, reader.GetString("Language"));
            LoadProperty(TaxExemptProperty, reader.GetBoolean("TaxExempt"));
            // SplitBillingPercent is read here, while the SplitBilling flag is read further down;
            // both come from the same row regardless of their order.
            LoadProperty(SplitBillingPercentProperty, reader.GetDecimal("SplitBillingPercent"));
            LoadProperty(PaymentDueDateProperty, reader.GetSmartDate("PaymentDueDate"));
            LoadProperty(InvoicePostingDateProperty, reader.GetSmartDate("InvoicePostingDate"));
            LoadProperty(RemitToAddressProperty, reader.GetIdentityField("RemitToAddress", "RemitToAddressName"));
            LoadProperty(TaxOnRecordDateProperty, reader.GetBoolean("TaxOnRecordDate"));
            LoadProperty(BillingTypeProperty, reader.GetCodeField("BillingType", "BillingTypeDescription"));
            LoadProperty(TaxTotalProperty, reader.GetDecimal("TaxTotal"));
            // The property is named ExpensePercentage but the column is ExpPercentage. Renaming
            // either side has to keep this mapping in step.
            LoadProperty(ExpensePercentageProperty, reader.GetDecimal("ExpPercentage"));
            LoadProperty(ExpenseBillingTypeProperty, reader.GetString("ExpenseBillingType"));
            LoadProperty(InvoiceMaximumProperty, reader.GetBoolean("InvoiceMaximum"));
            // MaximumAmount is a nullable decimal and is independent of the InvoiceMaximum flag
            // loaded just above, so the flag and the amount can disagree.
            LoadProperty(MaximumAmountProperty, reader.GetNullableDecimal("MaximumAmount"));
            LoadProperty(FedAuditProperty, reader.GetBoolean("FedAudit"));
            LoadProperty(PreventTaxChangesProperty, reader.GetBoolean("PreventTaxChanges"));
            // The PaymentsTerms property reads the PaymentTerms column; the names differ by one
            // letter.
            LoadProperty(PaymentsTermsProperty, reader.GetString("PaymentTerms"));
            LoadProperty(DueDateCalcProperty, reader.GetInt32("DueDateCalc"));
            LoadProperty(SplitBillingProperty, reader.GetBoolean("SplitBilling"));
            LoadProperty(PreventInvoiceDateChangesProperty, reader.GetBoolean("PreventInvoiceDateChanges"));
            LoadProperty(PreventInvoiceModificationsProperty, reader.GetBoolean("PreventInvoiceModifications"));
            LoadProperty(AdditionalItemProperty, reader.GetBoolean("AdditionalItem"));
            LoadProperty(PreventPaymentDueDateChangeProperty, reader.GetBoolean("PreventPaymentDueDateChange"));
            LoadProperty(PreventInvoiceDistributionProperty, reader.GetBoolean("PreventInvoiceDistribution"));
            LoadProperty(PreventWriteUpsProperty, reader.GetBoolean("PreventWriteUps"));
            // MainContactIdProperty is read from the column MainContact as a Guid, not through an
            // identity field, so no contact name is loaded with it.
            LoadProperty(MainContactIdProperty, reader.GetGuid("MainContact"));
            LoadProperty(PrintDateProperty, reader.GetSmartDate("PrintDate"));
            LoadProperty(PrintedByProperty, reader.GetNullableIdentityField("PrintedBy", "PrintedByName"));
            LoadProperty(UseBODailyConversionProperty, reader.GetBoolean("UseBODailyConversion"));
            LoadProperty(GroupByProjectResourceAndRateProperty, reader.GetBoolean("GroupByProjectResourceAndRate"));
            LoadProperty(TaxOnSumProperty, reader.GetBoolean("TaxOnSum"));
            LoadProperty(AllowItemsDescriptionChangeProperty, reader.GetBoolean("AllowItemsDescriptionChange"));
            LoadProperty(UseExpenseReportCurrencyProperty, reader.GetBoolean("UseExpenseReportCurrency"));
            LoadProperty(TaxableAmountProperty, reader.GetDecimal("TaxableAmount"));
            // The shortened property name maps to the full column
            // AllowPostingDateChangeOnNonDraftInvoice.
            LoadProperty(AllowPostingDateChangeOnNonDraftInvProperty, reader.GetBoolean("AllowPostingDateChangeOnNonDraftInvoice"));
            LoadProperty(OtherBillingInformationProperty, reader.GetString("OtherBillingInformation"));
            LoadProperty(SelectTimeWithFixedFeeProperty, reader.GetBoolean("SelectTimeWithFixedFee"));
            // Unlike the other identity fields, this one is built directly from two string
            // columns. The language code from InvoiceLanguage is the first argument and
            // InvoiceLanguageDescription is the second. This property is separate from the
            // Language string loaded earlier.
            LoadProperty(invoiceLanguageProperty, new IdentityField<string>(reader.GetString("InvoiceLanguage"), reader.GetString("InvoiceLanguageDescription")));
            // Every contract limit value in this block is loaded as a string, not a decimal. Any
            // code that uses them as amounts or quantities must parse them first.
            LoadProperty(ContractLimitAllItemsAmountProperty, reader.GetString("ContractLimitAllItemsAmount"));
            LoadProperty(ContractLimitTimeAmountProperty, reader.GetString("ContractLimitTimeAmount"));
            LoadProperty(ContractLimitTimeEffortProperty, reader.GetString("ContractLimitTimeEffort"));
            LoadProperty(ContractLimitRequestTimeAmountProperty, reader.GetString("ContractLimitRequestTimeAmount"));
            LoadProperty(ContractLimitRequestTimeEffortProperty, reader.GetString("ContractLimitRequestTimeEffort"));
            LoadProperty(ContractLimitProductAmountProperty, reader.GetString("ContractLimitProductAmount"));
            LoadProperty(ContractLimitProductQuantityProperty, reader.GetString("ContractLimitProductQuantity"));
            LoadProperty(ContractLimitExpenseAmountProperty, reader.GetString("ContractLimitExpenseAmount"));
            LoadProperty(ContractLimitExpenseQuantityProperty, reader.GetString("ContractLimitExpenseQuantity"));
            LoadProperty(ContractLimitFixedFeeAmountProperty, reader.GetString("ContractLimitFixedFeeAmount"));
            LoadProperty(ContractLimitAdditionalItemsAmountProperty, reader.GetString("ContractLimitAdditionalItemsAmount"));
        }
    }
}
