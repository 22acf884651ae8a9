using System;

namespace Albezo.BusinessServices.Repositories.Customer
{
    /// <summary>
    /// Customer SalesStatusHistory.
    /// </summary>
    public class CustomerSalesStatusHistoryDTO
    {
        /// <summary>
        /// Gets or sets the changeDate.
        /// </summary>
        public DateTime ChangeDate { get; set; }
        /// <summary>
        /// Gets or sets the name of the changedBy alternate.
        /// </summary>
        public string ChangedByAlternateName { get; set; }
        /// <summary>
        /// Gets or sets the changedById.
        /// </summary>
        public Guid ChangedById { get; set; }
        /// <summary>
        /// Gets or sets the changedByName.
        /// </summary>
        public string ChangedByName { get; set; }
        /// <summary>
        /// Gets or sets the customerId.
        /// </summary>
        public Guid CustomerId { get; set; }
        /// <summary>
        /// Gets or sets the salesStatusCode.
        /// </summary>
        public string SalesStatusCode { get; set; }
        /// <summary>
        /// Gets or sets the salesStatusDescription.
        /// </summary>
        public string SalesStatusDescription { get; set; }
        /// <summary>
        /// Gets or sets the salesStatusHistoryId.
        /// </summary>
        public Guid SalesStatusHistoryId { get; set; }
    }
}
