using System;
using Albezo.BusinessServices.Task;

namespace Albezo.WebApi.Models.ProjectPlanningWorksheetSettings
{
    /// <summary>
    /// Project Planning Worksheet Settings</summary>
    public class ProjectPlanningWorksheetSettingsModel : BaseModel
    {
        /// <summary>
        /// Unique identifier of the Resource.
        /// </summary>
        public Guid ResourceId { get; set; }

        /// <summary>
        /// TaskView Table width.
        /// </summary>
        public int TaskViewTableWidth { get; set; }

        /// <summary>
        /// AssignmentView Table width.
        /// </summary>
        public int AssignmentViewTableWidth { get; set; }

        /// <summary>
        /// Zoom level for TaskView Time Grid.
        /// </summary>
        public int TaskViewZoomLevel { get; set; }

        /// <summary>
        /// Zoom level for Assignment View Time Grid.
        /// </summary>
        public int AssignmentViewZoomLevel { get; set; }

        /// <summary>
        /// Allowed Dependency types between Tasks.
        /// </summary>
        public string DependencyType { get; set; }

        /// <summary>
        /// Flag for displaying Assignments w/o Actuals in TaskView.
        /// </summary>
        public bool IgnoreAssignmentsWithoutActuals { get; set; }

        /// <summary>
        /// Flag to AutoActivate Tasks created from PPW.
        /// </summary>
        public bool AutoActivateDraftTasks { get; set; }

        /// <summary>
        /// Display settings for Effort.
        /// </summary>
        public EffortDisplayOptions EffortDisplayOption { get; set; }

        /// <summary>
        /// Default Lag between Dependencies.
        /// </summary>
        public int Lag { get; set; }

        /// <summary>
        /// Flag to Prompt Override Effort.
        /// </summary>
        public bool PromptOverrideEffort { get; set; }

        /// <summary>
        /// Type of Replace Planned.
        /// </summary>
        public ReplacePlannedTypes ReplacePlannedType { get; set; }

        /// <summary>
        /// Type of Split View Selected.
        /// </summary>
        public SplitViewOptions SplitView { get; set; }
    }
}
