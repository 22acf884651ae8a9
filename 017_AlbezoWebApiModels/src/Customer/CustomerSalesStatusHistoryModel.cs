using System;

namespace Albezo.WebApi.Models.Customer
{
	/// <summary>
	/// Customer sales status model.
	/// </summary>
	public class CustomerSalesStatusHistoryModel : BaseModel
	{
		/// <summary>
		/// Gets or sets the change date.
		/// </summary>
		public DateTime ChangeDate { get; set; }

		/// <summary>
		/// Gets or sets where changed by id.
		/// </summary>
		public IdentityModel<Guid> ChangedBy { get; set; }

		/// <summary>
		/// Gets or sets the customer id.
		/// </summary>
		public Guid CustomerId { get; set; }

		/// <summary>
		/// Gets or sets the sales status code.
		/// </summary>
		public IdentityModel<string> SalesStatus { get; set; }

		/// <summary>
		/// Gets or sets the sales status history id.
		/// </summary>
		public Guid SalesStatusHistoryId { get; set; }
	}
}
