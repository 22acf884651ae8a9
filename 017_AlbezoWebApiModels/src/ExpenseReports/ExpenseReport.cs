using Albezo.WebApi.Models.Attachments;
using Albezo.WebApi.Models.ConfigurableFields;
using Albezo.WebApi.Models.Expenses;
using System;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.ExpenseReports
{
	/// <summary>
	/// Represents an account information summary for a requested GLA within an ExpenseReport.
	/// </summary>
	public class AccountInformationModel : BaseModel
	{
		/// <summary>
		/// Gets a value indicating whether the expense is billable.
		/// </summary>
		public bool Billable { get; internal set; }

		/// <summary>
		/// Gets the code of the GLA for which information is being returned.
		/// </summary>
		public string GLACode { get; internal set; }

		/// <summary>
		/// Gets the column priority passed in the request.
		/// </summary>
		public int Priority { get; internal set; }

		/// <summary>
		/// Gets a value indicating whether the expense is reimbursable.
		/// </summary>
		public bool ReimbursableExpense { get; internal set; }

		/// <summary>
		/// Gets the total of the tax amount on the expenses.
		/// </summary>
		public decimal TaxAmount { get; internal set; }

		/// <summary>
		/// Gets the tax code linked to the list of matching expenses, or the default one if no matching expense is found.
		/// </summary>
		public string TaxCode { get; internal set; }
	}

	/// <summary>
	/// Return ExpenseReport Model.
	/// </summary>
	public class ExpenseReportModel : BaseModel
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="ExpenseReportModel"/> type.
		/// </summary>
		public ExpenseReportModel()
		{
			// The configurable fields start non-null here, but the public setter lets a caller
			// assign null later, so readers should not assume a value.
			ConfigurableFields = new ConfigurableFieldsModel();
			// ExpensesAccount starts as an empty list, so a report with no matching GLA requests
			// serializes an empty array rather than null. Expenses, Attachments and
			// ExpenseLimitOverWarnings are not created here and stay null until they are assigned.
			ExpensesAccount = new List<AccountInformationModel>();
		}

		/// <summary>
		/// Gets or sets advance.
		/// </summary>
		public decimal? Advance { get; set; }

		/// <summary>
		/// Gets or sets the attachments.
		/// </summary>
		public IList<AttachmentModel> Attachments { get; set; }

		/// <summary>
		/// Gets or sets comments.
		/// </summary>
		public string Comments { get; set; }

		/// <summary>
		/// Gets or sets the configurable field values.
		/// </summary>
		public ConfigurableFieldsModel ConfigurableFields { get; set; }

		/// <summary>
		/// Gets or sets the created by identifier.
		/// </summary>
		public IdentityModel<Guid> CreatedBy { get; set; }

		/// <summary>
		/// Gets or sets the date/time that the report was created.
		/// </summary>
		public DateTime CreatedOn { get; set; }

		/// <summary>
		/// Gets or sets the currency code identifier.
		/// </summary>
		public IdentityModel<string> Currency { get; set; }

		/// <summary>
		/// Gets or sets the customer identifier.
		/// </summary>
		public IdentityModel<Guid> Customer { get; set; }

		/// <summary>
		/// Gets or sets the cut-off date.
		/// </summary>
		public DateTime? CutoffDate { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether this report needs to be deleted.
		/// </summary>
		public bool Deleted { get; set; }

		/// <summary>
		/// Gets or sets the deleted by identifier.
		/// </summary>
		public IdentityModel<Guid?> DeletedBy { get; set; }

		/// <summary>
		/// Gets or sets the deleted on date time.
		/// </summary>
		public DateTime? DeletedOn { get; set; }

		/// <summary>
		/// Gets or sets the engagement identifier.
		/// </summary>
		public IdentityModel<Guid> Engagement { get; set; }

		/// <summary>
		/// Gets or sets the expense approver.
		/// </summary>
		public string ExpenseApprover { get; set; }

		/// <summary>
		/// Gets or sets list of expense limit over rules broken.
		/// </summary>
		public IList<BrokenRuleModel> ExpenseLimitOverWarnings { get; set; }

		/// <summary>
		/// Gets the expense report identifier.
		/// </summary>
		public Guid ExpenseReportId { get; internal set; }

		/// <summary>
		/// Gets the expense report number.
		/// </summary>
		public int ExpenseReportNumber { get; internal set; }

		/// <summary>
		/// Gets or sets the expense status identifier.
		/// <br />
		/// | Notation | Description |
		/// | ---- | ----|
		/// | E | Unrequested |
		/// | J | Rejected |
		/// | A | Approved |
		/// | T | Pre-Approved |
		/// | P | Posted |
		/// | R | Returned |
		/// | PA | Pending Approval |
		/// | SA | Suspended Approval |
		/// | IS | Intelligent Search |
		/// </summary>
		public IdentityModel<string> ExpenseReportStatus { get; set; }

		/// <summary>
		/// Gets or sets the expenses.
		/// </summary>
		public IList<ExpenseModel> Expenses { get; internal set; }

		/// <summary>
		/// Gets or sets the expenses account's information.
		/// </summary>
		public IList<AccountInformationModel> ExpensesAccount { get; internal set; }

		/// <summary>
		/// Gets or sets the finance identifier.
		/// </summary>
		public IdentityModel<Guid?> Finance { get; set; }

		/// <summary>
		/// Gets or sets the finance action date.
		/// </summary>
		public DateTime? FinanceActionDate { get; set; }

		/// <summary>
		/// Gets or sets the global legal entity identifier.
		/// </summary>
		public IdentityModel<Guid> GlobalWorkgroup { get; set; }

		/// <summary>
		/// Gets or sets the language.
		/// </summary>
		public string Language { get; set; }

		/// <summary>
		/// Gets or sets the supervisor of the submitting employee.
		/// </summary>
		public IdentityModel<Guid?> Manager { get; set; }

		/// <summary>
		/// Gets or sets the manager action date.
		/// </summary>
		public DateTime? ManagerActionDate { get; set; }

		/// <summary>
		/// Gets or sets the resource identifier.
		/// </summary>
		public IdentityModel<Guid> Resource { get; set; }

		/// <summary>
		/// Gets or sets the office phone number of the resource who is submitting the report.
		/// </summary>
		public string ResourceOfficeNumber { get; set; }

		/// <summary>
		/// Gets or sets the resource submit date.
		/// </summary>
		public DateTime? ResourceSubmitDate { get; set; }

		/// <summary>
		/// Gets or sets the return cash amount.
		/// </summary>
		public decimal? ReturnCash { get; set; }

		/// <summary>
		/// Gets or sets the returned currency.
		/// </summary>
		public string ReturnedCurrency { get; set; }

		/// <summary>
		/// Gets or sets the returned currency amount.
		/// </summary>
		public decimal? ReturnedCurrencyAmount { get; set; }

		/// <summary>
		/// Gets or sets the submitter.
		/// </summary>
		public IdentityModel<Guid?> SubmittedBy { get; set; }

		/// <summary>
		/// Gets or sets the threshold action date.
		/// </summary>
		public DateTime? ThresholdActionDate { get; set; }

		/// <summary>
		/// Gets or sets the threshold manager identifier.
		/// </summary>
		public IdentityModel<Guid?> ThresholdManager { get; set; }

		/// <summary>
		/// Gets or sets the total expenses.
		/// </summary>
		public decimal TotalExpenses { get; set; }

		/// <summary>
		/// Gets or sets the last updated by identifier.
		/// </summary>
		public IdentityModel<Guid?> UpdatedBy { get; set; }

		/// <summary>
		/// Gets or sets the updated on date time.
		/// </summary>
		public DateTime? UpdatedOn { get; set; }

		/// <summary>
		/// Gets or sets the user defined resource identifier.
		/// </summary>
		public string UserDefinedResourceId { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to use threshold expense.
		/// </summary>
		public bool? UseThresholdExpense { get; set; }

		/// <summary>
		/// Gets or sets the workgroup identifier.
		/// </summary>
		public IdentityModel<Guid> Workgroup { get; set; }
	}
}
