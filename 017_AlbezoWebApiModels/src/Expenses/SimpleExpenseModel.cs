using Albezo.WebApi.Models.Attachments;
using Albezo.WebApi.Models.ConfigurableFields;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Albezo.WebApi.Models.Expenses
{
	/// <summary>
	/// Simple expense model.
	/// </summary>
	public class SimpleExpenseModel : BaseModel
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="SimpleExpenseModel"/> class.
		/// </summary>
		public SimpleExpenseModel()
		{
			// Created here so binding or mapping code can fill the configurable fields directly;
			// the setter is internal, so clients outside the assembly cannot replace it with null.
			ConfigurableFields = new ConfigurableFieldsModel();
			// Attachments is marked Required, so it starts as an empty list; a request that omits
			// it still has a non-null value. An explicit null from the client would still fail
			// validation.
			Attachments = new List<AttachmentModel>();
		}

		/// <summary>
		/// Gets or sets the associated task identifier.
		/// </summary>
		public IdentityModel<Guid?> AssociatedTask { get; set; }

		/// <summary>
		/// Gets or sets the attachments.
		/// </summary>
		[Required]
		public IList<AttachmentModel> Attachments { get; set; }

		/// <summary>
		/// Gets or sets the category identifier.
		/// </summary>
		[Attributes.RequiredGuid(false)]
		public IdentityModel<Guid> Category { get; set; }

		/// <summary>
		/// Gets or sets the cc feed identifier.
		/// </summary>
		public Guid CCFeedId { get; set; }

		/// <summary>
		/// Gets the configurable field values.
		/// </summary>
		public ConfigurableFieldsModel ConfigurableFields { get; internal set; }

		/// <summary>
		/// Gets or sets the created by identifier.
		/// </summary>
		public IdentityModel<Guid> CreatedBy { get; set; }

		/// <summary>
		/// Gets or sets the currency code identifier.
		/// </summary>
		[Required]
		public IdentityModel<string> Currency { get; set; }

		/// <summary>
		/// Gets or sets the customer identifier.
		/// </summary>
		[Attributes.RequiredGuid(false)]
		public IdentityModel<Guid> Customer { get; set; }

		/// <summary>
		/// Gets or sets the description.
		/// </summary>
		public string Description { get; set; }

		/// <summary>
		/// Gets or sets the engagement identifier.
		/// </summary>
		[Attributes.RequiredGuid(false)]
		public IdentityModel<Guid> Engagement { get; set; }

		/// <summary>
		/// Gets or sets the exchange rate.
		/// </summary>
		[Required]
		public decimal ExchangeRate { get; set; }

		/// <summary>
		/// Gets or sets the expense date.
		/// </summary>
		[Attributes.RequiredDate(false)]
		public DateTime ExpenseDate { get; set; }

		/// <summary>
		/// Gets or sets the expense identifier.
		/// </summary>
		public Guid ExpenseId { get; set; }

		/// <summary>
		/// Gets or sets the configurable field changes.
		/// </summary>
		[Required]
		public ICollection<FieldChangeModel> FieldChanges { get; set; }

		/// <summary>
		/// Gets or sets fixed fee information.
		/// </summary>
		public ExpenseFixedFeeModel FixedFeeInfo { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether the expense is billable.
		/// </summary>
		public bool Billable { get; set; }

		/// <summary>
		/// Gets or sets the project identifier.
		/// </summary>
		[Attributes.RequiredGuid(false)]
		public IdentityModel<Guid> Project { get; set; }

		/// <summary>
		/// Gets or sets the quantity.
		/// </summary>
		[Required]
		public decimal Quantity { get; set; }

		/// <summary>
		/// Gets or sets the reason for the change.
		/// </summary>
		public string ChangeReason { get; set; }

		/// <summary>
		/// Gets or sets the recoverable tax identifier.
		/// </summary>
		public IdentityModel<Guid?> RecoverableTax { get; set; }

		/// <summary>
		/// Gets or sets the resource identifier.
		/// </summary>
		[Attributes.RequiredGuid(false)]
		public IdentityModel<Guid> Resource { get; set; }

		/// <summary>
		/// Gets or sets the tax amount.
		/// </summary>
		public decimal? TaxAmount { get; set; }

		/// <summary>
		/// Gets or sets the expense type identifier.
		/// </summary>
		[Attributes.RequiredGuid(false)]
		public IdentityModel<Guid> Type { get; set; }

		/// <summary>
		/// Gets or sets the unit price.
		/// </summary>
		[Required]
		public decimal UnitPrice { get; set; }

		/// <summary>
		/// Gets or sets the work code identifier.
		/// </summary>
		public IdentityModel<Guid?> WorkCode { get; set; }

		/// <summary>
		/// Gets or sets the work code category.
		/// </summary>
		public IdentityModel<Guid?> WorkCodeCategory { get; set; }

		/// <summary>
		/// Gets or sets the work location identifier.
		/// </summary>
		[Attributes.RequiredGuid(false)]
		public IdentityModel<Guid> WorkLocation { get; set; }

		/// <summary>
		/// Gets or sets the work location group identifier.
		/// </summary>
		[Attributes.RequiredGuid(false)]
		public IdentityModel<Guid> WorkLocationGroup { get; set; }
	}
}
