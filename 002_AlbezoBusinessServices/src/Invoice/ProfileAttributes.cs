namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// Profile attributes the invoice rules report.
    /// </summary>
    public static class ProfileAttributes
    {
        public enum Attributes
        {
            CurrencyDefaultDecimalPlace = -4402
        }
    }
}
