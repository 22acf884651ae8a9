using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.WebApi.Models.KnowledgeManagement;

namespace Albezo.BusinessServices.Repositories.Customer
{
    /// <summary>
    /// Represents a customer.
    /// </summary>
    public class CustomerDTO
    {
        /// <summary>
        /// The account manager name.
        /// </summary>
        public string AccountManagerAlternateName { get; set; }

        /// <summary>
        /// ID of the customer's account manager.
        /// </summary>
        public Guid? AccountManagerId { get; set; }

        /// <summary>
        /// Name of the customer's account manager.
        /// </summary>
        public string AccountManagerName { get; set; }

        /// <summary>
        /// ID of the customer's account type.
        /// </summary>
        public Guid? AccountType { get; set; }

        /// <summary>
        /// The account type description.
        /// </summary>
        public string AccountTypeDescription { get; set; }

        /// <summary>
        /// Indicates whether resources can be assigned to opportunities and projects for this customer.
        /// true indicates resources can be assigned. 
        /// </summary>
        public bool AllowEngagement { get; set; }

        /// <summary>
        /// Indicates whether customer report cards are allowed for this customer. 
        /// true indicates customer report cards are allowed.
        /// </summary>
        public bool AllowReportCard { get; set; }

        /// <summary>
        /// Alternate text that is displayed instead of the customer's name. 
        /// </summary>
        public string AlternateName { get; set; }

        /// <summary>
        /// The annual revenue description.
        /// </summary>
        public string AnnualRevenueDescription { get; set; }

        /// <summary>
        /// ID of the customer's annual revenue.
        /// </summary>
        public Guid? AnnualRevenueId { get; set; }

        /// <summary>
        /// Indicates whether or not the customer can be chosen from the available lists for selection.
        /// true indicates that the customer is available.
        /// </summary>
        public bool AvailableToAll { get; set; }

        /// <summary>
        /// Primary address line of the company address for business location 1.
        /// </summary>
        public string Business1Address { get; set; }

        /// <summary>
        /// Second address line of the company address for business location 1.
        /// </summary>
        public string Business1AddressLine2 { get; set; }

        /// <summary>
        /// Third address line of the company address for business location 1.
        /// </summary>
        public string Business1AddressLine3 { get; set; }

        /// <summary>
        /// City of the company address for business location 1.
        /// </summary>
        public string Business1City { get; set; }

        /// <summary>
        ///  ISO country code of the company address for business location 1.
        /// </summary>
        public string Business1Country { get; set; }

        /// <summary>
        /// Postal code of the company address for business location 1.
        /// </summary>
        public string Business1Postal { get; set; }

        /// <summary>
        /// ID of the province or state of the company address for business location 1.
        /// </summary>
        public Guid Business1Province { get; set; }

        /// <summary>
        /// ID of the alternate available work location group that defines the work locations
        /// that are available for this customer's pay grade when a resource is assigned to an 
        /// opportunity or project.
        /// </summary>
        public Guid Business1WorkLocationGroupId { get; set; }

        /// <summary>
        /// Name of the alternate available work location group.
        /// </summary>
        public string Business1WorkLocationGroupName { get; set; }

        /// <summary>
        /// ID of the available work location that defines the work location that is 
        /// available for this customer's pay grade when a resource is assigned 
        /// to an opportunity or project.
        /// </summary>
        public Guid Business1WorkLocationId { get; set; }

        /// <summary>
        /// Name of the available work location that defines the work location that is available 
        /// for this customer's pay grade when a resource is assigned to an opportunity or project.
        /// </summary>
        public string Business1WorkLocationName { get; set; }

        /// <summary>
        /// Primary address line of the company address for business location 2.
        /// </summary>
        public string Business2Address { get; set; }

        /// <summary>
        /// Second address line of the company address for business location 2.
        /// </summary>
        public string Business2AddressLine2 { get; set; }

        /// <summary>
        /// Third address line of the company address for business location 2.
        /// </summary>
        public string Business2AddressLine3 { get; set; }

