using System;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
	/// <summary>
	///     Represents a daily scheduled date of effort. 
	/// </summary>
	public class DailyAllocation
	{
		/// <summary>
		///     The date of the current record.   
		/// </summary>
		public DateTime Date { get; set; }

		/// <summary>
		///     The effort scheduled for the day and the specified resource.  
		/// </summary>
		public decimal Hours { get; set; }

		/// <summary>
		///     The resource id associated with the current allocation. 
		/// </summary>
		public Guid ResourceId { get; set; }

		/// <summary>
		///     The resource manager id
		/// </summary>
		public Guid ResourceManagerId { get; set; }

		/// <summary>
		///     The calculated utiliztion (Effort/Daily Capacity). 
		/// </summary>
		public decimal Utilization { get; set; }
	}
}
