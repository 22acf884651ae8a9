#Region " Imports "

Imports System.Collections.Generic
Imports System.Text
Imports System.Data
Imports System.Convert
Imports System.Guid
Imports System.Char

Imports Albezo.CommonServices
Imports Albezo.CommonServices.Constants
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Extensions
Imports Albezo.Workflow.Constants
Imports Albezo.Workflow.Shapes
Imports Albezo.Workflow.Instance

#End Region

Namespace Workflow.Instance

    Partial Public Class ProcessStep

#Region " Constants "
#End Region 'Constants

#Region " Structures & Enumerations "
        '
        '' Structure holding Process Step definition
        '
        ''' <summary>
        ''' 	Structure containing Process Step information
        ''' </summary>
        Public Structure ProcessStepInstance
            Public StepId As String

            Public ProcessInstanceId As String

            Public ProcessDefinitionTemplateId As String

            Public StepCompleted As Boolean

            Public ResourceId As String

            Public NextStepPathIds As ArrayList

            Public AutoApprove As ArrayList

            Public NextStepIds As ArrayList

            Public PreviousStepIds As ArrayList

            Public RemainingStepIds As ArrayList

            Public StoredProcedureReturnValue As String

            Public bAutoApprove As Boolean

            ''' <summary>
            ''' VoteValue is the number of finished previous steps a vote join needs.
            ''' </summary>
            Public VoteValue As Integer
        End Structure
#End Region

#Region " Variables "
#End Region

#Region " Public Properties "

#End Region 'Public Properties

