/*
 * Carries one runtime setting, the demand item limit, as an integer.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    public class DemandCriteriaRuntimeSettingsModel
    {
        public int DemandItemLimit { get; set; }
    }
}
