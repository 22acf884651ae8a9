' Declares private identifier enums and transition shapes for the Validate class, plus two
' database checks on workflow state definitions. HasInvalidUDFNotification reports whether a state
' definition's process steps notify a UDF participant whose code does not start with the entity
' name. CheckAbleToRemoveStatus counts active state steps that use a status code to decide whether
' that code may be removed.
Imports Albezo.CommonServices.MessagingDataTypes
Namespace Workflow.State
    Partial Public Class Validate

        Private Enum StepConnections
            FromStepId
            ToStepId
        End Enum

        Private Enum ParameterType
            WorkflowStateDefinitionId
            WorkflowStateStepId
            WorkflowEndStateStepId
            WorkflowTransitionId
        End Enum

        Private Enum IdType
            ProcessDefinitionId
            ProcessStepId
        End Enum

        ''' <summary>
        ''' Shape of a join: one target step reached from several source step ids.
        ''' </summary>
        Private Structure JoinTransitions
            Public ToStepId As String
            Public FromStepId As ArrayList
        End Structure

        ''' <summary>
        ''' Shape of a split: one source step leading to several target step ids.
        ''' </summary>
        Private Structure SplitTransitions
            Public FromStepId As String
            Public ToStepId As ArrayList
        End Structure


        ''' <summary>
        ''' Returns True as soon as one matching row exists, reading only existence and not the row
        ''' contents. Only non-deleted definitions, steps and notifications count, and the left join
        ''' to TitleDefinition removes no rows.
        ''' </summary>
        Private Function HasInvalidUDFNotification(ByVal sWorkflowStateDefinitionId As String, ByVal sEntity As String) As Boolean
            Dim sSQL As New Text.StringBuilder
            Dim oDBO As New CommonServices.DataAccess.DBAccess
            Dim oParams As New ArrayList
            Dim oDR As IDataReader = Nothing

            Try
                With sSQL
                    .Append(" select 1 from WorkflowProcessDefinition wpd  WITH (NOLOCK) inner join WorkflowProcessStep wps  WITH (NOLOCK) ")
                    .Append(" on wps.WFProcessID = wpd.WorkflowProcessDefinitionID and wps.deleted = 0x0 inner join WorkflowProcessNotification wpn  WITH (NOLOCK) ")
                    ' A UDF code counts as invalid when it does not begin with the entity name:
                    ' for entity Expense, ExpenseApprover passes and AssignmentOwner is reported.
                    ' The first ? binds the entity and the second binds the definition id.
                    .Append(" on wps.ProcessStepID = wpn.ProcessStepID and wpn.Deleted = 0x0  and wpn.ParticipantType = 'UDF' and wpn.ParticipantCode not like ? + '%' ")
                    .Append(" inner join WorkflowStateDefinition wsd  WITH (NOLOCK) on wsd.WorkflowStateDefinitionID = wpd.WorkflowStateDefinitionID ")
                    .Append(" left outer join TitleDefinition td  WITH (NOLOCK) on wpn.ParticipantCode = td.Item ")
                    .Append(" where wpd.WorkflowStateDefinitionID = ? and wpd.deleted = 0x0 ")
                    ' A Nothing entity becomes an empty string, so the pattern is '%'. Every
                    ' non-null code matches that pattern, so no row is flagged.
                    oParams.Add(New CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, If(sEntity, String.Empty)))
                    oParams.Add(New CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                    ' CloseConnection ties the connection's lifetime to the reader, which the
                    ' Finally block closes.
                    oDR = oDBO.ExecuteReader(sSQL.ToString, oParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

                    If oDR.Read() Then
                        Return True
                    End If

                    Return False
                End With
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If oDR IsNot Nothing Then
                    oDR.Close()
                    oDR.Dispose()
                End If
                If oDBO IsNot Nothing Then
                    oDBO.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' CheckAbleToRemoveStatus: Determine whether or not a status code (Completed, Pending, CAN etc) from an entity (Assignment, Expense etc) can be removed. 
        ''' Firstly ensure the status to be removed is not the workflow end state status of any currently active, wf enabled viewpoint
        ''' </summary>
        ''' <param name="strEntity">the entity meta data table name</param>
        ''' <param name="strStatus">the status code to be removed</param>
        ''' <returns>boolean value true or false</returns>
        ''' <remarks>Must be called if changing status codes when saving from status values component or UI</remarks>
        Public Function CheckAbleToRemoveStatus(ByVal strEntity As String, ByVal strStatus As String) As Boolean
            Dim oDBO As New CommonServices.DataAccess.DBAccess
            Dim oParams As ArrayList = New ArrayList
            Dim sbSQL As New System.Text.StringBuilder()
            Dim bAbleToRemove As Boolean = True

            Try
                With sbSQL
                    .Append(" select count(1) ")
                    .Append(" from workflowstatedefinition wfsd  WITH (NOLOCK) inner join workflowstatestep wfss  WITH (NOLOCK) on wfsd.WorkflowStateDefinitionId = wfss.WorkflowStateDefinitionId  ")
                    ' Counts only active, non-deleted definitions for the entity and their
                    ' non-deleted steps.
                    .Append(" where wfss.deleted = 0x0 and  wfsd.deleted = 0x0 and wfsd.entity = ? and wfsd.Active = 0x1 ")
                    .Append(" and wfss.code = ? ")

                    oParams.Add(New CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, strEntity))
                    oParams.Add(New CommonServices.DataAccess.CPDBParameter("@Code", DbType.String, strStatus))
                    Dim oResult As Object = oDBO.ExecuteScalar(sbSQL.ToString(), oParams, CommandType.Text, 0)

                    ' The count is compared late-bound: for example, 2 matching steps gives False,
                    ' 0 gives True, and a Nothing result keeps the default True.
                    If Not (oResult Is Nothing) Then
                        If (oResult > 0) Then
                            bAbleToRemove = False
                        End If
                    End If

                    Return bAbleToRemove
                End With
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If oDBO IsNot Nothing Then
                    oDBO.ReleaseObjects()
                End If
            End Try
        End Function

    End Class
End Namespace
