using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.Workflow
{
	/// <summary>
	///		Represents the active workflow process instance steps for an entity.
	/// </summary>
	public class ActiveWorkflowProcessInstanceStepsDTO
	{
		/// <summary>
		///		Does the entity have any workflows?
		/// </summary>
		public bool HasProcesses { get; set; }

		/// <summary>
		///		list of active Workflow process steps
		/// </summary>
		public IEnumerable<WorkflowProcessInstanceStepDTO> ActiveSteps { get; set; }
	}
}
