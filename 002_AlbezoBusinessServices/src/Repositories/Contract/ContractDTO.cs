#pragma warning disable 1591

using System;
using System.Data.Common;

namespace Albezo.BusinessServices.Repositories.Contract
{
	/// <summary>
	/// Data transfer object representing a single contract.
	/// </summary>
	public class ContractDTO
	{
		/// <summary>
		///	The additional contact's internal id, if any.
		/// </summary>
		public System.Guid AdditionalContactId { get; set; }
		
		/// <summary>
		///	The additional contact's firstname and lastname.
		/// </summary>
		public string AdditionalContactName { get; set; }

		/// <summary>
		///	True if all locations are allowed to charge this contract
		/// </summary>
		public bool AllLocations { get; set; }

		/// <summary>
		///	True if edit to all is allowed
		/// </summary>
		public bool AllowEditToAll { get; set; }

		/// <summary>
		///	True if allow help desk override is allowed
		/// </summary>
		public bool AllowHDOverride { get; set; }

		/// <summary>
		///	True if project managers can bill contractors
		/// </summary>
		public bool AllowPrjMgrBillCont { get; set; }

		/// <summary>
		///	True if project resource request is allowed
		/// </summary>
		public bool AllowPrjResourceRequest { get; set; }

		/// <summary>
		///	True if allow project override is allowed
		/// </summary>
		public bool AllowProjectOveride { get; set; }

		/// <summary>
		///	True if task resource request is allowed
		/// </summary>
		public bool AllowTaskResourceRequest { get; set; }

		/// <summary>
		///	True if all work codes are allowed.
		/// </summary>
		public bool AllWorkCodes { get; set; }

		/// <summary>
		/// The associated internal contract's internal id, if any.
		/// </summary>
		public System.Guid? AssociatedContractId { get; set; }

		/// <summary>
		/// The associated internal contract's name, if any.
		/// </summary>
		public string AssociatedContractName { get; set; }

		/// <summary>
		/// The associated internal contact's alternate name, if any.
		/// </summary>
		public string AssociatedContractAlternateName { get; set; }

		/// <summary>
		/// The associated workgroup's internal id, if any.
		/// </summary>
		public System.Guid? AssociatedWorkgroupId { get; set; }

		/// <summary>
		///	The associated workgroup's name, if any.
		/// </summary>
		public string AssociatedWorkgroupName { get; set; }

		/// <summary>
		/// The associated workgroup's alternate name, if any.
		/// </summary>
		public string AssociatedWorkgroupAlternateName { get; set; }

		/// <summary>
		/// True if the contract is available to all users in the system.
		/// </summary>
		/// <remarks>If false, the contract is available only to the main contact, the work performed for contact and the contract manager.</remarks>
		public bool AvailableToAll { get; set; }

		/// <summary>
		///	True if the generated invoices will be added to batch rather than billed online
		/// </summary>
		public bool Billable { get; set; }

		/// <summary>
		/// The contracts billing office's internal id, if any.
		/// </summary>
		public System.Guid? BillingOfficeId { get; set; }

		/// <summary>
		/// The contracts billing office's name, if any.
		/// </summary>
		public string BillingOfficeName { get; set; }

		/// <summary>
		/// The contract's billing category.
		/// </summary>
		/// <remarks>Permitted values are "T&amp;M", "FF" or "RET", meaning time &amp; materials, fixed fee and retainer.</remarks>
		public string BillingTypeId { get; set; }

		/// <summary>
		/// The contract's billing category name.
		/// </summary>
		public string BillingTypeName { get; set; }

		/// <summary>
		/// The work location group which should be billed when challenge billing is being used.
		/// </summary>
		public System.Guid? BillToWorkLocationGroupId { get; set; }

		/// <summary>
		/// The work location group name which should be billed when challenge billing is being used.
		/// </summary>
		public string BillToWorkLocationGroupName { get; set; }

		/// <summary>
		/// The individual work location which should be billed when challenge billing is being used.
		/// </summary>
		public System.Guid? BillToWorkLocationId { get; set; }

		/// <summary>
		/// The individual location name which should be billed when challenge billing is being used.
		/// </summary>
		public string BillToWorkLocationName { get; set; }

