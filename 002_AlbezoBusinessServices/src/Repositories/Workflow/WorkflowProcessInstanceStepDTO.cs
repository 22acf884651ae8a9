using System;

namespace Albezo.BusinessServices.Repositories.Workflow
{
	/// <summary>
	///		Represents the workflow process instance step
	/// </summary>
	public class WorkflowProcessInstanceStepDTO
	{
		/// <summary>
		///		Is this step actionable by the current task performer?
		/// </summary>
		public bool Actionable { get; set; }

		/// <summary>
		///		Date of the action performeds
		/// </summary>
		public DateTime ActionPerformedOn { get; set; }

		/// <summary>
		///		URL for the action detail page
		/// </summary>
		public string ActionUrl { get; set; }

		/// <summary>
		///		Indicates if a step is active
		/// </summary>
		public bool Active { get; set; }

		/// <summary>
		///		Date the step action was assigned on
		/// </summary>
		public DateTime AssignedOn { get; set; }

		/// <summary>
		///		Indicates if the step is completed
		/// </summary>
		public bool Completed { get; set; }

		/// <summary>
		///		Id of the entity for which this workflow is being executed
		/// </summary>
		public Guid EntityId { get; set; }

		/// <summary>
		///		The entity type for which this workflow is being executed
		/// </summary>
		public string EntityType { get; set; }

		/// <summary>
		///		The code of the participant executing the action
		/// </summary>
		public string ParticipantCode { get; set; }

		/// <summary>
		///		Id of the participant executing the action
		/// </summary>
		public Guid ParticipantId { get; set; }

		/// <summary>
		///		The type of the participant executing the action (e.g. Client)
		/// </summary>
		public string ParticipantType { get; set; }

		/// <summary>
		///		Id of the workflow process step
		/// </summary>
		public Guid ProcessStepId { get; set; }

		/// <summary>
		///		Id of the workflow process step instance
		/// </summary>
		public Guid ProcessStepInstanceId { get; set; }

		/// <summary>
		///		The name of the process step
		/// </summary>
		public string ProcessStepName { get; set; }

		/// <summary>
		///		The status code of the step
		/// </summary>
		public string StepStatusCode { get; set; }

		/// <summary>
		///		Description of the step status (e.g. In Progress)
		/// </summary>
		public string StepStatusDescription { get; set; }

		/// <summary>
		///		The type of the workflow step
		/// </summary>
		public string StepType { get; set; }

		/// <summary>
		///		Id of the workflow process
		/// </summary>
		public Guid WFProcessId { get; set; }

		/// <summary>
		///		Id of the workflow definition being executed
		/// </summary>
		public Guid WorkflowProcessDefinitionId { get; set; }

		/// <summary>
		///		The name of the workflow process definition being executed
		/// </summary>
		public string WorkflowProcessDefinitionName { get; set; }

		/// <summary>
		///		Id of the workflow state definition being executed
		/// </summary>
		public Guid WorkflowStateDefinitionId { get; set; }

		/// <summary>
		///		The name of the workflow state definition beign executed
		/// </summary>
		public string WorkflowStateDefinitionName { get; set; }
	}
}
