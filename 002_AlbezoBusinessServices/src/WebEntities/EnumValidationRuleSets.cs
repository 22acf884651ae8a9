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

    public static class EnumValidationRuleSetsExtensions
    {
        private const EnumValidationRuleSets Saves = EnumValidationRuleSets.Create | EnumValidationRuleSets.Update | EnumValidationRuleSets.Add | EnumValidationRuleSets.Edit;

        /// <summary>
        /// The rule sets a validation runs: those asked for and, for a save (create, update, add or edit), the rule sets
        /// the validators keep the rules of every save in (Save, Common, AnyValidation) and of the posted parts (ApiPost).
        /// </summary>
        public static EnumValidationRuleSets WithCommonRuleSets(this EnumValidationRuleSets ruleSets)
        {
            return (ruleSets & Saves) != 0
                ? ruleSets | EnumValidationRuleSets.Save | EnumValidationRuleSets.Common | EnumValidationRuleSets.AnyValidation | EnumValidationRuleSets.ApiPost
                : ruleSets;
        }
    }
}
