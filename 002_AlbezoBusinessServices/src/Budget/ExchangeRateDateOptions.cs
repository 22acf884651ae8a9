namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// How a budget revision takes its exchange rate date; with SelectExchangeRateDate the date is entered.
    /// </summary>
    public enum ExchangeRateDateOptions
    {
        SelectExchangeRateDate
    }
}
