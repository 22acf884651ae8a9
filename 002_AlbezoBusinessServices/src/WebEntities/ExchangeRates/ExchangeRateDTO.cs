/*
 * Describes one exchange rate from a base currency to a target currency over a start date and
 * optional end date, with fields for who last updated it and when.
 */
using System;

namespace Albezo.BusinessServices.WebEntities.ExchangeRates
{
    public class ExchangeRateDTO
    {

        public string BaseCurrencyId { get; set; }

        public string BaseCurrencyName { get; set; }

        /// <summary>
        /// Internal setter: code outside this assembly can read this flag and the rate id but not
        /// set them.
        /// </summary>
        public bool CurrentRate { get; internal set; }

        public DateTime? EndDate { get; set; }

        public decimal ExchangeRate { get; set; }

        public Guid ExchangeRateId { get; internal set; }

        public DateTime StartDate { get; set; }

        public string ToCurrencyId { get; set; }

        public string ToCurrencyName { get; set; }

        public Guid? UpdatedById { get; set; }

        public string UpdatedByName { get; set; }

        public DateTime UpdatedOn { get; set; }
    }
}
