using System;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.ExpenseReports
{
	/// <summary>
	/// SimpleExpenseReportApproval Model.
	/// </summary>
	public class SimpleExpenseReportApprovalModel : BaseModel
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="SimpleExpenseReportApprovalModel"/> class.
		/// </summary>
		public SimpleExpenseReportApprovalModel()
		{
			// Starts empty, so an approval that rejects no line items needs no list in the
			// request. The list is still subject to the RequiredGuid check declared on the
			// property.
			RejectLineItems = new List<IdentityModel<Guid>>();
		}

		/// <summary>
		/// Gets or sets expenses to reject.
		/// </summary>
		[Attributes.RequiredGuid(false)]
		public IList<IdentityModel<Guid>> RejectLineItems { get; set; }
	}
}