        /// <summary>
        /// City of the company address for business location 2.
        /// </summary>
        public string Business2City { get; set; }

        /// <summary>
        /// ISO country code of the company address for business location 2.
        /// </summary>
        public string Business2Country { get; set; }

        /// <summary>
        /// Postal code of the company address for business location 2.
        /// </summary>
        public string Business2Postal { get; set; }

        /// <summary>
        /// ID of the province or state of the company address for business location 2.
        /// </summary>
        public Guid Business2Province { get; set; }

        /// <summary>
        /// ID of the alternate available work location group that defines the work locations
        /// that are available for this customer's pay grade when a resource is assigned to an 
        /// opportunity or project.
        /// </summary>
        public Guid Business2WorkLocationGroupId { get; set; }

        /// <summary>
        /// Name of the alternate available work location group.
        /// </summary>
        public string Business2WorkLocationGroupName { get; set; }

        /// <summary>
        /// ID of the available work location that defines the work location that is 
        /// available for this customer's pay grade when a resource is assigned 
        /// to an opportunity or project.
        /// </summary>
        public Guid Business2WorkLocationId { get; set; }

        /// <summary>
        /// Name of the available work location that defines the work location that is available 
        /// for this customer's pay grade when a resource is assigned to an opportunity or project.
        /// </summary>
        public string Business2WorkLocationName { get; set; }

        /// <summary>
        /// Primary address line of the company address for business location 3.
        /// </summary>
        public string Business3Address { get; set; }

        /// <summary>
        /// Second address line of the company address for business location 3.
        /// </summary>
        public string Business3AddressLine2 { get; set; }

        /// <summary>
        /// Third address line of the company address for business location 3.
        /// </summary>
        public string Business3AddressLine3 { get; set; }

        /// <summary>
        /// City of the company address for business location 3.
        /// </summary>
        public string Business3City { get; set; }

        /// <summary>
        /// ISO country code of the company address for business location 3.
        /// </summary>
        public string Business3Country { get; set; }

        /// <summary>
        /// Postal code of the company address for business location 3.
        /// </summary>
        public string Business3Postal { get; set; }

        /// <summary>
        /// ID of the province or state of the company address for business location 3.
        /// </summary>
        public Guid Business3Province { get; set; }

        /// <summary>
        /// ID of the alternate available work location group that defines the work locations
        /// that are available for this customer's pay grade when a resource is assigned to an 
        /// opportunity or project.
        /// </summary>
        public Guid Business3WorkLocationGroupId { get; set; }

        /// <summary>
        /// Name of the alternate available work location group.
        /// </summary>
        public string Business3WorkLocationGroupName { get; set; }

        /// <summary>
        /// ID of the available work location that defines the work location that is 
        /// available for this customer's pay grade when a resource is assigned 
        /// to an opportunity or project.
        /// </summary>
        public Guid Business3WorkLocationId { get; set; }

        /// <summary>
        /// Name of the available work location that defines the work location that is available 
        /// for this customer's pay grade when a resource is assigned to an opportunity or project.
        /// </summary>
        public string Business3WorkLocationName { get; set; }

        /// <summary>
        /// ID of the campaign to which this customer is tagged as a participant. Campaigns are used 
        /// to track the effectiveness of marketing campaigns or lead generation.
        /// </summary>
        public Guid? CampaignId { get; set; }

        /// <summary>
        /// Name of the campaign to which this customer is tagged as a participant.
        /// </summary>
        public string CampaignName { get; set; }

        /// <summary>
        /// Country of  business location 1.
        /// </summary>
        public string Country1Name { get; set; }

        /// <summary>
        /// Country of business location 2.
        /// </summary>
        public string Country2Name { get; set; }

        /// <summary>
        /// Country of business location 3.
        /// </summary>
        public string Country3Name { get; set; }

        /// <summary>
        /// ID of the resource that created this customer.
        /// </summary>
        public Guid CreatedBy { get; set; }

        /// <summary>
        /// The created by name.
        /// </summary>
        public string CreatedByAlternateName { get; set; }