		/// <summary>
		/// The contract amount.
		/// </summary>
		/// <remarks>Valid only if this is a fixed-fee or a retainer contract.</remarks>
		public decimal ContractAmount { get; set; }

		/// <summary>
		/// The preferred currency for invoicing the contract.
		/// </summary>
		public string ContractCurrencyId { get; set; }

		/// <summary>
		/// Name of the preferred currency for invoicing the contract.
		/// </summary>
		public string ContractCurrencyName { get; set; }
		
		/// <summary>
		/// The contract's expiration date.
		/// </summary>
		public Nullable<System.DateTime>  ContractEndDate { get; set; }

		/// <summary>
		/// The contract's internal id.
		/// </summary>
		public System.Guid ContractId { get; set; }

		/// <summary>
		/// The contract's name.
		/// </summary>
		public string ContractName { get; set; }

		/// <summary>
		/// The contract's alternate name, if any.
		/// </summary>
		public string ContractAlternateName { get; set; }

		/// <summary>
		/// The contract manager's internal id, if any.
		/// </summary>
		public System.Guid? ContractManagerId { get; set; }

		/// <summary>
		/// The contract manager's firstname and lastname, if any.
		/// </summary>
		public string ContractManagerName { get; set; }

		/// <summary>
		/// The contract manager's alternate name, if any.
		/// </summary>
		public string ContractManagerAlternateName { get; set; }

		/// <summary>
		/// The contract's purchase order number, if any.
		/// </summary>
		public string ContractNumber { get; set; }

		/// <summary>
		/// The individual contract type's internal id.
		/// </summary>
		public System.Guid ContractTypeId { get; set; }

		/// <summary>
		/// The individual contract type name.
		/// </summary>
		public string ContractTypeName { get; set; }

		/// <summary>
		/// The cost center's internal id.
		/// </summary>
		public System.Guid CostCenterId { get; set; }
		
		/// <summary>
		/// The cost center's name.
		/// </summary>
		public string CostCenterName { get; set; }

		/// <summary>
		///	The user who created the contract, internal id.
		/// </summary>
		public System.Guid CreatedById { get; set; }

		/// <summary>
		///	The user who created the contract, firstname and lastname.
		/// </summary>
		public string CreatedByName { get; set; }

		/// <summary>
		///	The user who created the contract, alternate name.
		/// </summary>
		public string CreatedByAlternateName { get; set; }

		/// <summary>
		///	The date and time the contract was created
		/// </summary>
		public DateTime CreatedOn { get; set; }

		/// <summary>
		/// Gets or sets the owning customer internal id for the contract.
		/// </summary>
		public System.Guid CustomerId { get; set; }

		/// <summary>
		/// Gets or sets the owning customer name for the contract.
		/// </summary>
		public string CustomerName { get; set; }

		///<summary>
		/// Gets or sets the owning customer alternate name for the contract.
		/// </summary>
		public string CustomerAlternateName { get; set; }

		/// <summary>
		///	The default billing category internal id.
		/// </summary>
		public System.Guid? DefaultBillingRoleId { get; set; }

		/// <summary>
		///	The default billing category name.
		/// </summary>
		public string DefaultBillingRoleName { get; set; }

		/// <summary>
		/// Gets or sets the description for the contract.
		/// </summary>
		public string Description { get; set; }

		/// <summary>
		/// Gets or sets the effective date for the contract.
		/// </summary>
		public DateTime? EffectiveDate { get; set; }

		/// <summary>
		///	True if enable auto update costs is allowed
		/// </summary>
		public bool EnableAutoUpdateCost { get; set; }

		/// <summary>
		///	True if enable auto update rates is allowed
		/// </summary>
		public bool EnableAutoUpdateRate { get; set; }

		/// <summary>
		///	True if enable batch invoice is allowed
		/// </summary>
		public bool EnableBatchInvoice { get; set; }

		/// <summary>
		///	True if enable project time approval is allowed
		/// </summary>
		public bool EnableProjectTimeApproval { get; set; }

		/// <summary>
		///	The expense billing percentage
		/// </summary>
		public decimal? ExpenseBillingPercentage { get; set; }

