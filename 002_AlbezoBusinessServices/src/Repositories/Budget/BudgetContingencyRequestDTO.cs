namespace Albezo.BusinessServices.Repositories.Budget
{
    using System;

    /// <summary>
    /// A DTO containing basic information on an approved, associated change request.
    /// </summary>
    public class BudgetContingencyRequestDTO
    {
        /// <summary>Gets or sets the total approved amount of the change request.</summary>
        public decimal CostAmount { get; set; }

        /// <summary>Gets or sets the date and time the request was created.</summary>
        public DateTime CreatedOn { get; set; }

        /// <summary>Gets or sets the description of the request.</summary>
        public string Description { get; set; }

        /// <summary>Gets or sets the priority of the request.</summary>
        public string Priority { get; set; }

        /// <summary>Gets or sets the ID of the request.</summary>
        public Guid RequestId { get; set; }

        /// <summary>Gets or sets the number of the request.</summary>
        public string RequestNum { get; set; }
    }
}
