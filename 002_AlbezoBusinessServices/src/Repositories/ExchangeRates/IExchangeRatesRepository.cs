/*
 * Declares one exchange rate read, whose filter defaults to null so callers may omit it.
 */
namespace Albezo.BusinessServices.Repositories.ExchangeRates
{
    using System.Collections.Generic;
    
    using Albezo.BusinessServices.WebEntities.ExchangeRates;

    public interface IExchangeRatesRepository
    {
        IEnumerable<ExchangeRateDTO> Get(ExchangeRateFilterDTO filter = null);
    }
}
