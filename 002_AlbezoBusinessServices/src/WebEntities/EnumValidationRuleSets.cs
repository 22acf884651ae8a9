namespace Albezo.CommonServices.Framework
{
    /// <summary>
    /// Validation rule sets of the web entities; a value names its FluentValidation rule set and values combine.
    /// </summary>
    [System.Flags]
    public enum EnumValidationRuleSets
    {
        None = 0,
        Default = 1,
        Create = 2,
        Update = 4,
        Delete = 8,
        Save = 16,
        Add = 32,
        Edit = 64,
        Common = 128,
        ApiPost = 256,
        AnyValidation = 512
    }
}
