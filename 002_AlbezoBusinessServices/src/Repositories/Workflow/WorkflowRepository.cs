/*
 * Loads the active workflow steps for one entity in a single round trip. The SQL batch returns two
 * result sets, which GetActiveProcessInstanceStepsForEntityAsync reads in order. The first is a
 * single bit telling whether any process instance exists for the entity. The second lists the
 * active steps of its incomplete processes, each flagged as actionable or not for the caller's
 * resource. Both results are returned together in an ActiveWorkflowProcessInstanceStepsDTO.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;

namespace Albezo.BusinessServices.Repositories.Workflow
{
	/// <inheritdoc />
	public class WorkflowRepository : IWorkflowRepository
	{
		/// <summary>
		///		Retrieval query to execute 
		/// </summary>
		private const string RetrievalQuery = @"
SELECT CASE WHEN EXISTS(
		SELECT WPI.WFProcessID 
		FROM WorkflowProcessInstance WPI WITH(NOLOCK) 
		WHERE WPI.EntityId = @EntityId
	) THEN
		CAST(1 AS BIT)
	ELSE
		CAST(0 AS BIT)
	END AS HasProcesses;

SELECT wpi.Entity AS EntityType, 
       wpi.EntityId, 
       wsd.WorkflowStateDefinitionId, 
       wsd.Name AS WorkflowStateDefinitionName, 
       wpd.WorkflowProcessDefinitionId, 
       wpd.Name AS WorkflowProcessDefinitionName, 
       wpi.WFProcessId, 
       wpsi.ProcessStepInstanceID, 
       wps.ProcessStepId, 
       wps.Name AS ProcessStepName, 
       wpsi.ParticipantType, 
       wpsi.ParticipantId, 
       wpsi.ParticipantCode, 
       CASE 
           WHEN wpsi.StepStatus <> '' 
           THEN wpsi.StepStatus 
           ELSE 'ACT' 
       END as StepStatusCode,
       ISNULL(wpss.Description, ActiveStatus.Label) as StepStatusDescription,
       wpsi.StartTime AS AssignedOn, 
       ISNULL(wpsi.UpdatedOn, wpsi.StartTime) AS ActionPerformedOn,
       CASE
           WHEN AssignedSteps.ProcessStepInstanceID IS NULL
           THEN CAST(0 AS BIT)
           ELSE CAST(1 AS BIT)
       END AS Actionable, 
       wpi.Completed, 
       wpsi.Active, 
       wps.StepType, 
       REPLACE(ISNULL(ws.ActionURL,''), '../..', '') ActionUrl
FROM WorkflowProcessInstance wpi WITH(NOLOCK)
     INNER JOIN WorkflowProcessStepInstance wpsi WITH(NOLOCK) ON wpsi.WFProcessId = wpi.WFProcessId
     INNER JOIN WorkflowProcessStep wps WITH(NOLOCK) ON wps.ProcessStepId = wpsi.ProcessStepId
     INNER JOIN WorkflowShapes ws WITH(NOLOCK) ON wps.StepType = ws.Code
     INNER JOIN WorkflowProcessDefinition wpd WITH(NOLOCK) ON wpd.WorkflowProcessDefinitionId = wpi.WFDefinitionProcessId
     INNER JOIN WorkflowStateDefinition wsd WITH(NOLOCK) ON wsd.WorkflowStateDefinitionId = wpd.WorkflowStateDefinitionId
     LEFT JOIN WorkflowProcessStepState wpss WITH(NOLOCK) ON wpss.Code = wpsi.StepStatus AND wpss.ShapeCode = wpsi.StepType
     LEFT JOIN
(
    SELECT DISTINCT 
           wsar.ProcessStepInstanceID
    FROM WorkflowStepAssignmentResources wsar WITH(NOLOCK)
    WHERE wsar.ResourceId IN
    (
        SELECT rd.ResourceId
        FROM FT_WFResolveDelegates(@ResourceId, @Entity) rd
    )
    UNION
    SELECT DISTINCT 
           rd.ProcessStepInstanceID
    FROM FT_WFResolveUDFDelegates(@ResourceId, @Entity) rd
) AS AssignedSteps ON AssignedSteps.ProcessStepInstanceID = wpsi.ProcessStepInstanceID,
(
    SELECT ContentShort AS Label
    FROM PageContent pc WITH(NOLOCK)
	    INNER JOIN Version v WITH(NOLOCK) ON v.dbLanguage = pc.Language
    WHERE PageContentId = 92607
) AS ActiveStatus
WHERE wpi.EntityId = @EntityId
      AND wpi.Completed = 0x00
      AND wpsi.Active = 0x01
ORDER BY Actionable DESC, ActionPerformedOn;";

		private readonly Albezo.CommonServices.Framework.IConnectionProvider _connectionProvider;

		/// <summary>
		///		Constructor
		/// </summary>
		/// <param name="connectionProvider">connection provider to use</param>
		public WorkflowRepository(Albezo.CommonServices.Framework.IConnectionProvider connectionProvider)
		{
			// A null provider is rejected at construction, so every later call can use it
			// directly.
			_connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
		}

		/// <inheritdoc />
		public async Task<ActiveWorkflowProcessInstanceStepsDTO> GetActiveProcessInstanceStepsForEntityAsync(
			Albezo.CommonServices.Framework.IExecutionContext executionContext, WorkflowEntityType entity, Guid entityId)
		{
			if (executionContext == null)
				throw new ArgumentNullException(nameof(executionContext));

			// These are declared outside the using blocks so their values outlive the disposal of
			// the reader, connection and scope.
			var hasProcesses = default(bool);
			var activeSteps = default(IEnumerable<WorkflowProcessInstanceStepDTO>);
			// Both statements use @EntityId. @ResourceId and @Entity, the enum name taken from
			// ToString, feed the delegate-resolving functions that find step instances assigned to
			// the resource. A step is Actionable when it appears in that set.
			using (_connectionProvider.CreateTransactionScope())
			using (var connection = _connectionProvider.GetConnection())
			using (var result =
				await connection.QueryMultipleAsync(RetrievalQuery,
					new
					{
						Entity = entity.ToString(), EntityId = entityId, ResourceId = executionContext.ResourceId
					}))
			{
				// Result sets must be read in the order the batch emits them. HasProcesses also
				// counts completed instances, so it can be true while the step list is empty.
				// FirstOrDefault yields false if no row comes back.
				hasProcesses = result.Read<bool>(true).ToList().FirstOrDefault();
				// Only active step instances of incomplete processes are returned, actionable ones
				// first, then by oldest ActionPerformedOn. A NULL or empty StepStatus becomes
				// 'ACT'. A missing status description falls back to a label from PageContent in
				// the Version language. ActionPerformedOn falls back to StartTime, and '../..' is
				// stripped from ActionUrl.
				activeSteps = result.Read<WorkflowProcessInstanceStepDTO>(true).ToList();
			}

			return new ActiveWorkflowProcessInstanceStepsDTO()
			{
				HasProcesses = hasProcesses,
				ActiveSteps = activeSteps
			};
		}
	}
}
