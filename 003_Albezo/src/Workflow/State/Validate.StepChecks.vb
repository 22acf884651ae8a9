' Checks a workflow definition's stored step graph before it is used, returning True or False (or
' a flagged text of state names) from database queries. Every function follows the same pattern:
' it builds a query with positional ? placeholders, adds parameters in the order of those marks,
' reads rows, and in Finally closes the reader and calls ReleaseObjects on its own DBAccess.
' Process-step checks cover connection counts, merge-join steps, duplicate transitions, and
' whether a recorded previous step can be reached. That last check walks transitions backward
' recursively, sharing one Hashtable of visited ids. State-machine checks follow auto transitions
' through the three IsCyclic overloads, which call HasAutoTransition, GetStateId and
' GetTransitionId repeatedly. Any exception is rethrown as a new Exception that keeps the original
' message and inner exception.
Imports Albezo.CommonServices.DataAccess

Namespace Workflow.State

    Partial Public Class Validate

#Region "Validate Operations"

        ''' <summary>
        ''' This function validates whether transitions are specified for all steps.
        ''' </summary>
        ''' <param name="sProcessDefinitionId">Definition Id of process.</param>
        ''' <returns>If all steps have connections</returns>
        ''' <remarks></remarks>
        Private Function ProcessSteps(ByVal sProcessDefinitionId As String) As Boolean

            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList
            Dim sbQuery As New System.Text.StringBuilder
            Dim objReader As IDataReader = Nothing

            Try
                ' Only non-deleted steps of the process are read; column 0 is the step id and
                ' column 1 the step type, which is compared with STATE_STEP below.
                sbQuery.Append("SELECT ProcessStepId, StepType FROM WorkflowProcessStep  WITH (NOLOCK) WHERE WFProcessId=? and Deleted=0")
                objParam.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessDefinitionId)))

                objReader = objDBAccess.ExecuteReader(sbQuery.ToString, objParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                While objReader.Read()
                    ' The comparison ignores case, so a type stored in any letter case still
                    ' counts as a state step.
                    If String.Compare(objReader.GetString(1), STATE_STEP, True) = 0 Then
                        ' A state step passes with at least one connection on either side. For
                        ' example, 0 outgoing and 2 incoming passes. Because Or is used rather
                        ' than OrElse, both counts are always queried.
                        If GetNumberOfConnections(objReader.GetValue(0).ToString(), StepConnections.FromStepId) > 0 Or GetNumberOfConnections(objReader.GetValue(0).ToString(), StepConnections.ToStepId) > 0 Then
                        Else
                            Return False
                        End If
                    Else
                        ' Any other step type needs connections on both sides. For example, 1
                        ' outgoing and 0 incoming fails, and the function returns False at the
                        ' first failing step without reading further rows.
                        If GetNumberOfConnections(objReader.GetValue(0).ToString(), StepConnections.FromStepId) > 0 And GetNumberOfConnections(objReader.GetValue(0).ToString(), StepConnections.ToStepId) > 0 Then
                        Else
                            Return False
                        End If
                    End If
                End While
                ' Reached only when every row passed. A process with no steps therefore returns
                ' True.
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' The reader was opened with CommandBehavior.CloseConnection, so closing it here
                ' also closes its connection. That holds even when a Return inside the loop left
                ' early.
                If Not objReader Is Nothing Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Check Previous step Status in multi previous step 
        ''' </summary>
        ''' <param name="sProcessDefinitionId">ProcessDefinitionId</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function CheckPreviousStepStatus(ByVal sProcessDefinitionId As String) As Boolean

            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList
            Dim sbQuery As New System.Text.StringBuilder
            Dim objReader As IDataReader = Nothing

            Try
                ' Selects the process's non-deleted steps that have a non-deleted split decision
                ' of the type passed as the first parameter. The parameters below follow the
                ' placeholder order: decision type first, then process id.
                sbQuery.Append("SELECT ProcessStepId FROM WorkflowProcessSplitDecision  WITH (NOLOCK) WHERE Deleted=0 and DecisionType=? and ProcessStepId in (")
                sbQuery.Append("SELECT ProcessStepId FROM WorkflowProcessStep  WITH (NOLOCK) WHERE WFProcessId=? and Deleted=0)")
                objParam.Add(New CPDBParameter("@DecisionType", DbType.String, "3")) 'Merge Join
                objParam.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessDefinitionId)))

                objReader = objDBAccess.ExecuteReader(sbQuery.ToString, objParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                'First check multiple transisions to same step
                While objReader.Read()
                    ' For each such step, the multiple-transition test runs before the
                    ' previous-step status test. Either one failing ends the whole check with
                    ' False.
                    If Me.IsMultipleTransitions(objReader.GetValue(0).ToString()) Then
                        Return False
                    End If
                    If Not IsPreviousStepRequireStatus(objReader.GetValue(0).ToString()) Then
                        Return False
                    End If

                End While
                ' No matching steps, or every step passing both tests, gives True.
                Return True

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' It checks whether more than one transitions exist to get to a state step 
        ''' from one step.
        ''' </summary>
        ''' <param name="sProcessDefinitionId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function CheckForMultipleTransitionsToSameSteps(ByVal sProcessDefinitionId As String) As Boolean

            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList
            Dim sbQuery As New System.Text.StringBuilder
            Dim objReader As IDataReader = Nothing
            ' Holds the from and to ids of the previous row, concatenated, so each row only needs
            ' to be compared with its neighbour.
            Dim strPrevious As String = String.Empty

            Try
                ' The ORDER BY on FromStepId and ToStepId is what makes duplicates adjacent;
                ' without it the single-neighbour comparison below would miss them. Deleted=0 here
                ' applies to the transition rows of the outer query.
                sbQuery.Append("SELECT FromStepId, ToStepId  FROM WorkflowProcessStepTransition  WITH (NOLOCK) WHERE FROMStepId In( ")
                sbQuery.Append("SELECT ProcessStepId FROM WorkflowProcessStep  WITH (NOLOCK) WHERE WFProcessId=?) and Deleted=0 order by FromStepId, ToStepId")
                objParam.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessDefinitionId)))

                objReader = objDBAccess.ExecuteReader(sbQuery.ToString, objParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                'First check multiple transisions to same step
                While objReader.Read()
                    ' The comparison is case-sensitive on the concatenated key. For example, rows
                    ' (A,B) and then (A,B) give the same key and return False, while (A,B)
                    ' followed by (A,C) just moves the key on.
                    If String.Compare(strPrevious, objReader.GetValue(0).ToString() & objReader.GetValue(1).ToString()) <> 0 Then
                        strPrevious = objReader.GetValue(0).ToString() & objReader.GetValue(1).ToString()
                    Else
                        Return False
                    End If


                End While
                ' Every from/to pair appeared once, or there were no transitions.
                Return True

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Check previous step for assignment, Notification, escalation
        ''' if has mutiple previous step check the status check
        ''' </summary>
        ''' <param name="sProcessDefinitionId">ProcessDefinitionId</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Private Function CheckAssignmentPreviousStepId(ByVal sProcessDefinitionId As String) As Boolean

            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList
            Dim sbQuery As New System.Text.StringBuilder
            Dim objReader As IDataReader = Nothing

            Try
                ' Gathers (step, previous step) pairs from the step, notification and escalation
                ' tables for the process, keeping only rows whose PreviousStepId is not
                ' Guid.Empty. UNION also drops duplicate pairs across the three sources.
                sbQuery.Append("SELECT ProcessStepId, PreviousStepId FROM WorkflowProcessStep  WITH (NOLOCK) WHERE WFProcessId=? ")
                sbQuery.Append(" and Deleted=0 and PreviousStepId!=?")
                sbQuery.Append(" UNION ")
                sbQuery.Append("SELECT ProcessStepId, PreviousStepId FROM WorkflowProcessNotification  WITH (NOLOCK) WHERE ProcessStepId IN ")
                sbQuery.Append("(SELECT ProcessStepId FROM WorkflowProcessStep  WITH (NOLOCK) WHERE WFProcessId=? and ")
                sbQuery.Append("Deleted=0) and Deleted=0  and PreviousStepId!=?")
                sbQuery.Append(" UNION ")
                sbQuery.Append("SELECT ProcessStepId, PreviousStepId FROM WorkflowProcessEscalation  WITH (NOLOCK) WHERE ProcessStepId IN(")
                sbQuery.Append("SELECT ProcessStepId FROM WorkflowProcessStep  WITH (NOLOCK) ")
                sbQuery.Append("WHERE WFProcessId=? and Deleted=0) and Deleted=0  and PreviousStepId!=?")

                ' Six parameters matching the six ? marks in order: the process id and Guid.Empty,
                ' once for each of the three SELECTs.
                objParam.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessDefinitionId)))
                objParam.Add(New CPDBParameter("@PreviousStepId", DbType.Guid, Guid.Empty))
                objParam.Add(New CPDBParameter("@WFProcessId2", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessDefinitionId)))
                objParam.Add(New CPDBParameter("@PreviousStepId2", DbType.Guid, Guid.Empty))
                objParam.Add(New CPDBParameter("@WFProcessId3", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sProcessDefinitionId)))
                objParam.Add(New CPDBParameter("@PreviousStepId3", DbType.Guid, Guid.Empty))
                objReader = objDBAccess.ExecuteReader(sbQuery.ToString, objParam, CommandType.Text, CommandBehavior.CloseConnection, 0)

                ' Each pair must have its previous step reachable backward from the step through
                ' transitions. The first pair that fails makes the whole check False.
                While objReader.Read()
                    'Step if Multiple assignment is assigned to the step
                    If GetPreviousSteps(objReader.GetValue(0).ToString(), objReader.GetValue(1).ToString()) = False Then
                        Return False
                    Else
