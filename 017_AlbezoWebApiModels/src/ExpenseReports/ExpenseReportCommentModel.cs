namespace Albezo.WebApi.Models.ExpenseReports
{
	/// <summary>
	/// ExpenseReportComment Model.
	/// </summary>
	public class ExpenseReportCommentModel
	{

		/// <summary>
		/// Gets a string comment.
		/// </summary>
		public string Comment { get; set; }

	}
}