		/// <summary>
		/// The contracts expense billing method internal id.
		/// </summary>
		/// <remarks>Permitted values are "BAS", "MRK" or "PER", meaning basic, markup or percentage.</remarks>
		public string ExpenseBillingTypeId { get; set; }

		/// <summary>
		/// The contracts expense billing method name.
		/// </summary>
		public string ExpenseBillingTypeName { get; set; }

		/// <summary>
		///	True if FedAudit or compliance model is selected
		/// </summary>
		public bool FedAudit { get; set; }

		/// <summary>
		///	True if force fixed fee selection is allowed
		/// </summary>
		public bool ForceFixedFeeSelection { get; set; }

		/// <summary>
		///	True if time is to be grouped by project, resource and rate
		/// </summary>
		public bool GroupByProjectResourceAndRate { get; set; }

		/// <summary>
		/// The help desk's internal id, if any.
		/// </summary>
		public System.Guid? HelpDeskId { get; set; }

		/// <summary>
		/// The help desk's name, if any.
		/// </summary>
		public string HelpDeskName { get; set; }
		
		/// <summary>
		/// Gets or sets the internal contact for the contract.
		/// </summary>
		public System.Guid InternalContactId { get; set; }

		/// <summary>
		/// Gets or sets the name of the internal contact for the contract.
		/// </summary>
		public string InternalContactName { get; set; }

		/// <summary>
		/// Gets or sets the alternate name of the internal contact for the contract.
		/// </summary>
		public string InternalContactAlternateName { get; set; }

		/// <summary>
		/// Gets or sets the default invoice comment, which will populate the comment option of the contract on the invoice.
		/// </summary>
		public string InvoiceComments { get; set; }

		/// <summary>
		/// The contracts invoice format internal id.
		/// </summary>
		public System.Guid? InvoiceFormatId { get; set; }

		/// <summary>
		/// The contracts invoice format name.
		/// </summary>
		public string InvoiceFormatName { get; set; }

		/// <summary>
		/// Gets or sets the invoice maximum flag.
		/// </summary>
		public bool InvoiceMaximum { get; set; }

		/// <summary>
		/// Gets or sets the language preference id selected when setting up the contract.
		/// </summary>
		public string LanguagePreferenceId { get; set; }

		/// <summary>
		/// Gets or sets the language preference name, which describes the language type preference selected when setting up the contract.
		/// </summary>
		public string LanguagePreferenceName { get; set; }

		/// <summary>
		/// Gets or sets the line of business internal id for the contract.
		/// </summary>
		public System.Guid LineOfBusinessId { get; set; }

		/// <summary>
		/// Gets or sets the line of business name for the contract.
		/// </summary>
		public string LineOfBusinessName { get; set; }

		/// <summary>
		///	The main contact's internal id, if any.
		/// </summary>
		public System.Guid MainContactId { get; set; }
		
		/// <summary>
		///	The main contact's firstname and lastname.
		/// </summary>
		public string MainContactName { get; set; }

		/// <summary>
		///	Maximum amount that can be attributed to the contract
		/// </summary>
		public decimal? MaximumAmount { get; set; }

		/// <summary>
		/// Gets or sets the opportunity internal id for the contract.
		/// </summary>
		public System.Guid OpportunityId { get; set; }

		/// <summary>
		/// Gets or sets the opportunity name for the contract.
		/// </summary>
		public string OpportunityName { get; set; }

		/// <summary>
		/// Gets or sets the opportunity alternate name for the contract.
		/// </summary>
		public string OpportunityAlternateName { get; set; }

		/// <summary>
		/// Gets or sets the other billing information the contract will have.
		/// </summary>
		public string OtherBillingInformation { get; set; }

		/// <summary>
		///	True if override task restriction is allowed
		/// </summary>
		public bool OverrideTaskRestriction { get; set; }

		/// <summary>
		///	True if the rate multiple overtime is allowed on the contract
		/// </summary>
		public bool Overtime { get; set; }

		/// <summary>
		///	The overtime percentage rate multiplier.
		/// </summary>
		public decimal? OvertimePercentage { get; set; }

		/// <summary>
		/// The terms of payment for invoices generated for the contract.
		/// </summary>
		public System.Guid? PaymentTermsId { get; set; }

		/// <summary>
		/// Name of the terms of payment for invoices generated for the contract.
		/// </summary>
		public string PaymentTermsName { get; set; }