#Disable Warning CC0015 ' Redundant continue statement
                        Continue While
#Enable Warning CC0015 ' Redundant continue statement
                    End If
                End While
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Get previous steps for notificaition, assignment, Escalation to check the mulit previous step
        ''' </summary>
        ''' <param name="sCurProcessStepId">Current ProcessStepId </param>
        ''' <param name="sPreviousStepId">Previous ProcessStepId</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Private Function GetPreviousSteps(ByVal sCurProcessStepId As String, ByVal sPreviousStepId As String) As Boolean

            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList
            Dim sbQuery As New System.Text.StringBuilder
            Dim objReader As IDataReader = Nothing
            ' Visited step ids are stored as keys with value 1. Reading a missing key from a
            ' Hashtable gives Nothing, which the tests below rely on.
            Dim hashStepId As New Hashtable
            Try
                ' Seeding the current step means a pair whose previous step equals the step itself
                ' always returns True.
                hashStepId(sCurProcessStepId) = 1
                ' Direct predecessors are the from-sides of non-deleted transitions that lead into
                ' the current step.
                sbQuery.Append("SELECT FromStepId FROM WorkflowProcessStepTransition  WITH (NOLOCK) WHERE ToStepId=? and Deleted=0")
                objParam.Add(New CPDBParameter("@ToStepId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sCurProcessStepId)))
                objReader = objDBAccess.ExecuteReader(sbQuery.ToString, objParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                'Exit If has match
                'Until reach the end of step
                While objReader.Read()
                    ' Stops reading predecessors as soon as the target previous step has been
                    ' recorded by this or a deeper level.
                    If Not hashStepId(sPreviousStepId) Is Nothing Then Exit While
                    ' Each predecessor is marked before recursing. The three-argument overload
                    ' then adds that predecessor's own ancestors into the same table.
                    hashStepId(objReader.GetValue(0).ToString()) = 1
                    hashStepId = GetPreviousSteps(objReader.GetValue(0).ToString(), sPreviousStepId, hashStepId)

                End While
                ' True when the target id was found among the ancestors. For example, with
                ' transitions P to X and X to C, starting at C records X, and recursing from X
                ' records P, so a previous step of P passes. Keys are compared as exact strings,
                ' so the id must be in the same text form the reader produces.
                If Not hashStepId(sPreviousStepId) Is Nothing Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Get previous steps for notificaition, assignment, Escalation to check the mulit previous step
        ''' </summary>
        ''' <param name="sCurProcessStepId">Current ProcessStepId </param>
        ''' <param name="sPreviousStepId">Previous ProcessStepId</param>
        ''' <param name="hashStepId">Hashtable</param>
        ''' <returns>Hashtable</returns>
        ''' <remarks></remarks>
        Private Function GetPreviousSteps(ByVal sCurProcessStepId As String, ByVal sPreviousStepId As String, ByVal hashStepId As Hashtable) As Hashtable

            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList
            Dim sbQuery As New System.Text.StringBuilder
            Dim objReader As IDataReader = Nothing
            Try
                ' The same Hashtable instance as the caller's, so entries added at any depth are
                ' visible to every level. The table is returned for the caller to reassign.
                Dim CheckStepId As Hashtable = hashStepId
                sbQuery.Append("SELECT FromStepId FROM WorkflowProcessStepTransition  WITH (NOLOCK) WHERE ToStepId=? and Deleted=0")
                objParam.Add(New CPDBParameter("@ToStepId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sCurProcessStepId)))
                objReader = objDBAccess.ExecuteReader(sbQuery.ToString, objParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                'Exit If has match
                'Until reach the end of step
                While objReader.Read()
                    ' Once the target is recorded, no more predecessors are read at this level.
                    If Not CheckStepId(sPreviousStepId) Is Nothing Then Exit While
                    ' A step already in the table is skipped. This keeps cycles in the transition
                    ' graph from recursing without end.
                    If CheckStepId(objReader.GetValue(0).ToString()) Is Nothing Then
                        'same step from other path will be calculated.
                        CheckStepId(objReader.GetValue(0).ToString()) = 1
                        ' Each recursion opens its own DBAccess and reader while this level's
                        ' reader stays open. The number of open readers grows with the depth of
                        ' the backward walk.
                        CheckStepId = GetPreviousSteps(objReader.GetValue(0).ToString(), sPreviousStepId, CheckStepId)
                    End If
                End While
                Return CheckStepId

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Get Ids of state containing AT
        ''' </summary>
        ''' <param name="sWorkflowStateDefinitionId">WorkflowStateDefinitionId</param>
        ''' <returns>ArrayList</returns>
        ''' <remarks></remarks>
        Private Function GetStateContainingAT(ByVal sWorkflowStateDefinitionId As String) As ArrayList

            Dim sbSQL As New System.Text.StringBuilder
            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList
            Dim objDataReader As IDataReader = Nothing
            Dim arStateStepId As New ArrayList

            Try
                ' Returns the distinct from-states of transitions that have a non-deleted
                ' auto-transition config on any non-deleted state step of the given state
                ' definition. An empty list means none.
                sbSQL.Append("SELECT distinct FromStateId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE TransitionId IN( ")
                sbSQL.Append("SELECT Distinct TransitionId FROM WorkflowAutoTransitionConfig  WITH (NOLOCK) WHERE Deleted=0 AND StateStepId IN( ")
                sbSQL.Append("SELECT StateStepId FROM WorkflowStateStep  WITH (NOLOCK) WHERE Deleted=0 AND WorkflowStateDefinitionId=?)) ")

                objParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
                objDataReader = objDBAccess.ExecuteReader(sbSQL.ToString(), objParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                While objDataReader.Read()
                    arStateStepId.Add(objDataReader.GetValue(0).ToString)
                End While
                Return arStateStepId

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDataReader Is Nothing Then
                    objDataReader.Close()
                    objDataReader.Dispose()
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Get Ids of next state transition with Deferred AT
        ''' </summary>
        ''' <param name="sStateStepId">WorkflowStateStepId</param>
        ''' <returns>ArrayList</returns>
        ''' <remarks></remarks>
        Private Function HasAutoTransition(ByVal sStateStepId As String) As ArrayList

            Dim sbSQL As New System.Text.StringBuilder
            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList
            Dim objDataReader As IDataReader = Nothing
            Dim arTransitionId As New ArrayList

            Try
                ' Lists distinct non-deleted transitions configured as auto transitions for this
                ' state step, leaving out transitions whose from and to states are the same.
                ' Callers treat an empty list as no auto transition to follow.
                sbSQL.Append("SELECT distinct wst.TransitionId FROM WorkflowStateTransition wst  WITH (NOLOCK) JOIN ")
                sbSQL.Append("WorkflowAutoTransitionConfig wat  WITH (NOLOCK) ON wst.TransitionId=wat.TransitionId AND wat.Deleted=0 and wat.StateStepId=? ")
                sbSQL.Append(" WHERE wst.FromStateId!=wst.ToStateId and wst.Deleted=0")

                objParam.Add(New CPDBParameter("@StateStepId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sStateStepId)))
                objDataReader = objDBAccess.ExecuteReader(sbSQL.ToString(), objParam, CommandType.Text, CommandBehavior.CloseConnection, 0)

                While objDataReader.Read()
                    arTransitionId.Add(objDataReader.GetValue(0).ToString)
                End While

                Return arTransitionId

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDataReader Is Nothing Then
                    objDataReader.Close()
                    objDataReader.Dispose()
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Get ID of the state steps from transition or transition from state step.
        ''' </summary>
        ''' <param name="sId">ID of Transition or state step.</param>
        ''' <param name="InputParam">Type of input parameter</param>
        ''' <param name="OutputParam">Type of output parameter</param>
        ''' <returns>ID of next or previous state step</returns>
        ''' <remarks></remarks>
        Private Function GetStateId(ByVal sId As String, ByVal InputParam As ParameterType, Optional ByVal OutputParam As ParameterType = ParameterType.WorkflowStateStepId) As String

            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList
            Dim sbQuery As New System.Text.StringBuilder
            Dim obj As Object

            Try

                ' The input and output types choose the query. A transition id with the
                ' WorkflowStateStepId output reads the from-state, and with WorkflowEndStateStepId
                ' reads the to-state. A state step id reads the to-state of a transition leaving
                ' that step; ExecuteScalar yields the first row's value.
                If InputParam = ParameterType.WorkflowTransitionId Then

                    If OutputParam = ParameterType.WorkflowStateStepId Then
                        sbQuery.Append("SELECT FromStateId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE TransitionId=?")
                    ElseIf OutputParam = ParameterType.WorkflowEndStateStepId Then
                        sbQuery.Append("SELECT ToStateId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE TransitionId=?")
                    End If

                ElseIf InputParam = ParameterType.WorkflowStateStepId Then
                    sbQuery.Append("SELECT ToStateId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE FromStateId=?")
                End If

                objParam.Add(New CPDBParameter("@sId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sId)))
                obj = objDBAccess.ExecuteScalar(sbQuery.ToString(), objParam, CommandType.Text, 0)
                ' A Nothing result becomes String.Empty. Callers test Length or compare strings
                ' rather than checking for Nothing.
                If Not obj Is Nothing Then Return obj.ToString()
                Return String.Empty

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Checks states cyclic dependency. List contains transition ids.
        ''' </summary>
        ''' <param name="asTransitionList">List of transitions satisfying the first condition. First condition is, arriving transition id's state step is same as state step id of current transition.</param>
        ''' <param name="sStartStateStepId">State step id of current state.</param>
        ''' <param name="asTravelledPath">List of Transitions found in that path.</param>
        ''' <returns>True if found cyclic dependency.</returns>
        ''' <remarks></remarks>
        Private Function IsCyclic(ByVal asTransitionList As ArrayList, ByVal sStartStateStepId As String, ByVal asTravelledPath As ArrayList) As Boolean

            Dim strInnerMsg As New System.Text.StringBuilder
            Dim i As Integer
            ' Count minus one, so an empty transition list skips the loop and returns False.
            Dim iCount As Integer = asTransitionList.Count - 1
            Dim strStateStepId As String = String.Empty
            Dim asAutoTransId, arrTempStateStep As ArrayList
            Dim asTravelledPathTemp As New ArrayList

            Try
                ' Snapshot of the incoming path, used to reset the path before each sibling
                ' transition.
                asTravelledPathTemp.AddRange(asTravelledPath)

                For i = 0 To iCount

                    ' The end state of the current transition is what gets compared with the start
                    ' state and then explored further.
                    strStateStepId = GetStateId(CStr(asTransitionList(i)), ParameterType.WorkflowTransitionId, ParameterType.WorkflowEndStateStepId)
                    ' Reports a loop only when this transition ends at the start state and the
                    ' path already holds the transition that GetTransitionId finds from the start
                    ' state to that same end state.
                    If String.Compare(strStateStepId, sStartStateStepId, True) = 0 AndAlso asTravelledPath.Contains(GetTransitionId(sStartStateStepId, strStateStepId)) Then Return True

                    ' ByVal passes only the list reference. On the first iteration this Add
                    ' reaches the caller's list; after the reset below, later iterations add to
                    ' the fresh copy.
                    asTravelledPath.Add(asTransitionList(i))
                    asAutoTransId = New ArrayList
                    asAutoTransId = Me.HasAutoTransition(strStateStepId)

                    ' Auto transitions are followed from the end state unless it is the start
                    ' state itself. And evaluates both sides, so the auto-transition query has
                    ' already run either way.
                    If asAutoTransId.Count > 0 And Not String.Compare(strStateStepId, sStartStateStepId, True) = 0 Then

                        arrTempStateStep = New ArrayList
                        arrTempStateStep.Add(strStateStepId)

                        ' Passing a one-element ArrayList as the second argument selects the
                        ' overload that tracks visited states, seeded with this end state.
                        If IsCyclic(asAutoTransId, arrTempStateStep, asTravelledPath) Then Return True

                    End If

                    ' Resets the path to the snapshot, so transitions added for this branch are
                    ' not seen by the next sibling transition.
                    asTravelledPath = New ArrayList
                    asTravelledPath.AddRange(asTravelledPathTemp)

                Next

                Return False

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try

        End Function

        ''' <summary>
        ''' Checks loop in state statemachine.
        ''' </summary>
        ''' <param name="asTransitionList">List of transitions.</param>
        ''' <param name="asStateStepId">List of state step travelled</param>
        ''' <param name="asTravelledPath">List of travelled transition.</param>
        ''' <returns>True, if loop found. </returns>
        ''' <remarks></remarks>
        Private Function IsCyclic(ByVal asTransitionList As ArrayList, ByVal asStateStepId As ArrayList, ByVal asTravelledPath As ArrayList) As Boolean

            Dim strInnerMsg As New System.Text.StringBuilder
            Dim i As Integer
            Dim iCount As Integer = asTransitionList.Count - 1
            Dim sStartStateStepId As String = String.Empty
            Dim sEndStateStepId As String = String.Empty
            Dim asAutoTransId As ArrayList
            Dim asTravelledPathTemp As New ArrayList

            Try
                asTravelledPathTemp.AddRange(asTravelledPath)

                For i = 0 To iCount

                    ' Both ends of each transition are looked up, costing two queries per
                    ' transition.
                    sEndStateStepId = GetStateId(CStr(asTransitionList(i)), ParameterType.WorkflowTransitionId, ParameterType.WorkflowEndStateStepId)
                    sStartStateStepId = GetStateId(CStr(asTransitionList(i)), ParameterType.WorkflowTransitionId, ParameterType.WorkflowStateStepId)

                    ' Transitions with no end state, and self-loops (compared ignoring case), are
                    ' skipped.
                    If sEndStateStepId.Length > 0 And String.Compare(sEndStateStepId, sStartStateStepId, True) <> 0 Then
                        ' For an unvisited end state, the transition goes on the path and the
                        ' state goes in asStateStepId before recursing. asStateStepId is never
                        ' reset, so states visited in one branch stay visited for later siblings
                        ' and callers.
                        If asStateStepId.IndexOf(sEndStateStepId) = -1 Then
                            asTravelledPath.Add(asTransitionList(i))
                            asAutoTransId = New ArrayList
                            asStateStepId.Add(sEndStateStepId)
                            asAutoTransId = Me.HasAutoTransition(sEndStateStepId)

                            If asAutoTransId.Count > 0 Then
                                If IsCyclic(asAutoTransId, asStateStepId, asTravelledPath) Then Return True
                            End If
                        Else
                            ' For an already visited end state, a loop is reported if the path
                            ' already holds the transition from this start to this end. Otherwise
                            ' the transition is recorded and the loop continues.
                            If asTravelledPath.Contains(GetTransitionId(sStartStateStepId, sEndStateStepId)) Then Return True
                            asTravelledPath.Add(asTransitionList(i))
                        End If
                    End If

                    ' Restores the path to its value on entry before the next transition, as in
                    ' the other overload.
                    asTravelledPath = New ArrayList
                    asTravelledPath.AddRange(asTravelledPathTemp)
                Next

                Return False

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try

        End Function

        ''' <summary>
        ''' Checks loop in state statemachine.
        ''' </summary>
        ''' <param name="asTransitionList">List of transitions.</param>
        ''' <param name="asStateStepList">List of state step travelled</param>
        ''' <param name="sStartStateId">True, if that step is previously in statemachine.</param>
        ''' <param name="asTravelledStateStep">List of transitions travelled in that path.</param>
        ''' <param name="sCyclicStates">list of states causing loop</param>
        ''' <returns>CYCLIC if found loop else SUCCESS.</returns>
        ''' <remarks></remarks>
        Private Function IsCyclic(ByVal asTransitionList As ArrayList, ByVal asStateStepList As ArrayList, ByVal sStartStateId As String, ByVal asTravelledStateStep As ArrayList, ByVal sCyclicStates As String) As String

            Dim strInnerMsg As New System.Text.StringBuilder
            Dim strStateStepId As String = String.Empty
            Dim arStateStepId As New ArrayList
            Dim i As Integer
            Dim iCount As Integer = asTransitionList.Count - 1
            Dim asTravelledPath As ArrayList
            ' Keeps the text passed in, so the flagged results below are built from the entry
            ' value and not from a value changed by an earlier recursive call.
            Dim sCyclicStr As String = sCyclicStates

            Try
                For i = 0 To iCount
                    strStateStepId = GetStateId(CStr(asTransitionList(i)), ParameterType.WorkflowTransitionId, ParameterType.WorkflowEndStateStepId)
                    ' Each transition works on its own copy of the travelled states, so adding to
                    ' it never changes the caller's list.
                    asTravelledPath = New ArrayList
                    asTravelledPath.AddRange(asTravelledStateStep)

                    If strStateStepId.Length > 0 Then
                        ' Every state reached is recorded once in the class-level asValidatedState
                        ' list, across all recursive calls.
                        If asValidatedState.IndexOf(strStateStepId) = -1 Then asValidatedState.Add(strStateStepId)
                        If String.Compare(strStateStepId, sStartStateId, True) = 0 Then
                            ' The first character acts as a flag, with "1" meaning a loop was
                            ' found. sCyclicStates must therefore be non-empty, or Substring
                            ' throws.
                            If sCyclicStates.Substring(0, 1) = "1" Then
                                Return sCyclicStates & ", " & GetStateStepName(strStateStepId)
                            Else
                                ' Replaces the first character with "1" and appends the state
                                ' name. For example, an entry text of "x, Start" and an end name
                                ' of "End" gives "1, Start, End".
                                Return "1" & (sCyclicStr & ", " & GetStateStepName(strStateStepId)).Remove(0, 1)
                            End If
                        End If

                        ' Recursion goes only into states in asStateStepList that are not already
                        ' on this path and that have auto transitions. The recursive result, with
                        ' this state's name appended, replaces sCyclicStates, and the loop carries
                        ' on with the next transition.
                        If asStateStepList.IndexOf(strStateStepId) <> -1 And asTravelledStateStep.IndexOf(strStateStepId) = -1 Then
                            arStateStepId = HasAutoTransition(strStateStepId)
                            If arStateStepId.Count > 0 Then
                                asTravelledPath.Add(strStateStepId)
                                sCyclicStates = IsCyclic(arStateStepId, asStateStepList, sStartStateId, asTravelledPath, sCyclicStates & ", " & GetStateStepName(strStateStepId))
                            End If

                        ElseIf asTravelledStateStep.IndexOf(strStateStepId) <> -1 Then
                            If sCyclicStates.Substring(0, 1) = "1" Then
                                Return sCyclicStates
                            Else
                                Return "1" & sCyclicStr.Remove(0, 1)
                            End If
                        End If
                    End If
                Next

                ' Returns the text as last updated by recursion. It keeps its entry flag if no
                ' loop was reached.
                Return sCyclicStates

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try

        End Function


        ''' <summary>
        ''' Get Transition Id from Starting and Ending state step
        ''' </summary>
        ''' <param name="sBeginStepId">Starting state step Id</param>
        ''' <param name="sEndStepId">Ending state step Id</param>
        ''' <returns>Transition ID</returns>
        ''' <remarks></remarks>
        Private Function GetTransitionId(ByVal sBeginStepId As String, ByVal sEndStepId As String) As String

            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList
            Dim obj As Object
            Dim sbQuery As String = String.Empty

            Try

                ' Returns the id of a non-deleted transition from the first state to the second,
                ' or String.Empty when none exists. Parameters follow the placeholder order: from,
                ' then to.
                sbQuery = "SELECT TransitionId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE  FromStateId=? and ToStateId=? AND Deleted=0"
                objParam.Add(New CPDBParameter("@FromStateId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sBeginStepId)))
                objParam.Add(New CPDBParameter("@ToStateId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sEndStepId)))
                obj = objDBAccess.ExecuteScalar(sbQuery.ToString(), objParam, CommandType.Text, 0)
                If Not obj Is Nothing Then Return obj.ToString()
                Return String.Empty

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Get state step name by state step id.
        ''' </summary>
        ''' <param name="sStateStepId">State step id</param>
        ''' <returns>State step name.</returns>
        ''' <remarks></remarks>
        Private Function GetStateStepName(ByVal sStateStepId As String) As String

            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList
            Dim obj As Object
            Dim sbQuery As String = String.Empty

            Try
                ' Looks the name up by state step id. A missing step gives String.Empty, which
                ' then appears as an empty segment in the loop text built by IsCyclic.
                sbQuery = "SELECT Name FROM WorkflowStateStep  WITH (NOLOCK) WHERE StateStepId=?"
                objParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sStateStepId)))
                obj = objDBAccess.ExecuteScalar(sbQuery.ToString(), objParam, CommandType.Text, 0)

                If Not obj Is Nothing Then Return obj.ToString()
                Return String.Empty

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function


        ''' <summary>
        ''' Get Type filter value from state definition
        ''' </summary>
        ''' <param name="sWorkflowStateDefinitionId">Workflow State Definition Id</param>
        ''' <param name="sFilterName">Name of the filter need to check.</param>
        ''' <returns>Type filter value</returns>
        ''' <remarks></remarks>
        Private Function GetFilterValue(ByVal sWorkflowStateDefinitionId As String, ByVal sFilterName As String) As String

            Dim sbSQL As New System.Text.StringBuilder
            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList

            Try
                ' Reads the value of the non-deleted filter row whose FilterField is 'Type' for
                ' the state definition. Only the first row's value is returned, and String.Empty
                ' when there is no row.
                sbSQL.Append("SELECT FilterFieldValue FROM WorkflowStateEntityFilter  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=? ")
                sbSQL.Append("AND Deleted=0 AND FilterField='Type'")
                objParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                Dim obj As Object = objDBAccess.ExecuteScalar(sbSQL.ToString(), objParam, CommandType.Text, 0)

                If Not obj Is Nothing Then Return obj.ToString
                Return String.Empty

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Get Type name from code 
        ''' </summary>
        ''' <param name="sTypeValue">Value of type code</param>
        ''' <returns>Type Name</returns>
        ''' <remarks></remarks>
        Private Function GetTypeName(ByVal sTypeValue As String) As String

            Dim sbSQL As New System.Text.StringBuilder
            Dim objDBAccess As New DBAccess
            Dim objParam As New ArrayList

            Try
                ' Maps a request type code to its description among non-deleted types, passing the
                ' code as a string parameter. String.Empty when no row matches.
                sbSQL.Append("SELECT Description FROM RequestType WHERE Code=? and Deleted=0")
                objParam.Add(New CPDBParameter("@Code", DbType.String, sTypeValue))
                Dim obj As Object = objDBAccess.ExecuteScalar(sbSQL.ToString(), objParam, CommandType.Text, 0)

                If Not obj Is Nothing Then Return obj.ToString()
                Return String.Empty

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
            End Try

        End Function

#End Region

    End Class

End Namespace
