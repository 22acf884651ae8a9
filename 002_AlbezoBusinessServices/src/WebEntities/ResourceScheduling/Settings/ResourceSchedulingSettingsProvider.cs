/*
 * Builds the scheduling settings model from the ViewColumnsLimit app setting.
 */
using System.Configuration;
using Albezo.WebApi.Models.ResourceScheduling;
namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.Settings
{
    public class ResourceSchedulingSettingsProvider : IResourceSchedulingSettingsProvider
    {
        private const int ColumnsMax = 50;

        public ResourceSchedulingSettingsModel Get()
        {
            // TryParse leaves 0 on missing or non-numeric text, so those values, zero and
            // negatives all give 50; e.g. "abc" gives 50 and "80" gives 80.
            int.TryParse(ConfigurationManager.AppSettings["ResourceSchedulingWorksheet.ViewColumnsLimit"], out var columnsLimit);

            return new ResourceSchedulingSettingsModel 
            {
                ViewColumnsLimit = columnsLimit <= 0 ? ColumnsMax : columnsLimit
            };
        }
    }
}
