using Albezo.CommonServices.Shared.NameValueLists;
using System;

namespace Albezo.WebApi.Models.ExpenseReports
{
	/// <summary>
	/// ExpenseReportApproval Model.
	/// </summary>
	public class ExpenseReportApprovalModel : BaseModel
	{
		/// <summary>
		/// Gets or sets the approver type.
		/// </summary>
		public ApproverTypes ApproverType { get; set; }

		/// <summary>
		/// Gets the approval status of this expense report.
		/// <br />
		/// | Notation | Description |
		/// | ---- | ----|
		/// | E | Unrequested |
		/// | J | Rejected |
		/// | A | Approved |
		/// | T | Pre-Approved |
		/// | P | Posted |
		/// | R | Returned |
		/// </summary>
		public string ApprovalStatus { get; set; }

		/// <summary>
		/// Gets the expense report identifier.
		/// </summary>
		public IdentityModel<Guid> ExpenseReport { get; set; }

		/// <summary>
		/// Gets the resource identifier.
		/// </summary>
		public IdentityModel<Guid> Resource { get; set; }

		/// <summary>
		/// Gets the resource submit date.
		/// </summary>
		public DateTime ResourceSubmitDate { get; set; }

		/// <summary>
		/// Gets the url to view the report.
		/// </summary>
		public string Url { get; internal set; }
	}
}
