' Validation rules for a workflow state definition, plus query helpers that test its processes for
' UDF participant problems. Most Sub rules first read the ids of the definition's non-deleted
' process definitions and then hand each id to a per-process check. The rules that find problems
' here record them with AddToDataSet into the shared oErrorDetailsDs rather than throwing, while
' the Boolean functions return a yes/no answer to their caller. The cyclic check relies on the
' class field asValidatedState, which _ValidateCyclic resets and CheckCyclic extends, so
' CheckCyclic must only run from inside that loop. Each query runs through DBAccess with a
' CloseConnection reader, and a Finally block closes the reader and releases the DBAccess objects.
Imports System.Text
Imports Albezo.CommonServices.DataAccess

Namespace Workflow.State
Partial Public Class Validate

#Region "Validation rules"

#Region "Split should not be used in multiple paths or in the same path more than once"
    ''' <summary>
    ''' This method is used to validate the split. Check whether the split have been used in multiple paths or in the same path more than once
    ''' proper error will be thrown in those cases.
    ''' </summary>
    ''' <param name="sWorkflowStateDefinitionId"></param>
    ''' <remarks></remarks>
    Private Sub _ValidateSplits(ByVal sWorkflowStateDefinitionId As String)

        ' A new DBAccess is created per call and released in Finally, so no connection is shared
        ' between the validation rules.
        Dim oDbAccess As New DBAccess
        Dim impParams As New ArrayList
        Dim strQuery As New StringBuilder
        Dim rdrProcesses As IDataReader = Nothing

        Try

            ' WITH (NOLOCK) reads without taking shared locks, so rows from uncommitted changes
            ' may be seen; Deleted=0 limits the result to live process definitions.
            strQuery.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) " _
                          & "WHERE WorkflowStateDefinitionId=? and Deleted=0")
            ' The string id is turned into a Guid for the single ? marker; the value goes in as a
            ' parameter, not concatenated into the SQL.
            impParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

            ' CommandBehavior.CloseConnection ties the connection's life to the reader, so closing
            ' the reader in Finally also closes the connection.
            rdrProcesses = oDbAccess.ExecuteReader(strQuery.ToString, impParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

            ' For each process, the transition data is populated first and _CheckSplit then runs
            ' on the same process id; no rows means no split check runs and nothing is reported.
            While rdrProcesses.Read
                'Populate arrays
                PopulateTransitionStruct(rdrProcesses.GetValue(0).ToString)
                'Process split vaidations
                _CheckSplit(rdrProcesses.GetValue(0).ToString)
            End While

        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception carrying the caught message and that
            ' exception's InnerException.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Finally runs on success, on exception and on early return, so the reader is closed
            ' whether or not the loop completed.
            If Not rdrProcesses Is Nothing Then
                rdrProcesses.Close()
                rdrProcesses.Dispose()
            End If
            If Not oDbAccess Is Nothing Then
                ' ReleaseObjects is the DBAccess cleanup call used at the end of every query
                ' method in this class.
                oDbAccess.ReleaseObjects()
            End If
        End Try

    End Sub
#End Region

#Region "Joins should not be used more than once in the same path"
    ''' <summary>
    ''' This method is used to validate the join. proper error will be 
    ''' thrown in those cases.
    ''' </summary>
    ''' <param name="sWorkflowStateDefinitionId"></param>
    ''' <remarks></remarks>
    Private Sub _ValidateJoins(ByVal sWorkflowStateDefinitionId As String)
        Dim oDbAccess As New DBAccess
        Dim impParams As New ArrayList
        Dim strQuery As New StringBuilder
        Dim rdrProcesses As IDataReader = Nothing

        Try
            strQuery.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) " _
                          & "WHERE WorkflowStateDefinitionId=? and Deleted=0")
            impParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

            rdrProcesses = oDbAccess.ExecuteReader(strQuery.ToString, impParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

            ' Same per-process pattern as _ValidateSplits, but using the join population and
            ' _CheckJoins pair; population precedes the check for each process id.
            While rdrProcesses.Read
                'Populate arrays
                PopulateJoinTransitionStruct(rdrProcesses.GetValue(0).ToString)
                'Process Join validations
                _CheckJoins(rdrProcesses.GetValue(0).ToString)
            End While

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not rdrProcesses Is Nothing Then
                rdrProcesses.Close()
                rdrProcesses.Dispose()
            End If
            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
            End If
        End Try

    End Sub
#End Region

#Region "Validate the connection between steps"

    ''' <summary>
    ''' This method is used to check the Validations like
    ''' validate Match/No-Match/Conditional transitions
    ''' OutcomeStates exists in WorkflowState table
    ''' Auto Transitions between steps... 
    ''' </summary>
    ''' <param name="sWorkflowStateDefinitionId"></param>
    ''' <remarks></remarks>
    Private Sub _ValidateConnections(ByVal sWorkflowStateDefinitionId As String)

        Dim strQuery As New StringBuilder
        Dim oDbAccess As New DBAccess
        Dim impParams As New ArrayList
        Dim rdrProcesses As IDataReader = Nothing

        Try
            strQuery.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) " _
                          & "WHERE WorkflowStateDefinitionId=? and Deleted=0")
            impParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

            rdrProcesses = oDbAccess.ExecuteReader(strQuery.ToString, impParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While rdrProcesses.Read
                ' _ProcessSteps carries all connection checks for one process; this loop only
                ' supplies the ids of the non-deleted processes.
                _ProcessSteps(rdrProcesses.GetValue(0).ToString)
            End While

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not rdrProcesses Is Nothing Then
                rdrProcesses.Close()
                rdrProcesses.Dispose()
            End If
            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
            End If
        End Try
    End Sub
#End Region

#Region "Status field in the previous steps"
    ''' <summary>
    ''' Runs _CheckPreviousStatus once for each non-deleted process definition of the given state
    ''' definition.
    ''' </summary>
    Private Sub _ValidatePreviousStepsStatus(ByVal sWorkflowStateDefinitionId As String)

        Dim strQuery As New StringBuilder
        Dim oDbAccess As New DBAccess
        Dim impParams As New ArrayList
        Dim rdrProcesses As IDataReader = Nothing

        Try
            strQuery.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) " _
                          & " WHERE WorkflowStateDefinitionId=? and Deleted=0")
            impParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

            rdrProcesses = oDbAccess.ExecuteReader(strQuery.ToString, impParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While rdrProcesses.Read
                ' Each row's first column is the process definition id, passed on as a string.
                _CheckPreviousStatus(rdrProcesses.GetValue(0).ToString)
            End While

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not rdrProcesses Is Nothing Then
                rdrProcesses.Close()
                rdrProcesses.Dispose()
            End If
            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
            End If
        End Try

    End Sub
#End Region

#Region "Two Transitions Are Not Allowed Between the Same Steps"
    ''' <summary>
    ''' Reports a pair of steps joined by more than one transition in two passes: first directly in
    ''' SQL at state level, then through _CheckForMultipleTransitionsToSameSteps per process.
    ''' </summary>
    Private Sub _ValidateMultipleTransition(ByVal sWorkflowStateDefinitionId As String)

        Dim oDbAccess As New DBAccess
        Dim impParams As New ArrayList
        Dim strQuery As New StringBuilder
        Dim rdrProcesses As IDataReader = Nothing
        Dim sDStrings As String = String.Empty

        Try

            ' The inner query counts transitions per (FromStateId, ToStateId) pair and the outer
            ' one keeps only pairs counted more than once; two live transitions from step A to
            ' step B give one row (2, A, B).
            strQuery.Append("SELECT MultipleTransition, FromStateId, ToStateId FROM( ")
            strQuery.Append("SELECT count(1) as MultipleTransition, FromStateId, ToStateId FROM WorkflowStateTransition WHERE FromStateId IN( ")
            strQuery.Append("SELECT StateStepId FROM WorkflowStateStep WHERE WorkflowStateDefinitionId=?) ")
            ' Deleted=0 follows the IN subquery, so it filters WorkflowStateTransition rows; only
            ' steps belonging to this definition appear as FromStateId.
            strQuery.Append("AND Deleted=0  Group by FromStateId, ToStateId ) DT WHERE MultipleTransition>1 ")

            impParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
            rdrProcesses = oDbAccess.ExecuteReader(strQuery.ToString, impParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While rdrProcesses.Read

                ' Columns 1 and 2 are the from and to step ids, turned into step names for the
                ' message built by GetDStrings.
                sDStrings = GetDStrings("42749", GetStateStepName(rdrProcesses.GetValue(1).ToString), GetStateStepName(rdrProcesses.GetValue(2).ToString), "")
                ' The error is attached to the state definition, named by GetStateName and typed
                ' as STATE_DEFINITION.
                AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowStateDefinitionId), sDStrings, STATE_DEFINITION, sWorkflowStateDefinitionId)

            End While

            'Release
            If Not rdrProcesses Is Nothing Then
                ' The first reader is closed here because the variable is reused for the second
                ' query; the Finally block then only closes the second reader.
                rdrProcesses.Close()
                rdrProcesses.Dispose()
            End If

            ' Clearing the parameter list keeps the second query to its single ? marker instead of
            ' carrying over the first query's parameter.
            impParams.Clear()
            ' Replacing the whole current text with an empty string empties the builder so the
            ' next Append starts a fresh query.
            strQuery.Replace(strQuery.ToString, String.Empty)

            strQuery.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) " _
                            & " WHERE WorkflowStateDefinitionId=? and Deleted=0")
            impParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
            rdrProcesses = oDbAccess.ExecuteReader(strQuery.ToString, impParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While rdrProcesses.Read
                ' Per-process pass; it runs after all state-level duplicates above have been
                ' recorded.
                _CheckForMultipleTransitionsToSameSteps(rdrProcesses.GetValue(0).ToString)
            End While

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not rdrProcesses Is Nothing Then
                rdrProcesses.Close()
                rdrProcesses.Dispose()
            End If
            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
            End If
        End Try

    End Sub
#End Region

#Region "Validation of PreviousStepId in the Assignment"
    ''' <summary>
    ''' Runs _CheckAssignmentPreviousStepId for every non-deleted process definition of the state
    ''' definition.
    ''' </summary>
    Private Sub _ValidateAssignmentPreviousStepId(ByVal sWorkflowStateDefinitionId As String)
        Dim strQuery As New StringBuilder
        Dim oDbAccess As New DBAccess
        Dim impParams As New ArrayList
        Dim rdrProcesses As IDataReader = Nothing
        Try

            strQuery.Append("SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) " _
                          & " WHERE WorkflowStateDefinitionId=? and Deleted=0")
            impParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

            rdrProcesses = oDbAccess.ExecuteReader(strQuery.ToString, impParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While rdrProcesses.Read
                _CheckAssignmentPreviousStepId(rdrProcesses.GetValue(0).ToString)
            End While

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not rdrProcesses Is Nothing Then
                rdrProcesses.Close()
                rdrProcesses.Dispose()
            End If
            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
            End If
        End Try
    End Sub
#End Region 'End PreviousStepId End

#Region "Validate Cyclic"
    ''' <summary>
    ''' Walks the states returned by GetStateContainingAT and runs CheckCyclic for each one that
    ''' HasAutoTransition reports transitions for, visiting each state at most once per run.
    ''' </summary>
    Private Sub _ValidateCyclic(ByVal sWorkflowStateDefinitionId As String)

        Dim strQuery As New StringBuilder
        Dim AReturnValAL As New ArrayList
        Dim AReturnValAL2 As New ArrayList
        Dim nValue As Integer = 0
        Dim YesNo As String = String.Empty
        Try

            ' An empty list gives nCount = -1, so the loop body never runs and no error is added.
            AReturnValAL = GetStateContainingAT(sWorkflowStateDefinitionId)
            Dim nCount As Integer = AReturnValAL.Count - 1
            ' asValidatedState is reset for each validation run; CheckCyclic adds to the same
            ' list, so states it reaches are skipped when this loop gets to them.
            asValidatedState = New ArrayList
            For nValue = 0 To nCount
                'Adding condtion not to validate the state which has already been validated
                If asValidatedState.IndexOf(AReturnValAL(nValue)) = -1 Then
                    asValidatedState.Add(AReturnValAL(nValue))
                    ' Only a non-empty result leads to CheckCyclic; the full state list is passed
                    ' along with the starting state id.
                    AReturnValAL2 = HasAutoTransition(CType(AReturnValAL(nValue), String))
                    If AReturnValAL2.Count > 0 Then
                        CheckCyclic(AReturnValAL2, AReturnValAL, CType(AReturnValAL(nValue), String), sWorkflowStateDefinitionId)
                    End If
                End If
            Next

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub
#End Region

#Region "Validate UDFConfigure"
    ''' <summary>
    ''' Turns the string from GetUDFNotAccessible into one error row per inaccessible UDF entry.
    ''' </summary>
    Private Sub _ValidateUDFConfigure(ByVal sWorkflowStateDefinitionId As String)

        Dim sUDFNotAccessible As String = String.Empty

        Dim strQuery As New StringBuilder

        Dim sDStrings() As String = Nothing

        Dim sArgA As New System.Text.StringBuilder
        Dim sArgB As New System.Text.StringBuilder

        Dim i As Integer = 0

        Try
            ' An empty result means no entries to report, and the method ends without adding
            ' errors.
            sUDFNotAccessible = GetUDFNotAccessible(sWorkflowStateDefinitionId)

            If sUDFNotAccessible.Length > 0 Then
                ' Entries are separated by "||" and each holds two values separated by "|";
                ' "A|B||C|D" yields the pairs (A, B) and (C, D).
                sDStrings = Split(sUDFNotAccessible, "||")

                For i = 0 To sDStrings.Length - 1
                    Dim strSplit() As String
                    ' Each entry must contain a "|" so that index 1 exists for sArgB.
                    strSplit = sDStrings(i).Split("|"c)

                    sArgA.Append(strSplit(0))
                    sArgB.Append(strSplit(1))

                    ' The definition's Type filter value is mapped to a type name, which becomes
                    ' the first argument of the message next to the two entry values.
                    strQuery.Append(GetDStrings("42675", GetTypeName(GetFilterValue(sWorkflowStateDefinitionId, "Type")), sArgA.ToString, sArgB.ToString))

                    AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowStateDefinitionId), strQuery.ToString, STATE_DEFINITION, sWorkflowStateDefinitionId)

                    ' All three builders are emptied so the next entry's message does not contain
                    ' text from the one before.
                    sArgA.Replace(sArgA.ToString, String.Empty)
                    sArgB.Replace(sArgB.ToString, String.Empty)
                    strQuery.Replace(strQuery.ToString, String.Empty)
                Next
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try

    End Sub
#End Region

#Region "Validate Split Conditions"
    ''' <summary>
    ''' Checks every step that has a split and reports one error per step for which
    ''' CheckSplitConfiguration returns text.
    ''' </summary>
    Private Sub _ValidateSplitConditions(ByVal sWorkflowStateDefinitionId As String)

        Dim strQuery As New StringBuilder

        'Contains ID of processes which contain the splits
        Dim alStepsWithSplit As New ArrayList
        'Contains the process step id step by step
        Dim sStepWithSplit As String = String.Empty
        Dim sSplitConfigured As String = String.Empty
        Dim sDStrings As String = String.Empty

        Try
            ' AddRange copies the step ids into a local list before the loop reads them.
            alStepsWithSplit.AddRange(GetStepsWithSplits(sWorkflowStateDefinitionId))
            For Each sStepWithSplit In alStepsWithSplit
                ' A non-empty string is treated as a failed split configuration and is also used
                ' as the second message argument.
                sSplitConfigured = CheckSplitConfiguration(sStepWithSplit)

                ' The message is built before the length test, so it is created even for steps
                ' that pass.
                sDStrings = GetDStrings("42687", GetProcessStepName(sStepWithSplit), sSplitConfigured, "")
                If sSplitConfigured.Length > 0 Then
                    ' Unlike the state-level rules, this error is filed against the process
                    ' definition that owns the step, resolved from the process step id.
                    AddToDataSet(oErrorDetailsDs, GetProcessName(sStepWithSplit, Validate.IdType.ProcessStepId), sDStrings, PROCESS_DEFINITION, GetProcessDefinitionId(sStepWithSplit))
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

#End Region

#End Region

#Region "Helper methods"

    ''' <summary>
    ''' Follows auto transitions from each transition's end step, using IsCyclic to look for a path
    ''' back to sFromStateStepId, and records a cyclic error for the definition when one is found.
    ''' </summary>
    Private Sub CheckCyclic(ByVal asTransitionList As ArrayList, ByVal asStateList As ArrayList, ByVal sFromStateStepId As String, ByVal sWorkflowDefinitionId As String)


        Dim strQuery As New StringBuilder
        Dim TempAL As New ArrayList
        Dim AL As ArrayList
        Dim FromStateid As String = String.Empty
        Dim OutCome As String = String.Empty
        ' nValue is overwritten by the For loop; nCount is the last index, so an empty transition
        ' list runs no iterations.
        Dim nValue As Integer = asTransitionList.Count - 1
        Dim nCount As Integer = asTransitionList.Count - 1
        Dim sCyclicError As String = String.Empty
        Dim arrOut() As String

        Try
            For nValue = 0 To nCount
                ' Each transition id is resolved to the step id at its end, which becomes the next
                ' state to inspect.
                FromStateid = GetStateId(CType(asTransitionList(nValue), String), Validate.ParameterType.WorkflowTransitionId, Validate.ParameterType.WorkflowEndStateStepId)
                'Adding condtion not to validate the state which has already been validated
                If asValidatedState.IndexOf(FromStateid) = -1 Then
                    ' The step is added to the shared asValidatedState so that neither this method
                    ' nor the _ValidateCyclic loop checks it again in this run.
                    If asValidatedState.IndexOf(FromStateid) = -1 Then
                        asValidatedState.Add(FromStateid)
                    End If
                    ' Only steps that HasAutoTransition reports transitions for are passed on to
                    ' IsCyclic.
                    TempAL = HasAutoTransition(FromStateid)
                    If TempAL.Count > 0 Then
                        AL = New ArrayList
                        ' AL starts with the step being inspected and is given to IsCyclic
                        ' together with the starting path text "0|" plus the step name.
                        AL.Add(FromStateid)
                        OutCome = IsCyclic(TempAL, asStateList, sFromStateStepId, AL, "0|" & GetStateStepName(FromStateid))
                        If OutCome.Length > 0 Then
                            ' The IsCyclic result is read as pipe-separated fields: the first is
                            ' compared with "1" and the second becomes the message argument.
                            arrOut = OutCome.Split("|"c)
                            If String.Compare(arrOut(0), "1") = 0 Then
                                sCyclicError = GetDStrings("42674", arrOut(1), "", "")
                                ' The cyclic error is recorded against the whole state definition
                                ' passed in as sWorkflowDefinitionId.
                                AddToDataSet(oErrorDetailsDs, GetStateName(sWorkflowDefinitionId), sCyclicError, STATE_DEFINITION, sWorkflowDefinitionId)
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub
#End Region

#Region "Validate States whether have been already Configure in WIC or not"

    ''' <summary>
    ''' Boolean form of the cyclic check using the three-argument IsCyclic; it stops and returns
    ''' False at the first state IsCyclic reports, without writing to oErrorDetailsDs.
    ''' </summary>
    Private Function ValidateCyclic(ByVal sWorkflowStateDefinitionId As String) As Boolean

        Dim strQuery As New StringBuilder
        Dim AReturnValAL As New ArrayList
        Dim AReturnValAL2 As New ArrayList
        Dim nValue As Integer = 0
        Dim YesNo As String = String.Empty

        Dim AWithoutErrorState As New ArrayList
        Try

            AReturnValAL = GetStateContainingAT(sWorkflowStateDefinitionId)
            For nValue = 0 To AReturnValAL.Count - 1
                ' The same parameter type is passed for both roles, so each listed value is
                ' resolved as a state step id.
                YesNo = GetStateId(CType(AReturnValAL(nValue), String), Validate.ParameterType.WorkflowStateStepId, Validate.ParameterType.WorkflowStateStepId)
                AReturnValAL2 = HasAutoTransition(YesNo)

                If AReturnValAL2.Count > 0 Then

                    ' AWithoutErrorState is handed to IsCyclic for the current state only.
                    If IsCyclic(AReturnValAL2, YesNo, AWithoutErrorState) = True Then
                        Return False
                    End If
                End If
                ' A fresh list for each state keeps one state's entries from reaching the next
                ' state's check.
                AWithoutErrorState = New ArrayList
            Next
            ' Reached only when no state reported a cycle, which includes a definition with no
            ' listed states.
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Function

#End Region 'End WIC UDF Configure 

#Region "Validate UDF configure validation"

    ''' <summary>
    ''' Returns False only when the definition's entity equals "request", compared without regard to
    ''' case, and isAnyUDFNotAccessible reports an inaccessible UDF; every other case returns True.
    ''' </summary>
    Private Function ValidateUDFConfigure(ByVal sWorkflowStateDefinitionId As String) As Boolean

        Dim strQuery As New StringBuilder

        Try

            If String.Compare(GetWFEntity(sWorkflowStateDefinitionId), "request", True) = 0 Then
                'In case of Request dont allow inaccessible UDF validation
                If isAnyUDFNotAccessible(sWorkflowStateDefinitionId) Then
                    Return False
                End If

                Return True
            End If

            ' Entities other than Request are not checked here and always pass.
            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Function

#End Region

    ' 1) If the workflow definition Entity is 'Request' and Type is 'Planning Request'
    '       validate following 4 for all steps of this definition. 
    '       - Assignment / ParticipantCode which starts with 'UDF' 
    '       - Escalation / ParticipantCode which starts with 'UDF' 
    '       - Notification / ParticipantCode which starts with 'UDF' 
    '       - SystemStatus UDF for the Type / Request
    ' 2) If the workflow definition Entity is 'Resource' and Type is 'Standard'
    '       validate following 3 for all steps of this definition. 
    '       - Assignment / ParticipantCode which starts with 'UDF'  
    '       - Escalation / ParticipantCode which starts with 'UDF'         
    '       - SystemStatus UDF for the Type / Resource
    ' 3) If the workflow definition Entity is 'Opportunity' or 'Assignment'
    '       validate following 2 for all steps of this definition.
    '       - SystemStatus UDF for the Type / <given-entity> 
    ' 4) In case of Step having Splits , Validate the condition set at Workflow process split

#Region "Validate Request definition having Planning Type meets following UDF is configured in States"

    ''' <summary>
    ''' Returns True when the definition has Entity 'Request', at least one non-deleted process
    ''' definition, and a non-deleted entity filter with FilterField 'Type' and FilterFieldValue
    ''' 'PR'.
    ''' </summary>
    Private Function IsPlanningRequestDefinition(ByVal sWorkflowStateDefinitionId As String) As Boolean

        'Get all definition having Type = 'PR'

        Dim strQuery As New System.Text.StringBuilder
        Dim oDbAccess As New DBAccess
        Dim impParams As New ArrayList()
        Dim reader As System.Data.IDataReader = Nothing

        Try

            With strQuery
                ' The inner join to WorkflowProcessDefinition means a Request definition with no
                ' live processes never qualifies, even when its filter is 'PR'.
                .Append(" select 1 from WorkflowStateDefinition wsd  WITH (NOLOCK) inner join WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
                .Append(" on wsd.WorkflowStateDefinitionID = wpd.WorkflowStateDefinitionID and wpd.deleted = 0x0 ")
                .Append(" inner join WorkflowStateEntityFilter wsef  WITH (NOLOCK) on wsef.WorkflowStateDefinitionID = wpd.WorkflowStateDefinitionID ")
                .Append(" and wsef.Deleted = 0x0 and wsef.FilterFieldValue = 'PR' and wsef.FilterField = 'Type' ")
                .Append(" where wsd.WorkflowStateDefinitionID = ? and wsd.Entity = 'Request'")
                impParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId", System.Data.DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

            End With

            ' Only whether any row exists matters; the selected constant 1 is never read.
            reader = oDbAccess.ExecuteReader(strQuery.ToString, impParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

            ' Returning inside Try still runs Finally, so the reader and connection are closed
            ' before the value reaches the caller.
            If reader.Read Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not reader Is Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
            End If
        End Try

    End Function

#Region "This method is to check each step of the process has at least one UDF assignment which starts with given entity and is configured"


    ''' <summary>
    ''' Returns True when any live step of the definition's live processes has ParticipantType 'UDF'
    ''' and a ParticipantCode that does not begin with sEntity.
    ''' </summary>
    Private Function HasInvalidUDFAssignment(ByVal sWorkflowStateDefinitionId As String, ByVal sEntity As String) As Boolean

        Dim strQuery As New System.Text.StringBuilder
        Dim oDbAccess As New DBAccess
        Dim impParams As New ArrayList()
        Dim reader As System.Data.IDataReader = Nothing

        Try

            With strQuery
                .Append(" select 1 from WorkflowProcessDefinition wpd  WITH (NOLOCK) inner join ")
                .Append(" WorkflowProcessStep wps  WITH (NOLOCK) on wps.WFProcessID = wpd.WorkflowProcessDefinitionID and wps.deleted = 0x0 and wps.ParticipantType = 'UDF' ")
                ' "? + '%'" forms a prefix pattern: with sEntity "Resource", the code
                ' "ResourceOwner" is excluded and "OpportunityOwner" produces a row. The left
                ' outer join to TitleDefinition keeps every matched step whether or not a title
                ' row exists.
                .Append(" and wps.ParticipantCode not like ? + '%' left outer join TitleDefinition td  WITH (NOLOCK) on wps.ParticipantCode = td.Item ")
                .Append(" where wpd.WorkflowStateDefinitionID = ? and wpd.deleted = 0x0 ")
                ' A Nothing entity becomes an empty string, making the pattern '%' so any non-null
                ' code is excluded; % or _ inside sEntity act as wildcards. Parameters are added
                ' in the order of the ? markers, entity first, then definition id.
                impParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", System.Data.DbType.String, If(sEntity, String.Empty)))
                impParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId", System.Data.DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

            End With

            reader = oDbAccess.ExecuteReader(strQuery.ToString, impParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

            ' Any single matching step is enough for True; the result does not say which step
            ' matched.
            If reader.Read Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not reader Is Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
            End If
        End Try

    End Function

#End Region

#Region "This method is to check each step of the process has at least one Escalation with UDF and UDF is configured"


    ''' <summary>
    ''' Returns True when any live escalation on a live step of the definition's processes has
    ''' ParticipantType 'UDF' and a ParticipantCode that does not start with 'Opportunity'.
    ''' </summary>
    Private Function HasInvalidPlanningRequestEscalation(ByVal sWorkflowStateDefinitionId As String) As Boolean

        Dim strQuery As New System.Text.StringBuilder
        Dim oDbAccess As New DBAccess
        Dim impParams As New ArrayList()
        Dim reader As System.Data.IDataReader = Nothing

        Try

            With strQuery
                .Append(" select 1 from WorkflowProcessDefinition wpd  WITH (NOLOCK) inner join ")
                .Append(" WorkflowProcessStep wps  WITH (NOLOCK) on wps.WFProcessID = wpd.WorkflowProcessDefinitionID and wps.deleted = 0x0  ")
                .Append(" inner join WorkflowProcessEscalation wpe  WITH (NOLOCK) on wps.ProcessStepID = wpe.ProcessStepID and wpe.Deleted = 0x0 ")
                ' The prefix here is fixed in the SQL, so only the definition id is passed as a
                ' parameter.
                .Append(" and wpe.ParticipantType = 'UDF'  and wpe.ParticipantCode not like 'Opportunity%' ")
                ' The inner join to WorkflowStateDefinition requires the definition row to exist
                ' for any escalation to match.
                .Append(" inner join WorkflowStateDefinition wsd  WITH (NOLOCK) on wsd.WorkflowStateDefinitionID = wpd.WorkflowStateDefinitionID ")
                .Append(" left outer join TitleDefinition td  WITH (NOLOCK) on wpe.ParticipantCode = td.Item  ")
                .Append(" where wpd.WorkflowStateDefinitionID = ? and wpd.deleted = 0x0  ")
                impParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId", System.Data.DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

            End With

            reader = oDbAccess.ExecuteReader(strQuery.ToString, impParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

            If reader.Read Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not reader Is Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
            End If
        End Try

    End Function
#End Region

#Region "This method is to check each step of the process has at least one Escalation with UDF and UDF is configured"


    ''' <summary>
    ''' Same escalation test as HasInvalidPlanningRequestEscalation, but the excluded
    ''' ParticipantCode prefix comes from sEntity instead of being fixed.
    ''' </summary>
    Private Function HasInvalidUDFEscalation(ByVal sWorkflowStateDefinitionId As String, ByVal sEntity As String) As Boolean

        Dim strQuery As New System.Text.StringBuilder
        Dim oDbAccess As New DBAccess
        Dim impParams As New ArrayList()
        Dim reader As System.Data.IDataReader = Nothing

        Try

            With strQuery
                .Append(" select 1 from WorkflowProcessDefinition wpd  WITH (NOLOCK) inner join ")
                .Append(" WorkflowProcessStep wps  WITH (NOLOCK) on wps.WFProcessID = wpd.WorkflowProcessDefinitionID and wps.deleted = 0x0 ")
                .Append(" inner join WorkflowProcessEscalation wpe  WITH (NOLOCK) on wps.ProcessStepID = wpe.ProcessStepID and wpe.Deleted = 0x0 ")
                .Append(" and wpe.ParticipantType = 'UDF' and wpe.ParticipantCode not like ? + '%' ")
                .Append(" inner join WorkflowStateDefinition wsd  WITH (NOLOCK) on wsd.WorkflowStateDefinitionID = wpd.WorkflowStateDefinitionID ")
                .Append(" left outer join TitleDefinition td  WITH (NOLOCK) on wpe.ParticipantCode = td.Item  ")
                .Append(" where wpd.WorkflowStateDefinitionID = ? and wpd.deleted = 0x0 ")
                ' A Nothing entity becomes an empty string, giving the pattern '%'; the entity
                ' parameter must stay first to match the first ? marker in the join condition.
                impParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", System.Data.DbType.String, If(sEntity, String.Empty)))
                impParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId", System.Data.DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

            End With

            reader = oDbAccess.ExecuteReader(strQuery.ToString, impParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

            If reader.Read Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not reader Is Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
            End If
        End Try

    End Function
#End Region

#Region "This method is to check each step of the process has at least one Notification with UDF and UDF is configured"


    ''' <summary>
    ''' Returns True when any live notification on a live step of the definition's processes has
    ''' ParticipantType 'UDF' and a ParticipantCode that does not start with 'Opportunity'.
    ''' </summary>
    Private Function HasInvalidPlanningRequestNotification(ByVal sWorkflowStateDefinitionId As String) As Boolean

        Dim strQuery As New System.Text.StringBuilder
        Dim oDbAccess As New DBAccess
        Dim impParams As New ArrayList()
        Dim reader As System.Data.IDataReader = Nothing

        Try

            With strQuery
                .Append("select 1 from WorkflowProcessDefinition wpd  WITH (NOLOCK) inner join WorkflowProcessStep wps  WITH (NOLOCK) on wps.WFProcessID = wpd.WorkflowProcessDefinitionID ")
                .Append(" and wps.deleted = 0x0 inner join WorkflowProcessNotification wpn  WITH (NOLOCK) on wps.ProcessStepID = wpn.ProcessStepID and wpn.Deleted = 0x0 ")
                ' As in the escalation query, the prefix is fixed in the SQL and the left outer
                ' join to TitleDefinition does not remove any rows from the result.
                .Append(" and wpn.ParticipantType = 'UDF' and wpn.ParticipantCode not like 'Opportunity%' ")
                .Append(" inner join WorkflowStateDefinition wsd  WITH (NOLOCK) on wsd.WorkflowStateDefinitionID = wpd.WorkflowStateDefinitionID ")
                .Append(" left outer join TitleDefinition td  WITH (NOLOCK) on wpn.ParticipantCode = td.Item ")
                .Append(" where wpd.WorkflowStateDefinitionID = ? and wpd.deleted = 0x0 ")
                impParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId", System.Data.DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

            End With

            reader = oDbAccess.ExecuteReader(strQuery.ToString, impParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

            If reader.Read Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not reader Is Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
            End If
        End Try

    End Function
#End Region

#End Region

End Class
End Namespace
