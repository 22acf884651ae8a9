using System;

namespace Albezo.WebApi.Models.Customer
{
	/// <summary>
	/// Customer history item.
	/// </summary>
	public class CustomerHistoryModel : BaseModel
	{
		/// <summary>
		/// Gets or sets comments.
		/// </summary>
		public string Comments { get; set; }

		/// <summary>
		/// Gets or sets the created by identifier
		/// </summary>
		public IdentityModel<Guid> CreatedBy { get; set; }

		/// <summary>
		/// Gets or sets the created date/time
		/// </summary>
		public DateTime CreatedOn { get; set; }

		/// <summary>
		/// Gets or sets the type of history item
		/// </summary>
		public string CustomerHistoryType { get; set; }

		/// <summary>
		/// Gets or sets the customer identifier
		/// </summary>
		public Guid CustomerId { get; set; }

		/// <summary>
		/// Gets or sets the filter
		/// </summary>
		public short Filter { get; set; }

		/// <summary>
		/// Gets or sets the history identifier
		/// </summary>
		public Guid HistoryId { get; set; }

		/// <summary>
		/// Gets or sets the reference identifier
		/// </summary>
		public Guid ReferenceId { get; set; }

		/// <summary>
		/// Gets or sets the trace
		/// </summary>
		public string Trace { get; set; }
	}
}
