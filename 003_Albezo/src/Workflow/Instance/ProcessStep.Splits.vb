' Works out which steps follow a finished process step instance and activates them, reading the
' split rows stored for that step in WorkflowProcessSplitInstance. ProcessSplits reads the split's
' DecisionType. For an AND split it walks every next step itself. Any other type goes to
' ProcessStepStatusSplit, which computes one value (the step's own status, a previous step's
' status via GetStepStatus, or a stored procedure result) and keeps the rows whose condition
' IsSplitConditionMet accepts. Both paths fill structProcessStepInstance.NextStepPathIds and the
' parallel AutoApprove list, mark RemainingStepIds skipped or completed, and log through
' ProcessLog. GetJoinTypes reads the join kind of a step and, for a vote join, stores its
' VoteValue in the shared structure.
Imports System.Text
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Workflow.Instance

Namespace Workflow.Instance
Partial Public Class ProcessStep

#Region " Member Variables "

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Returns the trimmed StepStatus column of one step instance. It returns an empty string both
    ''' when no row matches and when the column is null, so callers cannot tell those cases from a
    ''' blank status.
    ''' </summary>
    Private Function GetStepStatus(ByVal sProcessStepInstanceId As String) As String

        ' *****************************************************************************
        ' Purpose	: Gets the Status of a Process Step Instance. (Completed, InComplete or Terminate)
        ' Inputs	: ProcessStepInstanceID
        ' Outputs	: None
        ' Returns	: ProcessStepStatus
        '******************************************************************************


        Dim strSQL As New StringBuilder
        Dim objStepStatus As Object = Nothing
        Dim dataAccess As DBAccess = Nothing
        Dim arParams As New ArrayList
        Dim sProcessStepStatus As String = String.Empty
        Try
            ' An empty sConnString means the default DBAccess connection is used; otherwise the
            ' instance's own connection and provider strings are used. Every method here repeats
            ' this choice.
            If String.Compare(sConnString, String.Empty) = 0 Then
                dataAccess = New DBAccess
            Else
                dataAccess = New DBAccess(sConnString, sProviderString)
            End If

            strSQL.Append("SELECT StepStatus FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?")
            arParams.Add(New CPDBParameter("@ProcessStepInstanceId", System.Data.DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
            ' ExecuteScalar yields Nothing when no row matches, and DBNull when StepStatus is
            ' null; DBNull.ToString gives an empty string.
            objStepStatus = dataAccess.ExecuteScalar(strSQL.ToString, arParams, CommandType.Text, iCommandTimeOut)
            arParams.Clear()


            ' With no row the status stays String.Empty, the value it was initialised with.
            If objStepStatus Is Nothing Then
            Else
                sProcessStepStatus = objStepStatus.ToString().Trim()
            End If
        Catch ex As Exception
            ' Callers receive a plain Exception that carries the failure's message and its inner
            ' exception, not the failure itself.
            Throw New Exception(ex.Message, ex.InnerException)

        Finally
            ' Runs on success and on failure alike, so the connection is released even when the
            ' query throws.
            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
        End Try

        Return sProcessStepStatus

    End Function

    ''' <summary>
    ''' Maps the first WorkflowProcessJoinInstance row of a step to a JoinTypes value: JOINTYPE "1"
    ''' gives AND_JOIN, "2" OR_JOIN and "3" VOTE_JOIN. No row gives UNKNOWN. A vote join also writes
    ''' its VoteValue into structProcessStepInstance as a side effect.
    ''' </summary>
    Private Function GetJoinTypes(ByVal sProcessStepInstanceId As String) As JoinTypes

        ' *****************************************************************************
        ' Purpose	: Gets the different types of Process Joins
        ' Inputs	: ProcessStepInstanceID
        ' Outputs	: None
        ' Returns	: JoinTypes
        '******************************************************************************

        Dim drJoinTypes As IDataReader = Nothing
        Dim sSqlQuery As String = String.Empty
        Dim dataAccess As DBAccess = Nothing
        Dim arParams As New ArrayList

        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                dataAccess = New DBAccess
            Else
                dataAccess = New DBAccess(sConnString, sProviderString)
            End If
            sSqlQuery = "SELECT JOINTYPE, VoteValue FROM WorkflowProcessJoinInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?"
            arParams.Add(New CPDBParameter("@ProcessStepInstanceId", System.Data.DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
            ' With CommandBehavior.CloseConnection, closing the reader also closes the connection
            ' it holds.
            drJoinTypes = dataAccess.ExecuteReader(sSqlQuery.ToString, arParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
            arParams.Clear()

            ' Only the first row is read, even if a step has several join rows.
            If drJoinTypes.Read Then
                If String.Compare(drJoinTypes.GetString(0), "1", True) = 0 Then   ' And Join Type 
                    Return JoinTypes.AND_JOIN
                ElseIf String.Compare(drJoinTypes.GetString(0), "2", True) = 0 Then   ' Or join Type 
                    Return JoinTypes.OR_JOIN
                ElseIf String.Compare(drJoinTypes.GetString(0), "3", True) = 0 Then ' Vote type 
                    ' VoteValue must convert to an integer through CInt; a null or non-numeric
                    ' value throws here and the exception leaves the method.
                    structProcessStepInstance.VoteValue = CInt(drJoinTypes.GetValue(1))
                    Return JoinTypes.VOTE_JOIN
                End If
            Else
                ' No join row for the step at all.
                Return JoinTypes.UNKNOWN
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed and disposed before ReleaseObjects, so its connection is let go
            ' before the DBAccess is released.
            If Not drJoinTypes Is Nothing Then
                If Not drJoinTypes.IsClosed Then
                    drJoinTypes.Close()
                End If
                drJoinTypes.Dispose()
                drJoinTypes = Nothing
            End If
            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Handles the split after the current step (structProcessStepInstance.StepId). It returns
    ''' False only when no split row exists for the step and True once the split has been handled.
    ''' Its side effects are the new NextStepPathIds and AutoApprove lists, step rows set active,
    ''' skipped or completed, and ProcessLog entries.
    ''' </summary>
    Private Function ProcessSplits(ByVal oToken As Albezo.Core.SecurityToken) As Boolean
        'purpose : Gets if the Task is of type And/Or or if the status is not completed and returns False.

        Dim strSQL As New StringBuilder
        Dim objDecisionType As Object
        Dim nSplitType As SplitTypes
        Dim drNextSteps As IDataReader = Nothing
        Dim bIsLoopBack As Boolean = False
        Dim dataAccess As DBAccess = Nothing
        Dim dataAccess2 As DBAccess = Nothing
        Dim arParams As New ArrayList
        Dim processLog As Albezo.Workflow.ProcessInstance.ProcessLog = Nothing
        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                dataAccess = New DBAccess
            Else
                dataAccess = New DBAccess(sConnString, sProviderString)
            End If

            strSQL.Append("Select DecisionType From WorkflowProcessSplitInstance  WITH (NOLOCK) Where ProcessStepInstanceId=?")
            arParams.Add(New CPDBParameter("@ProcessStepInstanceId", System.Data.DbType.Guid, Utility.GetGUID(structProcessStepInstance.StepId)))
            ' ExecuteScalar returns the DecisionType of the first matching split row. All rows of
            ' one step are taken to share that type.
            objDecisionType = dataAccess.ExecuteScalar(strSQL.ToString, arParams, CommandType.Text, iCommandTimeOut)
            arParams.Clear()

            ' No split row means the step has no successors to activate here.
            If objDecisionType Is Nothing Then
                Return False
            Else
                ' Codes map to types as follows: "1" gives AND, "2" the current step status, "3"
                ' the previous step status. Anything else, including a null column (read as an
                ' empty string), is taken as a stored procedure split.
                If String.Compare(objDecisionType.ToString.Trim, "1", True) = 0 Then ' AND Split
                    nSplitType = SplitTypes.AND_SPLIT
                ElseIf String.Compare(objDecisionType.ToString.Trim, "2", True) = 0 Then ' Process Step Status
                    nSplitType = SplitTypes.CURRENT_STEP_STATUS_SPLIT
                ElseIf String.Compare(objDecisionType.ToString.Trim, "3", True) = 0 Then ' Previous Process Step Status
                    nSplitType = SplitTypes.PREVIOUS_STEP_STATUS_SPLIT
                Else
                    nSplitType = SplitTypes.STOREPROCEDURE_SPLIT
                End If
            End If

            ' Only AND splits are walked in this method. Every other type is re-read and resolved
            ' in ProcessStepStatusSplit.
            If nSplitType = SplitTypes.AND_SPLIT Then
                ' Replacing the whole builder text with an empty string clears it before the next
                ' statement is appended.
                strSQL.Replace(strSQL.ToString, String.Empty)
                'Assign Next step path Ids to the next steps list.  '
                strSQL.Append("Select NextStepInstanceId From WorkflowProcessSplitInstance  WITH (NOLOCK) Where ProcessStepInstanceId=?")
                arParams.Add(New CPDBParameter("@ProcessStepInstanceId", System.Data.DbType.Guid, Utility.GetGUID(structProcessStepInstance.StepId)))
                drNextSteps = dataAccess.ExecuteReader(strSQL.ToString, arParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                arParams.Clear()

                ' A second DBAccess runs the UPDATE statements, because the first connection is
                ' still held by the open drNextSteps reader during the loop.
                If String.Compare(sConnString, String.Empty) = 0 Then
                    dataAccess2 = New DBAccess
                Else
                    dataAccess2 = New DBAccess(sConnString, sProviderString)
                End If

                ' Both lists are rebuilt for each call. An AND split with no next-step rows leaves
                ' them empty while still returning True.
                structProcessStepInstance.NextStepPathIds = New ArrayList
                structProcessStepInstance.AutoApprove = New ArrayList
                asSkippedSteps = New ArrayList
                Do While drNextSteps.Read()
                    ' A next step already present in asSkippedSteps is passed over. The list is
                    ' reset just above, so only entries added by calls made during this loop can
                    ' exclude a step.
                    If asSkippedSteps.IndexOf(drNextSteps.GetValue(0).ToString) < 0 Then
                        ' GetPreviousSteps must run before IsPreviousStepsComplete, which checks
                        ' the predecessors of that same next step. A step whose predecessors are
                        ' not all complete is neither activated nor added to NextStepPathIds, so
                        ' it waits for a later pass.
                        GetPreviousSteps(drNextSteps.GetValue(0).ToString)

                        If sConnString = String.Empty Then
                            processLog = New Albezo.Workflow.ProcessInstance.ProcessLog()
                        Else
                            processLog = New Albezo.Workflow.ProcessInstance.ProcessLog(sConnString, sProviderString)
                        End If
                        'added on 30/10/06
                        If IsPreviousStepsComplete(oToken, drNextSteps.GetValue(0).ToString) = True Then
                            ' A system-defined resource is first assigned. If assignment fails,
                            ' the step is still listed as a next step but is not set active (the
                            ' branch further down).
                            If IsSystemDefinedResource(drNextSteps.GetValue(0).ToString) = True Then
                                If AssignSystemDefinedResource(oToken, drNextSteps.GetValue(0).ToString) = True Then
                                    ' Only a step with a valid resource gets escalation data, an
                                    ' e-mail and the UPDATE that sets it active. An invalid one is
                                    ' listed without being activated.
                                    If IsValidResource(oToken, drNextSteps.GetValue(0).ToString) = True Then
                                        If IsEscalationData(drNextSteps.GetValue(0).ToString) Then
                                            AssignSystemDefinedResource_EscalationTable(drNextSteps.GetValue(0).ToString)
                                        End If
                                        If IsEMailEnabled(oToken, drNextSteps.GetValue(0).ToString) = True Then
                                            WFSendEmail(drNextSteps.GetValue(0).ToString, "")
                                        End If
                                        '-------------------------------
                                        bIsLoopBack = IsLoopBack(drNextSteps.GetValue(0).ToString)

                                        strSQL.Replace(strSQL.ToString, String.Empty)
                                        ' Reopens the next step: active, not completed, status and
                                        ' stored procedure result cleared, start time set to the
                                        ' database's current time. This also resets a step that
                                        ' ran before and is reached again through a loop back.
                                        strSQL.Append("UPDATE WorkflowProcessStepInstance SET Active=0x1, Completed=0x0, StepStatus='', StartTime=GetDate(),StoredProcedureResult='' WHERE ProcessStepInstanceId=?")
                                        arParams.Add(New CPDBParameter("@ProcessStepInstanceId", System.Data.DbType.Guid, Utility.GetGUID(drNextSteps.GetValue(0).ToString)))
                                        Dim intRowsAffected As Integer = dataAccess2.ExecuteNonQuery(strSQL.ToString, arParams, CommandType.Text, iCommandTimeOut)
                                        arParams.Clear()

                                        'To avoid insertion of LogTable when no records are updated in WorkflowProcessStepInstance table

                                        If intRowsAffected > 0 Then

                                            'Calls the process log to update the status "Active" in the workflowProcesstepLog
                                            processLog.WFCreateSetActiveLog(oToken, drNextSteps.GetValue(0).ToString)

                                            'Assign Next step IDS
                                            structProcessStepInstance.NextStepPathIds.Add(drNextSteps.GetValue(0).ToString)
                                            ' AutoApprove stays parallel to NextStepPathIds, one
                                            ' flag per next step at the same index. bAutoApprove
                                            ' is cleared after each copy so a flag raised while
                                            ' handling one step does not carry over to the next.
                                            structProcessStepInstance.AutoApprove.Add(structProcessStepInstance.bAutoApprove)
                                            structProcessStepInstance.bAutoApprove = False

                                            Dim alSkipstep As ArrayList

                                            ' getSkipStep chooses, from RemainingStepIds, the
                                            ' steps to mark skipped and write to the skip log.
                                            ' Afterwards all of RemainingStepIds are marked
                                            ' completed, whether or not they were among the
                                            ' skipped ones.
                                            alSkipstep = getSkipStep(structProcessStepInstance.RemainingStepIds)
                                            MarkStepsAsSkipped(alSkipstep)
                                            processLog.WFCreateSetSkipLog(oToken, alSkipstep)

                                            MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)

                                            '----Make all foll steps as incomplete so that they wait till this loop back reaches them
                                            If bIsLoopBack = True Then
                                                MarkDescendantsNotComplete(drNextSteps.GetValue(0).ToString)
                                            End If
                                        End If
                                    Else
                                        '--------------------------------------------------------------------------------
                                        structProcessStepInstance.NextStepPathIds.Add(drNextSteps.GetValue(0).ToString)
                                        ' The resource is not valid: the step is listed without an
                                        ' UPDATE or active log. The skip and complete marking
                                        ' still runs, but no loop-back handling does.
                                        structProcessStepInstance.AutoApprove.Add(structProcessStepInstance.bAutoApprove)
                                        structProcessStepInstance.bAutoApprove = False

                                        Dim alSkipstep As ArrayList
                                        alSkipstep = getSkipStep(structProcessStepInstance.RemainingStepIds)

                                        MarkStepsAsSkipped(alSkipstep)
                                        processLog.WFCreateSetSkipLog(oToken, alSkipstep)

                                        MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)
                                    End If

                                Else
                                    ' System resource assignment failed: the step is listed and
                                    ' its AutoApprove flag is copied as is, but the step row is
                                    ' not touched.
                                    structProcessStepInstance.NextStepPathIds.Add(drNextSteps.GetValue(0).ToString)
                                    structProcessStepInstance.AutoApprove.Add(structProcessStepInstance.bAutoApprove)
                                    structProcessStepInstance.bAutoApprove = False

                                    Dim alSkipstep As ArrayList
                                    alSkipstep = getSkipStep(structProcessStepInstance.RemainingStepIds)

                                    MarkStepsAsSkipped(alSkipstep)
                                    processLog.WFCreateSetSkipLog(oToken, alSkipstep)
                                    MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)
                                End If
                            Else
                                '--------------------------------------------------------------------------------
                                If IsValidResource(oToken, drNextSteps.GetValue(0).ToString) = True Then
                                    ' The step's resource is not system-defined, so no assignment
                                    ' is tried. The rest mirrors the valid-resource path above.
                                    If IsEscalationData(drNextSteps.GetValue(0).ToString) Then
                                        AssignSystemDefinedResource_EscalationTable(drNextSteps.GetValue(0).ToString)
                                    End If
                                    If IsEMailEnabled(oToken, drNextSteps.GetValue(0).ToString) = True Then
                                        WFSendEmail(drNextSteps.GetValue(0).ToString, "")
                                    End If
                                    '-------------------------------
                                    bIsLoopBack = IsLoopBack(drNextSteps.GetValue(0).ToString)

                                    strSQL.Replace(strSQL.ToString, String.Empty)
                                    strSQL.Append("UPDATE WorkflowProcessStepInstance SET Active=0x1, Completed=0x0, StepStatus='', StartTime=GetDate(),StoredProcedureResult='' WHERE ProcessStepInstanceId=?")
                                    arParams.Add(New CPDBParameter("@ProcessStepInstanceId", System.Data.DbType.Guid, Utility.GetGUID(drNextSteps.GetValue(0).ToString)))
                                    Dim intRowsAffected As Integer = dataAccess2.ExecuteNonQuery(strSQL.ToString, arParams, CommandType.Text, iCommandTimeOut)
                                    arParams.Clear()

                                    If intRowsAffected > 0 Then
                                        'Calls the process log to update the status "Active" in the workflowProcesstepLog
                                        processLog.WFCreateSetActiveLog(oToken, drNextSteps.GetValue(0).ToString)
                                        'Assign Next step IDS

                                        structProcessStepInstance.NextStepPathIds.Add(drNextSteps.GetValue(0).ToString)
                                        ' In this branch the AutoApprove flag is always False,
                                        ' whatever bAutoApprove held.
                                        structProcessStepInstance.AutoApprove.Add(False)
                                        structProcessStepInstance.bAutoApprove = False

                                        Dim alSkipstep As ArrayList
                                        alSkipstep = getSkipStep(structProcessStepInstance.RemainingStepIds)

                                        MarkStepsAsSkipped(alSkipstep)
                                        processLog.WFCreateSetSkipLog(oToken, alSkipstep)
                                        MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)

                                        If bIsLoopBack = True Then
                                            MarkDescendantsNotComplete(drNextSteps.GetValue(0).ToString)
                                        End If
                                    End If
                                Else

                                    ' The user-defined resource is not valid: listed, not
                                    ' activated, AutoApprove False.
                                    structProcessStepInstance.NextStepPathIds.Add(drNextSteps.GetValue(0).ToString)
                                    structProcessStepInstance.AutoApprove.Add(False)
                                    structProcessStepInstance.bAutoApprove = False

                                    Dim alSkipstep As ArrayList
                                    alSkipstep = getSkipStep(structProcessStepInstance.RemainingStepIds)
                                    MarkStepsAsSkipped(alSkipstep)
                                    processLog.WFCreateSetSkipLog(oToken, alSkipstep)
                                    MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)
                                End If
                            End If

                        End If

                    End If
                Loop
            Else
                ' The current-status, previous-status and stored-procedure splits are all resolved
                ' against the split rows, which ProcessStepStatusSplit reads again.
                ProcessStepStatusSplit(oToken, structProcessStepInstance.StepId)
            End If

        Catch ex As Exception
            Throw ex

        Finally
            ' The reader is closed before either DBAccess is released. Both connections are
            ' released even when the loop throws.
            If Not drNextSteps Is Nothing Then

                If Not drNextSteps.IsClosed Then
                    drNextSteps.Close()
                End If
                drNextSteps.Dispose()
                drNextSteps = Nothing

            End If
            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
            If Not dataAccess2 Is Nothing Then
                dataAccess2.ReleaseObjects()
                dataAccess2 = Nothing
            End If
        End Try

        ' Reached for every split type once handling finished without an exception.
        Return True

    End Function

    ''' <summary>
    ''' Split by value: the step's value is its own status (DecisionType 2), the status of the
    ''' previous step that has one (3), or the output of the stored procedure DecisionType names
    ''' (any other value). Each split row whose Condition (SplitConditions) holds between that
    ''' value and its DecisionValue leads to its next step, which is activated as ProcessSplits
    ''' activates the steps of an AND split and added to NextStepPathIds for WFSetActive.
    ''' </summary>
    Private Sub ProcessStepStatusSplit(ByVal oToken As Albezo.Core.SecurityToken, ByVal sProcessStepInstanceId As String)
        Dim dataAccess As DBAccess = Nothing
        Dim arParams As New ArrayList
        Dim dtSplits As DataTable
        Dim sValue As String = String.Empty
        Dim asChosen As New ArrayList
        Dim processLog As Albezo.Workflow.ProcessInstance.ProcessLog
        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                dataAccess = New DBAccess
            Else
                dataAccess = New DBAccess(sConnString, sProviderString)
            End If
            arParams.Add(New CPDBParameter("@ProcessStepInstanceId", System.Data.DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
            ' The rows are loaded into a DataTable, so no reader stays open. The same dataAccess
            ' can then run the UPDATE statements in the loop below.
            dtSplits = dataAccess.ExecuteDataSet("SELECT NextStepInstanceId, DecisionType, Condition, DecisionValue FROM WorkflowProcessSplitInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?", arParams, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut).Tables(0)
            arParams.Clear()

            ' The lists are reset before the empty check, so a step with no split rows leaves both
            ' lists empty.
            structProcessStepInstance.NextStepPathIds = New ArrayList
            structProcessStepInstance.AutoApprove = New ArrayList
            If dtSplits.Rows.Count = 0 Then Exit Sub

            ' The value source is decided by the first row's DecisionType only. For example, "2"
            ' reads this step's own StepStatus.
            Select Case dtSplits.Rows(0)("DecisionType").ToString.Trim
                Case CStr(CInt(SplitTypes.CURRENT_STEP_STATUS_SPLIT))
                    sValue = GetStepStatus(sProcessStepInstanceId)
                Case CStr(CInt(SplitTypes.PREVIOUS_STEP_STATUS_SPLIT))
                    GetPreviousSteps(sProcessStepInstanceId)
                    ' GetPreviousSteps fills PreviousStepIds. With no previous steps, sValue stays
                    ' empty.
                    If structProcessStepInstance.PreviousStepIds.Count > 0 Then sValue = GetStepStatus(GetStepThatHasStatus())
                Case Else
                    ' When the stored procedure call reports failure, sValue stays empty, and rows
                    ' are judged against an empty string.
                    If ExecuteStoredProcedure(sProcessStepInstanceId) Then sValue = structProcessStepInstance.StoredProcedureReturnValue
            End Select

            For Each drSplit As DataRow In dtSplits.Rows
                ' Rows without a next step are ignored. A next step reached by several satisfied
                ' rows is chosen once, in row order.
                If Not IsDBNull(drSplit("NextStepInstanceId")) AndAlso asChosen.IndexOf(drSplit("NextStepInstanceId").ToString) < 0 _
                    AndAlso IsSplitConditionMet(sValue, drSplit("Condition").ToString, drSplit("DecisionValue").ToString) Then
                    asChosen.Add(drSplit("NextStepInstanceId").ToString)
                End If
            Next

            For Each sNextStepId As String In asChosen
                ' As in the AND split, the predecessors of the chosen step are loaded and must all
                ' be complete. Otherwise the step is left out of NextStepPathIds entirely.
                GetPreviousSteps(sNextStepId)
                If IsPreviousStepsComplete(oToken, sNextStepId) Then
                    If sConnString = String.Empty Then
                        processLog = New Albezo.Workflow.ProcessInstance.ProcessLog()
                    Else
                        processLog = New Albezo.Workflow.ProcessInstance.ProcessLog(sConnString, sProviderString)
                    End If
                    Dim bActivate As Boolean = True
                    ' bActivate becomes False when system resource assignment fails or the
                    ' resource is invalid. The step is then still listed below but not set active.
                    If IsSystemDefinedResource(sNextStepId) Then bActivate = AssignSystemDefinedResource(oToken, sNextStepId)
                    If bActivate Then bActivate = IsValidResource(oToken, sNextStepId)
                    Dim bIsLoopBack As Boolean = False
                    Dim intRowsAffected As Integer = 0
                    If bActivate Then
                        If IsEscalationData(sNextStepId) Then AssignSystemDefinedResource_EscalationTable(sNextStepId)
                        If IsEMailEnabled(oToken, sNextStepId) Then WFSendEmail(sNextStepId, "")
                        bIsLoopBack = IsLoopBack(sNextStepId)
                        arParams.Add(New CPDBParameter("@ProcessStepInstanceId", System.Data.DbType.Guid, Utility.GetGUID(sNextStepId)))
                        ' The row count decides whether the active log is written and whether the
                        ' skip and complete marking below runs.
                        intRowsAffected = dataAccess.ExecuteNonQuery("UPDATE WorkflowProcessStepInstance SET Active=0x1, Completed=0x0, StepStatus='', StartTime=GetDate(),StoredProcedureResult='' WHERE ProcessStepInstanceId=?", arParams, CommandType.Text, iCommandTimeOut)
                        arParams.Clear()
                        If intRowsAffected > 0 Then processLog.WFCreateSetActiveLog(oToken, sNextStepId)
                    End If
                    structProcessStepInstance.NextStepPathIds.Add(sNextStepId)
                    ' A step that was not activated never auto-approves. For example, with
                    ' bAutoApprove True but an invalid resource, the stored flag is False.
                    structProcessStepInstance.AutoApprove.Add(bActivate AndAlso structProcessStepInstance.bAutoApprove)
                    structProcessStepInstance.bAutoApprove = False
                    ' Skip and complete marking runs for a step that was not activated, or one
                    ' whose UPDATE changed a row. An activation whose UPDATE matched no row skips
                    ' this marking.
                    If Not bActivate OrElse intRowsAffected > 0 Then
                        Dim alSkipstep As ArrayList = getSkipStep(structProcessStepInstance.RemainingStepIds)
                        MarkStepsAsSkipped(alSkipstep)
                        processLog.WFCreateSetSkipLog(oToken, alSkipstep)
                        MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)
                        If bIsLoopBack Then MarkDescendantsNotComplete(sNextStepId)
                    End If
                End If
            Next
        Catch ex As Exception
            ' As in GetStepStatus, callers receive a new Exception built from the message and
            ' inner exception.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Compares a split value with a decision value under a SplitConditions code: numbers when
    ''' both read as numbers, dates when both read as dates, otherwise text ignoring case; Like
    ''' takes % and _ as its wildcards.
    ''' </summary>
    Friend Shared Function IsSplitConditionMet(ByVal sValue As String, ByVal sCondition As String, ByVal sDecisionValue As String) As Boolean
        Dim iCompare As Integer
        Dim dValue, dDecision As Decimal
        Dim dtValue, dtDecision As Date
        ' Val reads the leading number of the condition text, so "3" and "3 " give 3. Text with no
        ' leading digits gives 0.
        Dim iCondition As Integer = CInt(Val(sCondition))
        ' A null value or decision value is treated as an empty string, and surrounding spaces are
        ' ignored.
        sValue = If(sValue, String.Empty).Trim
        sDecisionValue = If(sDecisionValue, String.Empty).Trim

        ' A Like condition is tested as a pattern match before any numeric or date parsing.
        If iCondition = SplitConditions.LikeCondition Then
            ' Both sides are upper-cased invariantly, so the match ignores case. The VB Like
            ' specials [, *, ? and # are bracketed first, with [ done first so the brackets added
            ' later are not escaped again. Then % and _ become * and ?. For example, "AB%" becomes
            ' "AB*" and matches "abc"; "a*" becomes "A[*]" and matches only the text a*.
            Return sValue.ToUpperInvariant Like sDecisionValue.ToUpperInvariant.Replace("[", "[[]").Replace("*", "[*]").Replace("?", "[?]").Replace("#", "[#]").Replace("%", "*").Replace("_", "?")
        End If
        ' Numbers are compared as decimals in invariant culture, where NumberStyles.Number allows
        ' a sign, a decimal point and thousands separators. For example, value "5" against "10"
        ' compares 5 with 10, giving -1, so LessThan holds. As text, "5" would sort after "10".
        If Decimal.TryParse(sValue, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, dValue) AndAlso _
            Decimal.TryParse(sDecisionValue, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, dDecision) Then
            iCompare = dValue.CompareTo(dDecision)
        ElseIf Date.TryParse(sValue, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dtValue) AndAlso _
            Date.TryParse(sDecisionValue, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dtDecision) Then
            iCompare = dtValue.CompareTo(dtDecision)
        Else
            ' This is a case-insensitive text comparison, used when the two sides are not both
            ' numbers and not both dates.
            iCompare = String.Compare(sValue, sDecisionValue, True)
        End If

        ' iCompare is negative, zero or positive, and each condition tests its sign against the
        ' decision value on the right.
        Select Case iCondition
            Case SplitConditions.EqualTo : Return iCompare = 0
            Case SplitConditions.NotEqualTo : Return iCompare <> 0
            Case SplitConditions.LessThanEqualTo : Return iCompare <= 0
            Case SplitConditions.LessThan : Return iCompare < 0
            Case SplitConditions.GreaterThanEqualTo : Return iCompare >= 0
            Case SplitConditions.GreaterThan : Return iCompare > 0
            ' An unrecognised condition code never selects a path.
            Case Else : Return False
        End Select
    End Function


#End Region


End Class
End Namespace
