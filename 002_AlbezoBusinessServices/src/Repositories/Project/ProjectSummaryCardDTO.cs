/*
 * Holds the row returned by the GetProjectSummary stored procedure, which Dapper fills by matching
 * column names to property names. It has planned and actual effort in days, FTE and hours, plus
 * billing, cost and margin amounts with their currency, and the customer and the project status
 * code with its description.
 */
using System;

namespace Albezo.BusinessServices.Repositories.Project
{
    public class ProjectSummaryCardDTO
    {
        public decimal ActualDays { get; set; }
        public decimal ActualFTE { get; set; }
        public decimal ActualHours { get; set; }
        public decimal BillingAmount { get; set; }
        public decimal BillingsTotalAvailable { get; set; }
        public decimal BillingsTotalBilledToDate { get; set; }
        public decimal CostAmount { get; set; }
        public string CurrencyCode { get; set; }
        public string CurrencyDescription { get; set; }
        public Guid CustomerId { get; set; }
        public string CustomerName { get; set; }
        public decimal Margin { get; set; }
        public decimal MarginPercent { get; set; }
        public string Name { get; set; }
        public decimal PlannedDays { get; set; }
        public decimal PlannedFTE { get; set; }
        public decimal PlannedHours { get; set; }
        public string ProjectStatusCode { get; set; }
        public string ProjectStatusDescription { get; set; }
    }
}
