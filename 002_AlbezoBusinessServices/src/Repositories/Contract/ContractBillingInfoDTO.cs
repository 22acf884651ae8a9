#pragma warning disable 1591

using System;
using System.Data.Common;

namespace Albezo.BusinessServices.Repositories.Contract
{
	/// <summary>
	/// Data transfer object representing billing information of a contract.
	/// </summary>
	public class ContractBillingInfoDTO
	{
		/// <summary>
		/// An address attached to the contract's billing information.
		/// </summary>
		public ContractAddressDTO Address { get; set; }

		/// <summary>
		/// True if the contract has been set to allow billable override, otherwise false.
		/// </summary>
		public bool AllowBillableOverride { get; set; }

		/// <summary>
		/// True if project managers can bill contractors for expenses, otherwise false.
		/// </summary>
		public bool AllowPrjMgrBillCont { get; set; }

		/// <summary>
		/// True if the contract is billable.
		/// </summary>
		public bool Billable { get; set; }

		/// <summary>
		/// The office to bill for work done on this contract, if any.
		/// </summary>
		public System.Guid BillingOfficeId { get; set; }

		/// <summary>
		/// Name of the office to bill for work done on this contract.
		/// </summary>
		public string BillingOfficeName { get; set; }

		/// <summary>
		/// The billing type of the contract, encoded as a three-letter "characteristic" code.
		/// </summary>
		/// <remarks>Valid values are 'T&amp;M' for Time and Materials, 'FF' for Fixed Fee and 'RET' for Retainer.</remarks>
		public string BillingTypeId { get; set; }

		/// <summary>
		/// The description of the contract's billing type.
		/// </summary>
		public string BillingTypeName { get; set; }

		/// <summary>
		/// The location to bill effort when challenge billing to location is active.
		/// </summary>
		public System.Guid? BillToWorkLocationId { get; set; }

		/// <summary>
		/// Name of the location to bill effort when challenge billing to location is active.
		/// </summary>
		public string BillToWorkLocationName { get; set; }

		/// <summary>
		/// The group of locations to bill effort when challenge billing to location is active.
		/// </summary>
		public System.Guid? BillToWorkLocationGroupId { get; set; }

		/// <summary>
		/// Name of the group of locations to bill effort when challenge billing to location is active.
		/// </summary>
		public string BillToWorkLocationGroupName { get; set; }

		/// <summary>
		/// Gets or sets the contract identifier to which this billing information belongs.
		/// </summary>
		public System.Guid ContractId { get; set; }

		/// <summary>
		/// Name of the contract to which this billing information belongs.
		/// </summary>
		public string ContractName { get; set; }

		/// <summary>
		/// The preferred currency for invoicing the contract.
		/// </summary>
		public string CurrencyId { get; set; }

		/// <summary>
		/// Name of the preferred currency for invoicing the contract.
		/// </summary>
		public string CurrencyName { get; set; }

		/// <summary>
		/// The default description to be used when invoicing the contract.
		/// </summary>
		public string DefaultInvoiceDescription { get; set; }

		/// <summary>
		/// True if we want system to prevent additional invoicing after maximum amount is reached, otherwise false.
		/// </summary>
		public bool EnforceInvoiceMaximum { get; set; }

		/// <summary>
		/// The percentage of recorded expenses that should be billed on contract invoices.
		/// </summary>
		/// <remarks>Used only if ExpenseBillingTypeId is set to 'PER' for percentage.</remarks>
		public decimal? ExpenseBillingPercentage { get; set; }

		/// <summary>
		/// The invoicing logic for recorded expenses on the contract, encoded as a three-letter "characteristic" code.
		/// </summary>
		/// <remarks>Valid values are 'BAS' for Basic billing, 'MRK' for Markup billing and 'PER' for Percentage billing.</remarks>
		public string ExpenseBillingTypeId { get; set; }

		/// <summary>
		/// The description of how recorded expenses are to be invoiced on the contract.
		/// </summary>
		public string ExpenseBillingTypeName { get; set; }

		/// <summary>
		/// True if we want to add a fixed fee to contract assignment only if another fixed fee has not already been added, otherwise false.
		/// </summary>
		/// <remarks>This requires that the contract's billing type is Time and Materials, and that ForceFixedFeeSelection is enabled at the billing office.</remarks>
		public bool ForceFixedFeeSelection { get; set; }

		/// <summary>
		/// True if time is to be grouped by project, resource and rate when billing T&amp;M contracts, otherwise false.
		/// </summary>
		public bool GroupByProjectResourceAndRate { get; set; }

		/// <summary>
		/// True if the contact for the contract is to appear on invoices, otherwise false.
		/// </summary>
		public bool IncludeContactOnInvoice { get; set; }

		/// <summary>
		/// The ledger account to which non-capital non-overtime adjustments to contract invoices are posted.
		/// </summary>
		public System.Guid? InvoiceAddItemsGLAId { get; set; }

		/// <summary>
		/// Name of the ledger account to which non-capital non-overtime adjustments to contract invoices are posted.
		/// </summary>
		public string InvoiceAddItemsGLAName { get; set; }

