using Albezo.BusinessServices.Customer;

namespace Albezo.WebApi.Models.Customer
{
	/// <summary>
	/// Customer address model.
	/// </summary>
	public class CustomerAddressModel : BaseModel
	{
		/// <summary>
		/// Gets or sets the customer's address.
		/// </summary>
		public string Address { get; set; }

		/// <summary>
		/// Gets or sets the customer's address line 2.
		/// </summary>
		public string AddressLine2 { get; set; }

		/// <summary>
		/// Gets or sets the customer's address line 3.
		/// </summary>
		public string AddressLine3 { get; set; }

		/// <summary>
		/// Gets or sets the type of address.
		/// <br />
		/// If set to AddressType.WorkLocation, a work location ID must be maintained
		/// </summary>
		public AddressType AddressType { get; set; }

		/// <summary>
		/// Gets or sets the customer's city.
		/// </summary>
		public string City { get; set; }

		/// <summary>
		/// Gets or sets the customer's country.
		/// </summary>
		public IdentityModel<string> Country { get; set; }

		/// <summary>
		/// Gets or sets the customer's postal/zip code.
		/// </summary>
		public string Postal { get; set; }

		/// <summary>
		/// Gets or sets the customer's province.
		/// </summary>
		public IdentityModel<System.Guid> Province { get; set; }
	}
}
