using Albezo.WebApi.Models.KnowledgeManagement;
using Albezo.WebApi.Models.WorkEntity;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Albezo.WebApi.Models.Customer
{
	/// <summary>
	/// Customer model.
	/// </summary>
	public class CustomerModel : BaseModel
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="CustomerModel"/> class.
		/// </summary>
		public CustomerModel()
		{
			// The parameterless constructor leaves SalesStatusHistories to its property
			// initializer, so all five collections start empty, just as in the other constructor.
			Addresses = new List<CustomerAddressModel>();
			AvailableToResources = new List<IdentityModel<Guid>>();
			BillingOffices = new List<IdentityModel<Guid>>();
			Locations = new List<WorkLocationModel>();
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="CustomerModel"/> class.
		/// </summary>
		public CustomerModel(
			IEnumerable<CustomerAddressModel> addresses = null,
			IEnumerable<IdentityModel<Guid>> availableToResources = null,
			IEnumerable<IdentityModel<Guid>> billingOffices = null,
			IEnumerable<CustomerSalesStatusHistoryModel> salesStatusHistories = null,
			IEnumerable<WorkLocationModel> workLocations = null)
		{
			// Each argument is copied into a new list, so later changes to the caller's sequence
			// do not affect the model, and the reverse holds too. A null argument becomes an empty
			// list.
			Addresses = new List<CustomerAddressModel>(addresses ?? Enumerable.Empty<CustomerAddressModel>());
			// A null argument means "none given" and gives an empty list. The collection is still
			// separate from AvailableToAll, which is a distinct flag.
			AvailableToResources = new List<IdentityModel<Guid>>(availableToResources ?? Enumerable.Empty<IdentityModel<Guid>>());
			BillingOffices = new List<IdentityModel<Guid>>(billingOffices ?? Enumerable.Empty<IdentityModel<Guid>>());
			// Only this constructor takes sales status histories, because the parameterless one
			// relies on the property initializer. Both paths end with an empty list when nothing
			// is supplied.
			SalesStatusHistories = new List<CustomerSalesStatusHistoryModel>(salesStatusHistories ?? Enumerable.Empty<CustomerSalesStatusHistoryModel>());
			// The constructor parameter is named workLocations, but it fills the Locations
			// property. Property initializers run before this body, so these assignments replace
			// the lists they created.
			Locations = new List<WorkLocationModel>(workLocations ?? Enumerable.Empty<WorkLocationModel>());
		}

		/// <summary>
		/// Gets or sets the account manager identifier.
		/// </summary>
		public IdentityModel<Guid?> AccountManager { get; set; }

		/// <summary>
		/// Gets or sets the account type identifier.
		/// </summary>
		public IdentityModel<Guid?> AccountType { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to allow engagement.
		/// </summary>
		public bool AllowEngagement { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to allow report card.
		/// </summary>
		public bool AllowReportCard { get; set; }

		/// <summary>
		/// Gets or sets the customer annual revenue identifier.
		/// </summary>
		public IdentityModel<Guid?> AnnualRevenue { get; set; }

		/// <summary>
		/// Gets the attached documents to the customer record.
		/// </summary>
		public IList<KnowledgeItemModel> Attachments { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to make the customer available to all resources.
		/// </summary>
		public bool AvailableToAll { get; set; }

		/// <summary>
		/// Gets or sets the campaign identifier.
		/// </summary>
		public IdentityModel<Guid?> Campaign { get; set; }

		/// <summary>
		/// Gets the created by identifier.
		/// </summary>
		public IdentityModel<Guid> CreatedBy { get; set; }

		/// <summary>
		/// Gets the date time the customer was created.
		/// </summary>
		public DateTime CreatedOn { get; set; }

		/// <summary>
		/// Gets or sets the customer identifier.
		/// </summary>
		public IdentityModel<Guid> Customer { get; set; }

		/// <summary>
		/// Gets or sets the customer status identifier.
		/// </summary>
		public IdentityModel<Guid?> CustomerStatus { get; set; }

		/// <summary>
		/// Gets or sets the description.
		/// </summary>
		public string Description { get; set; }

		/// <summary>
		/// Gets or sets the number of employees identifier.
		/// </summary>
		public IdentityModel<Guid?> Employees { get; set; }

		/// <summary>
		/// Gets or sets the history comment.
		/// </summary>
		public string HistoryComment { get; set; }

		/// <summary>
		/// Gets or sets the industry type identifier.
		/// </summary>
		public IdentityModel<Guid?> IndustryType { get; set; }

		/// <summary>
		/// Gets or sets the parent identifier.
		/// </summary>
		public IdentityModel<Guid?> ParentCustomer { get; set; }

		/// <summary>
		/// Gets or sets the value indicating parent customer access.
		/// </summary>
		public bool ParentCustomerAccess { get; set; }

		/// <summary>
		/// Gets the customer office phone numbers.
		/// </summary>
		public CustomerPhoneNumberModel PhoneNumbers { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether the customer is qualified.
		/// </summary>
		public bool Qualified { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether the account manager is allowed reference.
		/// </summary>
		public bool Reference { get; set; }

		/// <summary>
		/// Gets or sets the sales region.
		/// </summary>
		public IdentityModel<Guid?> SalesRegion { get; set; }

		/// <summary>
		/// Gets or sets the sales representative identifier.
		/// </summary>
		public IdentityModel<Guid?> SalesRep { get; set; }

		/// <summary>
		/// Gets or sets the sales status code.
		/// </summary>
		public IdentityModel<string> SalesStatus { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether the survey option is enabled.
		/// </summary>
		public bool SurveyEnabled { get; set; }

		/// <summary>
		/// Gets or sets value indicating whether the customer is tax exempt.
		/// </summary>
		public bool TaxExempt { get; set; }

		/// <summary>
		/// Gets or sets the tax exempt identifier.
		/// </summary>
		public string TaxExemptId { get; set; }

		/// <summary>
		/// Gets or sets telemarketer's resource identifier.
		/// </summary>
		public IdentityModel<Guid?> Telemarketer { get; set; }

		/// <summary>
		/// Gets or sets the last updated by identifier.
		/// </summary>
		public IdentityModel<Guid?> UpdatedBy { get; set; }

		/// <summary>
		/// Gets or sets the date/time the item last updated.
		/// </summary>

		public DateTime? UpdatedOn { get; set; }

		/// <summary>
		/// Gets or sets the user defined id for the customer.
		/// </summary>
		public string UserDefinedCustomerId { get; set; }

		/// <summary>
		/// Gets or sets the VAT registration number.
		/// </summary>
		public string VATRegNumber { get; set; }

		/// <summary>
		/// Gets or sets the web API URL address.
		/// </summary>
		public string WebApiUrl { get; set; }

		/// <summary>
		/// Gets or sets the website address.
		/// </summary>
		public string WebSite { get; set; }

		/// <summary>
		/// Gets the customer's addresses.
		/// </summary>
		public IList<CustomerAddressModel> Addresses { get; set; } = new List<CustomerAddressModel>();

		/// <summary>
		/// Gets the resources the customer is available to if not available to all.
		/// </summary>
		public IList<IdentityModel<Guid>> AvailableToResources { get; set; } = new List<IdentityModel<Guid>>();

		/// <summary>
		/// Gets where the customer is billed.
		/// </summary>
		public IList<IdentityModel<Guid>> BillingOffices { get; set; } = new List<IdentityModel<Guid>>();

		/// <summary>
		/// Gets the customer's sales status change history.
		/// </summary>
		public IList<CustomerSalesStatusHistoryModel> SalesStatusHistories { get; set; } = new List<CustomerSalesStatusHistoryModel>();

		/// <summary>
		/// Gets the location of the customer.
		/// </summary>
		public IList<WorkLocationModel> Locations { get; set; } = new List<WorkLocationModel>();
	}
}
