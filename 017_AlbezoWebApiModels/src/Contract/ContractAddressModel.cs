namespace Albezo.WebApi.Models.Contract
{
	/// <summary>
	/// Contract address model.
	/// </summary>
	public class ContractAddressModel : BaseModel
	{
		/// <summary>
		/// Gets or sets the address line 1.
		/// </summary>
		public string Address1 { get; set; }

		/// <summary>
		/// Gets or sets the address line 2.
		/// </summary>
		public string Address2 { get; set; }

		/// <summary>
		/// Gets or sets the address line 3.
		/// </summary>
		public string Address3 { get; set; }

		/// <summary>
		/// Gets or sets the type of address.
		/// <br />
		/// If set to AddressType.WorkLocation, a work location ID must be maintained
		/// </summary>
		public string AddressType { get; set; }

		/// <summary>
		/// Gets or sets the city.
		/// </summary>
		public string City { get; set; }

		/// <summary>
		/// Gets or sets the contact id.
		/// </summary>
		public IdentityModel<System.Guid> Contact { get; set; }

		/// <summary>
		/// Gets or sets the country.
		/// </summary>
		public IdentityModel<string> Country { get; set; }

		/// <summary>
		/// Gets or sets the customer id.
		/// </summary>
		public IdentityModel<System.Guid> Customer { get; set; }

		/// <summary>
		/// Gets or sets the postal/zip code.
		/// </summary>
		public string Postal { get; set; }

		/// <summary>
		/// Gets or sets the prefix.
		///  <br />
		/// typically "Contract Postal Address", "Contract Address", or "Contract Contact"
		/// </summary>
		public string Prefix { get; set; }

		/// <summary>
		/// Gets or sets the province.
		/// </summary>
		public IdentityModel<System.Guid> Province { get; set; }

		/// <summary>
		/// Gets or sets the work location id.
		/// </summary>
		public IdentityModel<System.Guid> WorkLocation { get; set; }

		/// <summary>
		/// Gets or sets the work location group id.
		/// </summary>
		public IdentityModel<System.Guid> WorkLocationGroup { get; set; }
	}
}
