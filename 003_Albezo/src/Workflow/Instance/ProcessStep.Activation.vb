Option Explicit On

Imports Albezo.CommonServices.Extensions
Imports Albezo.Core
Imports Albezo.CommonServices
Imports Albezo.CommonServices.MemCache
Imports Albezo.BusinessServices.Interfaces
Imports Albezo.CommonServices.Enumerations

Namespace Workflow.Instance
Partial Public Class ProcessStep

#Region "Functions"
    '********************************************************************************************************
    ' Function     : WFSetActive
    ' Arguments    : oToken - Security token of the current user
    ' Return type  : Boolean
    ' Description  : Set a process step instance active
    ' $History     : 04/06/2005
    '********************************************************************************************************
    Private Function WFSetActive(ByVal oToken As SecurityToken) As Boolean
        Dim sbSqlStatement As New System.Text.StringBuilder
        Dim iProcessSteps As Integer = 0
        Dim iStepsProcessed As Integer = 0
        Dim i As Integer
        Dim oProvider As Shapes.Provider
        Dim oProcessLog As ProcessInstance.ProcessLog = Nothing
        Dim sTransitionId As String = String.Empty
        Dim bLoopBack As Boolean = False
        Dim DBObj As DataAccess.DBAccess = Nothing
        Dim NextStepParamList As New ArrayList
        Dim bAuthorize As Boolean = False
        Try
            ' A Nothing sConnString does not compare equal to String.Empty here, so it reaches the
            ' two-argument DBAccess constructor. The VB = test below treats Nothing as empty, so
            ' ProcessLog would use its parameterless constructor.
            If (String.Compare(sConnString, String.Empty) = 0) Then
                DBObj = New DataAccess.DBAccess
            Else
                DBObj = New DataAccess.DBAccess(sConnString, sProviderString)
            End If

            If sConnString = String.Empty Then
                oProcessLog = New ProcessInstance.ProcessLog
            Else
                oProcessLog = New ProcessInstance.ProcessLog(sConnString, sProviderString)
            End If

            'Fetch the next steps for this step
            WFGetNextSteps()
            Dim alSkipSteps As ArrayList

            ' With no next step nothing is done and False is returned.
            If structProcessStepInstance.NextStepIds.Count = 1 Then
                ' An empty id counts as no next step.
                If structProcessStepInstance.NextStepIds.Item(0).ToString.Length > 0 Then
                    'Fetch the next steps for this step
                    WFGetNextSteps()

                    'Fetch the previous steps for the specified new step
                    GetPreviousSteps(structProcessStepInstance.NextStepIds.Item(0).ToString())

                    ' If earlier steps are still open, nothing is activated, skipped or processed,
                    ' and the call returns False.
                    If IsPreviousStepsComplete(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString()) Then
                        If IsSystemDefinedResource(structProcessStepInstance.NextStepIds.Item(0).ToString()) Then
                            If AssignSystemDefinedResource(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString()) Then

                                'Check the authorization level of the resource and process type
                                If IsValidResource(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString()) Then
                                    If IsEscalationData(structProcessStepInstance.NextStepIds.Item(0).ToString) Then
                                        'Get the ResourceId at the highest level of escalation
                                        AssignSystemDefinedResource_EscalationTable(structProcessStepInstance.NextStepIds.Item(0).ToString)
                                    End If
                                    If IsEMailEnabled(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString()) Then
                                        'Sends e-mail to the resource assigned to this step and to all the backups
                                        WFSendEmail(structProcessStepInstance.NextStepIds.Item(0).ToString())
                                    End If

                                    'Check whether descendants to be made incomplete
                                    bLoopBack = IsLoopBack(structProcessStepInstance.NextStepIds.Item(0).ToString())


                                    'Make the steps available
                                    sbSqlStatement.Append("UPDATE WorkflowProcessStepInstance SET Active=1, Completed=0, StepStatus='', StartTime=GetDate(),StoredProcedureResult='' WHERE ProcessStepInstanceId=?")
                                    ' Resetting Completed and StepStatus lets a step that ran
                                    ' before, as on a loopback, be activated again. StartTime
                                    ' comes from the database server clock.
                                    NextStepParamList.Add(New DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(structProcessStepInstance.NextStepIds.Item(0).ToString())))
                                    iStepsProcessed = DBObj.ExecuteNonQuery(sbSqlStatement.ToString, NextStepParamList, CommandType.Text, iCommandTimeOut)
                                    NextStepParamList.Clear()

                                    ' When no row was updated, no activation log is written and
                                    ' the unchosen branches are not marked skipped.
                                    If iStepsProcessed > 0 Then

                                        oProcessLog.WFCreateSetActiveLog(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString())


                                        'Mark all the OR steps that are not to be set active as skipped along with its rejoin steps as completed
                                        alSkipSteps = getSkipStep(structProcessStepInstance.RemainingStepIds)
                                        MarkStepsAsSkipped(alSkipSteps)
                                        oProcessLog.WFCreateSetSkipLog(oToken, alSkipSteps)
                                        MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)
                                        ' Descendants are reset only after the step is active and
                                        ' the other branches are closed. IsLoopBack was read
                                        ' before the UPDATE ran.
                                        If bLoopBack Then
                                            'This step is part of a loopback
                                            'Check whether descendants to be made incomplete
                                            MarkDescendantsNotComplete(structProcessStepInstance.NextStepIds.Item(0).ToString())
                                        End If
                                    End If

                                Else
                                    'Mark all the OR steps that are not to be set active as skipped along with its rejoin steps as completed
                                    alSkipSteps = getSkipStep(structProcessStepInstance.RemainingStepIds)
                                    ' Even when the resource check fails and the step is not
                                    ' activated, the unchosen branches are still closed.
                                    MarkStepsAsSkipped(alSkipSteps)
                                    oProcessLog.WFCreateSetSkipLog(oToken, alSkipSteps)
                                    MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)
                                End If
                            Else
                                'Mark all the OR steps that are not to be set active as skipped along with its rejoin steps as completed
                                alSkipSteps = getSkipStep(structProcessStepInstance.RemainingStepIds)
                                ' The same closing of unchosen branches happens when no
                                ' system-defined resource could be assigned.
                                MarkStepsAsSkipped(alSkipSteps)
                                oProcessLog.WFCreateSetSkipLog(oToken, alSkipSteps)
                                MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)
                            End If
                        Else
                            'Check the authorization level of the resource and process type
                            If IsValidResource(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString()) Then
                                If IsEscalationData(structProcessStepInstance.NextStepIds.Item(0).ToString) Then
                                    'Get the ResourceId at the highest level of escalation
                                    AssignSystemDefinedResource_EscalationTable(structProcessStepInstance.NextStepIds.Item(0).ToString)    ' get resource from EScalation by proroty -1
                                End If
                                If IsEMailEnabled(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString()) Then
                                    'Sends e-mail to the resource assigned to this step and to all the backups
                                    WFSendEmail(structProcessStepInstance.NextStepIds.Item(0).ToString())
                                End If

                                'Check whether descendants to be made incomplete
                                bLoopBack = IsLoopBack(structProcessStepInstance.NextStepIds.Item(0).ToString())

                                'Make the steps available
                                sbSqlStatement.Append("UPDATE WorkflowProcessStepInstance SET Active=1, Completed=0, StepStatus='', StartTime=GetDate(),StoredProcedureResult='' WHERE ProcessStepInstanceId=?")
                                NextStepParamList.Add(New DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(structProcessStepInstance.NextStepIds.Item(0).ToString())))
                                iStepsProcessed = DBObj.ExecuteNonQuery(sbSqlStatement.ToString, NextStepParamList, CommandType.Text, iCommandTimeOut)
                                NextStepParamList.Clear()

                                If iStepsProcessed > 0 Then

                                    oProcessLog.WFCreateSetActiveLog(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString())


                                    'Mark all the OR steps that are not to be set active as skipped along with its rejoin steps as completed
                                    alSkipSteps = getSkipStep(structProcessStepInstance.RemainingStepIds)
                                    MarkStepsAsSkipped(alSkipSteps)
                                    oProcessLog.WFCreateSetSkipLog(oToken, alSkipSteps)
                                    MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)
                                    If bLoopBack Then
                                        'This step is part of a loopback
                                        'Check whether descendants to be made incomplete
                                        MarkDescendantsNotComplete(structProcessStepInstance.NextStepIds.Item(0).ToString())
                                    End If

                                End If
                            Else
                                'Mark all the OR steps that are not to be set active as skipped along with its rejoin steps as completed
                                alSkipSteps = getSkipStep(structProcessStepInstance.RemainingStepIds)
                                MarkStepsAsSkipped(alSkipSteps)
                                oProcessLog.WFCreateSetSkipLog(oToken, alSkipSteps)
                                MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)
                            End If
                        End If

                        'Call the constructor for the Provider.cs
                        oProvider = New Shapes.Provider(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString(), sConnString, sProviderString)
                        sTransitionId = GetTransitionId(structProcessStepInstance.StepId, structProcessStepInstance.NextStepIds.Item(0).ToString)
                        If Not IsProcessComplete(structProcessStepInstance.ProcessInstanceId) Then
                            If oProvider.oShape.IsEndStep() Then
                                If hashStepInstanceId Is Nothing Then
                                    hashStepInstanceId = New System.Collections.Hashtable
                                End If
                                ' The key is the transition from the current step to this next
                                ' step, so reaching the same step over a different transition does
                                ' not count as a loop. A second visit over the same transition,
                                ' within the chain sharing this table, logs an infinite loop and
                                ' calls WFCancelSteps instead of processing again.
                                If hashStepInstanceId.Item(sTransitionId) Is Nothing Then
                                    ' The value is only a marker, because the checks test for
                                    ' Nothing alone. The same table is handed to process, so
                                    ' nested steps add to and check the same entries.
                                    hashStepInstanceId.Item(sTransitionId) = 1
                                    oProvider.oShape.process(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString(), hashStepInstanceId)
                                Else
                                    oProcessLog.WFCreateInfiniteLoopLog(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString())
                                    Call WFCancelSteps()
                                End If

                                'Check the coming step type is SAS wherein a step is not set active but the process moves to its next step
                            ElseIf oProvider.oShape.ShapeActionType = Shapes.ShapeBase.ShapeType.SYSTEM_ACTIONED Then
                                If hashStepInstanceId Is Nothing Then
                                    hashStepInstanceId = New System.Collections.Hashtable
                                End If
                                'if transition id wise a step is already entry for a particular number of time, simply skip it.
                                'if it is not done and that step is getting entered, it is an infinite loop, it cancels all steps of that workflow and returns false thus breaking the loop and clearing flag in -1 table
                                If hashStepInstanceId.Item(sTransitionId) Is Nothing Then
                                    hashStepInstanceId.Item(sTransitionId) = 1
                                    oProvider.oShape.process(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString(), hashStepInstanceId)
                                Else
                                    oProcessLog.WFCreateInfiniteLoopLog(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString())
                                    Call WFCancelSteps()
                                End If
                            Else
                                ' A user-actioned next step is pushed onward here only when
                                ' auto-approve is set. Otherwise nothing further happens in this
                                ' call.
                                If structProcessStepInstance.bAutoApprove Then
                                    If hashStepInstanceId Is Nothing Then
                                        hashStepInstanceId = New System.Collections.Hashtable
                                    End If
                                    ' Cleared before processing so that the flag is used up by
                                    ' this one step and not carried into a later pass.
                                    structProcessStepInstance.bAutoApprove = False
                                    oProvider.oShape.IsAutoApprove = True
                                    If hashStepInstanceId.Item(sTransitionId) Is Nothing Then
                                        hashStepInstanceId.Item(sTransitionId) = 1
                                        oProvider.oShape.process(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString(), hashStepInstanceId)
                                    Else
                                        oProcessLog.WFCreateInfiniteLoopLog(oToken, structProcessStepInstance.NextStepIds.Item(0).ToString())
                                        Call WFCancelSteps()
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If
            ElseIf structProcessStepInstance.NextStepIds.Count > 1 Then
                ' If ProcessSplits returns False, no path is processed and the result is False.
                If ProcessSplits(oToken) Then
                    iProcessSteps = structProcessStepInstance.NextStepPathIds.Count
                    If iProcessSteps > 0 Then
                        For i = 0 To iProcessSteps - 1
                            ' Checked before each path, so the remaining paths are dropped once
                            ' one of them has finished the process.
                            If IsProcessComplete(structProcessStepInstance.ProcessInstanceId) Then
                                Exit For
                            End If

                            'Call the constructor for the Provider.cs
                            oProvider = New Shapes.Provider(oToken, structProcessStepInstance.NextStepPathIds.Item(i).ToString(), sConnString, sProviderString)
                            sTransitionId = GetTransitionId(structProcessStepInstance.StepId, structProcessStepInstance.NextStepPathIds.Item(i).ToString)
                            If oProvider.oShape.IsEndStep() Then
                                If hashStepInstanceId Is Nothing Then
                                    hashStepInstanceId = New System.Collections.Hashtable
                                End If
                                If hashStepInstanceId.Item(sTransitionId) Is Nothing Then
                                    hashStepInstanceId.Item(sTransitionId) = 1
                                    oProvider.oShape.process(oToken, structProcessStepInstance.NextStepPathIds.Item(i).ToString(), hashStepInstanceId)
                                Else
                                    oProcessLog.WFCreateInfiniteLoopLog(oToken, structProcessStepInstance.NextStepPathIds.Item(i).ToString())
                                    Call WFCancelSteps()
                                End If
                            ElseIf oProvider.oShape.ShapeActionType = Shapes.ShapeBase.ShapeType.SYSTEM_ACTIONED Then
                                If hashStepInstanceId Is Nothing Then
                                    hashStepInstanceId = New System.Collections.Hashtable
                                End If
                                'if transition id wise a step is already entry for a particular number of time, simply skip it.
                                'if it is not done and that step is getting entered, it is an infinite loop, it cancels all steps of that workflow and returns false thus breaking the loop and clearing flag in the -1 table
                                If hashStepInstanceId.Item(sTransitionId) Is Nothing Then
                                    hashStepInstanceId.Item(sTransitionId) = 1
                                    oProvider.oShape.process(oToken, structProcessStepInstance.NextStepPathIds.Item(i).ToString(), hashStepInstanceId)
                                Else
                                    oProcessLog.WFCreateInfiniteLoopLog(oToken, structProcessStepInstance.NextStepPathIds.Item(i).ToString())
                                    Call WFCancelSteps()
                                End If
                            Else
                                ' AutoApprove is indexed in step with NextStepPathIds, so it must
                                ' hold at least as many entries.
                                If structProcessStepInstance.AutoApprove.Item(i) Then
                                    If hashStepInstanceId Is Nothing Then
                                        hashStepInstanceId = New System.Collections.Hashtable
                                    End If
                                    ' The flag is cleared before processing, so this path is
                                    ' auto-approved only once.
                                    structProcessStepInstance.AutoApprove.Item(i) = False

                                    'Add for STEP-performance
                                    oProvider.oShape.IsAutoApprove = True

                                    'End of add for STEP-performance
                                    If hashStepInstanceId.Item(sTransitionId) Is Nothing Then
                                        hashStepInstanceId.Item(sTransitionId) = 1
                                        oProvider.oShape.process(oToken, structProcessStepInstance.NextStepPathIds.Item(i).ToString(), hashStepInstanceId)
                                    Else
                                        oProcessLog.WFCreateInfiniteLoopLog(oToken, structProcessStepInstance.NextStepPathIds.Item(i).ToString())
                                        Call WFCancelSteps()
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            ' Only the single-next-step path sets iStepsProcessed. After a split this function
            ' returns False even when every path was processed. It also returns False when earlier
            ' steps are still open or the UPDATE matched no row.
            If iStepsProcessed > 0 Then
                bAuthorize = True
            Else
                bAuthorize = False
            End If
        Catch ex As Exception
            ' Callers get a plain Exception carrying the original message and inner exception. The
            ' original exception type is not passed on.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If DBObj IsNot Nothing Then
                ' Runs on every exit, including when an exception is thrown.
                DBObj.ReleaseObjects()
                DBObj = Nothing
            End If
        End Try
        Return bAuthorize
    End Function
    '********************************************************************************************************
    ' Function     : IsStepActive
    ' Arguments    : sProcessStepInstanceId - The step instance to be checked
    ' Return type  : Boolean = true if the step is active or false to indicate non active
    ' Description  : Checks if the step is active i.e. unstarted and ready to be worked upon
    ' $History     : 04/06/2005
    '********************************************************************************************************
    Private Function IsStepActive(ByVal sProcessStepInstanceId As String) As Boolean
        Dim sSqlStatement As String = String.Empty
        Dim oResult As Object
        Dim DBObj As DataAccess.DBAccess = Nothing
        Dim ParamList As New ArrayList
        Dim bIsStepActive As Boolean = False
        Try
            If (String.Compare(sConnString, String.Empty) = 0) Then
                DBObj = New DataAccess.DBAccess
            Else
                DBObj = New DataAccess.DBAccess(sConnString, sProviderString)
            End If

            ' NOLOCK lets this read return values from transactions that are not yet committed.
            sSqlStatement = "SELECT Active FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?"
            ParamList.Add(New DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
            oResult = DBObj.ExecuteScalar(sSqlStatement, ParamList, CommandType.Text, iCommandTimeOut)
            ParamList.Clear()

            ' No matching row gives False.
            If Not oResult Is Nothing Then
                bIsStepActive = CBool(oResult)
            Else
                bIsStepActive = False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If DBObj IsNot Nothing Then
                DBObj.ReleaseObjects()
                DBObj = Nothing
            End If
        End Try
        Return bIsStepActive
    End Function
    '********************************************************************************************************
    ' Function     : IsStep
    ' Arguments    : sNextStepId - The step to be checked
    '                sStepType - The step type to be checked against
    ' Return type  : Boolean - true if the supplied step is of the type mentioned in Argument sStepType
    ' Description  : Checks the specified step type
    ' $History     : 04/06/2005
    '********************************************************************************************************
    Private Function IsStep(ByVal sNextStepId As String, ByVal sStepType As String) As Boolean
        Dim sSqlStatement As String = String.Empty
        Dim oResult As Object
        Dim DBObj As DataAccess.DBAccess = Nothing
        Dim ParamList As New ArrayList
        Dim bIsStepStepType As Boolean = False
        Try
            If (String.Compare(sConnString, String.Empty) = 0) Then
                DBObj = New DataAccess.DBAccess
            Else
                DBObj = New DataAccess.DBAccess(sConnString, sProviderString)
            End If
            sSqlStatement = "SELECT StepType FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?"
            ParamList.Add(New DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sNextStepId)))
            oResult = DBObj.ExecuteScalar(sSqlStatement, ParamList, CommandType.Text, iCommandTimeOut)
            If Not oResult Is Nothing Then
                ' Compared ignoring case, so 'sas' matches 'SAS'.
                If String.Compare(oResult.ToString(), sStepType, True) = 0 Then
                    bIsStepStepType = True
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If DBObj IsNot Nothing Then
                DBObj.ReleaseObjects()
                DBObj = Nothing
            End If
        End Try
        Return bIsStepStepType
    End Function
    '********************************************************************************************************
    ' Function     : Complete
    ' Arguments    : None
    ' Return type  : Boolean 
    ' Description  :Sets the status of the step to completed and marks the step as inactive
    ' $History     : 22/06/2005
    '********************************************************************************************************
    Private Function Complete() As Boolean
        Dim sSqlStatement As New System.Text.StringBuilder
        Dim iRecordsAffected As Integer = 0
        Dim DBObj As DataAccess.DBAccess = Nothing
        Dim ParamList As New ArrayList
        Dim bIsComplete As Boolean = False

        Try
            If (String.Compare(sConnString, String.Empty) = 0) Then
                DBObj = New DataAccess.DBAccess
            Else
                DBObj = New DataAccess.DBAccess(sConnString, sProviderString)
            End If
            ' A step that IsComplete rejects is not written, and the result is False.
            If IsComplete() Then
                If Not IsWaiting() Then
                    ' When IgnoreProcessType is 2 the step is closed with status SKP, and only if
                    ' it is not yet completed.
                    If oCurrentShape.IgnoreProcessType = 2 Then 'do not mark it skipped in case of workflow builder
                        sSqlStatement.Append("UPDATE WorkflowProcessStepInstance SET Active=0x0, Completed=0x1, StepStatus='SKP',UpdatedOn=GetDate(), UpdatedBy=? WHERE ProcessStepInstanceId=? ")
                        sSqlStatement.Append("and Completed=0 ")
                    Else
                        ' The guard leaves an already completed row untouched, except a UAS or SAS
                        ' step that is still active with status COM, which this closes. A second
                        ' call therefore affects no rows and returns False.
                        sSqlStatement.Append("UPDATE WorkflowProcessStepInstance SET Active=0x0, Completed=0x1, UpdatedOn=GetDate(), UpdatedBy=? WHERE ProcessStepInstanceId=? and (Completed=0x0 or (StepType in ('UAS','SAS') and StepStatus='COM' and Completed=0x1 and Active=0x1 ))")
                    End If

                    'Update the step
                    ParamList.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structProcessStepInstance.ResourceId)))
                    ' Follows UpdatedBy to match the order of the ? markers in either UPDATE
                    ' above.
                    ParamList.Add(New DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(structProcessStepInstance.StepId)))
                    iRecordsAffected = DBObj.ExecuteNonQuery(sSqlStatement.ToString, ParamList, CommandType.Text, iCommandTimeOut)
                    ParamList.Clear()
                Else
                    'Update the StepType is 'SAS','UAS', and the step if complete
                    sSqlStatement.Append("UPDATE WorkflowProcessStepInstance SET Active=0x1, Completed=0x1, StepStatus='PR', UpdatedOn=GetDate(), UpdatedBy=? WHERE ProcessStepInstanceId=?")
                    ' Parameters are added in the order of the ? markers: UpdatedBy first, then
                    ' ProcessStepInstanceId.
                    ParamList.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structProcessStepInstance.ResourceId)))
                    ParamList.Add(New DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(structProcessStepInstance.StepId)))
                    iRecordsAffected = DBObj.ExecuteNonQuery(sSqlStatement.ToString, ParamList, CommandType.Text, iCommandTimeOut)
                    ParamList.Clear()

                    ' The waiting step is written as active, completed and with status PR, but the
                    ' count is forced to zero. Complete therefore returns False, and callers do
                    ' not treat the step as finished.
                    iRecordsAffected = 0
                End If
            End If

            If iRecordsAffected > 0 Then
                bIsComplete = True
            Else
                bIsComplete = False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If DBObj IsNot Nothing Then
                DBObj.ReleaseObjects()
                DBObj = Nothing
            End If
        End Try
        Return bIsComplete
    End Function
#End Region

End Class
End Namespace