        /// <summary>
        /// Name of the resource that created this customer.
        /// </summary>
        public string CreatedByName { get; set; }

        /// <summary>
        /// Date that this customer was created.
        /// </summary>
        public DateTime CreatedOn { get; set; }

        /// <summary>
        /// Customer's unique identifier.
        /// </summary>
        public Guid CustomerId { get; set; }

        /// <summary>
        ///Customer service phone number for the customer.
        /// </summary>
        public string CustomerServicePhone { get; set; }

        /// <summary>
        /// ID of the customer status for the customer. A customer's status indicates
        /// the customer's role in relationship to a company.
        /// </summary>
        public Guid? CustomerStatus { get; set; }

        /// <summary>
        /// The customer status description.
        /// </summary>
        public string CustomerStatusDescription { get; set; }

        /// <summary>
        /// Description of this customer.
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// ID of the number of employees at the customer company.
        /// </summary>
        public Guid? Employees { get; set; }

        /// <summary>
        /// The number of employees description.
        /// </summary>
        public string EmployeesDescription { get; set; }

        /// <summary>
        /// Executive office phone number for the customer.
        /// </summary>
        public string ExecutiveOfficePhone { get; set; }

        /// <summary>
        /// Fax phone number for the customer.
        /// </summary>
        public string FaxPhone { get; set; }

        /// <summary>
        /// Human resources phone number for the customer.
        /// </summary>
        public string HumanResourcePhone { get; set; }

        /// <summary>
        /// ID of the customer's industry type.
        /// </summary>
        public Guid? IndustryType { get; set; }

        /// <summary>
        /// The industry type description.
        /// </summary>
        public string IndustryTypeDescription { get; set; }

        /// <summary>
        /// Main phone number for the customer.
        /// </summary>
        public string MainPhone { get; set; }

        /// <summary>
        /// Marketing phone number for the customer.
        /// </summary>
        public string MarketingPhone { get; set; }

        /// <summary>
        /// Name of this customer.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Other phone number for the customer.
        /// </summary>
        public string OtherPhone { get; set; }

        /// <summary>
        /// Indicates whether the current resource has access to the parent customer.
        /// true indicates that the resource has access.
        /// </summary>
        public bool ParentCustomerAccess { get; set; }
        /// <summary>
        /// Indicates the parent customer alternate name.
        /// </summary>
        public string ParentCustomerAlternateName { get; set; }

        /// <summary>
        /// ID of the customer's parent.
        /// </summary>
        public Guid? ParentCustomerId { get; set; }

        /// <summary>
        /// Indicates the parent customer name.
        /// </summary>
        public string ParentCustomerName { get; set; }

        /// <summary>
        /// Province (or equivalent national subdivision) abbreviation inserted
        /// with the address as it is normally shown on an envelope.
        /// </summary>
        public string Province1abbreviation { get; set; }

        /// <summary>
        /// Name of the province or state where business location 1 is situated.
        /// </summary>
        public string Province1Name { get; set; }

        /// <summary>
        /// Province (or equivalent national subdivision) abbreviation inserted
        /// with the address as it is normally shown on an envelope.
        /// </summary>
        public string Province2abbreviation { get; set; }

        /// <summary>
        /// Name of the province or state where business location 2 is situated.
        /// </summary>
        public string Province2Name { get; set; }

        /// <summary>
        /// Province (or equivalent national subdivision) abbreviation inserted 
        /// with the address as it is normally shown on an envelope.
        /// </summary>
        public string Province3abbreviation { get; set; }

        /// <summary>
        /// Name of the province or state where business location 3 is situated.
        /// </summary>
        public string Province3Name { get; set; }

        /// <summary>
        /// Boolean associated with the customer marking it as qualified.
        /// </summary>
        public bool Qualified { get; set; }

        /// <summary>
        /// Boolean associated with the customer marking it as a reference.
        /// </summary>
        public bool Reference { get; set; }

        /// <summary>
        /// Sales phone number for the customer.
        /// </summary>
        public string SalesPhone { get; set; }

        /// <summary>
        /// ID of the region of the country where the customer is located.
        /// </summary>
        public Guid? SalesRegion { get; set; }

