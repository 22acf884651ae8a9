#pragma warning disable 1591

using System;
using System.Data.Common;

namespace Albezo.BusinessServices.Repositories.Contract
{
	/// <summary>
	/// Data transfer object representing an address on a contract.
	/// </summary>
	public class ContractAddressDTO
	{
		/// <summary>
		/// Address for display configuration line 1.
		/// </summary>
		public string Address1 { get; set; }
		
		/// <summary>
		/// Address for display configuration line 2.
		/// </summary>
		public string Address2 { get; set; }
		
		/// <summary>
		/// Address for display configuration line 3.
		/// </summary>
		public string Address3 { get; set; }
		
		/// <summary>
		/// The type of address.
		/// </summary>
		/// <remarks>As reported by the AddressType field in areport_Customer_InvoiceProperties.</remarks>
		public string AddressType { get; set; }
		
		/// <summary>
		/// The city in the address.
		/// </summary>
		public string City { get; set; }
		
		/// <summary>
		/// The contact associated with the address.
		/// </summary>
		public System.Guid ContactId { get; set; }

		/// <summary>
		/// Name of the contact associated with the address.
		/// </summary>
		public string ContactName { get; set; }

		/// <summary>
		/// The country (encoded as an ISO-3166-1 alpha-2 code).
		/// </summary>
		public string CountryId { get; set; }

		/// <summary>
		/// Name of the country
		/// </summary>
		public string CountryName { get; set; }

		/// <summary>
		/// The customer associated with the address.
		/// </summary>
		public System.Guid CustomerId { get; set; }

		/// <summary>
		/// Name of the customer associated with the address.
		/// </summary>
		public string CustomerName { get; set; }

		/// <summary>
		/// The postal code in the address.
		/// </summary>
		public string Postal { get; set; }
		
		/// <summary>
		/// The prefix, if any, attached to the address.
		/// </summary>
		/// <remarks>As tracked in the AreportPrefix field in areport_Customer_InvoiceProperties.</remarks>
		public string Prefix { get; set; }
		
		/// <summary>
		/// The province (or state) in the address.
		/// </summary>
		public System.Guid ProvinceId { get; set; }

		/// <summary>
		/// Name of the province.
		/// </summary>
		public string ProvinceName { get; set; }

		/// <summary>
		/// The work location group associated with the address.
		/// </summary>
		public System.Guid WorkLocationGroupId { get; set; }

		/// <summary>
		/// Name of the work location group.
		/// </summary>
		public string WorkLocationGroupName { get; set; }

		/// <summary>
		/// The work location associated with the address.
		/// </summary>
		public System.Guid WorkLocationId { get; set; }

		/// <summary>
		/// Name of the work location.
		/// </summary>
		public string WorkLocationName { get; set; }
	}
}

#pragma warning restore 1591
