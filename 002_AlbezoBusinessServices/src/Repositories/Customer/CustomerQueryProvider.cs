/*
 * Produces the SQL text for two customer reads: a fixed query giving the customer profile behind
 * one opportunity, and a multi-statement batch assembled from an entity filter. The batch first
 * fills the @AccessibleCustomers table variable with the IDs of undeleted customers that
 * AccessCheck_Customer marks accessible for @LoggedInUserId and that pass the filter. It then
 * returns result sets in a fixed order: customer rows, sales status history, available-to
 * resources, billing offices, and last the attachments query from the knowledge items provider.
 * Every later result set joins back to @AccessibleCustomers, so all of them describe the same
 * customers.
 */
using Albezo.BusinessServices.Repositories.EntityFilter;
using Albezo.BusinessServices.Repositories.KnowledgeManagement;
using System;

namespace Albezo.BusinessServices.Repositories.Customer
{
    /// <summary>
    /// Provides queries for the CustomerRepository.
    /// </summary>
    public class CustomerQueryProvider : ICustomerQueryProvider
    {
        // The default order of returned customers.
        private const string DefaultOrder = "ORDER BY c.Name";
        private const string AttachmentsAccessibleInnerJoin = "INNER JOIN @AccessibleCustomers ac ON ac.CustomerId ";

        /// <summary>
        /// Query string for RetrievalCustomerForOpportunityProfile
        /// </summary>
        private const string RetrievalCustomerForOpportunityProfile = @"
SELECT
    c.IndustryType,
    ind.[Description] AS IndustryTypeName,
    c.AccountManagerId, 
    accMgr.Name AS AccountManagerName,
    c.AccountType, 
    acc.[Description] AS AccountTypeName,
    c.TelemarketerId,
    tel.Name as TelemarketerName,
    c.SalesRepId,
    sale.Name AS SalesRepName,
    c.CustomerStatus AS CustomerStatus,
    cs.[Description] AS CustomerStatusName,
    c.CustomerId, 
    c.Name AS CustomerName,
    o.PrimaryContactId,
    con.[Name] AS PrimaryContactName,
    con.BusinessPhone as SalesPhone,
    con.Title,
    con.Email1 AS Email,
    c.SalesRegion, 
    region.Description AS SalesRegionName

FROM 
    Customer c WITH(NOLOCK)
    INNER JOIN Opportunity o WITH (NOLOCK) ON o.CustomerId = c.CustomerId
    LEFT JOIN Resources accMgr WITH (NOLOCK) ON accMgr.ResourceId = c.AccountManagerId
    LEFT JOIN Resources tel WITH (NOLOCK) ON tel.ResourceId = c.TelemarketerId
    LEFT JOIN Resources sale WITH (NOLOCK) ON sale.ResourceId = c.SalesRepId
    LEFT JOIN Contact con WITH (NOLOCK) ON con.ContactId = o.PrimaryContactId
    LEFT JOIN IndustryType ind WITH (NOLOCK) ON ind.Code = c.IndustryType
    LEFT JOIN AccountType acc WITH (NOLOCK) ON acc.Code = c.AccountType
    LEFT JOIN CustomerStatus cs WITH (NOLOCK) ON cs.Code = c.CustomerStatus
    LEFT JOIN SalesRegion region WITH (NOLOCK) ON region.Code = c.SalesRegion
WHERE 
    o.OpportunityId = @OpportunityId
    AND o.Deleted = 0x0
";

