/*
 * Supplies the string keys grouped under Customer, each as a read-only static property whose
 * getter returns a literal that matches the property name exactly. The class holds no fields or
 * state, so members can be read in any order and every read returns the same text. Several values
 * coincide with keys in Contract and Expense, so a bare string cannot tell which class it came
 * from. Members follow case-insensitive alphabetical order.
 */
namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    public static class Customer
    {
        /// <summary>
        /// AccountType precedes AcctMgrId because, after "Acc", o sorts before t.
        /// </summary>
        public static string AccountType { get { return "AccountType"; } }
        public static string AcctMgrId { get { return "AcctMgrId"; } }
        public static string AllowEngagement { get { return "AllowEngagement"; } }
        public static string AltName { get { return "AltName"; } }
        public static string AnnualRevenue { get { return "AnnualRevenue"; } }
        public static string Available { get { return "Available"; } }
        public static string BillingOfficeId { get { return "BillingOfficeId"; } }
        /// <summary>
        /// Bus1, Bus2 and Bus3 each carry the same nine suffixes (Addr, Addr2, Addr3, City,
        /// Country, Postal, Prov, WorkGrp and WorkLoc), and their values differ only in the digit.
        /// With n = 2 and suffix City, the text is "Bus2City", the value of Bus2City. Only the
        /// digits 1 to 3 exist, so "Bus4City" matches no member.
        /// </summary>
        public static string Bus1Addr { get { return "Bus1Addr"; } }
        public static string Bus1Addr2 { get { return "Bus1Addr2"; } }
        public static string Bus1Addr3 { get { return "Bus1Addr3"; } }
        public static string Bus1City { get { return "Bus1City"; } }
        public static string Bus1Country { get { return "Bus1Country"; } }
        public static string Bus1Postal { get { return "Bus1Postal"; } }
        public static string Bus1Prov { get { return "Bus1Prov"; } }
        public static string Bus1WorkGrp { get { return "Bus1WorkGrp"; } }
        public static string Bus1WorkLoc { get { return "Bus1WorkLoc"; } }
        public static string Bus2Addr { get { return "Bus2Addr"; } }
        public static string Bus2Addr2 { get { return "Bus2Addr2"; } }
        public static string Bus2Addr3 { get { return "Bus2Addr3"; } }
        public static string Bus2City { get { return "Bus2City"; } }
        public static string Bus2Country { get { return "Bus2Country"; } }
        public static string Bus2Postal { get { return "Bus2Postal"; } }
        public static string Bus2Prov { get { return "Bus2Prov"; } }
        public static string Bus2WorkGrp { get { return "Bus2WorkGrp"; } }
        public static string Bus2WorkLoc { get { return "Bus2WorkLoc"; } }
        public static string Bus3Addr { get { return "Bus3Addr"; } }
        public static string Bus3Addr2 { get { return "Bus3Addr2"; } }
        public static string Bus3Addr3 { get { return "Bus3Addr3"; } }
        public static string Bus3City { get { return "Bus3City"; } }
        public static string Bus3Country { get { return "Bus3Country"; } }
        public static string Bus3Postal { get { return "Bus3Postal"; } }
        public static string Bus3Prov { get { return "Bus3Prov"; } }
        public static string Bus3WorkGrp { get { return "Bus3WorkGrp"; } }
        public static string Bus3WorkLoc { get { return "Bus3WorkLoc"; } }
        public static string CampaignId { get { return "CampaignId"; } }
        /// <summary>
        /// Eighteen keys start with Card. Eight of them, including CardGeneral and CardTeamFolders,
        /// share both name and value with Contract.
        /// </summary>
        public static string CardAccountInformation { get { return "CardAccountInformation"; } }
        public static string CardAddresses { get { return "CardAddresses"; } }
        public static string CardConfigurableFields { get { return "CardConfigurableFields"; } }
        public static string CardContacts { get { return "CardContacts"; } }
        public static string CardGeneral { get { return "CardGeneral"; } }
        public static string CardPhoneNumbers { get { return "CardPhoneNumbers"; } }
        public static string CardProductSLA { get { return "CardProductSLA"; } }
        public static string CardRecordHistory { get { return "CardRecordHistory"; } }
        public static string CardRelatedContracts { get { return "CardRelatedContracts"; } }
        /// <summary>
        /// CardRelatedContracts is a prefix of this value, so a StartsWith test on it matches both
        /// keys; only exact equality separates them.
        /// </summary>
        public static string CardRelatedContractsUdf { get { return "CardRelatedContractsUdf"; } }
        public static string CardRelatedInvoices { get { return "CardRelatedInvoices"; } }
        public static string CardRelatedKnowledge { get { return "CardRelatedKnowledge"; } }
        public static string CardRelatedOpportunities { get { return "CardRelatedOpportunities"; } }
        public static string CardRelatedProjects { get { return "CardRelatedProjects"; } }
        public static string CardRelatedReports { get { return "CardRelatedReports"; } }
        public static string CardRelatedRequests { get { return "CardRelatedRequests"; } }
        public static string CardSalesStatusHistory { get { return "CardSalesStatusHistory"; } }
        public static string CardTeamFolders { get { return "CardTeamFolders"; } }
        /// <summary>
        /// Eleven keys end in Ph: CustomerPh, ExecutivePh, FaxPh, HRPh, MainPh, MarketingPh,
        /// OtherPh, SalesPh, SecurityPh, TechSupportPh and TollFreePh. They are spread through the
        /// alphabetical order rather than grouped, and an EndsWith("Ph") test picks up exactly
        /// those eleven.
        /// </summary>
        public static string CustomerPh { get { return "CustomerPh"; } }
        public static string Description { get { return "Description"; } }
        public static string Employees { get { return "Employees"; } }
        public static string ExecutivePh { get { return "ExecutivePh"; } }
        public static string FaxPh { get { return "FaxPh"; } }
        public static string History { get { return "History"; } }
        public static string HRPh { get { return "HRPh"; } }
        public static string IndustryType { get { return "IndustryType"; } }
        public static string MainPh { get { return "MainPh"; } }
        public static string MarketingPh { get { return "MarketingPh"; } }
        public static string Name { get { return "Name"; } }
        public static string OtherPh { get { return "OtherPh"; } }
        public static string Parent { get { return "Parent"; } }
        public static string Reference { get { return "Reference"; } }
        public static string ReportCard { get { return "ReportCard"; } }
        public static string SalesPh { get { return "SalesPh"; } }
        public static string SalesRegion { get { return "SalesRegion"; } }
        public static string SalesRepId { get { return "SalesRepId"; } }
        public static string SalesStatus { get { return "SalesStatus"; } }
        public static string SecurityPh { get { return "SecurityPh"; } }
        /// <summary>
        /// StaffingVendor precedes Status because, after "Sta", f sorts before t.
        /// </summary>
        public static string StaffingVendor { get { return "StaffingVendor"; } }
        public static string Status { get { return "Status"; } }
        public static string Survey { get { return "Survey"; } }
        /// <summary>
        /// TaxExempt is a prefix of TaxExemptId, so a StartsWith("TaxExempt") test matches both.
        /// </summary>
        public static string TaxExempt { get { return "TaxExempt"; } }
        public static string TaxExemptId { get { return "TaxExemptId"; } }
        public static string TechSupportPh { get { return "TechSupportPh"; } }
        public static string TeleMktrId { get { return "TeleMktrId"; } }
        public static string TollFreePh { get { return "TollFreePh"; } }
        public static string UserDefinedID { get { return "UserDefinedID"; } }
        public static string VATRegNumber { get { return "VATRegNumber"; } }
        public static string WebSite { get { return "WebSite"; } }
    }
}
