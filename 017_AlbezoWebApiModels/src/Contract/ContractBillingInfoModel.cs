using System;

namespace Albezo.WebApi.Models.Contract
{
	/// <summary>
	/// Contract billing model.
	/// </summary>
	public class ContractBillingInfoModel : BaseModel
	{
		/// <summary>
		/// Gets or sets the contract address model.
		/// </summary>
		public ContractAddressModel Address { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to allow billable override.
		/// </summary>
		public bool AllowBillableOverride { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to allow project manager bill contract.
		/// </summary>
		public bool AllowPrjMgrBillCont { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether is billable.
		/// </summary>
		public bool Billable { get; set; }

		/// <summary>
		/// Gets or sets the billing office identifier.
		/// </summary>
		public IdentityModel<Guid> BillingOffice { get; set; }

		/// <summary>
		/// Gets or sets the billing type.
		/// </summary>
		public IdentityModel<string> BillingType { get; set; }

		/// <summary>
		/// Gets or sets the bill to location identifier.
		/// </summary>
		public IdentityModel<Guid?> BillToLocation { get; set; }

		/// <summary>
		/// Gets or sets the bill to location group identifier.
		/// </summary>
		public IdentityModel<Guid?> BillToLocationGroup { get; set; }

		/// <summary>
		/// Gets or sets the contract identifier.
		/// </summary>
		public IdentityModel<Guid> Contract { get; set; }

		/// <summary>
		/// Gets or sets the currency code identifier.
		/// </summary>
		public IdentityModel<string> Currency { get; set; }

		/// <summary>
		/// Gets or sets the default invoice description.
		/// </summary>
		public string DefaultInvoiceDescription { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to enforce invoice maximum.
		/// </summary>
		public bool EnforceInvoiceMaximum { get; set; }

		/// <summary>
		/// Gets or sets the expense billing percentage.
		/// </summary>
		public decimal? ExpenseBillingPercentage { get; set; }

		/// <summary>
		/// Gets or sets the expense billing type.
		/// </summary>
		public IdentityModel<string> ExpenseBillingType { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to force fixed fee selection.
		/// </summary>
		public bool ForceFixedFeeSelection { get; set; }

		/// <summary>
		/// Gets or sets a value indicating group by project resource and rate.
		/// </summary>
		public bool GroupByProjectResourceAndRate { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to include contact on invoice.
		/// </summary>
		public bool IncludeContactOnInvoice { get; set; }

		/// <summary>
		/// Gets or sets the invoice add items GLA identifier.
		/// </summary>
		public IdentityModel<Guid?> InvoiceAddItemsGLA { get; set; }

		/// <summary>
		/// Gets or sets the invoice expense GLA identifier.
		/// </summary>
		public IdentityModel<Guid?> InvoiceExpenseGLA { get; set; }

		/// <summary>
		/// Gets or sets the invoice format identifier.
		/// </summary>
		public IdentityModel<Guid?> Invoiceformat { get; set; }

		/// <summary>
		/// Gets or sets the invoice instructions.
		/// </summary>
		public string InvoiceInstructions { get; set; }

		/// <summary>
		/// Gets or sets the invoice maximum.
		/// </summary>
		public decimal? InvoiceMaximum { get; set; }

		/// <summary>
		/// Gets or sets the invoice req product GLA identifier.
		/// </summary>
		public IdentityModel<Guid?> InvoiceReqProductGLA { get; set; }

		/// <summary>
		/// Gets or sets the invoice request time GLA identifier.
		/// </summary>
		public IdentityModel<Guid?> InvoiceRequestTimeGLA { get; set; }

		/// <summary>
		/// Gets or sets the invoice time GLA identifier.
		/// </summary>
		public IdentityModel<Guid?> InvoiceTimeGLA { get; set; }

		/// <summary>
		/// Gets or sets the payment terms.
		/// </summary>
		public IdentityModel<Guid?> PaymentTerms { get; set; }

		/// <summary>
		/// Gets or sets the preferred language.
		/// </summary>
		public IdentityModel<string> PreferredLanguage { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to prevent tax changes.
		/// </summary>
		public bool PreventTaxChanges { get; set; }

		/// <summary>
		/// Gets or sets the remit to address identifier.
		/// </summary>
		public IdentityModel<Guid> RemitToAddress { get; set; }

		/// <summary>
		/// Gets or sets the second level approver.
		/// </summary>
		public IdentityModel<Guid?> SecondLevelApprover { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to split billing.
		/// </summary>
		public bool SplitBilling { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to apply tax on record date.
		/// </summary>
		public bool TaxOnRecordDate { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to apply tax on the invoice total.
		/// </summary>
		public bool TaxOnSum { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to user daily conversion.
		/// </summary>
		public bool UseBODailyConversion { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to use two level approval.
		/// </summary>
		public bool UseTwoLevelApproval { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to use two level approval on contract overage.
		/// </summary>
		public bool UseTwoLevelOnContractOverage { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to use two level approval on write offs.
		/// </summary>
		public bool UseTwoLevelOnWOffs { get; set; }
	}
}
