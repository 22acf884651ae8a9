' Validates the transitions of a workflow process definition stored in the database. It finds
' duplicate transitions between the same two steps, previous-step references in assignments,
' notifications and escalations that GetPreviousSteps rejects, and split or join steps that lack
' decision rows. Each check and lookup opens its own DBAccess, runs a query with positional ?
' markers, and releases it in Finally. The two underscore-prefixed checks write their findings to
' the shared oErrorDetailsDs through AddToDataSet. Their messages come from GetDStrings, filled
' with step, process and participant names from the lookup functions. CheckJoins and CheckSplit
' read the StepTransitions collection and only return a Boolean, so that collection must be filled
' before they run.
Imports System
Imports System.Data
Imports System.Collections
Imports System.Web.UI
Imports System.Text
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices
Imports Albezo.Workflow.Notifications
Imports Albezo.CommonServices.Extensions
Imports Albezo.CommonServices.Enumerations


Namespace Workflow.State


    Partial Public Class Validate
        ' Handles all the validations to the WorkflowState.


#Region "  Private Variables  "



#End Region


#Region "  Checks on Processstep Transitiones goes here..."

        ''' <summary>
        ''' Reports each pair of steps in the given process that is linked by more than one
        ''' non-deleted transition, adding one error per pair to oErrorDetailsDs however many
        ''' duplicates exist.
        ''' </summary>
        Private Sub _CheckForMultipleTransitionsToSameSteps(ByVal sProcessDefinitionId As String)
            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = New ArrayList
            Dim oSQL As StringBuilder = New StringBuilder
            Dim oDReader As IDataReader = Nothing
            Dim sAltId As String = String.Empty
            Dim sFromToStepId As String = String.Empty
            Dim bErrAdded As Boolean = False

            Try

                ' The ORDER BY on FromStepId, ToStepId places duplicate transitions next to each
                ' other, and the loop below depends on that. The trailing Deleted=0 sits outside
                ' the subquery's parenthesis, so it filters transition rows.
                oSQL.Append("SELECT FromStepId, ToStepId  FROM WorkflowProcessStepTransition  WITH (NOLOCK) WHERE FROMStepId In( ")
                oSQL.Append("SELECT ProcessStepId FROM WorkflowProcessStep  WITH (NOLOCK) WHERE WFProcessId=?) " & _
                                " and Deleted=0 order by FromStepId, ToStepId")
                ' The single ? marker is bound to the process definition id, converted to a Guid.
                oParam.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessDefinitionId)))

                ' CommandBehavior.CloseConnection ties the connection to the reader, so closing
                ' the reader in Finally also closes the connection.
                oDReader = oDBAccess.ExecuteReader(oSQL.ToString(), oParam, CommandType.Text, CommandBehavior.CloseConnection)

                'loop through all the Transitions
                While oDReader.Read
                    'Check if the Transitions exists earlier
                    If String.Compare(sFromToStepId, oDReader.GetValue(0).ToString & oDReader.GetValue(1).ToString) <> 0 Then
                        'if Not remember the current transition
                        sFromToStepId = oDReader.GetValue(0).ToString & oDReader.GetValue(1).ToString
                        ' Here bErrAdded means an error may still be added for the current pair.
                        ' It is set True on each new key and cleared once the error is written.
                        ' Rows (A,B),(A,B),(A,B),(A,C) therefore yield one error for A-B: row 2
                        ' adds it, row 3 finds the flag False, and row 4 starts the new key A-C.
                        bErrAdded = True
                    Else
                        'Two transitions exists between two steps
                        If bErrAdded = True Then
                            'Add Error
                            sAltId = GetDStrings("42374", GetProcessStepName(oDReader.GetValue(0).ToString), GetProcessStepName(oDReader.GetValue(1).ToString), "")
                            ' The message is built from the two step names with an empty
                            ' participant, so GetDStrings takes its two-name branch. If a name
                            ' lookup comes back empty, it falls to a shorter branch.
                            AddToDataSet(oErrorDetailsDs, GetProcessName(sProcessDefinitionId, IdType.ProcessDefinitionId), sAltId, PROCESS_DEFINITION, sProcessDefinitionId)
                            bErrAdded = False
                        End If
                    End If
                End While

            Catch ex As Exception
                ' Any failure is rewrapped as a plain Exception carrying the original message and
                ' inner exception; the other methods here do the same.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' The reader is closed before ReleaseObjects, so the connection opened for it is
                ' closed along with it.
                If Not oDReader Is Nothing Then
                    oDReader.Close()
                    oDReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Lists every step assignment, notification and escalation in the process that names a
        ''' previous step, and records an error for each one that GetPreviousSteps rejects.
        ''' </summary>
        Private Sub _CheckAssignmentPreviousStepId(ByVal sProcessDefinitionId As String)
            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = New ArrayList
            Dim oSQL As StringBuilder = New StringBuilder
            Dim oDReader As IDataReader = Nothing
            Dim strAltId As StringBuilder = New StringBuilder

            Try

                ' The constant in the fourth column tags the source: 1 for step, 2 for
                ' notification, 3 for escalation. It also keeps UNION, which drops duplicate rows,
                ' from merging identical rows that come from different tables.
                oSQL.Append("SELECT ProcessStepId, PreviousStepId, ParticipantCode, 1 FROM WorkflowProcessStep WHERE WFProcessId=? ")
                ' Rows whose PreviousStepId equals Guid.Empty, bound below, are excluded, so only
                ' assignments that reference a previous step are checked.
                oSQL.Append(" and Deleted=0 and PreviousStepId!=?")
                oSQL.Append(" UNION ")
                oSQL.Append("SELECT ProcessStepId, PreviousStepId, ParticipantCode, 2 FROM WorkflowProcessNotification  WITH (NOLOCK) WHERE ProcessStepId IN ")
                oSQL.Append("(SELECT ProcessStepId FROM WorkflowProcessStep  WITH (NOLOCK) WHERE WFProcessId=? and ")
                oSQL.Append("Deleted=0) and Deleted=0  and PreviousStepId!=?")
                oSQL.Append(" UNION ")
                oSQL.Append("SELECT ProcessStepId, PreviousStepId, ParticipantCode, 3 FROM WorkflowProcessEscalation  WITH (NOLOCK) WHERE ProcessStepId IN(")
                oSQL.Append("SELECT ProcessStepId FROM WorkflowProcessStep  WITH (NOLOCK) ")
                oSQL.Append("WHERE WFProcessId=? and Deleted=0) and Deleted=0  and PreviousStepId!=?")

                ' The six parameters are added in the order their ? markers appear across the
                ' three SELECTs: process id then empty Guid, three times over. Reordering the Adds
                ' would bind values to the wrong markers.
                oParam.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessDefinitionId)))
                oParam.Add(New CPDBParameter("@PreviousStepId", DbType.Guid, Guid.Empty))
                oParam.Add(New CPDBParameter("@WFProcessId2", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessDefinitionId)))
                oParam.Add(New CPDBParameter("@PreviousStepId2", DbType.Guid, Guid.Empty))
                oParam.Add(New CPDBParameter("@WFProcessId3", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessDefinitionId)))
                oParam.Add(New CPDBParameter("@PreviousStepId3", DbType.Guid, Guid.Empty))

                oDReader = oDBAccess.ExecuteReader(oSQL.ToString(), oParam, CommandType.Text, CommandBehavior.CloseConnection)

                While oDReader.Read
                    ' GetPreviousSteps receives the step id and the previous step id it
                    ' references; only a False result leads to an error.
                    If Not GetPreviousSteps(oDReader.GetValue(0).ToString(), oDReader.GetValue(1).ToString()) Then
                        If strAltId.Length > 0 Then
                            ' Replacing the builder's whole content with an empty string clears
                            ' it, so each message starts fresh instead of being appended to the
                            ' previous one.
                            strAltId.Replace(strAltId.ToString(), String.Empty)
                        End If

                        ' Escalation rows (tag 3) use message key 42382, and step or notification
                        ' rows use 42379. All three arguments are passed, so GetDStrings takes its
                        ' participant branch when both step names and the participant description
                        ' are non-empty.
                        If CInt(oDReader.GetValue(3)) = 3 Then
                            strAltId.Append(GetDStrings("42382", GetProcessStepName(oDReader.GetValue(0).ToString), GetProcessStepName(oDReader.GetValue(1).ToString), GetParticipantDescription(oDReader.GetString(2))))
                        Else
                            strAltId.Append(GetDStrings("42379", GetProcessStepName(oDReader.GetValue(0).ToString), GetProcessStepName(oDReader.GetValue(1).ToString), GetParticipantDescription(oDReader.GetString(2))))
                        End If

                        AddToDataSet(oErrorDetailsDs, GetProcessName(sProcessDefinitionId, IdType.ProcessDefinitionId), strAltId.ToString, PROCESS_DEFINITION, sProcessDefinitionId)
                    End If

                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDReader Is Nothing Then
                    oDReader.Close()
                    oDReader.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' Looks up a participant's description by its code. An empty string is returned when the
        ''' scalar is Nothing, and a DBNull value also becomes empty through ToString.
        ''' </summary>
        Private Function GetParticipantDescription(ByVal sParticipantCode As String) As String
            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim objProcessDefinitionId As Object

            Try
                sSQL = "SELECT Description FROM WorkflowParticipants  WITH (NOLOCK) WHERE Code=?"
                oParam.Add(New CPDBParameter("@Code", DbType.String, sParticipantCode))
                objProcessDefinitionId = oDBAccess.ExecuteScalar(sSQL.ToString(), oParam, CommandType.Text)

                If Not objProcessDefinitionId Is Nothing Then
                    Return objProcessDefinitionId.ToString()
                Else
                    Return String.Empty
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Fetches a localized message by key and fills it with step names and a participant,
        ''' choosing the call shape from which arguments are non-empty. The result collection is
        ''' also left in the shared hColDStrings field.
        ''' </summary>
        Private Function GetDStrings(ByVal sPageContent As String, ByVal sProcessFromStep As String, Optional ByVal sProcessToStep As String = "", Optional ByVal sParticipant As String = "") As String
            Try
                ' And does not short-circuit, so every Length is read even after a False, and no
                ' argument may be Nothing. In the three-value case the array order is key,
                ' participant, to-step, from-step, the reverse of the two-step case.
                If sProcessFromStep.Length > 0 And sProcessToStep.Length > 0 And sParticipant.Length > 0 Then
                    hColDStrings = oGlobal.GetDStrings(sLangId, sCodeId, System.Web.HttpContext.Current.Session _
                    , New Object() {New String() {sPageContent, sParticipant, sProcessToStep, sProcessFromStep} _
                    , New String() {sPageContent, sParticipant, sProcessToStep, sProcessFromStep}})
                ElseIf sProcessFromStep.Length > 0 And sProcessToStep.Length > 0 Then
                    ' With GetDStrings("42374", "Approve", "Review") the participant is empty, so
                    ' this branch sends key, from-step, to-step.
                    hColDStrings = oGlobal.GetDStrings(sLangId, sCodeId, System.Web.HttpContext.Current.Session _
                    , New Object() {New String() {sPageContent, sProcessFromStep, sProcessToStep} _
                    , New String() {sPageContent, sProcessFromStep, sProcessToStep}})
                ElseIf sProcessFromStep.Length > 0 Then
                    ' When only one step name is non-empty, it alone is sent. A non-empty
                    ' participant is dropped in this case, as it is in the to-step branch below.
                    hColDStrings = oGlobal.GetDStrings(sLangId, sCodeId, System.Web.HttpContext.Current.Session _
                    , New Object() {New String() {sPageContent, sProcessFromStep} _
                    , New String() {sPageContent, sProcessFromStep}})
                ElseIf sProcessToStep.Length > 0 Then
                    hColDStrings = oGlobal.GetDStrings(sLangId, sCodeId, System.Web.HttpContext.Current.Session _
                    , New Object() {New String() {sPageContent, sProcessToStep} _
                    , New String() {sPageContent, sProcessToStep}})
                Else
                    ' With neither step name present, nothing is requested and the empty string is
                    ' returned, even if a participant was given.
                    Return String.Empty
                End If

                If Not hColDStrings Is Nothing Then
                    ' The message is read from hColDStrings under the same key that was requested.
                    Return hColDStrings(sPageContent).ToString
                Else
                    Return String.Empty
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Function

        ''' <summary>
        ''' Returns the name of a non-deleted process definition, found either directly by its id or
        ''' through one of its steps depending on IdType. It returns empty when nothing matches.
        ''' </summary>
        Private Function GetProcessName(ByVal sId As String, Optional ByVal IdType As IdType = IdType.ProcessDefinitionId) As String
            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = New ArrayList
            Dim objProcessNameId As Object
            Dim oSQL As StringBuilder = New StringBuilder

            Try
                If IdType = IdType.ProcessDefinitionId Then
                    oSQL.Append("SELECT Name FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE WorkflowProcessDefinitionId=? and Deleted=0")
                ElseIf IdType = IdType.ProcessStepId Then
                    ' In the step form, the Deleted=0 filter follows the closing parenthesis, so
                    ' it applies to the definition row, not to the step.
                    oSQL.Append("SELECT Name FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE WorkflowProcessDefinitionId=(")
                    oSQL.Append("SELECT WFProcessId FROM WorkflowProcessStep  WITH (NOLOCK) WHERE ProcessStepId=?)  and Deleted=0")
                End If
                ' Each query has only one ? marker, so this one parameter is bound to either the
                ' definition id or the step id according to IdType.
                oParam.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sId)))
                objProcessNameId = oDBAccess.ExecuteScalar(oSQL.ToString(), oParam, CommandType.Text)

                If Not objProcessNameId Is Nothing Then
                    Return objProcessNameId.ToString()
                Else
                    Return String.Empty
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Walks from a step to its owning process and returns that definition's id as a string. It
        ''' returns empty when the step is missing or the definition is deleted.
        ''' </summary>
        Private Function GetProcessDefinitionId(ByVal sProcessStepId As String) As String
            'Returns the ProcessDefintionId from passed processStepId
            Dim oSQL As StringBuilder = New StringBuilder
            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = New ArrayList
            Dim objProcessDefinitionId As Object

            Try
                oSQL.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE WorkflowProcessDefinitionId=(")
                oSQL.Append("SELECT WFProcessId FROM WorkflowProcessStep  WITH (NOLOCK) WHERE ProcessStepId=?)  and Deleted=0")
                oParam.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessStepId)))
                objProcessDefinitionId = oDBAccess.ExecuteScalar(oSQL.ToString(), oParam, CommandType.Text)

                If Not objProcessDefinitionId Is Nothing Then
                    Return objProcessDefinitionId.ToString()
                Else
                    Return String.Empty
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns the name of a non-deleted step, or empty otherwise. The validation messages
        ''' above rely on it, so a deleted step leads GetDStrings to a shorter message shape.
        ''' </summary>
        Private Function GetProcessStepName(ByVal sProcessStepId As String) As String
            'Returns the ProcessStepName from passed processStepId
            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = New ArrayList
            Dim objProcessStepName As Object
            Dim sSQL As String = String.Empty

            Try
                sSQL = "SELECT Name FROM WorkflowProcessStep  WITH (NOLOCK) WHERE ProcessStepId=? and Deleted=0"
                oParam.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessStepId)))
                objProcessStepName = oDBAccess.ExecuteScalar(sSQL.ToString(), oParam, CommandType.Text)

                If Not objProcessStepName Is Nothing Then
                    Return objProcessStepName.ToString()
                Else
                    Return String.Empty
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns the Entity column of a state definition by id. Unlike the process lookups, this
        ''' query applies no Deleted filter.
        ''' </summary>
        Private Function GetWFEntity(ByVal sWorkflowStateDefinitionId As String) As String
            'Returns the Entity from passed stateId
            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = New ArrayList
            Dim objStateName As Object
            Dim sSQL As String = String.Empty

            Try
                sSQL = "SELECT Entity FROM WorkflowStateDefinition  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=?"
                oParam.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
                objStateName = oDBAccess.ExecuteScalar(sSQL.ToString(), oParam, CommandType.Text)

                If Not objStateName Is Nothing Then
                    Return objStateName.ToString()
                Else
                    Return String.Empty
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns the name of a state definition by id, again without a Deleted filter, or empty
        ''' when no row matches.
        ''' </summary>
        Private Function GetStateName(ByVal sWorkflowStateDefinitionId As String) As String
            'Returns the StateName from passed stateId
            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = New ArrayList
            Dim objStateName As Object
            Dim sSQL As String = String.Empty

            Try
                sSQL = "SELECT Name FROM WorkflowStateDefinition  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=?"
                oParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
                objStateName = oDBAccess.ExecuteScalar(sSQL.ToString(), oParam, CommandType.Text)

                If Not objStateName Is Nothing Then
                    Return objStateName.ToString()
                Else
                    Return String.Empty
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Tells whether a step's StepType equals the given type, comparing without regard to case
        ''' after trimming surrounding whitespace, so a stored "act  " matches "ACT". A missing step
        ''' yields False.
        ''' </summary>
        Private Function IsShape(ByVal sShapeType As String, ByVal sProcessStepId As String) As Boolean
            Dim oSQL As StringBuilder = New StringBuilder
            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = New ArrayList
            Dim objStepType As Object

            Try
                oSQL.Append("SELECT StepType FROM WorkflowProcessStep  WITH (NOLOCK)  WHERE ProcessStepId=?")
                oParam.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessStepId)))
                objStepType = oDBAccess.ExecuteScalar(oSQL.ToString(), oParam, CommandType.Text)

                If Not objStepType Is Nothing Then
                    If String.Compare(sShapeType, objStepType.ToString.Trim, True) = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Reads the type of a step that has a non-deleted transition into the given step.
        ''' ExecuteScalar uses only the first row, so with several predecessors one of them, in no
        ''' set order, decides the result.
        ''' </summary>
        Private Function IsPreviousStepRequireStatus(ByVal sProcessStepId As String) As Boolean
            Dim oSQL As StringBuilder = New StringBuilder
            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = New ArrayList
            Dim objStepType As Object

            Try
                oSQL.Append("SELECT StepType FROM WorkflowProcessStep  WITH (NOLOCK) WHERE ProcessStepId IN (")
                oSQL.Append("SELECT FromStepId FROM WorkflowProcessStepTransition  WITH (NOLOCK) WHERE ToStepId=? and Deleted=0)")
                oParam.Add(New CPDBParameter("@ToStepId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessStepId)))
                objStepType = oDBAccess.ExecuteScalar(oSQL.ToString(), oParam, CommandType.Text)

                If Not objStepType Is Nothing Then
                    ' Predecessor types ACT, DEX, EML and STATE_STEP, in any letter case, return
                    ' False, and any other type returns True. No predecessor at all also returns
                    ' False.
                    If String.Compare(objStepType.ToString, "ACT", True) = 0 Or _
                        String.Compare(objStepType.ToString, "DEX", True) = 0 Or _
                        String.Compare(objStepType.ToString, "EML", True) = 0 Or _
                        String.Compare(objStepType.ToString, STATE_STEP, True) = 0 Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Counts non-deleted transitions into the step only if the step has a non-deleted
        ''' split-decision row with DecisionType '3'. Without such a row, the IN list is empty, the
        ''' count is 0 and the result is False. The result is True only for two or more incoming
        ''' transitions.
        ''' </summary>
        Private Function IsMultipleTransitions(ByVal sProcessStepId As String) As Boolean
            'Checks if there are multiple transitions pointint to Join
            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = New ArrayList
            Dim oSQL As StringBuilder = New StringBuilder
            Dim objTransitionCount As Object

            Try

                oSQL.Append("SELECT Count(1) FROM WorkflowProcessStepTransition  WITH (NOLOCK) WHERE Deleted=0 and ToStepId IN(")
                oSQL.Append("SELECT ProcessStepId FROM WorkflowProcessSplitDecision  WITH (NOLOCK)  WHERE Deleted=0 and DecisionType='3' and ProcessStepId=?)")

                oParam.Add(New CPDBParameter("@ToStepId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessStepId)))
                objTransitionCount = oDBAccess.ExecuteScalar(oSQL.ToString(), oParam, CommandType.Text)

                If Not objTransitionCount Is Nothing Then
                    If CInt(objTransitionCount) > 1 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Confirms that each non-state target step reached from more than one source has a
        ''' join-decision row. It returns False at the first one that lacks it and True otherwise,
        ''' including when StepTransitions is empty.
        ''' </summary>
        Private Function CheckJoins() As Boolean
            'checks if Join Decision Step is set for jois

            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = Nothing
            Dim oSQL As StringBuilder = New StringBuilder
            Dim iCnt As Integer = 0
            Dim iMaxCount As Integer = 0
            Dim objStepId As Object

            Try
                oSQL.Append("SELECT 1 FROM WorkflowProcessJoinDecision  WITH (NOLOCK) WHERE ProcessStepId=? and Deleted=0")

                ' Here each StepTransitions entry is read as one target ToStepId with a collection
                ' of source FromStepId values; CheckSplit reads the same members the other way
                ' round. Example: target J with sources A and B, where J is not a state step and
                ' has no join-decision row, returns False.
                For iCnt = 0 To StepTransitions.Count - 1
                    ' Go thorugh the Transitions and check if the Step is state Step or start Step
                    If Not IsShape(STATE_STEP, StepTransitions(iCnt).ToStepId) Then
                        'It is a join Step
                        If StepTransitions(iCnt).FromStepId.Count > 1 Then
                            'Check if multiple transitions goint to this step
                            For iMaxCount = 0 To StepTransitions(iCnt).FromStepId.Count - 1
                                ' A fresh ArrayList is built for each query, so parameters from an
                                ' earlier call are not carried into the next one.
                                oParam = New ArrayList
                                oParam.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(CType(StepTransitions(iCnt).ToStepId, String))))
                                objStepId = oDBAccess.ExecuteScalar(oSQL.ToString(), oParam, CommandType.Text)

                                If objStepId Is Nothing Then
                                    'There is a ProcessStep connected although no Join Decision is placed
                                    Return False
                                End If
                            Next
                        End If
                    End If
                Next
                Return True

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Confirms that every outgoing branch of a step with more than one target has its own
        ''' split-decision row naming that target as NextStepId. It returns False at the first
        ''' missing pair and True otherwise.
        ''' </summary>
        Private Function CheckSplit() As Boolean
            ' checksif Split Decision Step is set any branch

            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = Nothing
            Dim oSQL As StringBuilder = New StringBuilder
            Dim iCnt As Integer = 0
            Dim iMaxCount As Integer = 0
            Dim objStepId As Object

            Try
                oSQL.Append("SELECT 1 FROM WorkflowProcessSplitDecision  WITH (NOLOCK) WHERE ProcessStepId=? and NextStepId=? and Deleted=0")

                For iCnt = 0 To StepTransitions.Count - 1
                    ' Entries with a single target are skipped. Example: source S with targets X
                    ' and Y, where only (S, X) has a row, passes X and returns False on Y.
                    If StepTransitions(iCnt).ToStepId.Count > 1 Then
                        'Check if multiple transitions going out of this step
                        For iMaxCount = 0 To StepTransitions(iCnt).ToStepId.Count - 1
                            oParam = New ArrayList
                            oParam.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(CType(StepTransitions(iCnt).FromStepId, String))))
                            ' The two parameters follow the order of the ? markers: source step
                            ' first, then target step.
                            oParam.Add(New CPDBParameter("@NextStepId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(CType(StepTransitions(iCnt).ToStepId(iMaxCount), String))))
                            objStepId = oDBAccess.ExecuteScalar(oSQL.ToString(), oParam, CommandType.Text)

                            If objStepId Is Nothing Then
                                'There is a ProcessStep connected although no Split Decision is placed
                                Return False
                            End If
                        Next
                    End If
                Next
                Return True

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Counts the non-deleted transitions leaving the step (FromStepId) or entering it
        ''' (ToStepId), as chosen by StepConnection.
        ''' </summary>
        Private Function GetNumberOfConnections(ByVal sProcessStepId As String, ByVal StepConnection As StepConnections) As Integer
            'Check if the Split Decision Step has separate Transitions.
            Dim oDBAccess As DBAccess = New DBAccess
            Dim oParam As ArrayList = New ArrayList
            Dim oSQL As StringBuilder = New StringBuilder
            Dim objTransitionCount As Object

            Try

                If StepConnection = StepConnections.FromStepId Then
                    oSQL.Append("SELECT Count(1) FROM  WorkflowProcessStepTransition  WITH (NOLOCK) WHERE FromStepId=? and Deleted=0")
                ElseIf StepConnection = StepConnections.ToStepId Then
                    oSQL.Append("SELECT Count(1) FROM WorkflowProcessStepTransition  WITH (NOLOCK) WHERE ToStepId=? and Deleted=0")

                End If

                oParam.Add(New CPDBParameter("@StepId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessStepId)))
                objTransitionCount = oDBAccess.ExecuteScalar(oSQL.ToString(), oParam, CommandType.Text)

                If Not objTransitionCount Is Nothing Then
                    ' The Object scalar is converted to Integer when returned, and returning
                    ' Nothing from an Integer function yields 0.
                    Return objTransitionCount
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                End If
            End Try
        End Function
    End Class

End Namespace
