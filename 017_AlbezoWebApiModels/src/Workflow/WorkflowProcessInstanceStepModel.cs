#region

using System;
using System.Runtime.Serialization;

#endregion

namespace Albezo.WebApi.Models.Workflow
{
    /// <summary>
    /// One step of a workflow process instance. Because every member omits defaults, a false flag,
    /// Guid.Empty, DateTime.MinValue or null is missing from the output rather than present.
    /// </summary>
    [DataContract]
    public class WorkflowProcessInstanceStepModel : BaseModel
    {
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public bool Actionable { get; set; }

        /// <summary>
        /// This is a non-nullable DateTime, so a step with no action yet holds DateTime.MinValue,
        /// which is omitted.
        /// </summary>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public DateTime ActionPerformedOn { get; set; }

        /// <summary>
        ///     Gets or sets the action URL.
        /// </summary>
        /// <value>The action URL.</value>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public string ActionUrl { get; set; }

        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public bool Active { get; set; }

        /// <summary>
        /// A DateTime.MinValue is omitted from the output, so a missing key means the date was not
        /// set.
        /// </summary>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public DateTime AssignedOn { get; set; }

        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public bool Completed { get; set; }

        /// <summary>
        ///     Gets or sets the Engagement or Task Id.
        /// </summary>
        /// <value>Id.</value>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public Guid EntityId { get; set; }

        /// <summary>
        ///     Gets or sets the Entity Type. It will be either Task or Engagement. No localisations are made -- so a
        ///     translation function will need to be applied.
        /// </summary>
        /// <value>Engagement or Task.</value>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public string EntityType { get; set; }

        /// <summary>
        ///     Gets or sets the Participant Code.
        /// </summary>
        /// <value>Participant Code.</value>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public string ParticipantCode { get; set; }

        /// <summary>
        ///     Gets or sets the Participant Id.
        /// </summary>
        /// <value>The Participant Id.</value>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public Guid ParticipantId { get; set; }

        /// <summary>
        ///     This will be 'Unassigned', 'Resource' or 'Org Position'.
        /// </summary>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public IdentityModel<string> ParticipantType { get; set; }

        /// <summary>
        ///     Gets or sets the Process Step details.
        /// </summary>
        /// <value>Process Step.</value>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public IdentityModel<Guid> ProcessStep { get; set; }

        /// <summary>
        ///     Gets or sets the ProcessStepInstanceId
        /// </summary>
        /// <value>The ProcessStepInstanceId</value>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public Guid ProcessStepInstanceId { get; set; }

        /// <summary>
        ///     Gets or sets the Step Status.
        /// </summary>
        /// <value>The Step Status.</value>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public IdentityModel<string> StepStatus { get; set; }

        /// <summary>
        ///     Gets or sets the Step Type. This equates to an External Service. These services define GotoWorkflow,
        ///     ReviseWorkflow, CancelWorkflow. Consumers should attempt to translate these.
        /// </summary>
        /// <value>The Step Type.</value>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public string StepType { get; set; }

        /// <summary>
        ///     Gets or sets the WFProcessId.
        /// </summary>
        /// <value>The WFProcessId.</value>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public Guid WFProcessId { get; set; }

        /// <summary>
        ///     Gets or sets the Workflow Process Definition.
        /// </summary>
        /// <value>Workflow Process Definition.</value>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public IdentityModel<Guid> WorkflowProcessDefinition { get; set; }

        /// <summary>
        ///     Gets or sets the Workflow State Definition.
        /// </summary>
        /// <value>Workflow State Definition.</value>
        [DataMember(EmitDefaultValue = false, IsRequired = false)]
        public IdentityModel<Guid> WorkflowStateDefinition { get; set; }
    }
}
