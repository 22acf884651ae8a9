using System;
using System.ComponentModel.DataAnnotations;

namespace Albezo.WebApi.Models.Expenses
{
	/// <summary>
	/// Represents an expense type.
	/// </summary>
	public class ExpenseTypeModel : BaseModel
	{
		/// <summary>
		/// Gets or sets a value indicating whether the expense cannot be submitted when the attachment threshold is exceeded.
		/// </summary>
		public bool ActionReject { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether a warning is issued when an expense exceeds the attachment threshold.
		/// </summary>
		public bool ActionWarn { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether the associated file uploaded is required on expense ledger submission.
		/// </summary>
		public bool AttachmentRequired { get; set; }

		/// <summary>
		/// Gets or sets the threshold set for displaying a warning or limiting submission of the expense.
		/// </summary>
		public decimal? AttachmentThreshold { get; set; }

		/// <summary>
		/// Gets or sets the currency used to decide if the limit is exceeded.
		/// </summary>
		public string AttachThresholdCurrency { get; set; }

		/// <summary>
		/// Gets or sets the category.
		/// </summary>
		public IdentityModel<Guid> Category { get; set; }

		/// <summary>
		/// Gets or sets the default currency code.
		/// </summary>
		public string DefaultCurrencyCode { get; set; }

		/// <summary>
		/// Gets or sets the description/notes associated with the expense type.
		/// </summary>
		public string Description { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether more than one currency can be used when entering an expense against the expense type.
		/// </summary>
		public bool EnableCurrency { get; set; }

		/// <summary>
		/// Gets or sets the limit associated with the expense.
		/// </summary>
		public string ExpenseLimitCode { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether the quantity for the expense type is fixed.
		/// </summary>
		public bool FixedQuantity { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether the unit cost of the expense type is fixed.
		/// <br />
		/// If true, the unit cost field is a read-only field according to the configuration of Albezo OED.
		/// <br />
		/// If false, the unit cost field is editable in Albezo OED.
		/// </summary>
		public bool FixedUnitCost { get; set; }

		/// <summary>
		/// Gets or sets the value of the limit that can be charged without incurring a warning.
		/// </summary>
		public decimal? MaxLimit { get; set; }

		/// <summary>
		/// Gets or sets the default quantity.
		/// </summary>
		public decimal Quantity { get; set; }

		/// <summary>
		/// Gets or sets the recoverable tax associated with the expense type.
		/// <br />
		/// A tax code that identifies the tax applicable to expenses associated with this expense type. The GUID for a tax code can be retrieved from the TaxCode collection in the Enterprise Enum Service (see Albezo.CommonServices.EnumService.Interface). To filter the overall list, you can use the Searching and Filtering capabilities of the Albezo OData Web Service.
		/// </summary>
		public Guid? RecoverableTaxId { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether the expense can be reimbursed by the client.
		/// </summary>
		public bool Reimbursable { get; set; }

		/// <summary>
		/// Gets or sets the type identifier.
		/// </summary>
		public Guid TypeId { get; set; }

		/// <summary>
		/// Gets or sets the unit cost.
		/// </summary>
		public decimal UnitCost { get; set; }
	}
}
