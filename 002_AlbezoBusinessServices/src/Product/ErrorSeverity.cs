namespace Albezo.BusinessServices.Product
{
    /// <summary>
    /// API error codes of the product category rules.
    /// </summary>
    public static class ErrorSeverity
    {
        public const int Error = -4601;
    }
}
