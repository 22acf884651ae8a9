using System;

namespace Albezo.WebApi.Models.Expenses
{
    /// <summary>
    /// Represents Tax mapping for an Expense
    /// </summary>
    public class ExpenseTaxationModel : BaseModel
    {
        /// <summary>
        /// Gets or sets the work-location-group (this will be used for mapping and validation)
        /// </summary>
        public Guid WorkLocationGroupId { get; set; }

        /// <summary>
        /// Gets or sets the work-location (this will be used for mapping and validation)
        /// </summary>
        public Guid WorkLocationId { get; set; }

        /// <summary>
        /// Gets or sets the category (this will be used for mapping and validation)
        /// </summary>
        public Guid CategoryId { get; set; }
 
        /// <summary>
        /// Gets or sets the expense type (this will be used for mapping and validation)
        /// </summary>
        public Guid TypeId { get; set; }

        /// <summary>
        /// Gets or sets the effective date of the tax mapping. This property will be used as
        /// a search key when searching for the tax mapping.
        /// </summary>
        public DateTime EffectiveDate { get; set; }

        /// <summary>
        /// Gets or sets the tax schedule
        /// </summary>
        public IdentityModel<Guid> TaxSchedule { get; set; }

        /// <summary>
        /// Gets or sets a boolean value indicating if the automatically calculate
        /// tax value
        /// </summary>
        public bool AutoCalculateTax { get; set; }

        /// <summary>
        /// Gets or sets a boolean value indicating if tax is enabled for this mapping.
        /// </summary>
        public bool EnableTax { get; set; }

        /// <summary>
        /// Gets or sets the tax percentage to apply
        /// </summary>
        public decimal TaxPercentage { get; set; }

        /// <summary>
        /// Gets or sets a boolean value indicating if this mapping applies to all the
        /// locations (value is true), or a specific locations (value is false) in the
        /// WorkLocationGroupId and WorkLocationId to which this taxation mapping band belongs to.
        /// </summary>
        public bool AppliesToAllLocations { get; set; }

        /// <summary>
        /// Gets or sets a boolean value indicating if this mapping applies to all the
        /// expenses (value is true), or a specific expense type (value is false) in the
        /// CategoryId and TypeId to which this taxation mapping band belongs to.
        /// </summary>
        public bool AppliesToAllExpenses { get; set; }
    }
}
