using Albezo.BusinessServices.PlanningUnits;
using Albezo.CommonServices.Framework;
using System;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// Provides utility methods to obtain planning unit label and metadata field configurations.
    /// </summary>
    public static class ProfileConfigurationHelper
    {
        /// <summary>
        /// Gets the metadata field pcid for the current planning unit value.
        /// </summary>
        public static int GetPlanningUnitPcid(IExecutionContext executionContext, PlanningEntities planningEntity, int daysPcid, int ftesPcid, int hoursPcid)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException("executionContext");
            }

            // A null PlanningUnits collection falls back to Hours; a missing key is left to the
            // indexer's own behaviour.
            var planningUnit = executionContext.PlanningUnits?[planningEntity] ?? PlanningUnits.Hours;

            switch (planningUnit)
            {
                case PlanningUnits.Days:
                    return daysPcid;
                case PlanningUnits.Ftes:
                    return ftesPcid;
                case PlanningUnits.Hours:
                // Any enum value not named above, including ones added later, gets the hours pcid.
                default:
                    return hoursPcid;
            }
        }
        /// <summary>
        /// Gets the metadata field for the current planning unit value.
        /// </summary>
        public static string GetPlanningUnitField(IExecutionContext executionContext, PlanningEntities planningEntity, string daysField, string ftesField, string hoursField)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException("executionContext");
            }

            // Same fallback as the pcid lookup: no planning units means hours, so field and pcid
            // choices stay consistent.
            var planningUnit = executionContext.PlanningUnits?[planningEntity] ?? PlanningUnits.Hours;

            switch (planningUnit)
            {
                case PlanningUnits.Days:
                    return daysField;
                case PlanningUnits.Ftes:
                    return ftesField;
                case PlanningUnits.Hours:
                // Unlisted planning unit values resolve to the hours field, matching
                // GetPlanningUnitPcid.
                default:
                    return hoursField;
            }
        }
    }
}
