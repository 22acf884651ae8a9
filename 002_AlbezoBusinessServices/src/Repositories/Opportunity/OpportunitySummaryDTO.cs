/*
 * Summarises one opportunity: its name, customer, currency, status, probability and revenue
 * forecast. It also holds initial, revised and actual close dates, each nullable, so a missing
 * date reads as null.
 */
using System;

namespace Albezo.BusinessServices.Repositories.Opportunity
{
    public class OpportunitySummaryDTO
    {
        public DateTime? ActualClose { get; set; }
        public string CurrencyCode { get; set; }
        public string CurrencyName { get; set; }
        public Guid CustomerId { get; set; }
        public string CustomerName { get; set; }
        public DateTime? InitialClose { get; set; }
        public string Name { get; set; }
        public Guid OpportunityId { get; set; }
        public decimal Probability { get; set; }
        public decimal RevenueForecast { get; set; }
        public DateTime? RevisedClose { get; set; }
        public Guid StatusId { get; set; }
        public string StatusName { get; set; }
    }
}
