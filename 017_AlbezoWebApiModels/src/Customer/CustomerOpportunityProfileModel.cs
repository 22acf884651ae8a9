using System;

namespace Albezo.WebApi.Models.Customer
{
	/// <summary>
	/// Customer opportunity profile model.
	/// </summary>
	public class CustomerOpportunityProfileModel : BaseModel
	{
		/// <summary>
		/// Gets or sets the account manager identifier.
		/// </summary>
		public IdentityModel<Guid> AccountManager { get; set; }

		/// <summary>
		/// Gets or sets the account type identifier.
		/// </summary>
		public IdentityModel<Guid> AccountType { get; set; }

		/// <summary>
		/// Gets or sets the customer identifier.
		/// </summary>
		public IdentityModel<Guid> Customer { get; set; }

		/// <summary>
		/// Gets or sets the customer status identifier.
		/// </summary>
		public IdentityModel<Guid> CustomerStatus { get; set; }

		/// <summary>
		/// Gets or sets the email address.
		/// </summary>
		public string Email { get; set; }

		/// <summary>
		/// Gets or sets the industry type.
		/// </summary>
		public IdentityModel<Guid> IndustryType { get; set; }

		/// <summary>
		/// Gets or sets the primary contact identifier.
		/// </summary>
		public IdentityModel<Guid> PrimaryContact { get; set; }

		/// <summary>
		/// Gets or sets the sales phone.
		/// </summary>
		public string SalesPhone { get; set; }

		/// <summary>
		/// Gets or sets the sales region identifier.
		/// </summary>
		public IdentityModel<Guid?> SalesRegion { get; set; }

		/// <summary>
		/// Gets or sets the sales representative identifier.
		/// </summary>
		public IdentityModel<Guid> SalesRep { get; set; }

		/// <summary>
		/// Gets or sets the telemarketer representative identifier.
		/// </summary>
		public IdentityModel<Guid> Telemarketer { get; set; }

		/// <summary>
		/// Gets or sets the title.
		/// </summary>
		public string Title { get; set; }
	}
}
