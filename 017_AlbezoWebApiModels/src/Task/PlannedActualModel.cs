/*
 * Asks to replace planned values with actual ones for a set of entity IDs of one entity type. It
 * carries the replacement kind, a selected date, an offset range and the worksheet settings.
 */
using Albezo.BusinessServices.Task;
using Albezo.CommonServices;
using Albezo.WebApi.Models.ProjectPlanningWorksheetSettings;
using System;
using System.Collections.Generic;
namespace Albezo.WebApi.Models.Task
{
    public class PlannedActualModel : BaseModel
    {
        public PlannedActualModel() { }
        /// <summary>
        /// Has no initializer, so it stays null until set.
        /// </summary>
        public IList<Guid> EntityIds { get; set; }
        public AlbezoEntity EntityType { get; set; }
        public int OffsetEnd { get; set; }
        public ProjectPlanningWorksheetSettingsModel PPWSettings { get; set; }
        public int OffsetStart { get; set; }
        public ReplacePlannedWithActualType ReplaceType { get; set; }
        public DateTime SelectedDate { get; set; }
    }
}
