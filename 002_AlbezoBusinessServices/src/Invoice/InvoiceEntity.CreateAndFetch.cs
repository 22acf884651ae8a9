/*
 * Creates, loads and validates an invoice business object through the CSLA data portal. The static
 * factory methods send creation, fetch and deletion to the portal. Creation fills in either fixed
 * blank-invoice values or defaults returned for an engagement. Fetch reads the stored procedure's
 * result sets, in a fixed order, into the invoice header and its child lists. Both create and
 * fetch finish by setting up property tracking and running every registered rule. When either the
 * invoice date or the payment due date changes, PropertyHasChanged re-checks the other one.
 */
using System;
using Csla;
using Csla.Rules;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Shared.CommandObjects;
using Albezo.CommonServices.BO.Rules;


namespace Albezo.BusinessServices.Invoice
{
    #region CSLA Generator S2.1.0
    #region Class Definition
    public partial class InvoiceEntity : CPBusinessBase<InvoiceEntity>, IMetadata
    {
        #region [R]ules
        /// <summary>
        /// Registers this invoice's validation rules from two independent sources. Metadata-driven
        /// rules are added only when metaData is non-null. The fixed rule set below is added only
        /// when pc is non-null, so a null pc leaves the entity with only the metadata rules, or
        /// with none. Captions for the rule messages are looked up by key through the page content
        /// list.
        /// </summary>
        private void AddRules(Albezo.CommonServices.BO.Globalization.PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {

            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }

            if (pc != null)
            {
                // Caption lookups that pass a second argument hand the resolved singular "Invoice"
                // or related title to GetPageContentValue along with the key, so the same key can
                // produce entity-specific text.
                BusinessRules.AddRule(new DateRequiredRule(InvoiceDateProperty, pc.GetPageContentValue("71667", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description)));
                BusinessRules.AddRule(new GuidRequiredRule(CustomerIDProperty, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Customer").Description, "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(EngagementIDProperty, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description, "60055", -9));
                BusinessRules.AddRule(new StringRequiredRule(DisplayInvoiceIDProperty, pc.GetPageContentValue("98168", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description)));
                BusinessRules.AddRule(new StringMaxLengthRule(DisplayInvoiceIDProperty, pc.GetPageContentValue("98168", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description), 255));
                BusinessRules.AddRule(new StringMaxLengthRule(StatusChangeReasonProperty, pc.GetPageContentValue("71668"), 255));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateSpecialCharRule(DisplayInvoiceIDProperty, pc.GetPageContentValue("98168", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description), "96211", -1));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateSpecialCharRule(DescriptionProperty, pc.GetPageContentValue("98166"), "96211", -1));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateSpecialCharRule(UpdatesProperty, pc.GetPageContentValue("71669"), "96211", -1));
                // These rules pass empty strings for both message arguments, so any text they
                // report comes from the rule classes themselves rather than from page content.
                BusinessRules.AddRule(new ValidateInvoiceDateRule(InvoiceDateProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateInvoicePostingDateRule(InvoicePostingDateProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateDeleteRule(DeletedProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(TimeTotalProperty, "97833", -99999999999999999999.99m, 99999999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(TimeTotalAdjProperty, "97834", -99999999999999999999.99m, 99999999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(WOTimeTotalProperty, "97835", -99999999999999999999.99m, 99999999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(ExpenseTotalProperty, "97836", -99999999999999999999.99m, 99999999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(ExpenseTotalAdjProperty, "97837", -99999999999999999999.99m, 99999999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(WOExpenseTotalProperty, "97838", -99999999999999999999.99m, 99999999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(FixedFeeTotalProperty, "97839", -99999999999999999.99m, 99999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(SupportTotalProperty, "97840", -99999999999999999999.99m, 99999999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(SupportTotalAdjProperty, "97841", -99999999999999999999.99m, 99999999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(WOSupportTotalProperty, "97842", -99999999999999999999.99m, 99999999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(ProductTotalProperty, "97843", -99999999999999999999.99m, 99999999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(WOProductTotalProperty, "97844", -99999999999999999999.99m, 99999999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(AdditionalItemsTotalProperty, "97845", -99999999999999999999.99m, 99999999999999999.99m, -392));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(AdditionalItemsAdjProperty, "97846", -99999999999999999.99m, 99999999999999999.99m, -392));
                // The invoice total gets the widest range, 22 integer digits plus two decimals.
                // This still fits within the range of the .NET decimal type.
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.ValidateDecimalValueRule(InvoiceTotalProperty, "97830", -9999999999999999999999.99m, 9999999999999999999999.99m, -392));
                // The CanXBeModified rules are attached to the editable description and adjustment
                // fields. Whether the user may change each of those fields is decided by rule
                // classes, not by property setters.
                BusinessRules.AddRule(new CanDescriptionBeModified(DescriptionProperty, pc.GetPageContentValue("98166"), String.Empty, -1));
                BusinessRules.AddRule(new CanTimeAdjustmentBeModified(TimeTotalAdjProperty, pc.GetPageContentValue("71670"), String.Empty, -1));
                BusinessRules.AddRule(new CanExpenseAdjustmentBeModified(ExpenseTotalAdjProperty, pc.GetPageContentValue("71671"), String.Empty, -1));
                BusinessRules.AddRule(new CanSupportAdjustmentBeModified(SupportTotalAdjProperty, pc.GetPageContentValue("71673"), String.Empty, -1));
                BusinessRules.AddRule(new CanAdditionalItemsAdjustmentBeModified(AdditionalItemsAdjProperty, pc.GetPageContentValue("71674"), String.Empty, -1));
                BusinessRules.AddRule(new ValidatePaymentDueDate(PaymentDueDateProperty, pc.GetPageContentValue("71675"), String.Empty, -1));
                BusinessRules.AddRule(new ValidateInvoiceNumber(DisplayInvoiceIDProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateExchangeApplied(ExchangeAppliedProperty, pc.GetPageContentValue("71676"), String.Empty, -1));
                BusinessRules.AddRule(new ValidateInvoiceDate(InvoiceDateProperty, pc.GetPageContentValue("71667", GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description), String.Empty, -1));
                BusinessRules.AddRule(new ValidateInvoiceFormat(InvoiceFormatIdProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateRemitToAddress(RemitToAddressProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateInvoicePostingDate(InvoicePostingDateProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateUseAddress(UseAddressProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateUpdates(UpdatesProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateTimeTotal(TimeTotalProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateWriteOffTimeTotal(WOTimeTotalProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateExpenseTotal(ExpenseTotalProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateWriteOffExpenseTotal(WOExpenseTotalProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateProductTotal(ProductTotalProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateWriteOffProductTotal(WOProductTotalProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateSupportTotal(SupportTotalProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateWriteOffSupportTotal(WOSupportTotalProperty, String.Empty, String.Empty, -1));
                BusinessRules.AddRule(new ValidateFixedFeeTotal(FixedFeeTotalProperty, String.Empty, String.Empty, -1));
                // A null primary property makes this an object-level rule in CSLA. It is not tied
                // to one field, so it runs on a full CheckRules() call rather than on a single
                // property's check.
                BusinessRules.AddRule(new ValidateTaxOnSumAndContractLimits(null, String.Empty, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description, -1));
                BusinessRules.AddRule(new ValidateAdditionalItems(AdditionalItemsProperty, String.Empty, String.Empty, -1));
            }
        }
        #endregion

        /// <summary>
        /// The base call runs first, so the changed property's own rules and change notification
        /// happen before the cross-check. The cases match on property names as plain strings, so
        /// renaming either date property without updating these strings silently drops the
        /// cross-check.
        /// </summary>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            base.PropertyHasChanged(property);
            switch (property.Name)
            {
                // Changing InvoiceDate re-runs the rules on PaymentDueDate, and the PaymentDueDate
                // case does the reverse. Any due-date rule that compares against the invoice date
                // then updates its broken state without the user editing the due date itself.
                case ("InvoiceDate"):
                    //' check the payment due date rule too
                    BusinessRules.CheckRules(PaymentDueDateProperty);
                    break;
                case ("PaymentDueDate"):
                    BusinessRules.CheckRules(InvoiceDateProperty);
                    break;
            }
        }

        #region Constructors
        public InvoiceEntity()
        {
            //// Disable IEditableObject [Undo/Cancel] functionality
            DisableIEditableObject = true;
        }
        #endregion

        #region Factory Methods
        /// <summary>
        /// Guid.Empty as engagementId selects the blank-invoice path in DataPortal_Create. Any
        /// other value selects the path that loads that engagement's billing defaults.
        /// </summary>
        public static InvoiceEntity NewInvoice(Guid engagementId)
        {
            return DataPortal.Create<InvoiceEntity>(new SingleCriteria<InvoiceEntity, Guid>(engagementId));
        }

        /// <summary>
        /// getCollections is forwarded both to the stored procedure and to the reader logic. It
        /// decides whether time, request time and expense lists are read, and that happens only for
        /// draft invoices.
        /// </summary>
        public static InvoiceEntity GetInvoice(Guid id, bool getCollections)
        {
            return DataPortal.Fetch<InvoiceEntity>(new CriteriaGetInvoice(id, getCollections));
        }

        /// <summary>
        /// The id travels in a SingleCriteria, so delete handling receives it as criteria.Value,
        /// the same way create receives the engagement id.
        /// </summary>
        public static void DeleteInvoice(Guid id)
        {
            DataPortal.Delete<InvoiceEntity>(new SingleCriteria<InvoiceEntity, Guid>(id));
        }
        #endregion

        #region Data Access
        #region Create
        /// <summary>
        /// Creates empty child lists only for a new invoice. Fetch passes false, so a fetched
        /// invoice's lists are set only by the result sets it actually reads. Any list that is not
        /// read keeps whatever its property held before.
        /// </summary>
        protected void InitializeLists(bool bNew)
        {
            if (bNew)
            {
                LoadProperty<InvoicedFixedFeeEntityList>(FixedFeesProperty, InvoicedFixedFeeEntityList.NewList());
                LoadProperty<InvoiceTaxScheduleEntityList>(TaxScheduleProperty, InvoiceTaxScheduleEntityList.NewList());
                LoadProperty<InvoiceTaxEntityList>(TaxesProperty, InvoiceTaxEntityList.NewList());
                LoadProperty<InvoicedTimeEntityList>(TimesProperty, InvoicedTimeEntityList.NewList());
                LoadProperty<InvoicedRequestTimeEntityList>(RequestTimesProperty, InvoicedRequestTimeEntityList.NewList());
                LoadProperty<InvoicedExpensesEntityList>(ExpensesProperty, InvoicedExpensesEntityList.NewList());
                LoadProperty<InvoicedProductEntityList>(ProductsProperty, InvoicedProductEntityList.NewList());
                LoadProperty<AdditionalItemsEntityList>(AdditionalItemsProperty, AdditionalItemsEntityList.NewList());
            }
        }

        /// <summary>
        /// RunLocal makes the CSLA data portal run this create method in the calling process
        /// instead of routing it to an application server.
        /// </summary>
        [RunLocal()]
        protected void DataPortal_Create(SingleCriteria<InvoiceEntity, Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists(true);

            // Blank-invoice defaults: a fresh id and status code "D" with an empty description.
            // Exchange applied is set to "DO", all three dates are set to today, and three flags
            // are set to false. No customer, engagement or billing data is set.
            if (criteria.Value == Guid.Empty)
            {
                LoadProperty<Guid>(InvoiceIDProperty, Guid.NewGuid());
                LoadProperty<IdentityField<string>>(StatusProperty, new IdentityField<string>("D", string.Empty));
                LoadProperty<string>(ExchangeAppliedProperty, "DO");
                LoadProperty<SmartDate>(InvoiceDateProperty, DateTime.Today);
                LoadProperty<SmartDate>(InvoicePostingDateProperty, DateTime.Today);
                LoadProperty<SmartDate>(PaymentDueDateProperty, DateTime.Today);
                LoadProperty<bool>(UseExpenseReportCurrencyProperty, false);
                LoadProperty<bool>(AllowPostingDateChangeOnNonDraftInvProperty, false);
                LoadProperty<bool>(AllowItemsDescriptionChangeProperty, false);

            }
            else
            {
                // The default-values command returns one result object for the engagement. The
                // assignments below copy its fields into the invoice.
                InvoiceCommand.GetDefaultValuesForInvoiceResultObject myResult = InvoiceCommand.GetDefaultValuesForInvoice(criteria.Value).GetDefaultValuesForInvoiceResult;

                // The invoice id is generated here at creation time, not taken from the defaults
                // result.
                LoadProperty<Guid>(InvoiceIDProperty, Guid.NewGuid());
                LoadProperty<IdentityField<Guid>>(CustomerIDProperty, myResult.CustomerId);
                LoadProperty<IdentityField<Guid>>(EngagementIDProperty, myResult.EngagementId);
                LoadProperty<IdentityField<Guid>>(BillingOfficeIDProperty, myResult.BillingOfficeId);
                LoadProperty<IdentityField<string>>(InvoiceCurrencyProperty, myResult.BillingCurrency);
                // Every new invoice starts with status code "D". Only the status description comes
                // from the defaults.
                LoadProperty<IdentityField<string>>(StatusProperty, new IdentityField<string>("D", myResult.StatusDescription));
                LoadProperty<IdentityField<Guid>>(InvoiceFormatIdProperty, myResult.InvoiceFormatId);
                LoadProperty<IdentityField<Guid>>(RemitToAddressProperty, myResult.RemitToAddress);
                LoadProperty<IdentityField<Guid>>(WorkPerformedForProperty, myResult.WorkPerformedFor);
                // IncludeOvertime is set to true only when the engagement's overtime percentage is
                // non-zero. For example, 0.15 sets the flag, while 0 leaves it at its default. The
                // percentage itself is always copied on the next line.
                if (myResult.OvertimePercentage != (decimal)0)
                {
                    LoadProperty<bool>(IncludeOvertimeProperty, true);
                }
                LoadProperty<decimal>(OvertimePercentageProperty, myResult.OvertimePercentage);
                LoadProperty<int>(UseAddressProperty, myResult.UseAddress);
                LoadProperty<bool>(TaxExemptProperty, myResult.TaxExempt);
                LoadProperty<bool>(TaxOnRecordDateProperty, myResult.TaxOnRecordDate);
                LoadProperty<string>(DescriptionProperty, myResult.InvoiceComments);
                LoadProperty<decimal>(SplitBillingPercentProperty, myResult.SplitBillingPercentage);
                LoadProperty<IdentityField<string>>(BillingTypeProperty, myResult.BillingType);
                LoadProperty<decimal>(ExpensePercentageProperty, myResult.ExpenseBillingPercentage);
                LoadProperty<string>(ExpenseBillingTypeProperty, myResult.ExpenseBillingType);
                LoadProperty<decimal?>(MaximumAmountProperty, myResult.MaximumAmount);
                LoadProperty<bool>(InvoiceMaximumProperty, myResult.InvoiceMaximum);
                LoadProperty<bool>(FedAuditProperty, myResult.FedAudit);
                LoadProperty<bool>(PreventTaxChangesProperty, myResult.PreventTaxChanges);
                LoadProperty<string>(OtherBillingInformationProperty, myResult.OtherBillingInformation);
                LoadProperty<string>(PaymentsTermsProperty, myResult.PaymentTerms);
                LoadProperty<int>(DueDateCalcProperty, myResult.DueDateCalc);
                LoadProperty<bool>(PreventInvoiceDateChangesProperty, myResult.PreventInvoiceDateChanges);
                LoadProperty<bool>(PreventInvoiceModificationsProperty, myResult.PreventInvoiceModifications);
                LoadProperty<bool>(AdditionalItemProperty, myResult.AdditionalItem);
                LoadProperty<bool>(PreventPaymentDueDateChangeProperty, myResult.PreventPaymentDueDateChange);
                // PreventInvoiceDistribution is always loaded as true for an engagement-based
                // invoice, regardless of the defaults result.
                LoadProperty<bool>(PreventInvoiceDistributionProperty, true);
                LoadProperty<bool>(PreventWriteUpsProperty, myResult.PreventWriteUps);
                LoadProperty<Guid>(MainEngagementIdProperty, myResult.MainEngagementId);
                LoadProperty<bool>(SplitBillingProperty, myResult.SplitBilling);
                LoadProperty<Guid>(MainContactIdProperty, myResult.MainContactId);
                LoadProperty<bool>(ProjectBillingContactProperty, myResult.AllowProjectBillingContact);
                LoadProperty<string>(ExchangeAppliedProperty, "DO");
                LoadProperty<SmartDate>(InvoiceDateProperty, DateTime.Today);
                LoadProperty<SmartDate>(InvoicePostingDateProperty, DateTime.Today);
                // The due date is today plus DueDateCalc days when DueDateCalc is positive. For
                // example, 30 on the 1st gives the 31st. Zero or a negative value gives today's
                // date.
                if (myResult.DueDateCalc > 0)
                {
                    LoadProperty<SmartDate>(PaymentDueDateProperty, DateTime.Today.AddDays(myResult.DueDateCalc));
                }
                else
                {
                    LoadProperty<SmartDate>(PaymentDueDateProperty, DateTime.Today);
                }
                LoadProperty<bool>(UseBODailyConversionProperty, myResult.UseBODailyConversion);
                LoadProperty<bool>(GroupByProjectResourceAndRateProperty, myResult.GroupByProjectResourceAndRate);
                LoadProperty<bool>(TaxOnSumProperty, myResult.TaxOnSum);
                LoadProperty<bool>(AllowItemsDescriptionChangeProperty, myResult.AllowItemsDescriptionChange);
                // These two flags are forced to false, matching the blank-invoice path, rather
                // than taken from the defaults.
                LoadProperty<bool>(UseExpenseReportCurrencyProperty, false);
                LoadProperty<bool>(AllowPostingDateChangeOnNonDraftInvProperty, false);
                LoadProperty<IdentityField<string>>(invoiceLanguageProperty, myResult.InvoiceLanguage);
                LoadProperty<String>(ContractLimitAllItemsAmountProperty, myResult.ContractLimitAllItemsAmount);
                LoadProperty<String>(ContractLimitTimeAmountProperty, myResult.ContractLimitTimeAmount);
                LoadProperty<String>(ContractLimitTimeEffortProperty, myResult.ContractLimitTimeEffort);
                LoadProperty<String>(ContractLimitRequestTimeAmountProperty, myResult.ContractLimitRequestTimeAmount);
                LoadProperty<String>(ContractLimitRequestTimeEffortProperty, myResult.ContractLimitRequestTimeEffort);
                LoadProperty<String>(ContractLimitProductAmountProperty, myResult.ContractLimitProductAmount);
                LoadProperty<String>(ContractLimitProductQuantityProperty, myResult.ContractLimitProductQuantity);
                LoadProperty<String>(ContractLimitExpenseAmountProperty, myResult.ContractLimitExpenseAmount);
                LoadProperty<String>(ContractLimitExpenseQuantityProperty, myResult.ContractLimitExpenseQuantity);
                LoadProperty<String>(ContractLimitFixedFeeAmountProperty, myResult.ContractLimitFixedFeeAmount);
                LoadProperty<String>(ContractLimitAdditionalItemsAmountProperty, myResult.ContractLimitAdditionalItemsAmount);
                LoadProperty<Boolean>(SelectTimeWithFixedFeeProperty, myResult.SelectTimeWithFixedFee);
            }

            // LoadProperty does not run rules, so CheckRules is called explicitly once every value
            // is in place. That way a new invoice shows its broken rules immediately. Both
            // creation paths reach these two calls.
            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }
        #endregion

        #region Fetch
        /// <summary>
        /// Called by the data portal with the criteria built in GetInvoice. It loads the header row
        /// and, for draft invoices, the child lists from one stored procedure call.
        /// </summary>
        private void DataPortal_Fetch(CriteriaGetInvoice criteria)
        {
            InitializeIdentityFields();
            InitializeLists(false);

            SqlDatabase cpdb = CPUtilities.CreateDatabase();
            using (System.Data.Common.DbCommand dbcmd = CPUtilities.GetStoredProcCommand(cpdb, "daInvoice_GetPK"))
            {
                cpdb.AddInParameter(dbcmd, "@InvoiceId", System.Data.DbType.Guid, criteria.InvoiceId);
                // The logged-in user and language are read from the CSLA GlobalContext. A missing
                // key makes ToString throw, and a user value that is not a GUID string makes the
                // Guid constructor throw, before the procedure runs.
                cpdb.AddInParameter(dbcmd, "@LoggedInUserId", System.Data.DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                cpdb.AddInParameter(dbcmd, "@Language", System.Data.DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                cpdb.AddInParameter(dbcmd, "@GetCollections", System.Data.DbType.Boolean, criteria.GetCollections);

                // The reader is disposed when this block ends, so every result set has to be
                // consumed inside it.
                using (var _data = new CPSafeDataReader(cpdb.ExecuteReader(dbcmd)))
                {
                    // The first result set holds the invoice header, and only its first row is
                    // mapped by Fetch.
                    if (_data.Read())
                    {
                        Fetch(_data);
                    }
                    else
                    {
                        // With no header row, the instance is marked deleted with status "DC", and
                        // the fetch fails with RecordNotFoundException. The caller gets the
                        // exception rather than an empty invoice.
                        LoadProperty<bool>(DeletedProperty, true);
                        LoadProperty<IdentityField<string>>(StatusProperty, new IdentityField<string>("DC", String.Empty));
                        throw new RecordNotFoundException();
                    }

                    // Child result sets are read only when the loaded status is "D", compared
                    // case-insensitively. Any other status stops after the header, so non-draft
                    // invoices keep their child list properties unset. The NextResult order must
                    // match the procedure's result set order exactly: fixed fees, tax schedule,
                    // taxes, products, additional items, then times, request times and expenses.
                    if (ReadProperty<IdentityField<string>>(StatusProperty).DBValue.ToString().Equals("D", StringComparison.InvariantCultureIgnoreCase))
                    {
                        _data.NextResult();
                        LoadProperty<InvoicedFixedFeeEntityList>(FixedFeesProperty, InvoicedFixedFeeEntityList.GetList(_data));

                        _data.NextResult();
                        LoadProperty<InvoiceTaxScheduleEntityList>(TaxScheduleProperty, InvoiceTaxScheduleEntityList.GetList(_data));

                        _data.NextResult();
                        LoadProperty<InvoiceTaxEntityList>(TaxesProperty, InvoiceTaxEntityList.GetList(_data));

                        _data.NextResult();
                        LoadProperty<InvoicedProductEntityList>(ProductsProperty, InvoicedProductEntityList.GetList(_data));

                        _data.NextResult();
                        LoadProperty<AdditionalItemsEntityList>(AdditionalItemsProperty, AdditionalItemsEntityList.GetList(_data));

                        // The last three result sets are read only when GetCollections is true.
                        // The same flag was passed to the procedure as @GetCollections, so reader
                        // and procedure must agree on it or later sets are misaligned.
                        if (criteria.GetCollections)
                        {
                            _data.NextResult();
                            LoadProperty<InvoicedTimeEntityList>(TimesProperty, InvoicedTimeEntityList.GetList(_data));

                            _data.NextResult();
                            LoadProperty<InvoicedRequestTimeEntityList>(RequestTimesProperty, InvoicedRequestTimeEntityList.GetList(_data));

                            _data.NextResult();
                            LoadProperty<InvoicedExpensesEntityList>(ExpensesProperty, InvoicedExpensesEntityList.GetList(_data));
                        }
                    }
                }
            }
            // This runs after the reader is closed. The not-found branch throws before it gets
            // here, so this check acts on whatever Deleted value the loading steps left. A deleted
            // invoice skips tracking setup and rule checks.
            if (!ReadProperty<bool>(DeletedProperty))
            {
                SetupPropertyTracking();
                BusinessRules.CheckRules();
            }
        }
        #endregion
        #endregion
    }
    #endregion
    #endregion
}
