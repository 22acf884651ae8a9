namespace Albezo.BusinessServices.Repositories.Budget
{
    using System;

    /// <summary>
    /// A DTO that contains actual values (entered via the time module).
    /// </summary>
    public class BudgetActualsDTO
    {
        /// <summary>Gets or sets the ID of the associated budget.</summary>
        public Guid BudgetId { get; set; }

        /// <summary>Gets or sets the name of the associated budget.</summary>
        public string Name { get; set; }

        /// <summary>Gets or sets the ID of the resource owner of the budget.</summary>
        public Guid ResourceId { get; set; }

        /// <summary>Gets or sets the full name of the resource owner of the budget.</summary>
        public string ResourceName { get; set; }

        /// <summary>Gets or sets the ID of the user who has locked the budget.</summary>
        public Guid LockedBy { get; set; }

        /// <summary>Gets or sets the full name of the user who has locked the budget.</summary>
        public string LockedByName { get; set; }

        /// <summary>Gets or sets a value indicating whether placed actuals should be replaced for any task already used for previous ETCs (i.e. originally Move Past Actuals).</summary>
        public bool ReplacePast { get; set; }

        /// <summary>Gets or sets a value indicating whether actual effort and actual percent complete are excluded from the import of time sheets.</summary>
        public bool ExcludeActuals { get; set; }

        /// <summary>Gets or sets the number of periods into the future that effort and percentage completed have been moved in the time module.</summary>
        public int MovePast { get; set; }
    }
}