        /// <summary>
        /// The sales region description.
        /// </summary>
        public string SalesRegionDescription { get; set; }

        /// <summary>
        /// Alternate name of the customer's sales representative.
        /// </summary>
        public string SalesRepAlternateName { get; set; }

        /// <summary>
        /// ID of the customer's sales representative.
        /// </summary>
        public Guid? SalesRepId { get; set; }

        /// <summary>
        /// Name of the customer's sales representative.
        /// </summary>
        public string SalesRepName { get; set; }

        /// <summary>
        /// The sales status code.
        /// </summary>
        public string SalesStatusCode { get; set; }

        /// <summary>
        /// The sales status description.
        /// </summary>
        public string SalesStatusDescription { get; set; }

        /// <summary>
        /// Security phone number for the customer.
        /// </summary>
        public string SecurityPhone { get; set; }

        /// <summary>
        /// Indicates whether or not the customer participates in the SAN- PSA Survey Module. 
        /// true indicates that the customer participates in the SAN- PSA Survey Module.
        /// </summary>
        public bool SurveyEnabled { get; set; }

        /// <summary>
        /// Indicates whether or not this customer is exempt from tax. true indicates that the customer
        /// is tax exempt. 
        /// </summary>
        public bool TaxExempt { get; set; }

        /// <summary>
        /// Indicates the customer tax exempt ID. This ID is subject to management and/or audit. 
        /// </summary>
        public string TaxExemptId { get; set; }

        /// <summary>
        /// Technical support phone number for the customer.
        /// </summary>
        public string TechnicalSupportPhone { get; set; }

        /// <summary>
        /// The telemarketer alternate name.
        /// </summary>
        public string TelemarketerAlternateName { get; set; }

        /// <summary>
        /// ID of the telemarketer who added the customer.
        /// </summary>
        public Guid? TelemarketerId { get; set; }

        /// <summary>
        /// Name of the customer's telemarketer.
        /// </summary>
        public string TelemarketerName { get; set; }

        /// <summary>
        /// Toll free phone number for the customer.
        /// </summary>
        public string TollFreePhone { get; set; }

        /// <summary>
        /// ID of the resource that last updated this customer.
        /// </summary>
        public Guid? UpdatedBy { get; set; }

        /// <summary>
        /// The updated by alternate name.
        /// </summary>
        public string UpdatedByAlternateName { get; set; }

        /// <summary>
        /// Name of the resource that last updated this customer.
        /// </summary>
        public string UpdatedByName { get; set; }

        /// <summary>
        /// Date that this customer was last updated.
        /// </summary>
        public DateTime? UpdatedOn { get; set; }

        /// <summary>
        /// User-defined ID for the customer.
        /// </summary>
        public string UserDefinedCustomerId { get; set; }

        /// <summary>
        /// VAT (value added tax) number for the customer if applicable.
        /// </summary>
        public string VATRegNumber { get; set; }

        /// <summary>
        /// The web API URL.
        /// </summary>
        public string WebApiUrl { get; set; }

        /// <summary>
        /// Uniform resource locator for the customer's Web site.
        /// </summary>
        public string WebSite { get; set; }

        /// <summary>
        /// Gets or sets the attachments to the customer..
        /// </summary>
        public IList<KnowledgeItemDTO> Attachments { get; set; } = new List<KnowledgeItemDTO>();

        /// <summary>
        /// Gets or sets the available to resources.
        /// </summary>
        public IList<IdentityField<Guid>> AvailableToResources { get; set; } = new List<IdentityField<Guid>>();

        /// <summary>
        /// Gets or sets the billing offices.
        /// </summary>
        public IList<IdentityField<Guid>> BillingOffices { get; set; } = new List<IdentityField<Guid>>();

        /// <summary>
        ///  Gets or sets the customer sales status history.
        /// </summary>
        public IList<CustomerSalesStatusHistoryDTO> SalesStatusHistories { get; set; } = new List<CustomerSalesStatusHistoryDTO>();
    }
}