		/// <summary>
		///	True if we want to prevent the tax code on contract assignments and projects from being changed during invoicing, otherwise false.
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
		/// Gets or sets the request internal id for the module.
		/// </summary>
		public System.Guid? RequestId { get; set; }

		/// <summary>
		/// Gets or sets the request name for the contract.
		/// </summary>
		public string RequestName { get; set; }

		/// <summary>
		///	True if request time is to be treated as a capital investment, otherwise false
		/// </summary>
		public bool RequestTimeCapital { get; set; }

		/// <summary>
		///	True if show main contact is allowed
		/// </summary>
		public bool ShowMainContact { get; set; }

		/// <summary>
		///	True if we want split billing enabled on the contract, otherwise false.
		///	This requires a contract billing type of Time and Materials or Fixed Fee.
		/// </summary>
		public bool SplitBilling { get; set; }

		/// <summary>
		///	Gets or sets the contract status internal id.
		/// </summary>
		public string StatusId { get; set; }

		/// <summary>
		///	Gets or sets the contract status name.
		/// </summary>
		public string StatusName { get; set; }

		/// <summary>
		/// True if taxes for the contract are to be calculated based on contract invoice record date, otherwise false.
		/// </summary>
		public bool TaxOnRecordDate { get; set; }

		/// <summary>
		/// True if taxes for the contract are to be calculated based on the sum of each invoice line, otherwise false.
		/// </summary>
		public bool TaxOnSum { get; set; }
		
		/// <summary>
		/// Flags this as a contract template if true, otherwise false.
		/// </summary>
		public bool Template { get; set; }

		/// <summary>
		///	The user who last updated the contract, internal id.
		/// </summary>
		public System.Guid? UpdatedById { get; set; }

		/// <summary>
		///	The user who last updated the contract, firstname and lastname.
		/// </summary>
		public string UpdatedByName { get; set; }

		/// <summary>
		///	The user who last updated the contract, alternate name.
		/// </summary>
		public string UpdatedByAlternateName { get; set; }

		/// <summary>
		///	The date and time the contract was last updated.
		/// </summary>
		public DateTime? UpdatedOn { get; set; }

		/// <summary>
		///	Use Address
		/// </summary>
		public int? UseAddress { get; set; }

		/// <summary>
		///	True if we want to use the daily exchange rate for contract vs office conversion during invoicing, otherwise false.
		/// </summary>
		public bool UseBODailyConversion { get; set; }

		/// <summary>
		///	The user-assigned unique contract id.
		/// </summary>
		public string UserDefinedContractId { get; set; }

		/// <summary>
		///	True if the time-off-the-top approver is different from the original approver, otherwise false.
		/// </summary>
		public bool UseTwoLevelApproval { get; set; }

		/// <summary>
		///	True if lines exceeding the maximum permitted amount in the contract billing information are to be sent to the approver, otherwise false.
		/// </summary>
		public bool UseTwoLevelOnContractOverage { get; set; }

		/// <summary>
		/// True if finalized contract invoices with time off the top are to be sent for approval, otherwise false.
		/// </summary>
		public bool UseTwoLevelOnWOffs { get; set; }

		/// <summary>
		/// Gets or sets the work code category internal id for the contract.
		/// </summary>
		public System.Guid? WorkCodeCategoryId { get; set; }

		/// <summary>
		/// Gets or sets the work code category name for the contract.
		/// </summary>
		public string WorkCodeCategoryName { get; set; }

		/// <summary>
		/// Gets or sets the work code internal id for the contract.
		/// </summary>
		public System.Guid? WorkCodeId { get; set; }

		/// <summary>
		/// Gets or sets the work code name for the contract.
		/// </summary>
		public string WorkCodeName { get; set; }
		
		/// <summary>
		/// The owning user internal id for the contract
		/// </summary>
		public System.Guid WorkPerformedForId { get; set; }

		/// <summary>
		/// The owning user name for the contract
		/// </summary>
		public string WorkPerformedForName { get; set; }
		
		/// <summary>
		/// The owning user alternate name for the contract
		/// </summary>
		public string WorkPerformedForAlternateName { get; set; }
	}
}

#pragma warning restore 1591
