/*
 * Carries one scheduling setting, the view column limit, as an integer.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    public class ResourceSchedulingSettingsModel
    {
        public int ViewColumnsLimit { get; set; }
    }
}
