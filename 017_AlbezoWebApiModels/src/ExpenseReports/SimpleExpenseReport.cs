using Albezo.WebApi.Models.Attachments;
using Albezo.WebApi.Models.ConfigurableFields;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Albezo.WebApi.Models.ExpenseReports
{
	/// <summary>
	/// Simple Expense Report Item Model.
	/// </summary>
	public class SimpleExpenseReportItemModel
	{
		/// <summary>
		/// Gets or sets the expense Id.
		/// </summary>
		public Guid ExpenseId { get; set; }

		/// <summary>
		/// Gets or sets the currency.
		/// </summary>
		internal string CurrencyCode { get; set; }

		/// <summary>
		/// Gets or sets the exchangeRate.
		/// </summary>
		internal decimal ExchangeRateMultiplier { get; set; }

		/// <summary>
		/// Gets or sets the exchangeRate.
		/// </summary>
		internal decimal ExhangeRate { get; set; }

		/// <summary>
		/// Gets or sets the quantity.
		/// </summary>
		internal decimal Quantity { get; set; }

		/// <summary>
		/// Gets or sets the unit price.
		/// </summary>
		internal decimal UnitPrice { get; set; }
	}

	/// <summary>
	/// Simple Expense Report Model.
	/// </summary>
	public class SimpleExpenseReportModel : BaseModel
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="SimpleExpenseReportModel"/> type.
		/// </summary>
		public SimpleExpenseReportModel()
		{
			// The item list starts empty. Item currency, rate, quantity and price are internal, so
			// a client can only send expense identifiers, and the rest must be filled on the
			// server.
			Expenses = new List<SimpleExpenseReportItemModel>();
			// Attachments is marked Required, so it starts as an empty list to pass validation
			// when the client sends none.
			Attachments = new List<AttachmentModel>();
			// The setter is internal, so this instance is what clients outside the assembly see.
			// Configurable field edits arrive through FieldChanges instead.
			ConfigurableFields = new ConfigurableFieldsModel();
		}

		/// <summary>
		/// Gets or sets advance.
		/// </summary>
		public decimal? Advance { get; set; }

		/// <summary>
		/// Gets or sets the attachments.
		/// </summary>
		[Required]
		public IList<AttachmentModel> Attachments { get; set; }

		/// <summary>
		/// Gets or sets comments.
		/// </summary>
		public string Comments { get; set; }

		/// <summary>
		/// Gets the configurable field values.
		/// </summary>
		public ConfigurableFieldsModel ConfigurableFields { get; internal set; }

		/// <summary>
		/// Gets or sets the engagement identifier.
		/// </summary>
		[Attributes.RequiredGuid(false)]
		public IdentityModel<Guid> Engagement { get; set; }

		/// <summary>
		/// Gets or sets the expense report identifier.
		/// </summary>
		public Guid ExpenseReportId { get; set; }

		/// <summary>
		/// Gets or sets the expenses.
		/// </summary>
		public IList<SimpleExpenseReportItemModel> Expenses { get; set; }

		/// <summary>
		/// Gets or sets the configurable field changes.
		/// </summary>
		[Required]
		public ICollection<FieldChangeModel> FieldChanges { get; set; }

		/// <summary>
		/// Gets or sets the resource identifier.
		/// </summary>
		[Attributes.RequiredGuid(false)]
		public IdentityModel<Guid> Resource { get; set; }

		/// <summary>
		/// Gets or sets the cash amount to return.
		/// </summary>
		public decimal? ReturnAmount { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether the cash is returned or not.
		/// </summary>
		public bool? ReturnCash { get; set; }

		/// <summary>
		/// Gets or sets the return currency code identifier.
		/// </summary>
		public string ReturnCurrency { get; set; }

		/// <summary>
		/// Gets or sets the base currency code.
		/// </summary>
		internal string BaseCurrency { get; set; }

		/// <summary>
		/// Gets or sets the converted total.
		/// </summary>
		internal decimal ConvertedTotal { get; set; }

		/// <summary>
		/// Gets or sets the customer identifier.
		/// </summary>
		internal IdentityModel<Guid> Customer { get; set; }

		/// <summary>
		/// Gets or sets the global workgroup identifier.
		/// </summary>
		internal Guid GlobalWorkgroupId { get; set; }

		/// <summary>
		/// Gets or sets the expense report status identifier.
		/// </summary>
		internal string Status { get; set; }

		/// <summary>
		/// Gets or sets the workgroup identifier.
		/// </summary>
		internal Guid WorkgroupId { get; set; }
	}
}
