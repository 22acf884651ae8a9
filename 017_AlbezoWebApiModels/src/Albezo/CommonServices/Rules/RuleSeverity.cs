namespace Albezo.CommonServices.Rules
{
    /// <summary>
    /// Severity of a broken rule. The validator queries return FailureType 0 for a failure and 1
    /// for a warning, which the validators cast to this type.
    /// </summary>
    public enum RuleSeverity
    {
        Error = 0,
        Warning = 1
    }
}