        /// <summary>
        /// Query string for retrieving and filtering the customers.
        /// </summary>
        private const string RetrieveQueryCustomers = @"
{0}

DECLARE @AccessibleCustomers TABLE(CustomerId UNIQUEIDENTIFIER);

{1}

INSERT INTO @AccessibleCustomers(CustomerId)
       SELECT {2} c.CustomerId
       FROM Customer c WITH(NOLOCK)
            {3}
            INNER JOIN AccessCheck_Customer ac WITH(NOLOCK) ON ac.CustomerId = c.CustomerId
                                                               AND ac.ResourceID = @LoggedInUserId
                                                               AND ac.Accessible = 0x1
            LEFT JOIN Resources am WITH(NOLOCK) ON am.ResourceId = c.AccountManagerId
            LEFT JOIN Resources srep WITH(NOLOCK) ON c.SalesRepId = srep.ResourceId
       WHERE c.Deleted = 0x0
        {4}
        {5};

SELECT c.CustomerId, 
       c.Name, 
       c.AlternateName, 
       c.DESCRIPTION, 
       c.Business1Address, 
       c.Business1AddressLine2, 
       c.Business1AddressLine3, 
       c.Business1City, 
       c.Business1Province, 
       p1.Name Province1Name, 
       p1.ProvinceAbbr Province1abbreviation, 
       c.Business1Country, 
       c1.DESCRIPTION Country1Name, 
       c.Business1Postal, 
       c.Business1WorkLocationId, 
       wl1.Name Business1WorkLocationName, 
       c.Business1WorkLocationGroupId, 
       wlg1.Name Business1WorkLocationGroupName, 
       c.Business2Address, 
       c.Business2AddressLine2, 
       c.Business2AddressLine3, 
       c.Business2City, 
       c.Business2Province, 
       p2.Name Province2Name, 
       p2.ProvinceAbbr AS Province2Abbr, 
       c.Business2Country, 
       c2.DESCRIPTION Country2Name, 
       c.Business2Postal, 
       c.Business2WorkLocationId, 
       wl2.Name Business2WorkLocationName, 
       c.Business2WorkLocationGroupId, 
       wlg2.Name Business2WorkLocationGroupName, 
       c.Business3Address, 
       c.Business3AddressLine2, 
       c.Business3AddressLine3, 
       c.Business3City, 
       c.Business3Province, 
       p3.Name Province3Name, 
       p3.ProvinceAbbr Province3Abbr, 
       c.Business3Country, 
       c3.DESCRIPTION Country3Name, 
       c.Business3Postal, 
       c.Business3WorkLocationId, 
       wl3.Name Business3WorkLocationName, 
       c.Business3WorkLocationGroupId, 
       wlg3.Name Business3WorkLocationGroupName, 
       c.CustomerServicePhone, 
       c.ExecutiveOfficePhone, 
       c.FaxPhone, 
       c.HRPhone, 
       c.MainPhone, 
       c.MarketingPhone, 
       c.OtherPhone, 
       c.SalesPhone, 
       c.SecurityPhone, 
       c.TechnicalSupportPhone, 
       c.TollFreePhone, 
       c.WebSite, 
       c.AllowEngagement, 
       c.AvailableToAll, 
       c.UserDefinedCustomerId, 
       c.Qualified, 
       c.CreatedOn, 
       c.UpdatedOn, 
       c.Reference, 
       c.SANSurveyCustomer AS SurveyEnabled, 
       c.AllowReportCard, 
       c.ParentCustomerId, 
       pcu.Name AS ParentCustomerName, 
       pcu.AlternateName AS ParentCustomerAlternateName, 
       pcu.AvailableToAll AS ParentAvailableToAll,
       CASE
           WHEN pcua.CustomerId IS NULL
           THEN CAST(0x0 AS BIT)
           ELSE CAST(0x1 AS BIT)
       END AS ParentCustomerAccess, 
       c.TaxExempt, 
       c.TaxExemptID, 
       c.VATRegNumber, 
       c.IndustryType, 
       it.DESCRIPTION AS IndustryTypeDescription, 
       c.AccountManagerId, 
       am.Name AccountManagerName, 
       am.AlternateName AccountManagerAlternateName, 
       c.SalesRepId, 
       SalesRep.Name SalesRepName, 
       SalesRep.AlternateName SalesRepAlternateName, 
       c.AccountType, 
       AccountType.DESCRIPTION AccountTypeDescription, 
       c.CustomerStatus, 
       CustomerStatus.DESCRIPTION CustomerStatusDescription, 
       c.SalesRegion, 
       SalesRegion.DESCRIPTION SalesRegionDescription, 
       c.CampaignId, 
       Campaign.Name CampaignName, 
       c.TelemarketerId, 
       Telemarketer.Name AS TelemarketerName, 
       Telemarketer.AlternateName AS TelemarketerAlternateName, 
       c.SalesStatus AS SalesStatusCode, 
       ss.DESCRIPTION AS SalesStatusDescription, 
       c.Employees, 
       Employees.DESCRIPTION EmployeesDescription, 
       c.AnnualRevenue AS AnnualRevenueId, 
       ar.DESCRIPTION AnnualRevenueDescription, 
       c.CreatedBy, 
       cb.Name CreatedByName, 
       cb.AlternateName AS CreatedByAlternateName, 
       c.UpdatedBy, 
       ub.Name UpdatedByName, 
       ub.AlternateName AS UpdatedByAlternateName
FROM Customer c WITH(NOLOCK)
     {3}
     INNER JOIN @AccessibleCustomers ac ON ac.CustomerId = c.CustomerId
     LEFT OUTER JOIN Customer pcu WITH(NOLOCK) ON pcu.CustomerId = c.ParentCustomerId
     LEFT OUTER JOIN Country c1 WITH(NOLOCK) ON c.Business1Country = c1.Code
     LEFT OUTER JOIN Country c2 WITH(NOLOCK) ON c.Business2Country = c2.Code
     LEFT OUTER JOIN Country c3 WITH(NOLOCK) ON c.Business3Country = c3.Code
     LEFT OUTER JOIN Province p1 WITH(NOLOCK) ON c.Business1Province = p1.ProvinceId
     LEFT OUTER JOIN Province p2 WITH(NOLOCK) ON c.Business2Province = p2.ProvinceId
     LEFT OUTER JOIN Province p3 WITH(NOLOCK) ON c.Business3Province = p3.ProvinceId
     LEFT OUTER JOIN WorkLocations wl1 WITH(NOLOCK) ON c.Business1WorkLocationId = wl1.WorkLocationId
                                                       AND wl1.Deleted = 0x0
     LEFT OUTER JOIN WorkLocations wl2 WITH(NOLOCK) ON c.Business2WorkLocationId = wl2.WorkLocationId
                                                       AND wl2.Deleted = 0x0
     LEFT OUTER JOIN WorkLocations wl3 WITH(NOLOCK) ON c.Business3WorkLocationId = wl3.WorkLocationId
                                                       AND wl3.Deleted = 0x0
     LEFT OUTER JOIN WorkLocationGroups wlg1 WITH(NOLOCK) ON c.Business1WorkLocationGroupId = wlg1.WorkLocationGroupId
                                                             AND wlg1.Deleted = 0x0
     LEFT OUTER JOIN WorkLocationGroups wlg2 WITH(NOLOCK) ON c.Business2WorkLocationGroupId = wlg2.WorkLocationGroupId
                                                             AND wlg2.Deleted = 0x0
     LEFT OUTER JOIN WorkLocationGroups wlg3 WITH(NOLOCK) ON c.Business3WorkLocationGroupId = wlg3.WorkLocationGroupId
                                                             AND wlg3.Deleted = 0x0
     LEFT OUTER JOIN IndustryType it WITH(NOLOCK) ON c.IndustryType = it.Code
     LEFT OUTER JOIN Resources am WITH(NOLOCK) ON am.ResourceId = c.AccountManagerId
     LEFT OUTER JOIN Resources SalesRep WITH(NOLOCK) ON c.SalesRepId = SalesRep.ResourceId
     LEFT OUTER JOIN AccountType WITH(NOLOCK) ON c.AccountType = AccountType.Code
     LEFT OUTER JOIN CustomerStatus WITH(NOLOCK) ON c.CustomerStatus = CustomerStatus.Code
     LEFT OUTER JOIN SalesRegion WITH(NOLOCK) ON c.SalesRegion = SalesRegion.Code
     LEFT OUTER JOIN Campaign WITH(NOLOCK) ON c.CampaignId = Campaign.CampaignId
     LEFT OUTER JOIN Resources Telemarketer WITH(NOLOCK) ON c.TelemarketerId = Telemarketer.ResourceId
     LEFT OUTER JOIN SalesStatus ss WITH(NOLOCK) ON ss.Code = c.SalesStatus
                                                    AND ss.Deleted = 0x0
     LEFT OUTER JOIN Employees WITH(NOLOCK) ON c.Employees = Employees.Code
     LEFT OUTER JOIN AnnualRevenue ar WITH(NOLOCK) ON ar.Code = c.AnnualRevenue
                                                      AND ar.Deleted = 0x0
     LEFT OUTER JOIN Resources cb WITH(NOLOCK) ON c.CreatedBy = cb.ResourceId
     LEFT OUTER JOIN Resources ub WITH(NOLOCK) ON c.UpdatedBy = ub.ResourceId
     LEFT OUTER JOIN @AccessibleCustomers pcua ON pcua.CustomerId = c.ParentCustomerId
WHERE c.Deleted = 0x0
{5};

--Customer SalesStatusHistory
SELECT ssh.CustomerId, 
       ssh.SalesStatusHistoryId, 
       ss.Code AS SalesStatusCode, 
       ss.[Description] AS SalesStatusDescription, 
       ssh.ChangeDate, 
       r.ResourceId AS ChangedById, 
       r.Name AS ChangedByName, 
       r.AlternateName AS ChangedByAlternateName
FROM SalesStatusHistory ssh WITH(NOLOCK)
     INNER JOIN @AccessibleCustomers ac ON ac.CustomerId = ssh.CustomerId
     INNER JOIN SalesStatus ss WITH(NOLOCK) ON ssh.SalesStatus = ss.Code
     INNER JOIN Resources r WITH(NOLOCK) ON ssh.ChangedBy = r.ResourceId
ORDER BY ssh.ChangeDate;

--Customer AvailableTo
SELECT ca.CustomerId, 
       ca.ResourceID AS Id, 
       r.[Name] AS [Name], 
       r.AlternateName AS [AlternateName]
FROM CustomerAvailableTo ca WITH(NOLOCK)
     INNER JOIN @AccessibleCustomers ac ON ac.CustomerId = ca.CustomerId
     INNER JOIN Resources r WITH(NOLOCK) ON ca.ResourceID = r.ResourceID
ORDER BY R.Name;

--Customer BillOffices
SELECT cbo.CustomerId, 
       cbo.BillingOfficeId AS Id, 
       bo.[Description] AS [Name]
FROM CustomerBillingOffice cbo WITH(NOLOCK)
     INNER JOIN @AccessibleCustomers ac ON ac.CustomerId = cbo.CustomerId
     INNER JOIN BillingOffice bo WITH(NOLOCK) ON cbo.BillingOfficeId = bo.BillingOfficeId
                                                 AND bo.Deleted = 0x0
ORDER BY bo.DESCRIPTION;

{6}
";

