using System;

namespace Albezo.BusinessServices.WebEntities.Expenses
{
    /// <summary>
    /// Represents a dto of expense type
    /// </summary>
    public class ExpenseTypeDTO
    {
        /// <summary>
        /// Gets or sets the value to block the expenses if threshold is exceeded.
        /// </summary>
        public Boolean ActionReject { get; set; }

        /// <summary>
        /// Gets or sets the value to warn the user while expenses if threshold is exceeded.
        /// </summary>
        public Boolean ActionWarn { get; set; }

        /// <summary>
        /// Gets or sets the AttachmentRequired.
        /// </summary>
        public Boolean AttachmentRequired { get; set; }

        /// <summary>
        /// Gets or sets the AttachmentThreshold.
        /// </summary>
        public decimal? AttachmentThreshold { get; set; }

        /// <summary>
        /// Gets or sets the AttachmentThreshold currency.
        /// </summary>
        public string AttachThresholdCurrency { get; set; }

        /// <summary>
        /// Gets or sets the category id.
        /// </summary>
        public Guid CategoryId { get; set; }

        /// <summary>
        /// Gets or sets the category name.
        /// </summary>
        public string CategoryName { get; set; }

        /// <summary>
        /// Gets or sets the default currency code for expense.
        /// </summary>
        public string DefaultCurrencyCode { get; set; }

        /// <summary>
        /// Gets or sets the expense type description.
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Gets or sets the EnableCurrency.
        /// </summary>
        public Boolean EnableCurrency { get; set; }

        /// <summary>
        /// Gets or sets the expense limit code.
        /// </summary>
        public string ExpenseLimitCode { get; set; }

        /// <summary>
        /// Fixed quantity.
        /// </summary>
        public Boolean FixedQuantity { get; set; }

        /// <summary>
        /// Fixed unit cost.
        /// </summary>
        public Boolean FixedUnitCost { get; set; }

        /// <summary>
        /// Gets or sets the max limit.
        /// </summary>
        public decimal? MaxLimit { get; set; }

        /// <summary>
        /// Gets or sets the quantity.
        /// </summary>
        public decimal Quantity { get; set; }

        /// <summary>
        /// Gets or sets the foreign key to Taxes table.
        /// </summary>
        public Guid? RecoverableTaxId { get; set; }

        /// <summary>
        /// Gets or sets the reimbursable.
        /// </summary>
        public Boolean Reimbursable { get; set; }

        /// <summary>
        /// Gets or sets the type id.
        /// </summary>
        public Guid TypeId { get; set; }

        /// <summary>
        /// Gets or sets the unit cost.
        /// </summary>
        public decimal UnitCost { get; set; }
    }
}
