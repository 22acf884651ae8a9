namespace Albezo.CommonServices.Validator
{
    /// <summary>
    /// API error codes the resource rules report; a failed validation is -14, the number of the common services'
    /// validation error (CPErrorType.ValidationError).
    /// </summary>
    public static class ErrorMessage
    {
        public const int ValidationFailed = -14;
    }
}
