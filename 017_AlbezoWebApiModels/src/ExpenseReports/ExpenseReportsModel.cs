using System.Collections.Generic;

namespace Albezo.WebApi.Models.ExpenseReports
{
	/// <summary>
	/// Return the list of expense reports.
	/// </summary>
	public class ExpenseReportsModel : BaseModel
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="ExpenseReportsModel"/> type.
		/// </summary>
		public ExpenseReportsModel()
		{
			// Starts empty so a query that matches no reports returns an empty list rather than
			// null.
			ExpenseReports = new List<ExpenseReportModel>();
		}

		/// <summary>
		/// Gets the expense reports.
		/// </summary>
		public IList<ExpenseReportModel> ExpenseReports { get; set; }
	}
}
