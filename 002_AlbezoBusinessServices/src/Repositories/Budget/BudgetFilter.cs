namespace Albezo.BusinessServices.Repositories.Budget
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Provides filter option for filtering results.
    /// </summary>
    public class BudgetFilter
    {
        /// <summary>Gets or sets the contract id.</summary>
        public Guid? ContractId { get; set; }

        /// <summary>Gets or sets a value indicating whether the filter is to return only last frozen revisions.</summary>
        public bool OnlyFrozenRevisions { get; set; }

        /// <summary>Gets or sets the project id.</summary>
        public Guid? ProjectId { get; set; }

        /// <summary>Gets or sets the revision id.</summary>
        public Guid? RevisionId { get; set; }

        /// <summary>Gets or sets the revision types.</summary>
        public List<Guid> RevisionTypes { get; set; }

        /// <summary>Gets or sets the budget id.</summary>
        public Guid? BudgetId { get; set; }

        /// <summary>Gets or sets a value indicating whether the filter is to only retrieve approved or managed budgets.</summary>
        public bool IncludeBudgetModel { get; set; }
    }
}
