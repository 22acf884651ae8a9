' Checks one workflow state definition for references that no longer resolve and records one error
' row per finding. The checks cover participants, email templates, surveys, project phase or
' opportunity status codes, global workgroups, workgroups and the initial-state count. Each method
' builds SQL with positional ? placeholders, binds the GUID that GetGUID parses from the string
' id, and reads the results. It then appends an entry to oErrorDetailsDs, which is shared with the
' rest of the class, through AddToDataSet, with message text from GetDStrings or hColStrings. The
' methods only append to that shared dataset and do not depend on each other, so the order in
' which they are called changes only the order of the error rows.
Imports System.Collections
Imports System.Text
Imports Albezo.Configurator.Library.Enumerations.AdminCenter.Base.ClassComponentDirectories
Imports Albezo.CommonServices.Enumerations.WorkflowState
Imports Albezo.CommonServices.Enumerations.WorkflowDiagram
Imports ReportingServices = Albezo.CommonServices.BusinessObjects.Reporting.ReportingServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Shared
Imports Albezo.CommonServices.Utility
Imports Albezo.Workflow.State
Imports Albezo.Workflow.Diagram
Imports Albezo.CommonServices.Shared.Licensing.LicensingModels

Namespace Workflow.State

    Partial Public Class Validate

        ''' <summary>
        ''' Finds participants that point at nothing valid across seven places where a participant
        ''' can be assigned, all joined with UNION into one result. Each row is (item name, kind
        ''' code, owning definition id). Kind 1 is a state step's entity access, kind 2 is anything
        ''' hanging off a process step, and kind 3 is a state transition's access list. A
        ''' participant counts as valid if it is a non-deleted resource with at least one
        ''' non-historical workgroup membership, or if its id appears in the role table.
        ''' </summary>
        Private Sub _ValidateParticipantID(ByVal sWorkflowStateDefinitionId As String)

            Dim fStringBuilder As New System.Text.StringBuilder
            Dim oDBAccess As New DBAccess
            Dim oParameterArray As ArrayList = New ArrayList
            ' Starts as Nothing so the Finally block can tell whether the query ever opened a
            ' reader.
            Dim oReader As IDataReader = Nothing
            Try
                With fStringBuilder
                    ' Branch 1 covers access entries on state steps, restricted to resource and
                    ' UDR participant types. The all-zero GUID is skipped in every branch, so an
                    ' unset participant is never reported.
                    .Append(" SELECT wfss.name, 1 , wfss.WorkflowStateDefinitionId ")
                    .Append(" FROM WorkflowStateStep wfss  WITH (NOLOCK) INNER JOIN WorkflowStateEntityAccess wfsea  WITH (NOLOCK) ON wfss.StateStepId = wfsea.StateStepId ")
                    .Append(" WHERE wfss.Deleted = 0x0 ")
                    .Append(" and wfsea.Deleted = 0x0 ")
                    .Append(" and wfsea.participanttype in ('RES', 'UDR') ")
                    .Append(" AND wfsea.ParticipantId <> '00000000-0000-0000-0000-000000000000' ")
                    ' Because the resource check inner-joins WorkGroupMember with historical = 0,
                    ' a resource that exists but has only historical memberships is still reported
                    ' as invalid. The role check has no Deleted filter, so any role row makes the
                    ' id acceptable.
                    .Append(" AND NOT EXISTS (SELECT r.ResourceID FROM resources r  WITH (NOLOCK) INNER JOIN WorkGroupMember wg  WITH (NOLOCK) on r.ResourceID = wg.ResourceID WHERE r.deleted = 0x0 and wg.historical = 0 AND r.resourceid = wfsea.ParticipantID) ")
                    .Append(" AND NOT EXISTS (SELECT roleid FROM role  WITH (NOLOCK) WHERE roleid = wfsea.ParticipantID) ")
                    .Append(" and wfss.WorkflowStateDefinitionId = ? ")
                    ' UNION removes duplicate rows. If one process step has an invalid participant
                    ' both in an escalation and in a notification, both branches yield (step name,
                    ' 2, process id), and only one error is reported for it.
                    .Append(" union ")
                    ' Branch 2 checks the participant set directly on a process step. Deleted
                    ' process definitions and steps are excluded.
                    .Append(" SELECT wfps.name, 2, wfpd.WorkflowProcessDefinitionID ")
                    .Append(" FROM WorkflowProcessStep wfps  WITH (NOLOCK) INNER JOIN  ")
                    .Append(" WorkflowProcessDefinition wfpd  WITH (NOLOCK) ON wfps.WFProcessId = wfpd.WorkflowProcessDefinitionId  ")
                    .Append(" WHERE wfpd.Deleted = 0x0 ")
                    .Append(" AND wfps.Deleted = 0x0 ")
                    .Append(" and wfps.participanttype in ('RES', 'UDR') ")
                    .Append(" and wfps.ParticipantID <> '00000000-0000-0000-0000-000000000000'")
                    .Append(" and not exists( select r.ResourceID from resources r  WITH (NOLOCK) INNER JOIN WorkGroupMember wg  WITH (NOLOCK) on r.ResourceID = wg.ResourceID where r.deleted = 0x0 and wg.historical = 0 and r.resourceid = wfps.ParticipantID ) ")
                    .Append(" and not exists ( select roleid from role  WITH (NOLOCK) where roleid = wfps.ParticipantID ) ")
                    .Append(" and wfpd.WorkflowStateDefinitionId = ? ")
                    .Append(" union ")
                    ' Branch 3 checks escalation participants. It reports the owning step's name
                    ' and the process definition id, not anything identifying the escalation
                    ' itself.
                    .Append(" SELECT wfps.name, 2, wfd.WorkflowProcessDefinitionID ")
                    .Append(" FROM WorkflowProcessEscalation wfpe  WITH (NOLOCK) INNER JOIN ")
                    .Append(" WorkflowProcessStep wfps  WITH (NOLOCK) ON wfpe.ProcessStepId = wfps.ProcessStepId INNER JOIN ")
                    .Append(" WorkflowProcessDefinition wfd   WITH (NOLOCK) ON wfps.WFProcessId = wfd.WorkflowProcessDefinitionId ")
                    .Append(" WHERE wfpe.Deleted = 0x0 ")
                    .Append(" and wfpe.participanttype in ('RES', 'UDR') ")
                    .Append(" AND wfps.Deleted = 0x0 ")
                    .Append(" AND wfd.Deleted = 0x0 ")
                    .Append(" AND wfpe.ParticipantId <> '00000000-0000-0000-0000-000000000000' ")
                    .Append(" and not exists( select r.ResourceID from resources r  WITH (NOLOCK) INNER JOIN WorkGroupMember wg  WITH (NOLOCK)  on r.ResourceID = wg.ResourceID where r.deleted = 0x0 and wg.historical = 0 and r.resourceid = wfpe.ParticipantID ) ")
                    .Append(" and not exists ( select roleid from role  WITH (NOLOCK) where roleid = wfpe.ParticipantID ) ")
                    .Append(" and wfd.WorkflowStateDefinitionId = ? ")
                    .Append(" union ")
                    ' Branch 4 checks notification recipients. It also accepts type DSB, and an id
                    ' is valid here if it matches a SurveyEmailGroup, in addition to the resource
                    ' and role checks.
                    .Append(" SELECT wfps.Name, 2, wfpd.WorkflowProcessDefinitionID ")
                    .Append(" FROM WorkflowProcessNotification wfpn  WITH (NOLOCK) INNER JOIN ")
                    .Append(" WorkflowProcessStep wfps  WITH (NOLOCK) ON wfpn.ProcessStepId = wfps.ProcessStepId INNER JOIN ")
                    .Append(" WorkflowProcessDefinition wfpd  WITH (NOLOCK) ON wfps.WFProcessId = wfpd.WorkflowProcessDefinitionId ")
                    .Append(" WHERE wfpn.Deleted = 0x0 ")
                    .Append(" and wfpn.participanttype in ('RES', 'UDR', 'DSB') ")
                    .Append(" AND wfps.Deleted = 0x0 ")
                    .Append(" AND wfpd.Deleted = 0x0 ")
                    .Append(" AND wfpn.ParticipantId <> '00000000-0000-0000-0000-000000000000' ")
                    .Append(" AND NOT EXISTS (SELECT r.ResourceID FROM resources r  WITH (NOLOCK) INNER JOIN WorkGroupMember wg  WITH (NOLOCK)  on r.ResourceID = wg.ResourceID  WHERE r.deleted = 0x0 and wg.historical = 0 AND r.resourceid = wfpn.ParticipantID ) ")
                    .Append(" AND NOT EXISTS (SELECT roleid FROM role  WITH (NOLOCK) WHERE roleid = wfpn.ParticipantID) ")
                    .Append(" and NOT EXISTS (SELECT SEG.GroupName FROM SurveyEmailGroup SEG  WITH (NOLOCK) WHERE SEG.EmailGroupId = wfpn.ParticipantID) ")
                    .Append(" and wfpd.WorkflowStateDefinitionId = ? ")
                    .Append(" union ")
                    ' Branch 5 checks who a knowledge attachment on a process step is available
                    ' to. The type and id come from KMAvailableToType and AvailableTo instead of
                    ' ParticipantType and ParticipantId.
                    .Append(" SELECT WorkflowProcessStep.name, 2, WorkflowProcessDefinition.WorkflowProcessDefinitionID ")
                    .Append(" FROM KMAttachment  WITH (NOLOCK) INNER JOIN ")
                    .Append(" KMAvailableTo  WITH (NOLOCK) ON KMAttachment.AttachmentId = KMAvailableTo.AttachmentId INNER JOIN ")
                    .Append(" WorkflowProcessStep  WITH (NOLOCK) ON KMAttachment.ReferenceId = WorkflowProcessStep.ProcessStepId INNER JOIN ")
                    .Append(" WorkflowProcessDefinition  WITH (NOLOCK) ON WorkflowProcessStep.WFProcessId = WorkflowProcessDefinition.WorkflowProcessDefinitionId ")
                    .Append(" WHERE WorkflowProcessDefinition.Deleted = 0x0  ")
                    .Append(" and KMAvailableTo.KMAvailableToType in ('RES', 'UDR') ")
                    .Append(" AND WorkflowProcessStep.Deleted = 0x0 ")
                    .Append(" AND KMAttachment.Deleted =0x0 ")
                    .Append(" and not exists ( select roleid from role where roleid =  KMAvailableTo.AvailableTo ) ")
                    .Append(" and not exists( select r.ResourceID from resources r  WITH (NOLOCK) INNER JOIN WorkGroupMember wg  WITH (NOLOCK)  on r.ResourceID = wg.ResourceID  where r.deleted = 0x0 and wg.historical = 0 and r.resourceid =  KMAvailableTo.AvailableTo ) ")
                    .Append(" and  KMAvailableTo.AvailableTo <> '00000000-0000-0000-0000-000000000000' ")
                    .Append(" and WorkflowProcessDefinition.WorkflowStateDefinitionId = ? ")
                    .Append(" union ")
                    ' Branch 6 is the same check as branch 5, for the attachment's edit rights
                    ' through KMAllowEditTo.
                    .Append(" SELECT WorkflowProcessStep.Name, 2, WorkflowProcessDefinition.WorkflowProcessDefinitionID ")
                    .Append(" FROM KMAttachment  WITH (NOLOCK) INNER JOIN ")
                    .Append(" KMAllowEditTo  WITH (NOLOCK) ON KMAttachment.AttachmentId = KMAllowEditTo.AttachmentId INNER JOIN ")
                    .Append(" WorkflowProcessStep  WITH (NOLOCK) ON KMAttachment.ReferenceId = WorkflowProcessStep.ProcessStepId INNER JOIN ")
                    .Append(" WorkflowProcessDefinition  WITH (NOLOCK) ON WorkflowProcessStep.WFProcessId = WorkflowProcessDefinition.WorkflowProcessDefinitionId ")
                    .Append(" WHERE WorkflowProcessDefinition.Deleted = 0x0  ")
                    .Append(" and KMAllowEditTo.KMAllowEditToType in ('RES', 'UDR') ")
                    .Append(" AND WorkflowProcessStep.Deleted = 0x0 ")
                    .Append(" AND KMAttachment.Deleted =0x0 ")
                    .Append(" and not exists( select r.ResourceID from resources r  WITH (NOLOCK) INNER JOIN WorkGroupMember wg  WITH (NOLOCK)  on r.ResourceID = wg.ResourceID  where r.deleted = 0x0 and wg.historical = 0 and r.resourceid =  KMAllowEditTo.AllowEditTo ) ")
                    .Append(" and not exists ( select roleid from role where roleid =  KMAllowEditTo.AllowEditTo ) ")
                    .Append(" and  KMAllowEditTo.AllowEditTo <> '00000000-0000-0000-0000-000000000000' ")
                    .Append(" and WorkflowProcessDefinition.WorkflowStateDefinitionId = ? ")
                    .Append(" union ")
                    ' Branch 7 checks transition access lists. It returns the transition name with
                    ' kind 3 and the state definition id. Its ? sits before the NOT EXISTS
                    ' clauses, but it is still the seventh placeholder in text order.
                    .Append(" SELECT wt.Name, 3, wss.WorkflowStateDefinitionId FROM WorkflowStateStep wss WITH (NOLOCK)")
                    .Append(" INNER JOIN WorkflowStateTransition wt WITH (NOLOCK) ON wss.StateStepId=wt.FromStateId")
                    .Append(" INNER JOIN WorkflowStateTransitionAccess wta WITH (NOLOCK) ON wt.TransitionId=wta.TransitionId")
                    .Append(" WHERE wta.Deleted=0x0 AND wt.Deleted=0x0 AND wss.Deleted=0x0")
                    .Append(" AND wta.ParticipantType IN ('UDR', 'RES')")
                    .Append(" AND wta.ParticipantId <> '00000000-0000-0000-0000-000000000000'")
                    .Append(" AND wss.WorkflowStateDefinitionId=?")
                    .Append(" AND NOT EXISTS (SELECT r.ResourceId")
                    .Append("    FROM   Resources r WITH (NOLOCK)")
                    .Append("           INNER JOIN WorkGroupMember wg WITH (NOLOCK)")
                    .Append("             ON r.ResourceId = wg.ResourceId ")
                    .Append("    WHERE  r.Deleted = 0x0")
                    .Append("           AND wg.Historical = 0x0")
                    .Append("           AND r.ResourceId = wta.ParticipantId)")
                    .Append(" AND NOT EXISTS (SELECT RoleId")
                    .Append("    FROM   ROLE WITH (NOLOCK)")
                    .Append("    WHERE  RoleId = wta.ParticipantId)")


                End With
                ' One parameter per ? placeholder, added in text order. All seven carry the same
                ' GUID. Adding or removing a UNION branch that filters by definition id requires
                ' adding or removing a parameter here, or binding will fail.
                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId_1", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))
                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId_2", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))
                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId_3", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))
                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId_4", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))
                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId_5", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))
                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId_6", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))
                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId_7", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))

                ' The reader is opened with CommandBehavior.CloseConnection, so closing it in
                ' Finally also closes the underlying connection.
                oReader = oDBAccess.ExecuteReader(fStringBuilder.ToString, oParameterArray, CommandType.Text, CommandBehavior.CloseConnection, 0)

                'UDR is not a valid participant
                While oReader.Read
                    ' The kind code chooses the message and the error target. Kinds 1 and 3 are
                    ' filed against STATE_DEFINITION and kind 2 against PROCESS_DEFINITION, each
                    ' using the definition id from column 2. The item name in column 0 is
                    ' substituted into the message.
                    If oReader.GetValue(1) = 1 Then
                        AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowStateDefinitionId), GetDStrings("42530", oReader.GetValue(0).ToString, "", ""), STATE_DEFINITION, oReader.GetValue(2).ToString())
                    ElseIf oReader.GetValue(1) = 2 Then
                        AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowStateDefinitionId), GetDStrings("42539", oReader.GetValue(0).ToString, "", ""), PROCESS_DEFINITION, oReader.GetValue(2).ToString())
                    ElseIf oReader.GetValue(1) = 3 Then
                        ' For transition rows, the first argument is the transition name taken
                        ' from the row instead of the state definition's name from GetStateName.
                        AddToDataSet(oErrorDetailsDs, oReader.GetString(0), GetDStrings("43047", oReader.GetValue(0).ToString, "", ""), STATE_DEFINITION, oReader.GetValue(2).ToString())
                    End If

                End While
            Catch ex As Exception
                ' The caught exception is replaced by a new Exception that carries its message and
                ' its inner exception. Callers therefore see a plain Exception regardless of the
                ' original type.
                Throw New Exception(ex.Message, ex.InnerException)

            Finally
                ' The reader is closed and disposed before DBAccess releases its objects, so the
                ' connection tied to the reader is closed first.
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Reports process steps whose Email flag is set but whose TemplateId does not match an
        ''' email template that is both not deleted and enabled. A disabled template is therefore
        ''' reported the same way as a missing one. Steps with the flag off are not checked at all.
        ''' </summary>
        Private Sub _ValidateTemplateID(ByVal sWorkflowStateDefinitionId As String)

            Dim fStringBuilder As New System.Text.StringBuilder
            Dim oDBAccess As New DBAccess
            Dim oParameterArray As ArrayList = New ArrayList
            Dim oReader As IDataReader = Nothing
            Try
                With fStringBuilder
                    .Append(" SELECT WorkflowProcessStep.Name, WorkflowProcessDefinition.WorkflowProcessDefinitionId ")
                    .Append(" FROM WorkflowProcessStep  WITH (NOLOCK) INNER JOIN WorkflowProcessDefinition  WITH (NOLOCK)  ON WorkflowProcessStep.WFProcessId = WorkflowProcessDefinition.WorkflowProcessDefinitionId ")
                    .Append(" WHERE WorkflowProcessStep.Deleted = 0x0 ")
                    .Append(" AND WorkflowProcessDefinition.Deleted = 0x0 ")
                    .Append(" and WorkflowProcessStep.Email = 0x1 ")
                    .Append(" and not exists( select emailid from email where deleted = 0x0 and enabled = 0x1 and emailid = WorkflowProcessStep.TemplateId ) ")
                    .Append(" and WorkflowProcessDefinition.WorkflowStateDefinitionId = ? ")
                End With

                ' A single ? placeholder, so exactly one parameter is needed.
                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))

                oReader = oDBAccess.ExecuteReader(fStringBuilder.ToString, oParameterArray, CommandType.Text, CommandBehavior.CloseConnection, 0)

                'Template is missing
                While oReader.Read
                    ' Column 0 is the step name substituted into message 42532. Column 1 is the
                    ' process definition id that the error is filed against.
                    AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowStateDefinitionId), GetDStrings("42532", oReader.GetValue(0).ToString, "", ""), PROCESS_DEFINITION, oReader.GetValue(1).ToString())
                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Reports surveys linked to process steps that are not currently usable. A survey passes
        ''' only if all of these hold: it is not deleted, its ExpireDate is not before
        ''' dbo.f_droptime(getdate()), TriggerType is NULL or empty, and either its status is 'S' in
        ''' any letter case or Manualtags is set. For example, a linked survey whose ExpireDate has
        ''' passed, or one with a TriggerType value, is reported.
        ''' </summary>
        Private Sub _ValidateSurveyID(ByVal sWorkflowStateDefinitionId As String)

            Dim fStringBuilder As New System.Text.StringBuilder
            Dim oDBAccess As New DBAccess
            Dim oParameterArray As ArrayList = New ArrayList
            Dim oReader As IDataReader = Nothing
            Try
                With fStringBuilder
                    .Append(" SELECT WorkflowProcessStep.Name, WorkflowProcessDefinition.WorkflowProcessDefinitionId ")
                    .Append(" FROM WorkflowProcessStepSurvey  WITH (NOLOCK) INNER JOIN ")
                    .Append(" WorkflowProcessStep  WITH (NOLOCK) ON WorkflowProcessStepSurvey.ProcessStepId = WorkflowProcessStep.ProcessStepId INNER JOIN  ")
                    .Append(" WorkflowProcessDefinition  WITH (NOLOCK) ON WorkflowProcessStep.WFProcessId = WorkflowProcessDefinition.WorkflowProcessDefinitionId ")
                    .Append(" WHERE WorkflowProcessStepSurvey.Deleted = 0x0 ")
                    .Append(" AND WorkflowProcessStep.Deleted = 0x0  ")
                    .Append(" AND WorkflowProcessDefinition.Deleted = 0x0 ")
                    .Append(" and not exists (select Surveyid from Survey  WITH (NOLOCK) where deleted = 0x0 and ExpireDate >= dbo.f_droptime(getdate()) AND (TriggerType IS NULL OR TriggerType='') AND (UPPER(Surveystatus) ='S' OR Manualtags = 0x1 ) and Surveyid =  WorkflowProcessStepSurvey.SurveyId ) ")
                    .Append(" and WorkflowProcessDefinition.WorkflowStateDefinitionId = ? ")
                End With

                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))

                oReader = oDBAccess.ExecuteReader(fStringBuilder.ToString, oParameterArray, CommandType.Text, CommandBehavior.CloseConnection, 0)

                'Survey is invalid
                While oReader.Read
                    ' Each failing step produces message 42531 with the step name, filed against
                    ' the process definition id from column 1.
                    AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowStateDefinitionId), GetDStrings("42531", oReader.GetValue(0).ToString, "", ""), PROCESS_DEFINITION, oReader.GetValue(1).ToString())
                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Checks that every non-deleted step of a definition whose Entity is 'Project' has a code
        ''' matching a non-deleted ProjectPhase code. For definitions of any other entity the query
        ''' returns no rows, so nothing is recorded.
        ''' </summary>
        Private Sub _ValidateProjectStates(ByVal sWorkflowStateDefinitionId As String)
            Dim oReader As IDataReader = Nothing
            Dim fStringBuilder As New System.Text.StringBuilder
            Dim oDBAccess As New DBAccess
            Dim oParameterArray As ArrayList = New ArrayList
            Try

                With fStringBuilder
                    .Append(" select wfss.Name, wfsd.name ")
                    .Append(" from workflowstatedefinition wfsd  WITH (NOLOCK) inner join workflowstatestep wfss  WITH (NOLOCK) on wfsd.WorkflowStateDefinitionId = wfss.WorkflowStateDefinitionId  ")
                    .Append(" where wfss.deleted = 0x0 and  wfsd.deleted = 0x0 and wfsd.Entity = 'Project' ")
                    ' The match is on code only. Renaming or deleting a phase code therefore flags
                    ' every state step that still uses it.
                    .Append(" and not exists ( select code from ProjectPhase where deleted = 0x0 and code = wfss.code ) ")
                    .Append(" and wfsd.workflowstatedefinitionid = ? ")
                End With

                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))

                oReader = oDBAccess.ExecuteReader(fStringBuilder.ToString, oParameterArray, CommandType.Text, CommandBehavior.CloseConnection, 0)

                'Project Phase is invalid
                While oReader.Read
                    ' The error is filed against the id passed in, not a value from the row. Only
                    ' the step name in column 0 is used, in message 42757.
                    AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowStateDefinitionId), GetDStrings("42757", oReader.GetValue(0).ToString, "", ""), STATE_DEFINITION, sWorkflowStateDefinitionId)
                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Applies the same code check as _ValidateProjectStates to definitions whose Entity is
        ''' 'Opportunity', matching step codes against non-deleted OpportunityStatus codes. It also
        ''' uses message 42757.
        ''' </summary>
        Private Sub _ValidateOpportunityStates(ByVal sWorkflowStateDefinitionId As String)
            Dim oReader As IDataReader = Nothing
            Dim fStringBuilder As New System.Text.StringBuilder
            Dim oDBAccess As New DBAccess
            Dim oParameterArray As ArrayList = New ArrayList
            Try
                With fStringBuilder
                    .Append(" select wfss.Name, wfsd.name ")
                    .Append(" from workflowstatedefinition wfsd  WITH (NOLOCK) inner join workflowstatestep wfss  WITH (NOLOCK) on wfsd.WorkflowStateDefinitionId = wfss.WorkflowStateDefinitionId  ")
                    .Append(" where wfss.deleted = 0x0 and  wfsd.deleted = 0x0 and wfsd.Entity = 'Opportunity' ")
                    .Append(" and not exists ( select code from OpportunityStatus  WITH (NOLOCK) where deleted = 0x0 and code = wfss.code ) ")
                    .Append(" and wfsd.workflowstatedefinitionid = ? ")
                End With
                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))

                oReader = oDBAccess.ExecuteReader(fStringBuilder.ToString, oParameterArray, CommandType.Text, CommandBehavior.CloseConnection, 0)

                'Opportunity status is invalid
                While oReader.Read
                    AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowStateDefinitionId), GetDStrings("42757", oReader.GetValue(0).ToString, "", ""), STATE_DEFINITION, sWorkflowStateDefinitionId)
                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Reports transitions whose access list names a global workgroup (type GGP) that does not
        ''' exist as a non-deleted GlobalWorkgroup. Only non-deleted transitions leaving non-deleted
        ''' steps of this definition are checked.
        ''' </summary>
        Private Sub _ValidateGlobalWorkGroup(ByVal sWorkflowStateDefinitionId As String)
            Dim oReader As IDataReader = Nothing
            Dim fStringBuilder As New System.Text.StringBuilder
            Dim oDBAccess As New DBAccess
            Dim oParameterArray As ArrayList = New ArrayList
            Try
                With fStringBuilder
                    .Append(" SELECT wfst.Name ")
                    .Append(" FROM WorkflowStateTransitionAccess wsta  WITH (NOLOCK) INNER JOIN ")
                    .Append(" WorkflowStateTransition wfst  WITH (NOLOCK) ON wsta.TransitionId = wfst.TransitionId ")
                    .Append(" WHERE wsta.Deleted = 0x0 AND wfst.Deleted = 0x0 and wsta.ParticipantType IN ('GGP')  ")
                    .Append(" AND NOT EXISTS ( SELECT gw.GlobalWorkGroupID FROM GlobalWorkgroup gw  WITH (NOLOCK) WHERE gw.deleted = 0x0 AND gw.GlobalWorkGroupID = wsta.ParticipantId )  ")
                    ' The nested IN narrows the rows to this definition. Access rows are kept only
                    ' if their transition starts from one of the definition's live steps, which is
                    ' how the single ? parameter ties the whole query to one definition.
                    .Append(" and wsta.transitionid in ")
                    ' cast(0 as bit) matches the 0x0 comparisons used elsewhere; both test a bit
                    ' column for false.
                    .Append(" ( select wfst.transitionid from WorkflowStateTransition wfst  WITH (NOLOCK) where wfst.deleted = cast(0  as bit) and wfst.fromstateid in ")
                    .Append("   (  select wfss.StateStepId from WorkflowStateStep wfss  WITH (NOLOCK) where wfss.deleted = 0x0 and wfss.WorkflowStateDefinitionId = ?  ) ")
                    .Append(" )")

                End With

                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))

                oReader = oDBAccess.ExecuteReader(fStringBuilder.ToString, oParameterArray, CommandType.Text, CommandBehavior.CloseConnection, 0)

                'Global WorkGroup is invalid
                While oReader.Read
                    ' Message 42544 takes the configured singular caption for GlobalWorkgroup as
                    ' its first argument and the transition name as its second. The caption is
                    ' looked up again for every row returned.
                    AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowStateDefinitionId), GetDStrings("42544", CommandObjects.GetDescriptionCommand.GetCaptionDescription("SingularTitle", "GlobalWorkgroup").Description, oReader.GetValue(0).ToString, ""), STATE_DEFINITION, sWorkflowStateDefinitionId)
                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Applies the same check as _ValidateGlobalWorkGroup to transition access entries of type
        ''' WGP, requiring a matching non-deleted Workgroup. It reports through the same message
        ''' 42544 with the Workgroup caption.
        ''' </summary>
        Private Sub _ValidateWorkGroup(ByVal sWorkflowStateDefinitionId As String)
            Dim oReader As IDataReader = Nothing
            Dim fStringBuilder As New System.Text.StringBuilder
            Dim oDBAccess As New DBAccess
            Dim oParameterArray As ArrayList = New ArrayList
            Try
                With fStringBuilder
                    .Append(" SELECT wfst.Name ")
                    .Append(" FROM WorkflowStateTransitionAccess wsta  WITH (NOLOCK) INNER JOIN ")
                    .Append(" WorkflowStateTransition wfst  WITH (NOLOCK) ON wsta.TransitionId = wfst.TransitionId ")
                    .Append(" WHERE wsta.Deleted = 0x0 AND wfst.Deleted = 0x0 and wsta.ParticipantType IN ('WGP')  ")
                    .Append(" AND NOT EXISTS ( SELECT wg.WorkGroupID FROM Workgroup wg  WITH (NOLOCK) WHERE wg.deleted = 0x0 AND wg.WorkGroupID = wsta.ParticipantId)  ")
                    .Append(" and wsta.transitionid in ")
                    .Append(" ( ")
                    .Append("    select wfst.transitionid from WorkflowStateTransition wfst  WITH (NOLOCK) where wfst.deleted = cast(0  as bit) and wfst.fromstateid in ")
                    .Append("       ( select wfss.StateStepId from WorkflowStateStep wfss  WITH (NOLOCK) where wfss.deleted = 0x0 and wfss.WorkflowStateDefinitionId = ?  ) ")
                    .Append(" ) ")

                End With

                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))

                oReader = oDBAccess.ExecuteReader(fStringBuilder.ToString, oParameterArray, CommandType.Text, CommandBehavior.CloseConnection, 0)

                'WorkGroup is invalid
                While oReader.Read
                    AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowStateDefinitionId), GetDStrings("42544", CommandObjects.GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Workgroup").Description, oReader.GetValue(0).ToString, ""), STATE_DEFINITION, sWorkflowStateDefinitionId)
                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try

        End Sub


        ''' <summary>
        ''' Requires exactly one non-deleted initial step in the definition. For example, a count of
        ''' 2 records message 42353, a count of 0 records 42339, and a count of 1 records nothing.
        ''' Both messages are taken as-is from hColStrings with no argument substitution.
        ''' </summary>
        Private Sub _ValidateInitialState(ByVal sWorkflowStateDefinitionId As String)

            Dim sSql As String = String.Empty
            Dim oDBAccess As New DBAccess
            Dim oParameterArray As ArrayList = New ArrayList

            Try
                sSql = "SELECT count(1) FROM WorkflowStateStep  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=? and InitialState=1 and Deleted=0"

                oParameterArray.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(sWorkflowStateDefinitionId)))
                ' ExecuteScalar returns the single count value, so no reader is opened and the
                ' Finally block only releases DBAccess. If no value comes back, the Nothing check
                ' skips both errors.
                Dim oCount As Object = oDBAccess.ExecuteScalar(sSql.ToString, oParameterArray, CommandType.Text, 0)
                If Not oCount Is Nothing Then
                    If CInt(oCount) > 1 Then
                        AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowStateDefinitionId), hColStrings.Item("42353").ToString, STATE_DEFINITION, sWorkflowStateDefinitionId)
                    ElseIf CInt(oCount) = 0 Then
                        AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowStateDefinitionId), hColStrings.Item("42339").ToString, STATE_DEFINITION, sWorkflowStateDefinitionId)
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

    End Class
End Namespace
