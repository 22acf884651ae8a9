/*
 * Copies one engagement row from a data reader into the entity's managed properties, using CSLA's
 * LoadProperty so the values are set without running authorization or business rules. The single
 * private method reads every column by name. Most key columns are paired with a description
 * column, and sometimes an alternate-name column, through the reader's identity and code helpers,
 * so the result set feeding the reader must carry those joined description columns as well as the
 * keys. The caller must have the reader positioned on a row before calling, and each call fills
 * the whole object from that one row.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using Csla;
using Csla.Core;
using Csla.Data;
using System.ComponentModel.DataAnnotations;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;

#pragma warning disable 0168
#pragma warning disable 1591

namespace Albezo.BusinessServices.Engagement
{
	public partial class EngagementEntity : CPBusinessBase<EngagementEntity>, IChangeTracking, IPropertyTracking, IMetadata
	{
		#region Data Access
		/// <summary>
		/// Fills every field of this entity from the current reader row, one LoadProperty call per
		/// property. Each call's generic argument must match the type of the PropertyInfo it loads,
		/// and the reader helper chosen must produce that type. Changing a property's type, such as
		/// Guid to Guid?, therefore means changing both the generic argument and the helper
		/// (GetIdentityField to GetNullableIdentityField) on that line. A column missing from the
		/// result set makes the read fail at run time rather than compile time.
		/// </summary>
		private void Fetch(CPSafeDataReader reader)
		{
			// The customer reads three columns: the key, its display name and an alternate name.
			// The engagement key on the next line is a plain Guid with no description.
			LoadProperty<IdentityField<Guid>>(customerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "AltCName"));
			LoadProperty<Guid>(engagementIdProperty, reader.GetGuid("EngagementId"));
			LoadProperty<string>(nameProperty, reader.GetString("Name"));
			LoadProperty<string>(descriptionProperty, reader.GetString("Description"));
			// Nullable identity fields pair a Guid? key with its description, so an engagement
			// with no billing manager still loads. Non-nullable Guid keys elsewhere use
			// GetIdentityField instead.
			LoadProperty<IdentityField<Guid?>>(billingManagerIdProperty, reader.GetNullableIdentityField("BillingManagerId", "BillingManagerName"));
			// Code fields carry a string key rather than a Guid, paired with a description column,
			// and produce IdentityField<string>.
			LoadProperty<IdentityField<string>>(engagementStatusProperty, reader.GetCodeField("EngagementStatus", "StatusDescription"));
			LoadProperty<IdentityField<Guid?>>(lineOfBusinessProperty, reader.GetNullableIdentityField("LineOfBusiness", "EngagementCategory"));
			LoadProperty<string>(contractNumberProperty, reader.GetString("ContractNumber"));
			LoadProperty<IdentityField<Guid?>>(contractTypeProperty, reader.GetNullableIdentityField("ContractType", "ContractTypeDescription"));
			// Amounts are read as Decimal? so a missing contract amount stays distinct from an
			// amount of zero.
			LoadProperty<Decimal?>(contractAmountProperty, reader.GetNullableDecimal("ContractAmount"));
			// Dates load as SmartDate, CSLA's date type that can also represent an empty date.
			LoadProperty<SmartDate>(effectiveDateProperty, reader.GetSmartDate("EffectiveDate"));
			LoadProperty<IdentityField<Guid?>>(billingOfficeIdProperty, reader.GetNullableIdentityField("BillingOfficeId", "BillingOfficeDescription"));
			LoadProperty<IdentityField<string>>(billingCurrencyProperty, reader.GetCodeField("BillingCurrency", "BillingCurrencyDescription"));
			LoadProperty<IdentityField<Guid?>>(paymentTermsProperty, reader.GetNullableIdentityField("PaymentTerms", "PaymentTermsDescription"));
			LoadProperty<string>(otherBillingInformationProperty, reader.GetString("OtherBillingInformation"));
			LoadProperty<IdentityField<string>>(billingTypeProperty, reader.GetCodeField("BillingType", "BillingTypeDescription"));
			LoadProperty<IdentityField<string>>(expenseBillingTypeProperty, reader.GetCodeField("ExpenseBillingType", "ExpenseBillingTypeDescription"));
			LoadProperty<Decimal?>(expenseBillingPercentageProperty, reader.GetNullableDecimal("ExpenseBillingPercentage"));
			// Plain bool columns load directly through GetBoolean, with no nullable handling.
			LoadProperty<bool>(invoiceMaximumProperty, reader.GetBoolean("InvoiceMaximum"));
			LoadProperty<bool>(TaxOnSumProperty, reader.GetBoolean("TaxOnSum"));
			LoadProperty<Decimal?>(maximumAmountProperty, reader.GetNullableDecimal("MaximumAmount"));
			LoadProperty<bool>(preventTaxChangesProperty, reader.GetBoolean("PreventTaxChanges"));
			LoadProperty<IdentityField<Guid?>>(mainContactProperty, reader.GetNullableIdentityField("MainContact", "MainContactName"));
			LoadProperty<bool>(billableProperty, reader.GetBoolean("Billable"));
			// The primary and alternate expense approvers are non-nullable identity fields, while
			// the second-level approver below is nullable, so only the latter may legitimately be
			// empty as a Guid? key.
			LoadProperty<IdentityField<Guid>>(expenseApproverIdProperty, reader.GetIdentityField("ExpenseApproverId", "ExpenseApproverName"));
			LoadProperty<IdentityField<Guid>>(altExpenseApproverProperty, reader.GetIdentityField("AltExpenseApprover", "AltExpenseApproverName"));
			LoadProperty<bool>(expenseApprovalDelegatedProperty, reader.GetBoolean("ExpenseApprovalDelegated"));
			LoadProperty<Decimal?>(expenseMinimumProperty, reader.GetNullableDecimal("ExpenseMinimum"));
			LoadProperty<bool>(useTwoLevelApprovalProperty, reader.GetBoolean("UseTwoLevelApproval"));
			// The second-level approver is loaded whatever the value of useTwoLevelApproval. The
			// flag and the approver are stored independently.
			LoadProperty<IdentityField<Guid?>>(secondLevelApproverProperty, reader.GetNullableIdentityField("SecondLevelApprover", "SecondLevelApproverName"));
			LoadProperty<bool>(useTwoLevelOnContractOverageProperty, reader.GetBoolean("UseTwoLevelOnContractOverage"));
			LoadProperty<bool>(useTwoLevelOnWOffsProperty, reader.GetBoolean("UseTwoLevelOnWOffs"));
			// The time approver and its alternate and delegate variants below follow the same
			// id-plus-name pattern as the expense approvers, each with its own delegated flag.
			LoadProperty<IdentityField<Guid>>(timeApproverIDProperty, reader.GetIdentityField("TimeApproverID", "TimeApproverName"));
			LoadProperty<IdentityField<Guid?>>(defaultBillingRoleProperty, reader.GetNullableIdentityField("DefaultBillingRole", "DefaultBillingRoleName"));
			LoadProperty<bool>(overtimeProperty, reader.GetBoolean("Overtime"));
			LoadProperty<Decimal?>(overtimePercentageProperty, reader.GetNullableDecimal("OvertimePercentage"));
			LoadProperty<bool>(allowProjectOverideProperty, reader.GetBoolean("AllowProjectOveride"));
			LoadProperty<IdentityField<Guid>>(altTimeApproverIDProperty, reader.GetIdentityField("AltTimeApproverID", "AltTimeApproverName"));
			LoadProperty<bool>(timeApprovalDelegatedProperty, reader.GetBoolean("TimeApprovalDelegated"));
			LoadProperty<bool>(altTimeApproverDelegatedProperty, reader.GetBoolean("AltTimeApproverDelegated"));
			// The delegate alternate time approver is loaded before the delegate time approver.
			// The order has no effect because each column is looked up by name.
			LoadProperty<IdentityField<Guid>>(delegateAltTimeApproverIdProperty, reader.GetIdentityField("DelegateAltTimeApproverId", "DelegateAltTimeApproverName"));
			LoadProperty<IdentityField<Guid>>(delegateTimeApproverIdProperty, reader.GetIdentityField("DelegateTimeApproverId", "DelegateTimeApproverName"));
			LoadProperty<bool>(altExpenseApprovalDelegatedProperty, reader.GetBoolean("AltExpenseApprovalDelegated"));
			LoadProperty<IdentityField<Guid>>(delegateExpenseApproverIdProperty, reader.GetIdentityField("DelegateExpenseApproverId", "DelegateExpenseApproverName"));
			LoadProperty<IdentityField<Guid>>(delegateAltExpenseApproverIdProperty, reader.GetIdentityField("DelegateAltExpenseApproverId", "DelegateAltExpenseApproverName"));
			// The contract end date, created-on date and updated-on date below all use SmartDate
			// like the effective date.
			LoadProperty<SmartDate>(contractEndDateProperty, reader.GetSmartDate("ContractEndDate"));
			LoadProperty<SmartDate>(createdOnProperty, reader.GetSmartDate("CreatedOn"));
			LoadProperty<bool>(availableToAllProperty, reader.GetBoolean("AvailableToAll"));
			LoadProperty<IdentityField<Guid>>(opportunityIdProperty, reader.GetIdentityField("OpportunityId", "OpportunityName"));
			LoadProperty<bool>(forceFixedFeeSelectionProperty, reader.GetBoolean("ForceFixedFeeSelection"));
			// CreatedBy is a non-nullable identity field with an alternate-name column. UpdatedBy
			// on the following lines is nullable with the same three-column shape, so the two
			// properties are declared with different generic types.
			LoadProperty<IdentityField<Guid>>(createdByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
			LoadProperty<SmartDate>(updatedOnProperty, reader.GetSmartDate("UpdatedOn"));
			LoadProperty<IdentityField<Guid?>>(updatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
			LoadProperty<bool>(deletedProperty, reader.GetBoolean("Deleted"));
			LoadProperty<bool>(showNetTaxProperty, reader.GetBoolean("ShowNetTax"));
			// NetTax is loaded as a bare Guid? with no description column, unlike the other
			// reference keys.
			LoadProperty<Guid?>(netTaxProperty, reader.GetNullableGuid("NetTax"));
			// These short-named flags and the figures that follow are copied as-is from columns
			// with the same names. The reader applies no conversion beyond the bool, SmartDate or
			// Decimal? types shown.
			LoadProperty<bool>(rRDelProperty, reader.GetBoolean("RRDel"));
			LoadProperty<bool>(rRChgProperty, reader.GetBoolean("RRChg"));
			LoadProperty<bool>(rRExpChgProperty, reader.GetBoolean("RRExpChg"));
			LoadProperty<bool>(rROnProperty, reader.GetBoolean("RROn"));
			LoadProperty<SmartDate>(rRAfterDateProperty, reader.GetSmartDate("RRAfterDate"));
			// The revenue figures are each Decimal?, so null amounts survive the load. Their
			// related dates, RevPrevDate and RevRecDate, are SmartDate.
			LoadProperty<Decimal?>(totRevProperty, reader.GetNullableDecimal("TotRev"));
			LoadProperty<Decimal?>(lmProperty, reader.GetNullableDecimal("LM"));
			LoadProperty<Decimal?>(rrafProperty, reader.GetNullableDecimal("RRAF"));
			LoadProperty<Decimal?>(ppcProperty, reader.GetNullableDecimal("PPC"));
			LoadProperty<Decimal?>(revPrevProperty, reader.GetNullableDecimal("RevPrev"));
			LoadProperty<SmartDate>(revPrevDateProperty, reader.GetSmartDate("RevPrevDate"));
			LoadProperty<Decimal?>(revTentProperty, reader.GetNullableDecimal("RevTent"));
			LoadProperty<Decimal?>(revRecProperty, reader.GetNullableDecimal("RevRec"));
			LoadProperty<SmartDate>(revRecDateProperty, reader.GetSmartDate("RevRecDate"));
			LoadProperty<Decimal?>(revAdjTotalProperty, reader.GetNullableDecimal("RevAdjTotal"));
			// The invoice format identity field reads three columns: key, description and format
			// type.
			LoadProperty<IdentityField<Guid?>>(invoiceformatidProperty, reader.GetNullableIdentityField("Invoiceformatid", "InvoiceFormatDescription", "InvoiceFormatType"));
			// The language preference is built directly from two GetString reads rather than
			// through GetCodeField. The key and description are therefore whatever GetString
			// returns for each column.
			LoadProperty<IdentityField<string>>(languagePreferenceProperty, new IdentityField<string>(reader.GetString("LanguagePreference"), reader.GetString("LanguagePreferenceDescription")));
			// UseAddress is read as a nullable Int32, so the property type must remain int?.
			LoadProperty<int?>(useAddressProperty, reader.GetNullableInt32("UseAddress"));
			LoadProperty<bool>(costCenterTypeProperty, reader.GetBoolean("CostCenterType"));
			// This string-keyed expense GL code is separate from the Guid-keyed
			// expenseGLAIdProperty loaded from InvoiceExpenseGLAId further down. The two
			// properties hold different columns.
			LoadProperty<IdentityField<string>>(expenseGLAProperty, reader.GetCodeField("ExpenseGLA", "ExpenseGLADescription"));
			// The debit and credit time GL accounts are non-nullable identity fields, each paired
			// with a description column.
			LoadProperty<IdentityField<Guid>>(drGLTimeProperty, reader.GetIdentityField("DrGLTime", "DrGLTimeDescription"));
			LoadProperty<IdentityField<Guid>>(crGLTimeProperty, reader.GetIdentityField("CrGLTime", "CrGLTimeDescription"));
			LoadProperty<bool>(rRTimeChgProperty, reader.GetBoolean("RRTimeChg"));
			LoadProperty<bool>(enableBatchInvoiceProperty, reader.GetBoolean("EnableBatchInvoice"));
			LoadProperty<bool>(enableProjectTimeApprovalProperty, reader.GetBoolean("EnableProjectTimeApproval"));
			LoadProperty<bool>(allowEditToAllProperty, reader.GetBoolean("AllowEditToAll"));
			// The associated workgroup reads key, name and alternate name, matching the
			// three-column form used for the customer.
			LoadProperty<IdentityField<Guid?>>(associatedWorkgroupProperty, reader.GetNullableIdentityField("AssociatedWorkgroup", "AssociatedWorkgroupName", "AssociatedWorkgroupAltName"));
			LoadProperty<bool>(allowHDOverrideProperty, reader.GetBoolean("AllowHDOverride"));
			LoadProperty<string>(alternateNameProperty, reader.GetString("AlternateName"));
			LoadProperty<string>(fullNameProperty, reader.GetString("FullName"));
			LoadProperty<IdentityField<Guid?>>(helpDeskIdProperty, reader.GetNullableIdentityField("HelpDeskId", "HelpDeskName"));
			LoadProperty<bool>(overrideTaskRestrictionProperty, reader.GetBoolean("OverrideTaskRestriction"));
			LoadProperty<bool>(allowPrjMgrBillContProperty, reader.GetBoolean("AllowPrjMgrBillCont"));
			LoadProperty<bool>(templateProperty, reader.GetBoolean("Template"));
			LoadProperty<IdentityField<Guid?>>(associatedEngagementProperty, reader.GetNullableIdentityField("AssociatedEngagement", "AssociatedEngagementName"));
			// LCID is read with GetInt16 into a short, so the column and the property must both
			// stay 16-bit. Widening either requires changing this line.
			LoadProperty<short>(lcidProperty, reader.GetInt16("LCID"));
			LoadProperty<IdentityField<Guid>>(delegateInvoiceApproverIDProperty, reader.GetIdentityField("DelegateInvoiceApproverID", "DelegateInvoiceApproverName"));
			LoadProperty<IdentityField<Guid>>(delegateSLInvoiceApproverIDProperty, reader.GetIdentityField("DelegateSLInvoiceApproverID", "DelegateSLInvoiceApproverName"));
			LoadProperty<IdentityField<Guid>>(workPerformedForProperty, reader.GetIdentityField("WorkPerformedFor", "WorkPerformedForName"));
			LoadProperty<IdentityField<Guid>>(additionalContactIdProperty, reader.GetIdentityField("AdditionalContactId", "AdditionalContactName"));
			LoadProperty<IdentityField<Guid>>(internalContactIdProperty, reader.GetIdentityField("InternalContactId", "InternalContactName"));
			// The user-defined engagement id is a free string, separate from the Guid engagement
			// key loaded earlier.
			LoadProperty<string>(userDefinedEngagementIdProperty, reader.GetString("UserDefinedEngagementId"));
			LoadProperty<bool>(allLocationsProperty, reader.GetBoolean("AllLocations"));
			LoadProperty<bool>(allWorkCodesProperty, reader.GetBoolean("AllWorkCodes"));
			LoadProperty<bool>(fedAuditProperty, reader.GetBoolean("FedAudit"));
			LoadProperty<SmartDate>(auditEnabledDateProperty, reader.GetSmartDate("AuditEnabledDate"));
			LoadProperty<string>(invoiceCommentsProperty, reader.GetString("InvoiceComments"));
			LoadProperty<bool>(splitBillingProperty, reader.GetBoolean("SplitBilling"));
			// The main engagement and the split change date are loaded regardless of the
			// SplitBilling flag on the previous line.
			LoadProperty<IdentityField<Guid>>(mainEngagementIdProperty, reader.GetIdentityField("MainEngagementId", "MainEngagementName"));
			LoadProperty<SmartDate>(splitChangeDateProperty, reader.GetSmartDate("SplitChangeDate"));
			LoadProperty<string>(userMetaTagsProperty, reader.GetString("UserMetaTags"));
			LoadProperty<string>(systemMetaTagsProperty, reader.GetString("SystemMetaTags"));
			LoadProperty<bool>(requestTimeCapitalProperty, reader.GetBoolean("RequestTimeCapital"));
			LoadProperty<bool>(enableAutoUpdateRateProperty, reader.GetBoolean("EnableAutoUpdateRate"));
			LoadProperty<bool>(allowPrjResourceRequestProperty, reader.GetBoolean("AllowPrjResourceRequest"));
			LoadProperty<bool>(allowTaskResourceRequestProperty, reader.GetBoolean("AllowTaskResourceRequest"));
			// The cost center is a non-nullable identity field, while costCenterType above is only
			// a bool flag.
			LoadProperty<IdentityField<Guid>>(costCenterIdProperty, reader.GetIdentityField("CostCenterId", "CostCenterName"));
			LoadProperty<bool>(lockTEXferProperty, reader.GetBoolean("LockTEXfer"));
			LoadProperty<bool>(lockDeSubmitTimeProperty, reader.GetBoolean("LockDeSubmitTime"));
			LoadProperty<SmartDate>(revTentDateProperty, reader.GetSmartDate("RevTentDate"));
			LoadProperty<bool>(enableAutoUpdateCostProperty, reader.GetBoolean("EnableAutoUpdateCost"));
			LoadProperty<IdentityField<Guid>>(remitToAddressProperty, reader.GetIdentityField("RemitToAddress", "RemitToAddressDescription"));
			LoadProperty<bool>(taxOnRecordDateProperty, reader.GetBoolean("TaxOnRecordDate"));
			LoadProperty<bool>(showMainContactProperty, reader.GetBoolean("ShowMainContact"));
			// The bill-to work location group and location, the work code category and code below
			// are each nullable identity fields. Each is loaded independently, so a location may
			// be set without its group.
			LoadProperty<IdentityField<Guid?>>(billToWorkLocationGroupIdProperty, reader.GetNullableIdentityField("BillToWorkLocationGroupId", "BillToWorkLocationGroup"));
			LoadProperty<IdentityField<Guid?>>(billToWorkLocationIdProperty, reader.GetNullableIdentityField("BillToWorkLocationId", "BillToWorkLocation"));
			LoadProperty<IdentityField<Guid?>>(workCodeCategoryIdProperty, reader.GetNullableIdentityField("WorkCodeCategoryId", "WorkCodeCategory"));
			LoadProperty<IdentityField<Guid?>>(workCodeIdProperty, reader.GetNullableIdentityField("WorkCodeId", "WorkCode"));
			// The request identity reads lowercase-named columns requestid and requestNum. Any
			// rename in the query must match these exact strings.
			LoadProperty<IdentityField<Guid?>>(requestIdProperty, reader.GetNullableIdentityField("requestid", "requestNum"));
			LoadProperty<bool>(UseBODailyConversionProperty, reader.GetBoolean("UseBODailyConversion"));
			LoadProperty<bool>(GroupByProjectResourceAndRateProperty, reader.GetBoolean("GroupByProjectResourceAndRate"));
			// From here the limits come in triplets: a Decimal? limit followed by a reject flag
			// and a warn flag for the same item type (all items, time, request time, product,
			// expense, fixed fee, additional items). The limit and both flags are stored as read,
			// with no check here that only one flag is set or that a limit exists.
			LoadProperty<decimal?>(allItemsAmountLimitProperty, reader.GetNullableDecimal("AllItemsAmountLimit"));
			LoadProperty<bool>(rejectAllItemsAmountProperty, reader.GetBoolean("RejectAllItemsAmount"));
			LoadProperty<bool>(warnAllItemsAmountProperty, reader.GetBoolean("WarnAllItemsAmount"));
			// Time has two triplets, one for amount and one for effort, and request time below has
			// the same pair.
			LoadProperty<decimal?>(timeAmountLimitProperty, reader.GetNullableDecimal("TimeAmountLimit"));
			LoadProperty<bool>(rejectTimeAmountProperty, reader.GetBoolean("RejectTimeAmount"));
			LoadProperty<bool>(warnTimeAmountProperty, reader.GetBoolean("WarnTimeAmount"));
			LoadProperty<decimal?>(timeEffortLimitProperty, reader.GetNullableDecimal("TimeEffortLimit"));
			LoadProperty<bool>(rejectTimeEffortProperty, reader.GetBoolean("RejectTimeEffort"));
			LoadProperty<bool>(warnTimeEffortProperty, reader.GetBoolean("WarnTimeEffort"));
			LoadProperty<decimal?>(requestTimeAmountLimitProperty, reader.GetNullableDecimal("RequestTimeAmountLimit"));
			LoadProperty<bool>(rejectRequestTimeAmountProperty, reader.GetBoolean("RejectRequestTimeAmount"));
			LoadProperty<bool>(warnRequestTimeAmountProperty, reader.GetBoolean("WarnRequestTimeAmount"));
			LoadProperty<decimal?>(requestTimeEffortLimitProperty, reader.GetNullableDecimal("RequestTimeEffortLimit"));
			LoadProperty<bool>(rejectRequestTimeEffortProperty, reader.GetBoolean("RejectRequestTimeEffort"));
			LoadProperty<bool>(warnRequestTimeEffortProperty, reader.GetBoolean("WarnRequestTimeEffort"));
			// Products and expenses each have an amount triplet and a quantity triplet.
			LoadProperty<decimal?>(productAmountLimitProperty, reader.GetNullableDecimal("ProductAmountLimit"));
			LoadProperty<bool>(rejectProductAmountProperty, reader.GetBoolean("RejectProductAmount"));
			LoadProperty<bool>(warnProductAmountProperty, reader.GetBoolean("WarnProductAmount"));
			LoadProperty<decimal?>(productQuantityLimitProperty, reader.GetNullableDecimal("ProductQuantityLimit"));
			LoadProperty<bool>(rejectProductQuantityProperty, reader.GetBoolean("RejectProductQuantity"));
			LoadProperty<bool>(warnProductQuantityProperty, reader.GetBoolean("WarnProductQuantity"));
			LoadProperty<decimal?>(expenseAmountLimitProperty, reader.GetNullableDecimal("ExpenseAmountLimit"));
			LoadProperty<bool>(rejectExpenseAmountProperty, reader.GetBoolean("RejectExpenseAmount"));
			LoadProperty<bool>(warnExpenseAmountProperty, reader.GetBoolean("WarnExpenseAmount"));
			LoadProperty<decimal?>(expenseQuantityLimitProperty, reader.GetNullableDecimal("ExpenseQuantityLimit"));
			LoadProperty<bool>(rejectExpenseQuantityProperty, reader.GetBoolean("RejectExpenseQuantity"));
			LoadProperty<bool>(warnExpenseQuantityProperty, reader.GetBoolean("WarnExpenseQuantity"));
			// The fixed-fee triplet reads FixedFeeAmountLimit, RejectFixedFeeAmount and
			// WarnFixedFeeAmount.
			LoadProperty<decimal?>(fixedFeeAmountLimitProperty, reader.GetNullableDecimal("FixedFeeAmountLimit"));
			LoadProperty<bool>(rejectFixedFeeAmountProperty, reader.GetBoolean("RejectFixedFeeAmount"));
			LoadProperty<bool>(warnFixedFeeAmountProperty, reader.GetBoolean("WarnFixedFeeAmount"));
			// The additional-items triplet is the last of the limit groups.
			LoadProperty<decimal?>(additionalItemsAmountLimitProperty, reader.GetNullableDecimal("AdditionalItemsAmountLimit"));
			LoadProperty<bool>(rejectAdditionalItemsAmountProperty, reader.GetBoolean("RejectAdditionalItemsAmount"));
			LoadProperty<bool>(warnAdditionalItemsAmountProperty, reader.GetBoolean("WarnAdditionalItemsAmount"));
			// These GL identity fields read columns prefixed with Invoice while the properties are
			// not. For example, timeGLAIdProperty takes InvoiceTimeGLAId and its description
			// InvoiceTimeGLA.
			LoadProperty<IdentityField<Guid?>>(timeGLAIdProperty, reader.GetNullableIdentityField("InvoiceTimeGLAId", "InvoiceTimeGLA"));
			LoadProperty<IdentityField<Guid?>>(requestTimeGLAIdProperty, reader.GetNullableIdentityField("InvoiceRequestTimeGLAId", "InvoiceRequestTimeGLA"));
			LoadProperty<IdentityField<Guid?>>(expenseGLAIdProperty, reader.GetNullableIdentityField("InvoiceExpenseGLAId", "InvoiceExpenseGLA"));
			// The request product GL columns use the shortened ReqProduct form,
			// InvoiceReqProductGLAId and InvoiceReqProductGLA.
			LoadProperty<IdentityField<Guid?>>(requestProductGLAIdProperty, reader.GetNullableIdentityField("InvoiceReqProductGLAId", "InvoiceReqProductGLA"));
			LoadProperty<IdentityField<Guid?>>(additionalItemsGLAIdProperty, reader.GetNullableIdentityField("InvoiceAddItemsGLAId", "InvoiceAddItemsGLA"));
			// The invoice email recipient, copy, subject and comment fields are loaded as plain
			// strings from same-named columns.
			LoadProperty<string>(InvoiceEmailToProperty, reader.GetString("InvoiceEmailTo"));
			LoadProperty<string>(InvoiceEmailCcProperty, reader.GetString("InvoiceEmailCc"));
			LoadProperty<string>(InvoiceEmailSubjectProperty, reader.GetString("InvoiceEmailSubject"));
			LoadProperty<string>(InvoiceEmailCommentProperty, reader.GetString("InvoiceEmailComment"));
			// CostRateToUse is stored as a bool, so it can hold only two choices.
			LoadProperty<bool>(CostRateToUseProperty, reader.GetBoolean("CostRateToUse"));
			// RecognizeRevenue is the final column read. New columns added to the query need a
			// matching LoadProperty line here, or they are never copied into the entity.
			LoadProperty<bool>(RecognizeRevenueProperty, reader.GetBoolean("RecognizeRevenue"));
		}
		#endregion
	}
}

#pragma warning restore 1591
#pragma warning restore 0168
