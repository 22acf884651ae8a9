namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Condition on which a card reloads. The resource request profile imports it; no caller names
    /// a value.
    /// </summary>
    public enum ReloadConditionTypeEnum
    {
    }
}
