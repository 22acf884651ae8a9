using System;

namespace Albezo.BusinessServices.WebEntities.Expenses
{
    /// <summary>
    /// Represents a dto of expense taxation
    /// </summary>
    public class ExpenseTaxationDTO
    {
        /// <summary>
        /// Gets or sets the work location group identifier.
        /// </summary>
        /// <value>
        /// The work location group identifier.
        /// </value>
        public Guid WorkLocationGroupId { get; set; }

        /// <summary>
        /// Gets or sets the work location identifier.
        /// </summary>
        /// <value>
        /// The work location identifier.
        /// </value>
        public Guid WorkLocationId { get; set; }

        /// <summary>
        /// Gets or sets the expense category identifier.
        /// </summary>
        /// <value>
        /// The expense category identifier.
        /// </value>
        public Guid CategoryId { get; set; }

        /// <summary>
        /// Gets or sets the expense type identifier.
        /// </summary>
        /// <value>
        /// The expense type identifier.
        /// </value>
        public Guid TypeId { get; set; }

        /// <summary>
        /// Gets or sets the effective date.
        /// </summary>
        /// <value>
        /// The effective date.
        /// </value>
        public DateTime EffectiveDate { get; set; }

        /// <summary>
        /// Gets or sets the tax schedule identifier.
        /// </summary>
        /// <value>
        /// The tax schedule identifier.
        /// </value>
        public Guid TaxScheduleId { get; set; }

        /// <summary>
        /// Gets or sets the name of the tax schedule.
        /// </summary>
        /// <value>
        /// The name of the tax schedule.
        /// </value>
        public String TaxScheduleName { get; set; }

        /// <summary>
        /// if its true, automatecaltax will be set true.
        /// </summary>
        /// <value>
        /// The auto calculate tax.
        /// </value>
        public Boolean AutoCalculateTax { get; set; }

        /// <summary>
        /// if its true, enabletax will be set true.
        /// </summary>
        /// <value>
        /// The enable tax.
        /// </value>
        public Boolean EnableTax { get; set; }

        /// <summary>
        /// Gets or sets the tax percentage.
        /// </summary>
        /// <value>
        /// The tax percentage.
        /// </value>
        public Decimal TaxPercentage { get; set; }

        /// <summary>
        /// if its true, applies to all locations.
        /// </summary>
        /// <value>
        /// The applies to all locations.
        /// </value>
        public Boolean AppliesToAllLocations { get; set; }

        /// <summary>
        /// if its true, applies to all expenses.
        /// </summary>
        /// <value>
        /// The applies to all expenses.
        /// </value>
        public Boolean AppliesToAllExpenses { get; set; }

    }
}