#Region " Private Methods "
        ''' <summary>  
        '''	    This method will determine whether or not all the previous
        '''     steps have been completed. This is done so that parallel
        '''     process steps can be utilised.	
        ''' </summary>
        Private Function IsPreviousStepsComplete(ByVal oToken As SecurityToken, ByVal sNextStepId As String) As Boolean
            Dim str As New StringBuilder
            Dim dr As IDataReader = Nothing
            Dim iCount As Integer = 0
            Dim iCountPrevSteps As Integer = 0
            Dim iCountReleventSteps As Integer = 0
            Dim bAllComplete As Boolean = False
            Dim oJoinType As JoinTypes
            Dim oConnection As DBAccess = Nothing
            Dim arrParameters As New ArrayList

            Try
                ' String.Compare treats Nothing as unequal to String.Empty, so a Nothing
                ' sConnString takes the second branch and is passed to DBAccess.
                If String.Compare(sConnString, String.Empty) = 0 Then ''normal
                    oConnection = New Albezo.CommonServices.DataAccess.DBAccess
                Else
                    oConnection = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If
                'Copy the values for the PreviousStepIds collection to the RemainingStepIds collection. GC-28387
                structProcessStepInstance.RemainingStepIds = New ArrayList
                ' RemainingStepIds is rebuilt on each call as a separate copy of PreviousStepIds,
                ' so removing ids never touches PreviousStepIds. The OR and vote branches remove
                ' the finished ids, and AND clears the whole list only when every step is
                ' finished. PreviousStepIds must not be Nothing, or AddRange throws.
                structProcessStepInstance.RemainingStepIds.AddRange(structProcessStepInstance.PreviousStepIds)
                '**gc-2504 to change from wfprocessstepinstancehist to workflowprocessstepinstance 
                str.Append("SELECT Completed,  ProcessStepInstanceId, Active FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId ")
                ' insert the needed number of parameters for the "IN" query
                str.Append("IN(" + CPProviderFactory.BuildParameters(structProcessStepInstance.PreviousStepIds) + ")")
                'Add the values to the parameter list
                arrParameters = CPProviderFactory.AppendParameters(structProcessStepInstance.PreviousStepIds, DbType.Guid, "")

                dr = oConnection.ExecuteReader(str.ToString(), arrParameters, CommandType.Text,
                                                             CommandBehavior.CloseConnection, iCommandTimeOut)
                arrParameters.Clear()

                ' Determine how the steps I am joining in parallel are joined.
                oJoinType = GetJoinTypes(sNextStepId)

                If oJoinType = JoinTypes.AND_JOIN Then
                    iCountPrevSteps = structProcessStepInstance.PreviousStepIds.Count
                    While dr.Read()
                        iCountReleventSteps += 1
                        ' A step counts as finished only when Completed is set and Active is not.
                        ' The flag keeps the result of the last row read, and the loop stops at
                        ' the first unfinished row.
                        bAllComplete = CBool(dr.GetValue(0)) And Not CBool(dr.GetValue(2)) 'COMPLETED AND NOT ACTIVE
                        If Not bAllComplete Then
                            ' Exit the loop as soon as any step is found to be incomplete
                            Exit While
                        End If
                    End While

                    ' Rows are returned only for ids that exist, so fewer rows than previous ids
                    ' means a missing step and the join is not satisfied. For example, three
                    ' previous ids with two completed rows found still gives False. With no rows
                    ' at all the value also stays False.
                    If iCountReleventSteps < iCountPrevSteps Then
                        bAllComplete = False
                    End If
                    'Clear the RemainingStepIds collection if all previous and not active
                    If bAllComplete Then
                        structProcessStepInstance.RemainingStepIds = New ArrayList()
                    End If
                ElseIf oJoinType = JoinTypes.VOTE_JOIN Then
                    While dr.Read()
                        If CBool(dr.GetValue(0)) And Not CBool(dr.GetValue(2)) Then
                            iCount = iCount + 1
                            ' Remove is silent when no equal string is in the list, so an id is
                            ' dropped only if its stored text equals the value's ToString form.
                            structProcessStepInstance.RemainingStepIds.Remove(dr.GetValue(1).ToString())
                        End If
                        ' The vote is met once the count of finished steps reaches VoteValue. For
                        ' example, with VoteValue 2 and three previous steps, the loop stops after
                        ' the second finished row, and the third id stays in RemainingStepIds. A
                        ' VoteValue of 0 or less is met on the first row read, whatever that row
                        ' holds.
                        If iCount >= structProcessStepInstance.VoteValue Then
                            bAllComplete = True
                            Exit While
                        End If
                    End While
                    If bAllComplete Then
                        GetDescendants(sNextStepId)
                    End If
                ElseIf oJoinType = JoinTypes.OR_JOIN Then
                    ' Unlike AND, this loop reads every row without stopping, so every finished
                    ' step is removed from RemainingStepIds. One finished step is enough for True.
                    While dr.Read()
                        If CBool(dr.GetValue(0)) And Not CBool(dr.GetValue(2)) Then 'COMPLETED AND NOT ACTIVE
                            bAllComplete = True
                            structProcessStepInstance.RemainingStepIds.Remove(dr.GetValue(1).ToString())
                        End If
                    End While

                    If bAllComplete Then
                        GetDescendants(sNextStepId)
                    End If
                ElseIf oJoinType = JoinTypes.UNKNOWN Then
                    '
                    '' Previously parallel paths was broken by a subsequent parallel path.  
                    '' Cannot determine whether the current step is an AndJoin or an OR Join
                    '' from the subsequent step's perspective. Therefore set it to AndJoin
                    '' 1 remaining stepid implies AndJoin
                    '
                    If structProcessStepInstance.RemainingStepIds.Count = 1 Then
                        ' 1 previous step only

                        If dr.Read() Then
                            ' With a single remaining id, only the first row decides. If no row is
                            ' found, the result is False.
                            bAllComplete = CBool(dr.GetValue(0)) And Not CBool(dr.GetValue(2)) 'COMPLETED AND NOT ACTIVE
                        End If
                    Else
                        ' > 1 previous step, are we an 'OR Join'?
                        'we need to check if the current shape is Review i.e LoopBack shape
                        If New Shapes.Provider(oToken, sNextStepId, sConnString, sProviderString).oShape.ShapeDescription = Shapes.ShapeBase.Shape.State Then

                            ' This is reached only when the next step's shape is State, and then
                            ' any one finished previous step is enough. For any other shape with
                            ' more than one remaining id, the result stays False.
                            While dr.Read()
                                bAllComplete = CBool(dr.GetValue(0)) And Not CBool(dr.GetValue(2)) 'COMPLETED AND NOT ACTIVE
                                '' Exit as soon as its found 1 has been completed then its an OR Join
                                If bAllComplete = True Then

                                    Exit While
                                End If
                            End While

                            '' No donothing - result is that bAllComplete = False
                        End If
                    End If
                End If
                ' Closing the reader here also closes its connection through CloseConnection,
                ' before ResetParticipant runs.
                If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                End If
                ' The participant is reset only when the join is satisfied. On a False result it
                ' is left unchanged.
                If bAllComplete = True Then
                    ' if completed, change the participant back to system.
                    ResetParticipant(sNextStepId)
                End If

            Catch ex As Exception
                ' The caller gets a plain Exception with the original message. The caught
                ' exception itself is not attached, only its InnerException.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                ' Dispose the data reader.
                If Not dr Is Nothing Then
                    ' This still runs when an exception is thrown before the reader is closed
                    ' above, so the reader and connection are released on every path.
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not oConnection Is Nothing Then
                    oConnection.ReleaseObjects()
                    oConnection = Nothing
                End If
            End Try
            Return bAllComplete
        End Function
        '
        '' This function only applies to surveys
        '
        ''' <summary>
        ''' Determine whether the current step is waiting from the user or not.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Called from CMl</remarks>
        ''' <history>
        ''' AMS201090514  ALM-281
        ''' GRB20080213-SCP #14493 Wait flag was getting changed incorrectly for step when returned from pending decision
        ''' Modified IsWaiting() function to retrieve values of wait flag for process step, if process type is survey and Process step is a survey step.
        ''' No need to retrieve values from Workflow process table, as it will have wait calue as '0'. Hence calling WorkflowProcessSurvey table to get the 
        ''' wait flag value
        ''' </history>
        Private Function IsWaiting() As Boolean
            Dim sSQL As New Text.StringBuilder
            Dim oResult As Object
            Dim iIsWaiting As Boolean = False
            Dim oConnection As DBAccess = Nothing
            Dim arrParameters As New ArrayList

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then ''normal
                    oConnection = New Albezo.CommonServices.DataAccess.DBAccess
                Else
                    oConnection = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If
                'GRB20080213-SCP #14493
                'This is check is used to retrieve the wait values from WorkflowProcessStep table when user wants to redo a survey and workflow process is in wait for approval state.
                'This is important because in the case when the user wants to redo a survey then the current step's wait flag value in WorkflowProcessStepSurvey table will always be set as '1'.
                'In that case if any steps get actioned in this case and we call IsStepWaiting() to check if any of the parrallel steps are waiting for approval then incorrect value will be returned
                'because wait flag value is always '1' in WorkflowProcessStepSurvey table for current step whereas it should be '0' because its not processed yet.
                If oCurrentShape.ShapeDescription = ShapeBase.Shape.SystemSurvey Or oCurrentShape.ShapeDescription = ShapeBase.Shape.UserSurvey Then
                    'AMS20090514  ALM-281 To fix performance issue. There are few database calls
                    'IsStepUnresolved() is called only for survey steps.
                    If oCurrentShape.IgnoreProcessType = 0 And ((Not IsStepUnresolved(structProcessStepInstance.StepId) And oCurrentShape.ShapeDescription = ShapeBase.Shape.UserSurvey) Or oCurrentShape.ShapeDescription = ShapeBase.Shape.SystemSurvey) Then
                        ' VB And and Or do not short-circuit, so IsStepUnresolved runs its query
                        ' for every survey shape, whatever IgnoreProcessType or the shape kind is.
                        ' The query itself runs only when IgnoreProcessType is 0, and then for a
                        ' system survey or for a user survey that is not unresolved.
                        sSQL.Append("SELECT wpss.Wait FROM WorkflowProcessStepInstance wpsi  WITH (NOLOCK) INNER JOIN WorkflowProcessStepSurvey wpss  WITH (NOLOCK) ON wpsi.ProcessStepId=wpss.ProcessStepId WHERE wpsi.ProcessStepInstanceID=?")
                        arrParameters.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(structProcessStepInstance.StepId)))

                        oResult = oConnection.ExecuteScalar(sSQL.ToString(), arrParameters, CommandType.Text, iCommandTimeOut)
                        arrParameters.Clear()

                        ' No row means not waiting. A NULL Wait value comes back as DBNull, which
                        ' CBool cannot convert.
                        If Not oResult Is Nothing Then
                            iIsWaiting = CBool(oResult)
                        End If
                    End If
                End If
            Catch e As Exception
                Throw New Exception(e.Message, e.InnerException)
            Finally
                If Not oConnection Is Nothing Then
                    oConnection.ReleaseObjects()
                    oConnection = Nothing
                End If
            End Try
            Return iIsWaiting
        End Function
        ''' <summary>
        ''' A step is unresolved when its instance row has ParticipantId equal to Guid.Empty and
        ''' non-empty StepStatus and ParticipantType. A missing row gives False.
        ''' </summary>
        Private Function IsStepUnresolved(ByVal sProcessStepInstanceId As String) As Boolean
            Dim sSQL As New Text.StringBuilder
            Dim oResult As Object
            Dim oConnection As DBAccess = Nothing
            Dim arrParameters As New ArrayList
            Dim bResult As Boolean = False

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then ''normal
                    oConnection = New Albezo.CommonServices.DataAccess.DBAccess
                Else
                    oConnection = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                sSQL.Append("SELECT 1 FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=? ")
                sSQL.Append("AND ParticipantId=? and StepStatus!='' and ParticipantType!='' ")

                arrParameters.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
                ' Positional ? markers are bound in the order parameters are added, so this order
                ' must match the SQL text.
                arrParameters.Add(New CPDBParameter("@ParticipantId", DbType.Guid, System.Guid.Empty))
                oResult = oConnection.ExecuteScalar(sSQL.ToString(), arrParameters, CommandType.Text, iCommandTimeOut)

                arrParameters.Clear()
                If Not oResult Is Nothing Then
                    bResult = True
                End If

            Catch e As Exception
                Throw New Exception(e.Message, e.InnerException)
            Finally
                If Not oConnection Is Nothing Then
                    oConnection.ReleaseObjects()
                    oConnection = Nothing
                End If
            End Try

            Return bResult
        End Function
        ''' <summary>
        ''' IS COMPLETE FOR STEP
        ''' </summary>
        ''' <returns></returns>
        ''' <history>
        ''' 20080804-ReturnStatement having old Project id from Cache object so commented out, as the issue has been fixed. PI5348
        ''' </history>
        Private Function IsComplete() As Boolean
            Dim sSQL As New Text.StringBuilder
            Dim dr As IDataReader = Nothing
            Dim oResult As Object
            Dim oConnection As DBAccess = Nothing
            Dim arrParameters As New ArrayList
            Dim bComplete As Boolean = False

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then ''normal
                    oConnection = New Albezo.CommonServices.DataAccess.DBAccess
                Else
                    oConnection = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                ' An end step or a system-actioned shape is complete without reading its status.
                ' Its ProcessInstanceId is still loaded, and it is set to an empty string when no
                ' row exists.
                If (oCurrentShape.IsEndStep) Or (oCurrentShape.ShapeActionType = ShapeBase.ShapeType.SYSTEM_ACTIONED) Then
                    '
                    '' End Step or System Actioned, so therefore complete
                    ''GC-28383:  the statement below returns the process instance id for the step
                    '' which is used in error handling to continue the process in conjunction with IsErrorStep
                    ''This happens in all states where an error step with a red line yes is involved
                    '
                    '' PI3875 - 11 July 2007 - Corrected typo
                    sSQL.Append("SELECT WFProcessId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?")
                    arrParameters.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(structProcessStepInstance.StepId)))
                    oResult = oConnection.ExecuteScalar(sSQL.ToString(), arrParameters, CommandType.Text, iCommandTimeOut)
                    arrParameters.Clear()

                    If Not oResult Is Nothing Then
                        structProcessStepInstance.ProcessInstanceId = oResult.ToString()
                    Else
                        structProcessStepInstance.ProcessInstanceId = String.Empty
                    End If

                    bComplete = True
                Else
                    '
                    '' Workflow Step, Check the completed flag
                    '
                    sSQL.Append("SELECT wpsi.StepStatus, wpss.AllowComplete, wpsi.WFProcessId, wpsi.StepType FROM WorkflowProcessStepInstance wpsi  WITH (NOLOCK) ")
                    ' This is an inner join on a non-deleted state row for the step's type and
                    ' status. A status with no such row returns nothing and is treated as
                    ' incomplete below.
                    sSQL.Append("JOIN WorkflowProcessStepState wpss  WITH (NOLOCK) ON  wpss.ShapeCode=wpsi.StepType and wpss.Code=wpsi.StepStatus and wpss.Deleted = 0x0 ")
                    sSQL.Append("WHERE wpsi.ProcessStepInstanceId=? ")
                    arrParameters.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(structProcessStepInstance.StepId)))
                    dr = oConnection.ExecuteReader(sSQL.ToString(), arrParameters, CommandType.Text, _
                        CommandBehavior.CloseConnection, iCommandTimeOut)
                    arrParameters.Clear()

                    If dr.Read() Then
                        ' ProcessInstanceId is set from the row before completeness is decided, so
                        ' it is filled even when the step is incomplete.
                        structProcessStepInstance.ProcessInstanceId = dr.GetValue(2).ToString()
                        '
                        '' We need to know if the step is Pending a Decision because the interrogative consists of a 
                        '' continue in the iBolos cache
                        '
                        If (String.Compare(dr.GetString(3), SYSTEM_ACTIONED_SHAPE_STATE, True) = 0) Or (String.Compare(dr.GetString(3), SYSTEM_ACTIONED_SHAPE_DECISION, True) = 0) Then
                            ' A step whose StepType matches either constant, compared
                            ' case-insensitively, is complete whatever its status or AllowComplete
                            ' value.
                            bComplete = True
                        Else
                            ' StepStatus and StepType cannot be NULL here, because the join on
                            ' wpss.Code and wpss.ShapeCode drops rows with NULL in either column.
                            ' So GetString on columns 0 and 3 will not meet DBNull.
                            If dr.GetString(0).Trim().Length = 0 Then
                                'If the status of the shape is ""(Blank) then mark it as incomplete.
                                'Any thing where it gets churned need a status from the client.
                                'that will result in AllowComplete table record, being available,
                                'so we won't get here.
                                'Even a status of Zero (Non-workflows, ServerActionHandler) is something.
                                'Actually, at version <2.3 we were assuming that an empty status meant Complete!!
                                bComplete = False
                            Else
                                ' When the status is non-blank, the AllowComplete flag of the
                                ' matching state row decides the result.
                                bComplete = CBool(dr.GetValue(1))
                            End If
                        End If

                    Else
                        bComplete = False
                    End If
                End If
            Catch e As Exception
                Throw New Exception(e.Message, e.InnerException)
            Finally
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not oConnection Is Nothing Then
                    oConnection.ReleaseObjects()
                    oConnection = Nothing
                End If
            End Try

            Return bComplete

        End Function
        ''' <summary>
        ''' Returns the ids from aList whose instance is not completed, or is completed but still
        ''' active. This is the opposite of the finished test used by IsPreviousStepsComplete. An
        ''' empty list returns an empty list without a query. Ids with no row are left out, and the
        ''' order follows the database, not aList.
        ''' </summary>
        Private Function getSkipStep(ByVal aList As ArrayList) As ArrayList
            Dim sSQL As New Text.StringBuilder
            Dim dr As IDataReader = Nothing
            Dim aStepList As New ArrayList
            Dim oConnection As DBAccess = Nothing
            Dim arrParameters As New ArrayList

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then ''normal
                    oConnection = New Albezo.CommonServices.DataAccess.DBAccess
                Else
                    oConnection = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                If aList.Count > 0 Then
                    sSQL.Append("Select ProcessStepInstanceId from WorkflowProcessStepInstance WHERE (Completed=0x0 or ( Completed=0x1 and Active=0x1 )) and ProcessStepInstanceId IN (")

                    sSQL.Append(CPProviderFactory.BuildParameters(aList) & ")")
                    arrParameters = CPProviderFactory.AppendParameters(aList, DbType.Guid, "")
                    dr = oConnection.ExecuteReader(sSQL.ToString(), arrParameters, CommandType.Text, _
                                                                 CommandBehavior.CloseConnection, iCommandTimeOut)
                    arrParameters.Clear()
                    While dr.Read()
                        aStepList.Add(dr.GetValue(0).ToString())
                    End While

                End If
            Catch e As Exception
                Throw e
            Finally
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not oConnection Is Nothing Then
                    oConnection.ReleaseObjects()
                    oConnection = Nothing
                End If

            End Try

            Return aStepList
        End Function

        ''' <summary>
        '''		Checks if the records are being changed in project module and cause
        '''     workflow cancel failure
        ''' </summary>
        ''' <returns></returns>
        ''' <history>
        '''     20090429 - GRB2009421-SCP#ALM - 5080 - It was decided that cancel workflow should not consider the condition
        '''     and can cancel the workflow irrespective of anyone in edit mode of the project module.
        '''     However, it will not stop the LAN users from editing the project module
        ''' </history>
        Private Function CheckRecordLock(ByVal sProcessStepInstanceId As String) As Boolean

            ' Counts locks on the entity of the process that owns the given step, limited to the
            ' listed record types and excluding locks whose lockedfrom is 'WFJ'. ISNULL makes a
            ' NULL lockedfrom count as a lock.
            Dim sSQL As String
            Dim oConnection As DBAccess = Nothing
            Dim arrParameters As New ArrayList
            Dim bLock As Boolean = False

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then ''normal
                    oConnection = New Albezo.CommonServices.DataAccess.DBAccess
                Else
                    oConnection = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                'GRB2009421-SCP#ALM - 5080
                sSQL = "SELECT COUNT(1)
                                FROM RecordLock r WITH (NOLOCK)
                                WHERE ISNULL(r.lockedfrom, '') <> 'WFJ'
	                                 AND r.RecordType IN ('PRJ', 'REQ', 'OPP', 'PRR')
                                      AND EXISTS
                                (
                                    SELECT 1
                                    FROM WorkflowProcessInstance wpi WITH (NOLOCK)
                                    WHERE r.RecordId= wpi.EntityId AND EXISTS
                                (
                                    SELECT 1 
                                    FROM WorkflowProcessStepInstance wpsi WITH (NOLOCK)
                                    WHERE wpsi.WFProcessId = wpi.WFProcessId AND wpsi.ProcessStepInstanceId = @ProcessStepInstanceId
                                )
                                )"

                ' This query uses the named marker @ProcessStepInstanceId instead of ?, so the
                ' parameter name must match it.
                arrParameters.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
                '' we convert the result from ExecuteScalar to an Int32 because we know that it will only return
                'an int. The return value SHOULD be an integer as it is a count of locked records
                If System.Convert.ToInt32(oConnection.ExecuteScalar(sSQL, arrParameters, CommandType.Text, iCommandTimeOut)) = 0 Then
                    bLock = False
                Else
                    bLock = True
                End If

            Catch e As Exception
                Throw New Exception(e.Message, e.InnerException)
            Finally
                If Not oConnection Is Nothing Then
                    oConnection.ReleaseObjects()
                    oConnection = Nothing
                End If
            End Try

            Return bLock

        End Function
#End Region


        Public Enum AncestorType
            COND_NONE = 0
            COND_INFINITELOOP = 1
            COND_HASANCESTOR = 2

        End Enum
        ''' <summary>
        ''' IsPreviousStepsComplete handles all four values. For UNKNOWN, it decides by the number
        ''' of remaining ids and the shape of the next step.
        ''' </summary>
        Public Enum JoinTypes
            OR_JOIN = 0
            AND_JOIN = 1
            VOTE_JOIN = 2
            UNKNOWN = 3
        End Enum
        '
        '' The split condition uses the 3 components to dynamically either
        '' evaluate a field code & value pair at save time as a list option,
        '' process current step status, or previous step status.  These 
        '' options are exclusive
        '
        Public Enum SplitConditions
            EqualTo = 1
            NotEqualTo = 2
            LikeCondition = 3
            LessThanEqualTo = 4
            LessThan = 5
            GreaterThanEqualTo = 6
            GreaterThan = 7
        End Enum

        Public Enum SplitTypes
            STOREPROCEDURE_SPLIT = 0
            AND_SPLIT = 1
            CURRENT_STEP_STATUS_SPLIT = 2
            PREVIOUS_STEP_STATUS_SPLIT = 3
        End Enum
    End Class

End Namespace
