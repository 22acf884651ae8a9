using System;

namespace Albezo.BusinessServices.Repositories.Product
{
	/// <summary>
	/// DTO for Product SLA details 
	/// </summary>
	public class ProductSLADTO
	{
		/// <summary>
		/// is 24x7 checked.
		/// </summary>
		public bool By24x7 { get; set; }
		/// <summary>
		/// End Day.
		/// </summary>
		public int? EndDay { get; set; }
		/// <summary>
		/// End Time
		/// </summary>
		public string EndTime { get; set; }
		/// <summary>
		/// Expiry Date
		/// </summary>
		public DateTime? ExpiryDate { get; set; }
		/// <summary>
		/// Product Id.
		/// </summary>
		public Guid ProductId { get; set; }
		/// <summary>
		/// Product Name.
		/// </summary>
		public string ProductName { get; set; }
		/// <summary>
		/// Start Day.
		/// </summary>
		public int? StartDay { get; set; }
		/// <summary>
		/// Start Time.
		/// </summary>
		public string StartTime { get; set; }
	}
}
