/*
 * Works out the demand item limit for the resource scheduling worksheet from application settings.
 * It falls back to 300 when the setting is missing, unparsable or not positive, and caps the
 * result at a maximum that a positive override setting can replace.
 */
using System.Configuration;
using Albezo.CommonServices;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria
{
    public class DemandCriteriaRuntimeSettingsProvider : IDemandCriteriaRuntimeSettingsProvider
    {
        private const int DemandItemLimitDefault = 300;
        /// <summary>
        /// Cap used by Get. A positive override setting replaces it on this instance.
        /// </summary>
        private int _demandItemLimitMaxDefault = 1000;

        public DemandCriteriaRuntimeSettingsModel Get()
        {
            int.TryParse(ConfigurationManager.AppSettings["ResourceSchedulingWorksheet.DemandItemLimit"], out var demandItemLimit);
            if (int.TryParse(ConfigurationManager.AppSettings["ResourceSchedulingWorksheet.DemandItemLimitMaxOverride"], out var demandItemLimitMaxOverride)
                && demandItemLimitMaxOverride > 0)
            {
                _demandItemLimitMaxDefault = demandItemLimitMaxOverride;
            }

            return new DemandCriteriaRuntimeSettingsModel
            {
                DemandItemLimit = (demandItemLimit <= 0) 
                    ? DemandItemLimitDefault 
                    : (demandItemLimit > _demandItemLimitMaxDefault) ? _demandItemLimitMaxDefault : demandItemLimit
            };
        }
    }
}