        /// <summary>
        /// Supplies the attachments part of the batch, which GetRetrievalCustomersQuery appends at
        /// placeholder {6} on every call.
        /// </summary>
        private readonly IKnowledgeItemsQueryProvider _knowledgeManagementQueryProvider;

        /// <summary>
        /// The provider is kept for the lifetime of this instance and asked for the attachments
        /// query each time a customer batch is built, with the entity name Customer and the join
        /// text above.
        /// </summary>
        public CustomerQueryProvider(IKnowledgeItemsQueryProvider knowledgeManagementQueryProvider)
        {
            // A missing provider fails here, at construction, instead of when the first customer
            // query is built.
            _knowledgeManagementQueryProvider = knowledgeManagementQueryProvider ?? throw new ArgumentNullException(nameof(knowledgeManagementQueryProvider));
        }

        /// <summary>
        /// Returns the query RetrievalCustomerForOpportunityProfile.
        /// </summary>
        /// <returns>The query string.</returns>
        public string GetRetrievalCustomerForOpportunityProfile()
        {
            // The returned text needs @OpportunityId bound. Because of the INNER JOIN to
            // Opportunity with o.Deleted = 0x0, a missing or deleted opportunity yields no row.
            // The LEFT JOINs keep the customer row when a resource, contact or lookup code has no
            // match, and leave that name column NULL. Title, Email and SalesPhone come from the
            // opportunity's primary contact, not from the customer; SalesPhone is that contact's
            // business phone. The columns are aliased to the property names of
            // CustomerOpportunityProfileDTO, and WITH (NOLOCK) lets every read see uncommitted
            // data.
            return RetrievalCustomerForOpportunityProfile;
        }

