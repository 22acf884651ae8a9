using System;

namespace Albezo.WebApi.Models.Customer
{
	/// <summary>
	/// Customer Contract model.
	/// </summary>
	public class CustomerContractModel : BaseModel
	{
		/// <summary>
		/// Gets a value indicating whether the contract is available to the Resource Center
		/// </summary>
		public bool AvailableToUser { get; set; }

		/// <summary>
		/// Gets or sets the contract id.
		/// </summary>
		public IdentityModel<Guid> Contract { get; set; }

		/// <summary>
		/// Gets the date/time the item was created.
		/// </summary>
		public DateTime CreatedOn { get; set; }

		/// <summary>
		/// Gets or sets the customer id.
		/// </summary>
		public IdentityModel<Guid> Customer { get; set; }

		/// <summary>
		/// Gets or sets the contract help desk code.
		/// </summary>
		public IdentityModel<Guid> HelpDesk { get; set; }

		/// <summary>
		/// Gets or sets the contract manager id.
		/// </summary>
		public IdentityModel<Guid> Manager { get; set; }

		/// <summary>
		/// Gets or sets the status code
		/// </summary>
		public IdentityModel<string> Status { get; set; }

		/// <summary>
		/// Gets the days/time the item last updated.
		/// </summary>
		public DateTime? UpdatedOn { get; set; }
	}
}
