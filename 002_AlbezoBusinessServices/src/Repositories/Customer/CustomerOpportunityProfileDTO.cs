using System;

namespace Albezo.BusinessServices.Repositories.Customer
{
    /// <summary>
    /// Represents a customer on Opportunity Profile level.
    /// </summary>
    public class CustomerOpportunityProfileDTO
    {
        /// <summary>
        /// ID of the customer's account manager.
        /// </summary>
        public Guid AccountManagerId { get; set; }

        /// <summary>
        /// Name of the customer's account manager.
        /// </summary>
        public string AccountManagerName { get; set; }


        /// <summary>
        /// ID of the customer's account type.
        /// </summary>
        public Guid AccountType { get; set; }

        /// <summary>
        /// The account type name.
        /// </summary>
        public string AccountTypeName { get; set; }

        /// <summary>
        /// Customer's Id.
        /// </summary>
        public Guid CustomerId { get; set; }

        /// <summary>
        /// Customer's name.
        /// </summary>
        public string CustomerName { get; set; }

        /// <summary>
        /// ID of the customer's status.
        /// </summary>
        public Guid CustomerStatus { get; set; }

        /// <summary>
        /// The customer status name.
        /// </summary>
        public string CustomerStatusName { get; set; }

        /// <summary>
        /// Gets or sets the email.
        /// </summary>
        public string Email { get; set; }

        /// <summary>
        /// ID of the customer's industry type.
        /// </summary>
        public Guid IndustryType { get; set; }

        /// <summary>
        /// The industry type name.
        /// </summary>
        public string IndustryTypeName { get; set; }

        /// <summary>
        /// Primary contact's id.
        /// </summary>
        public Guid PrimaryContactId { get; set; }

        /// <summary>
        /// Primary contact's name.
        /// </summary>
        public string PrimaryContactName { get; set; }

        /// <summary>
        /// Sales phone number for the customer.
        /// </summary>
        public string SalesPhone { get; set; }

        /// <summary>
        /// Gets or sets the sales region.
        /// </summary>
        public Guid? SalesRegion { get; set; }

        /// <summary>
        /// Gets or sets the sales region name.
        /// </summary>
        public string SalesRegionName { get; set; }

        /// <summary>
        /// The sales rep id.
        /// </summary>
        public Guid SalesRepId { get; set; }

        /// <summary>
        /// The sales rep name.
        /// </summary>
        public string SalesRepName { get; set; }

        /// <summary>
        /// The telemarketer id.
        /// </summary>
        public Guid TelemarketerId { get; set; }

        /// <summary>
        /// The Telemarketer name.
        /// </summary>
        public string TelemarketerName { get; set; }

        /// <summary>
        /// Job title.
        /// </summary>
        public string Title { get; set; }
    }
}
