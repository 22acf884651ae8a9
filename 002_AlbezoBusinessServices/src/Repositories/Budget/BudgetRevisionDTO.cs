/*
 * Holds one budget revision as Dapper maps it from the revision result sets in BudgetRepository,
 * matching properties to column aliases by name. Both queries fill the identity and audit fields.
 * Only the list query fills the billing, cost and margin amounts. Only the budget-model query
 * fills the exchange-rate, billing-office, description, contingency and revenue-recognition
 * fields. Members a query does not return keep their defaults.
 */
using System;

namespace Albezo.BusinessServices.Repositories.Budget
{
    ///<summary>
    /// Class to represent a business object.
    ///</summary> 
    ///<remarks>AlbezoCodeGen, Version=14.0</remarks>
    public class BudgetRevisionDTO 
    {
        public decimal BillingAmount  { get; set; }
        /// <summary>
        /// Filled from the column Commited through an alias in both queries.
        /// </summary>
        public bool Committed  { get; set; }
        public decimal CostAmount  { get; set; }
        public decimal Contingency  { get; set; }
        public Guid CreatedById  { get; set; }
        public string CreatedByName  { get; set; }
        public DateTime CreatedOn  { get; set; }
        public decimal Margin  { get; set; }
        /// <summary>
        /// Billing minus cost, divided by billing, times 100, and 0 when billing is 0. For example,
        /// a margin of 250 on billing of 1000 gives 25.
        /// </summary>
        public decimal MarginPercent  { get; set; }
        public string Name  { get; set; }
        public Guid RevisionId  { get; set; }
        public string RevisionNum  { get; set; }
        public string TypeDescription  { get; set; }
        public Guid? TypeId  { get; set; }
        public Guid? UpdatedById  { get; set; }
        public string UpdatedByName  { get; set; }
        public DateTime? UpdatedOn  { get; set; }
        public int ExchangeRateDateType { get; set; }
        public DateTime? ExchangeRateDate { get; set; }
        public int ActualsExchangeRateDateType { get; set; }
        public DateTime? ActualsExchangeRateDate { get; set; }
        public Guid? FPBillingOfficeId { get; set; }
        public string FPBillingOfficeName { get; set; }
        public string RevisionDescription { get; set; }
        public bool UseRevRecRules { get; set; }
        /// <summary>
        /// RRLM, RRMaxTandE, RRAF and IsNewRevision are filled from BudgetLM, TotalTandERevenue,
        /// BudgetRRAF and NewRevision through query aliases.
        /// </summary>
        public decimal RRLM { get; set; }
        public decimal RRMaxTandE { get; set; }
        public bool RROn { get; set; }
        public bool RRDel { get; set; }
        public bool RRChg { get; set; }
        public bool RRExpChg { get; set; }
        public bool RRTimeChg { get; set; }
        public decimal RRAF { get; set; }
        public bool IsNewRevision { get; set; }
        public bool AllowUpdate { get; set; }
        public bool AllowRRAFUpdate { get; set; }
        public decimal RecognizedAmount { get; set; }
    }
}