        /// <summary>
        /// Returns the query string for retrieving customers based on the specified condition.
        /// </summary>
        /// <param name="filter">The customer filter.</param>
        /// <returns>The query string.</returns>
        public string GetRetrievalCustomersQuery(IEntityFilter filter)
        {
            // Checked first, because every placeholder value below is read from the filter.
            if (filter == null)
            {
                throw new ArgumentNullException(nameof(filter));
            }

            // Placeholders map as follows. {0} is the server settings text and {1} the recent
            // access data for the CUS item type. {2} is the GetTopRecords text, placed right after
            // SELECT in the insert, so it can limit which IDs enter @AccessibleCustomers. {3} is
            // the recent access join on c.CustomerId, used in both the insert and the customer
            // select. {4} holds the filter's AND conditions, which follow the insert's WHERE where
            // am and srep are joined. {5} is the order, used twice. The recent item order replaces
            // ORDER BY c.Name only when IntersectRecent is set.
            return string.Format(
                RetrieveQueryCustomers,
                filter.GetServerSettingsQuery(),
                filter.GetRecentAccessFetch("CUS"),
                filter.GetTopRecords(),
                filter.GetRecentAccessJoin("c.CustomerId"),
                filter.GetFilterSql(),
                filter.IntersectRecent ? filter.GetRecentItemOrder() : DefaultOrder,
                _knowledgeManagementQueryProvider.GetRetrievalAttachmentsQuery("Customer", AttachmentsAccessibleInnerJoin));
        }
    }
}
