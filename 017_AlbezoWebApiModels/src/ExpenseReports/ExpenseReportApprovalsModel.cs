using System.Collections.Generic;

namespace Albezo.WebApi.Models.ExpenseReports
{
	/// <summary>
	/// Expense Report Approvals Model.
	/// </summary>
	public class ExpenseReportApprovalsModel : BaseModel
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="ExpenseReportApprovalsModel"/> type.
		/// </summary>
		public ExpenseReportApprovalsModel()
		{
			// All three approver lists start empty, so a report with no approvers of a given kind
			// yields an empty list. Code that fills them can add without a null check.
			Approver = new List<ExpenseReportApprovalModel>();
			// Finance approvers are kept apart from ordinary approvers; an approval model belongs
			// in whichever list matches its approver stage.
			FinanceApprover = new List<ExpenseReportApprovalModel>();
			// Threshold approvers get their own list, matching the threshold manager and action
			// date on the expense report.
			ThresholdApprover = new List<ExpenseReportApprovalModel>();
		}

		/// <summary>
		/// Gets the list of approver.
		/// </summary>
		public IList<ExpenseReportApprovalModel> Approver { get; set; }

		/// <summary>
		/// Gets the list of finance approver.
		/// </summary>
		public IList<ExpenseReportApprovalModel> FinanceApprover { get; set; }

		/// <summary>
		/// Gets the list of threshold approver.
		/// </summary>
		public IList<ExpenseReportApprovalModel> ThresholdApprover { get; set; }
	}
}
