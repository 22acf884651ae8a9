/*
 * Filters exchange rates by base and target currency and an optional date range.
 */
using System;

namespace Albezo.BusinessServices.WebEntities.ExchangeRates
{
    public class ExchangeRateFilterDTO
    {
        public string BaseCurrencyId { get; set; }

        public DateTime? EndDate { get; set; }

        public DateTime? StartDate { get; set; }

        public string ToCurrencyId { get; set; }
    }
   
}