		/// <summary>
		/// The ledger account to which expenses are posted when contract invoices are finalized.
		/// </summary>
		public System.Guid? InvoiceExpenseGLAId { get; set; }

		/// <summary>
		/// Name of the ledger account to which expenses are posted when contract invoices are finalized.
		/// </summary>
		public string InvoiceExpenseGLAName { get; set; }

		/// <summary>
		/// The invoice format used by default for the contract.
		/// </summary>
		public System.Guid? InvoiceformatId { get; set; }

		/// <summary>
		/// Name of the invoice format used by default for the contract.
		/// </summary>
		public string InvoiceformatName { get; set; }

		/// <summary>
		/// Task descriptions for auxilliary invoice. When filled in as auxilliary invoice only includes the tasks specified.
		/// </summary>
		public string InvoiceInstructions { get; set; }

		/// <summary>
		/// Any maximum amount on invoices.
		/// </summary>
		public decimal? InvoiceMaximum { get; set; }
		
		/// <summary>
		/// The ledger account to which non-overtime fixed fees and retainer periods are posted on contract invoices.
		/// </summary>
		public System.Guid? InvoiceReqProductGLAId { get; set; }

		/// <summary>
		/// Name of the ledger account to which non-overtime fixed fees and retainer periods are posted on contract invoices.
		/// </summary>
		public string InvoiceReqProductGLAName { get; set; }
		
		/// <summary>
		/// The ledger account to which non-capital requested time is posted on contract invoices.
		/// </summary>
		public System.Guid? InvoiceRequestTimeGLAId { get; set; }

		/// <summary>
		/// Name of the ledger account to which non-capital requested time is posted on contract invoices.
		/// </summary>
		public string InvoiceRequestTimeGLAName { get; set; }

		/// <summary>
		/// The ledger account to which non-capital non-overtime billable time is posted on contract invoices.
		/// </summary>
		public System.Guid? InvoiceTimeGLAId { get; set; }

		/// <summary>
		/// Name of the ledger account to which non-capital non-overtime billable time is posted on contract invoices.
		/// </summary>
		public string InvoiceTimeGLAName { get; set; }

		/// <summary>
		/// The terms of payment for invoices generated for the contract.
		/// </summary>
		public System.Guid? PaymentTermsId { get; set; }

		/// <summary>
		/// Name of the terms of payment for invoices generated for the contract.
		/// </summary>
		public string PaymentTermsName { get; set; }

		/// <summary>
		/// The preferred language for invoicing the contract.
		/// </summary>
		public string PreferredLanguageId { get; set; }

		/// <summary>
		/// Name of the preferred language for invoicing the contract.
		/// </summary>
		public string PreferredLanguageName { get; set; }

		/// <summary>
		/// True if we want to prevent the tax code on contract assignments and projects from being changed during invoicing, otherwise false.
		/// </summary>
		/// <remarks>This requires that the contract's billing type is Time and Materials.</remarks>
		public bool PreventTaxChanges { get; set; }

		/// <summary>
		/// The address from which remittances for the contract should be paid.
		/// </summary>
		public System.Guid RemitToAddressId { get; set; }

		/// <summary>
		/// Name of the address from which remittances for the contract should be paid.
		/// </summary>
		public string RemitToAddressName { get; set; }

		/// <summary>
		/// The invoice approver to use for the contract.
		/// </summary>
		public System.Guid? SecondLevelApproverId { get; set; }

		/// <summary>
		/// Name of the invoice approver to use for the contract.
		/// </summary>
		public string SecondLevelApproverName { get; set; }

		/// <summary>
		/// True if we want split billing enabled on the contract, otherwise false.
		/// </summary>
		/// <remarks>This requires a contract billing type of Time and Materials or Fixed Fee.</remarks>
		public bool SplitBilling { get; set; }

		/// <summary>
		/// True if taxes for the contract are to be calculated based on contract invoice record date, otherwise false.
		/// </summary>
		public bool TaxOnRecordDate { get; set; }

		/// <summary>
		/// True if taxes for the contract are to be calculated based on the sum of each invoice line, otherwise false.
		/// </summary>
		public bool TaxOnSum { get; set; }

		/// <summary>
		/// True if we want to use the daily exchange rate for contract vs office conversion during invoicing, otherwise false.
		/// </summary>
		public bool UseBODailyConversion { get; set; }

		/// <summary>
		/// True if the time-off-the-top approver is different from the original approver, otherwise false.
		/// </summary>
		public bool UseTwoLevelApproval { get; set; }

		/// <summary>
		/// True if lines exceeding the maximum permitted amount in the contract billing information are to be sent to the approver, otherwise false.
		/// </summary>
		public bool UseTwoLevelOnContractOverage { get; set; }

		/// <summary>
		/// True if finalized contract invoices with time off the top are to be sent for approval, otherwise false.
		/// </summary>
		public bool UseTwoLevelOnWOffs { get; set; }
	}
}

#pragma warning restore 1591
