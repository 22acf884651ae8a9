namespace Albezo.BusinessServices.Repositories.Budget
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// A DTO containing contingency values for a budget and all approved, associated change requests.
    /// </summary>
    public class BudgetContingencyDTO
    {
        /// <summary>Gets or sets the ID of the budget.</summary>
        public Guid BudgetId { get; set; }

        /// <summary>Gets or sets the name of the budget.</summary>
        public string BudgetName { get; set; }

        /// <summary>Gets or sets the contingency amount of the budget.</summary>
        public decimal Contingency { get; set; }

        /// <summary>Gets or sets the collection of approved, associated change requests.</summary>
        public IEnumerable<BudgetContingencyRequestDTO> Requests { get; set; }

        /// <summary>Gets or sets the ID of the revision.</summary>
        public Guid RevisionId { get; set; }

        /// <summary>Gets or sets the name of the revision.</summary>
        public string RevisionName { get; set; }
    }
}
