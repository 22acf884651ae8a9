Option Strict Off

Imports System.Text
Imports System.Web
Imports System.Collections.Generic
Imports Albezo.Workflow.Shapes
Imports Albezo.Workflow.Log
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess.CPProviderFactory
Imports Albezo.CommonServices.Enumerations

Namespace Workflow.Instance
    ''' <summary>
    ''' Represents a process step instance.
    ''' </summary>
    ''' <remarks></remarks>
    Public Partial Class ProcessStep

        Private Const SYSTEM_ACTIONED_SHAPE_STATE As String = "STP"
        Private Const SYSTEM_ACTIONED_SHAPE_DECISION As String = "DEX"


        ''' <summary>
        ''' Stored as the resource id when the engine acts rather than a user: for auto-approved,
        ''' system-actioned and cancelled steps.
        ''' </summary>
        Private Const NULL_ID As String = "00000000-0000-0000-0000-000000000000"
        Private Const PARTICIPANT_TYPE_RESOURCE As String = "RES"
        Private Const PARTICIPANT_TYPE_ROLE As String = "UDR"
        Private Const PARTICIPANT_TYPE_UDF As String = "UDF"
        Private Const PARTICIPANT_TYPE_DSB As String = "DSB"
        Private Const MULTIPLE_RESOURCE As String = "MULTIPLE_RSR"

        Private structProcessStepInstance As ProcessStepInstance
        Private asDescendantsStep As ArrayList
        ''' <summary>
        ''' GetDescendants adds leftover step ids here only when this list is not Nothing.
        ''' </summary>
        Private asSkippedSteps As ArrayList
        Private oCurrentShape As ShapeBase


        ''' <summary>
        ''' Holds a value only while the three-argument Process call is running; otherwise it is
        ''' Nothing.
        ''' </summary>
        Private hashStepInstanceId As Hashtable

        ''' <summary>
        ''' The data methods pick their connection from sConnString. When it is empty, they use the
        ''' DBAccess default constructor.
        ''' </summary>
        Public sConnString As String = String.Empty
        Public sProviderString As String = "SqlClient"

        Dim obBusinessBase As New Core.BusinessBase
        ''' <summary>
        ''' Each ProcessStep creates its own BusinessBase only to read the command timeout that the
        ''' queries use.
        ''' </summary>
        Public iCommandTimeOut As Integer = obBusinessBase.CommandTimeout

        Private sConnectionString As String
        Private asConnectedSteps As ArrayList
        Private asPathTargetNode As ArrayList

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Class constructor to initialize the internal objects.
        ''' </summary>        
        ''' <param name="sStepInstanceId">process step instance id (GUID)</param>
        ''' <param name="ConnString"></param>
        ''' <param name="sProvider"></param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Sub New(ByVal sStepInstanceId As String, Optional ByVal ConnString As String = "", Optional ByVal sProvider As String = "SqlClient")
            ' sProvider is taken only when a connection string is passed. Otherwise
            ' sProviderString keeps "SqlClient".
            If ConnString = String.Empty Then
                sConnectionString = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")
            Else
                sConnectionString = ConnString
                sProviderString = sProvider
            End If

            ClearStruct_ProcessStepInstance()
            structProcessStepInstance.StepId = sStepInstanceId
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Sends the e-mail for the specified process step instance
        ''' </summary>
        ''' <param name="oToken"></param>
        ''' <param name="sProcessStepInstanceId">process step instance id (GUID)</param>
        ''' <param name="strType"></param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Sub SendEmail(ByVal oToken As Core.SecurityToken, ByVal sProcessStepInstanceId As String, Optional ByVal strType As String = "")
            If oToken Is Nothing Then
                Throw New ArgumentException
            End If

            structProcessStepInstance.ResourceId = oToken.ResourceId
            '' Send the e-mail for the step
            Try
                WFSendEmail(sProcessStepInstanceId, strType)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' 
        ''' <summary>
        ''' Execute the provided query to retrieve the DSB
        ''' </summary>
        ''' <param name="sStepInstanceId">ID of step</param>
        ''' <param name="sQuery">Query to be executed</param>
        ''' <returns></returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------

        Public Function GetSystemDefinedResource(ByVal oToken As Core.SecurityToken, ByVal sStepInstanceId As String, ByVal sQuery As String) As String

            If oToken Is Nothing Then
                Throw New ArgumentException
            End If

            Try
                Return GetSDRValue(sStepInstanceId, sQuery)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Performs the processing of process step and mark it complete.  Once marked complete, the 
        ''' step will activate the descendant steps of same process instance.
        ''' </summary>
        ''' <param name="oShape">Contains the connected shapes to activate when the step is marked complete</param>
        ''' <remarks>
        ''' Activate the from and to step process step instance record based upon the Workflow.process step
        ''' transition records for the process step being processed.  For example, given the flow
        ''' of steps A->B->C->D.
        ''' 
        ''' Step B's trasition data:
        ''' Process step FromId: B, ToId: C
        ''' 
        ''' If user run the Step B to 'Complete'
        ''' 1. Activate process step C, Active=1 in the Workflow.ProcessStepInstance table.
        ''' 2. the _active field of .Net Process Instance class is set to false.
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Sub Process(ByVal oToken As Core.SecurityToken, ByVal oShape As ShapeBase)
            Dim logitem As New Log.LogItem
            Dim objEntry As New Log.Entry
            If oToken Is Nothing Then
                Throw New ArgumentException
            End If

            '' Assign resource ID based on auto-approval, system actioned or user actioned
            If oShape.IsAutoApprove Then
                '''user-actioned shapes, engine auto-approving this step
                structProcessStepInstance.ResourceId = NULL_ID
            ElseIf oShape.ShapeActionType = ShapeBase.ShapeType.SYSTEM_ACTIONED Then
                '''system-actioned shapes
                structProcessStepInstance.ResourceId = NULL_ID
            Else
                '''user-actioned shapes, user (process engine) is the approver
                structProcessStepInstance.ResourceId = oToken.ResourceId
            End If

            Try
                Me.oCurrentShape = oShape

                '' Mark process step complete in WFProcessStepInstance table; this step will activate all of the connected step upon marking this step complete
                If (Me.WFIsStepActive(structProcessStepInstance.StepId) And Me.CheckRecordLock(structProcessStepInstance.StepId) = False AndAlso Me.Complete()) Then
                    Me.WFSetActive(oToken)
                End If
                ' Runs whether or not the step was completed.
                Me.ClearStruct_ProcessStepInstance()

            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Unlike the two-argument overload, this one does not check that the step is active and
        ''' unlocked before calling Complete.
        ''' </summary>
        Public Sub Process(ByVal oToken As Core.SecurityToken, ByVal oShape As ShapeBase, ByVal hashStepId As Hashtable)

            Dim logitem As New Log.LogItem
            Dim objEntry As New Log.Entry
            If oToken Is Nothing Then
                Throw New ArgumentException
            End If


            ' Auto-approval is checked first, so an auto-approved shape gets NULL_ID whatever its
            ' action type.
            If oShape.IsAutoApprove Then
                '''user-actioned shapes, engine auto-approving this step
                structProcessStepInstance.ResourceId = NULL_ID
            ElseIf oShape.ShapeActionType = ShapeBase.ShapeType.SYSTEM_ACTIONED Then
                '''system-actioned shapes
                structProcessStepInstance.ResourceId = NULL_ID
            Else
                '''user-actioned shapes, user (process engine) is the approver
                structProcessStepInstance.ResourceId = oToken.ResourceId
            End If
            Try
                Me.oCurrentShape = oShape
                If Me.Complete() Then
                    ' hashStepInstanceId is available only to this WFSetActive call. The Finally
                    ' block resets it, so later calls never see an old table.
                    Me.hashStepInstanceId = hashStepId
                    Me.WFSetActive(oToken)
                End If

                Me.ClearStruct_ProcessStepInstance()
            Catch ex As Exception
                Throw ex
            Finally
                hashStepInstanceId = Nothing
            End Try
        End Sub
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Marks all the process steps complete for specified process instance
        ''' </summary>
        ''' <param name="oToken"></param>
        ''' <param name="sProcessInstanceId">process instance id (GUID)</param>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Public Sub MarkAllComplete(ByVal oToken As Core.SecurityToken,
                             ByVal sProcessInstanceId As String)
            If oToken Is Nothing Then
                Throw New ArgumentException
            End If

            structProcessStepInstance.ResourceId = oToken.ResourceId
            '' Mark all process steps complete
            Try
                structProcessStepInstance.ProcessInstanceId = sProcessInstanceId
                WFMarkAllComplete()
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Marks all the steps status as SKIPPED for those port of the process instance has not been activated
        ''' </summary>
        ''' <param name="sProcessInstanceId">process instance id (GUID)</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Sub SkipRemainingSteps(ByVal oToken As Core.SecurityToken, ByVal sProcessInstanceId As String)
            If oToken Is Nothing Then
                Throw New ArgumentException
            End If
            '' Mark remaining process steps skipped
            Try
                ' ResourceId is left as it is here. The skip log entries are written with oToken.
                structProcessStepInstance.ProcessInstanceId = sProcessInstanceId
                WFSkipRemainingSteps(oToken)
            Catch ex As Exception
                Throw ex
            End Try

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Marks the step status  
        ''' </summary>
        ''' <param name="sProcessStepInstanceId">process step instance id (GUID)</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Sub StatusStep(ByVal oToken As Core.SecurityToken, ByVal sProcessStepInstanceId As String)
            If oToken Is Nothing Then
                Throw New ArgumentException
            End If

            '' Mark remaining process steps skipped
            Try

                WFStatusStep(sProcessStepInstanceId)
                ' WFSkipRemainingSteps works on structProcessStepInstance.ProcessInstanceId, so
                ' that field must already hold the process instance id.
                WFSkipRemainingSteps(oToken)
            Catch ex As Exception
                Throw ex
            End Try

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Cancels all Process Step instance in Workflow.ProcessStepInstance table.
        ''' </summary>
        ''' <param name="sProcessInstanceId">Process instance id of workflow to be cancelled</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Sub CancelSteps(ByVal oToken As Core.SecurityToken, ByVal sProcessInstanceId As String)
            If oToken Is Nothing Then
                Throw New ArgumentException
            End If

            '' Mark all the process step record to cancel 
            Try
                structProcessStepInstance.ProcessInstanceId = sProcessInstanceId
                ' Cancellation is recorded under NULL_ID, not under the calling user's resource
                ' id.
                structProcessStepInstance.ResourceId = NULL_ID
                WFCancelSteps()
            Catch ex As Exception
                Throw ex
            End Try

        End Sub
        Public Function IsStepActive(ByVal oToken As Core.SecurityToken, ByVal sStepInstanceId As String) As Boolean
            If oToken Is Nothing Then
                Throw New ArgumentException
            End If
            Try
                Return IsStepActive(sStepInstanceId)
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        Public Function CheckLock(ByVal oToken As Core.SecurityToken, ByVal sProcessStepInstanceId As String) As Boolean
            If oToken Is Nothing Then
                Throw New ArgumentException
            End If
            Try
                Return CheckRecordLock(sProcessStepInstanceId)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Necessary to reset default participant that defined in the process designer.  This can 
        ''' be stored default resource id, unique defined role id or unique defined user field.
        ''' </summary>
        ''' <param name="sProcessStepInstanceId">process step instance id (GUID)</param>
        ''' <remarks>
        ''' Take necessary to reset default participant that defined in the process designer.
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Sub ResetParticipant(ByVal sProcessStepInstanceId As String)
            Dim sbQuery As StringBuilder = New StringBuilder()
            Dim objDB As DataAccess.DBAccess = Nothing
            Dim arParameters As ArrayList = New ArrayList()

            Try
                If (String.Compare(sConnString, String.Empty) = 0) Then
                    objDB = New DataAccess.DBAccess()
                Else
                    objDB = New DataAccess.DBAccess(sConnString, sProviderString)
                End If

                With sbQuery
                    ' Three statements run as one batch. The first two copy the designer's
                    ' participant back onto the step and its escalation instances, but only where
                    ' the definition's participant type is SDR, UDR or UDF. Other participant
                    ' types keep their current values.
                    .Append("UPDATE WorkflowProcessStepInstance  ")
                    .Append("SET ParticipantType=wps.ParticipantType, ParticipantId=wps.ParticipantId, ParticipantCode=wps.ParticipantCode ")
                    .Append("FROM WorkflowProcessStepInstance wpsi ")
                    .Append("JOIN WorkflowProcessStep wps ON wpsi.ProcessStepId=wps.ProcessStepId and wpsi.ProcessStepInstanceId=@ProcessStepInstanceId ")
                    .Append("WHERE ProcessStepInstanceId=@ProcessStepInstanceId and wps.ParticipantType IN ('SDR','UDR','UDF') ")

                    .Append("UPDATE WorkflowEscalationInstance ")
                    .Append("SET ParticipantType=wpe.ParticipantType, ParticipantId=wpe.ParticipantId, ParticipantCode=wpe.ParticipantCode, Completed=0 ")
                    .Append("FROM WorkflowEscalationInstance wei ")
                    .Append("JOIN WorkflowProcessEscalation wpe ON wpe.EscalationId=wei.EscalationId and wei.ProcessStepInstanceId=@ProcessStepInstanceId ")
                    .Append("WHERE ProcessStepInstanceId=@ProcessStepInstanceId and wpe.ParticipantType IN ('SDR','UDR','UDF') ")

                    ' This last statement reopens every escalation of the step, whatever its
                    ' participant type.
                    .Append("UPDATE WorkflowEscalationInstance ")
                    .Append("SET    Completed = 0 ")
                    .Append("FROM   WorkflowEscalationInstance ")
                    .Append("WHERE  ProcessStepInstanceId = @ProcessStepInstanceId")
                End With

                arParameters.Add(New DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
                objDB.ExecuteNonQuery(sbQuery.ToString, arParameters, CommandType.Text, iCommandTimeOut)

                arParameters.Clear()

            Catch ex As Exception
                ' Callers receive a plain Exception carrying the original message. The original
                ' exception type is not kept.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If (Not objDB Is Nothing) Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the list of process step instance have not been activated and status equals to blank
        ''' </summary>
        ''' <param name="sProcessStepInstanceId">current process step instance id</param>
        ''' <remarks>
        ''' If the current stepInstance is skipped, reverse the above status back to blank
        ''' for those process step instance not activated;
        ''' Also, turn all descendants process step complete flag to false, only if the process step instance 
        ''' status is blank.  If status set to something other than blank it means, it has been executed
        ''' in the engine (! means not equal)
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Sub MarkDescendantsNotComplete(ByVal sProcessStepInstanceId As String)
            Dim sbQuery As StringBuilder = New StringBuilder
            Dim objReader As IDataReader = Nothing
            Dim objDB As DataAccess.DBAccess = Nothing
            Dim arParam As ArrayList = New ArrayList

            Try
                If (String.Compare(sConnString, String.Empty) = 0) Then
                    objDB = New DataAccess.DBAccess()
                Else
                    objDB = New DataAccess.DBAccess(sConnString, sProviderString)
                End If

                ' Only direct successors that are completed, have a non-blank status and are
                ' inactive are picked up. A successor that is still active, or has never run, ends
                ' the walk along that path.
                sbQuery.Append("SELECT wsti.ToStepId, wpsi.Active FROM WorkflowStepTransitionInstance wsti  WITH (NOLOCK) ")
                sbQuery.Append("JOIN WorkflowProcessStepInstance wpsi  WITH (NOLOCK) ON wpsi.ProcessStepInstanceId=wsti.ToStepId and ")
                sbQuery.Append("wpsi.Completed=1 and StepStatus!='' and Active=0 WHERE FromStepId=?")

                arParam.Add(New DataAccess.CPDBParameter("@FromStepId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
                objReader = objDB.ExecuteReader(sbQuery.ToString(), arParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                arParam.Clear()

                ' Each successor is reset to Completed=0 before recursing into it. If the flow
                ' loops back to that step, the next query no longer matches its row, so the
                ' recursion stops.
                While objReader.Read()
                    MarkStepAsNotComplete(objReader.GetValue(0).ToString())
                    MarkDescendantsNotComplete(objReader.GetValue(0).ToString())
                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If

                If Not objDB Is Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If

            End Try

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Marks the Completed flag to false when the step has worked on.  In other words,
        ''' this will allows the descendants processed again.
        ''' </summary>
        ''' <param name="sProcessStepInstanceId">current process step instance id</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Sub MarkStepAsNotComplete(ByVal sProcessStepInstanceId As String)
            Dim sbQuery As String = String.Empty
            Dim objDB As DataAccess.DBAccess = Nothing
            Dim arParam As ArrayList = New ArrayList

            Try
                If (String.Compare(sConnString, String.Empty) = 0) Then
                    objDB = New DataAccess.DBAccess()
                Else
                    objDB = New DataAccess.DBAccess(sConnString, sProviderString)
                End If

                ' Clearing StoredProcedureResult together with Completed lets the step run again
                ' without an old result.
                sbQuery = "UPDATE WorkflowProcessStepInstance SET Completed=0, StoredProcedureResult='' WHERE ProcessStepInstanceId=?"

                arParam.Add(New DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
                objDB.ExecuteNonQuery(sbQuery.ToString(), arParam, CommandType.Text, iCommandTimeOut)
                arParam.Clear()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDB Is Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the descendant process step instance records for the current process step instance id.
        ''' </summary>
        ''' <param name="sProcessStepInstanceId">current process step instance id</param>
        ''' <remarks>
        ''' ProcessStepId
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Sub GetDescendants(ByVal sProcessStepInstanceId As String)
            Dim sbQuery As StringBuilder = New StringBuilder

            Dim dsIn As DataSet = New DataSet
            Dim drIn As DataRow
            Dim iCount As Integer = 0
            Dim eParentStep, prevAncestorType As AncestorType
            Dim arPreParentSteps As ArrayList = New ArrayList
            Dim objDB As DataAccess.DBAccess = Nothing
            Dim arParam As ArrayList = New ArrayList
            Try
                If (String.Compare(sConnString, String.Empty) = 0) Then
                    objDB = New DataAccess.DBAccess()
                Else
                    objDB = New DataAccess.DBAccess(sConnString, sProviderString)
                End If


                ' The query needs at least one id in its IN list. With none, the parent walk is
                ' skipped and only the ancestor check below runs.
                If structProcessStepInstance.RemainingStepIds.Count > 0 Then
                    sbQuery.Append("SELECT wsti.FromStepId, wsti.ToStepId, wpsi.Active, wpsi.Completed FROM WorkflowStepTransitionInstance wsti  WITH (NOLOCK) ")
                    sbQuery.Append("JOIN WorkflowProcessStepInstance wpsi  WITH (NOLOCK)" & vbTab & "ON  wpsi.ProcessStepInstanceId=wsti.FromStepId WHERE wsti.ToStepId IN (")
                    sbQuery.Append(BuildParameters(structProcessStepInstance.RemainingStepIds) + ")")
                    arParam = AppendParameters(structProcessStepInstance.RemainingStepIds, DbType.Guid, "")

                    '* Get all the processed parent step in a temp arraylist.
                    dsIn = objDB.ExecuteDataSet(sbQuery.ToString(), arParam, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                    arParam.Clear()
                    arPreParentSteps.AddRange(structProcessStepInstance.RemainingStepIds)
                    For Each drIn In dsIn.Tables(0).Rows
                        ' A transition coming straight from the current step means its target is
                        ' reached from here, so the target is no longer a remaining step.
                        If String.Compare(sProcessStepInstanceId, drIn(0).ToString()) = 0 Then
                            If String.Compare(sProcessStepInstanceId, drIn(0).ToString()) = 0 Then
                                structProcessStepInstance.RemainingStepIds.Remove(drIn(1).ToString())
                            End If
                        ElseIf Not CBool(drIn("Completed")) Or (CBool(drIn("Completed")) And CBool(drIn("Active"))) Then
                            structProcessStepInstance.RemainingStepIds.Add(drIn(0).ToString())
                            arPreParentSteps.Add(drIn(0).ToString())

                            eParentStep = GetDescendants(sProcessStepInstanceId, drIn(0).ToString(), arPreParentSteps)

                            ' Once any ancestor walk reports COND_INFINITELOOP, prevAncestorType
                            ' keeps that value. Every later parent row then also has its from and
                            ' to steps removed from RemainingStepIds.
                            If prevAncestorType <> AncestorType.COND_INFINITELOOP Then
                                prevAncestorType = eParentStep
                            End If

                            If prevAncestorType = AncestorType.COND_INFINITELOOP Then
                                structProcessStepInstance.RemainingStepIds.Remove(drIn(0).ToString())
                                structProcessStepInstance.RemainingStepIds.Remove(drIn(1).ToString())
                            End If
                        End If
                    Next
                End If


                arPreParentSteps = New ArrayList()
                asConnectedSteps = New ArrayList()
                asPathTargetNode = New ArrayList()

                '* Check to make sure the remaining is an ancestors of the processid

                For iCount = 0 To Me.structProcessStepInstance.RemainingStepIds.Count - 1
                    If Me.IsAncestor(sProcessStepInstanceId, structProcessStepInstance.RemainingStepIds(iCount), New ArrayList()) Then
                        arPreParentSteps.Add(structProcessStepInstance.RemainingStepIds(iCount))
                    End If
                    ' asConnectedSteps is cleared after every check, so nothing gathered for one
                    ' remaining step carries into the next.
                    asConnectedSteps.Clear()
                Next

                asConnectedSteps.Clear()
                asPathTargetNode.Clear()

                ' Ancestors are collected first and removed afterwards, so RemainingStepIds is not
                ' changed while iCount indexes it.
                If arPreParentSteps.Count > 0 Then
                    For iCount = 0 To arPreParentSteps.Count - 1
                        '* Don't have to check;
                        structProcessStepInstance.RemainingStepIds.Remove(arPreParentSteps(iCount))
                    Next
                End If

                ' What is left are remaining steps that are not ancestors of the current step.
                ' They are recorded only when asSkippedSteps has been created beforehand;
                ' otherwise they are dropped.
                If Not asSkippedSteps Is Nothing Then
                    asSkippedSteps.AddRange(structProcessStepInstance.RemainingStepIds)
                End If

                asDescendantsStep = Nothing

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not dsIn Is Nothing Then
                    dsIn.Clear()
                    dsIn.Dispose()
                    dsIn = Nothing
                End If
                If Not objDB Is Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If

            End Try

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Updates the step status in WorkFlow.ProcessStepInstance table.
        ''' </summary>
        ''' <param name="sProcessStepInstanceId">Process step instance id of workflow to be assessed</param>
        ''' <remarks>
        ''' This procedure will get triggered if user click the 'status' button in the workflow designer.
        ''' The default type is hard coded to "Completed" if there is any error executing the saved default
        ''' step status, unselected, value in the Workflow.ProcessStep.  This is also handling the
        ''' case where the step instance status is being updated through the 'update Complete to Current 
        ''' stage'.
        ''' If there is any error on updating the Status will be throw back to the workflow driving program
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Sub WFStatusStep(ByVal sProcessStepInstanceId As String)
            Dim sbQuery As StringBuilder = New StringBuilder
            Dim objDB As DataAccess.DBAccess = Nothing
            Dim arParameters As ArrayList = New ArrayList
            Try
                If (String.Compare(sConnString, String.Empty) = 0) Then
                    objDB = New DataAccess.DBAccess()
                Else
                    objDB = New DataAccess.DBAccess(sConnString, sProviderString)
                End If

                ' Because of the StepStatus='' condition, a status that is already set is never
                ' overwritten. Calling this again after a status is set changes nothing.
                sbQuery.Append("UPDATE WorkflowProcessStepInstance SET StepStatus=?, UpdatedBy=?, UpdatedOn=GetDate() WHERE StepStatus='' ")
                sbQuery.Append("and ProcessStepInstanceId=?")

                ' The default status is read before the update runs. UpdatedBy is recorded as
                ' Guid.Empty, not as the calling user.
                arParameters.Add(New DataAccess.CPDBParameter("@StepStatus", DbType.String, Me.GetStepDefaultStatus(sProcessStepInstanceId)))
                arParameters.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, Guid.Empty))
                arParameters.Add(New DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))

                objDB.ExecuteNonQuery(sbQuery.ToString(), arParameters, CommandType.Text, iCommandTimeOut)
                arParameters.Clear()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDB Is Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
            End Try

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Marks the remaining process steps skipped for specified process instance
        ''' </summary>
        ''' <param name="oToken">Current user info</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Sub WFSkipRemainingSteps(ByVal oToken As Core.SecurityToken)
            Dim sbQuery As StringBuilder = New StringBuilder
            Dim objReader As IDataReader = Nothing
            Dim objProcessLog As ProcessInstance.ProcessLog = Nothing
            Dim arSubIn As ArrayList
            Dim objDB As DataAccess.DBAccess = Nothing
            Dim objDBTemp As DataAccess.DBAccess = Nothing
            Dim arParameters As ArrayList = New ArrayList

            Try
                If (String.Compare(sConnString, String.Empty) = 0) Then
                    objDB = New DataAccess.DBAccess()
                Else
                    objDB = New DataAccess.DBAccess(sConnString, sProviderString)
                End If

                If (sConnString = String.Empty) Then
                    objProcessLog = New ProcessInstance.ProcessLog
                Else
                    objProcessLog = New ProcessInstance.ProcessLog(sConnString, sProviderString)
                End If

                ' First pass: steps that were never activated, never completed and have no status
                ' yet become SKP in one statement. StepType 'STP' (the SYSTEM_ACTIONED_SHAPE_STATE
                ' value) is excluded here and in the query below. Steps skipped in this pass get
                ' no skip log entry.
                sbQuery.Append("UPDATE WorkflowProcessStepInstance SET StepStatus='SKP', UpdatedOn=GetDate() WHERE WFProcessId=? ")
                sbQuery.Append("and Active=0 and Completed=0 and StepStatus='' and StepType!='STP'")

                arParameters.Add(New DataAccess.CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(structProcessStepInstance.ProcessInstanceId)))

                objDB.ExecuteNonQuery(sbQuery.ToString(), arParameters, CommandType.Text, iCommandTimeOut)
                arParameters.Clear()


                ' Empties the builder so the next statement starts from nothing.
                sbQuery.Replace(sbQuery.ToString(), String.Empty)
                ' Second pass: steps that are still active are skipped one at a time, so each can
                ' get its own log entry. The update sets only StepStatus and leaves Active
                ' unchanged.
                sbQuery.Append("SELECT ProcessStepInstanceId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE  Active=1 and StepType!='STP' and WFProcessId=?")

                '*** Get the WF step that active

                arParameters.Add(New DataAccess.CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(structProcessStepInstance.ProcessInstanceId)))


                objReader = objDB.ExecuteReader(sbQuery.ToString(), arParameters, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                arParameters.Clear()


                If (String.Compare(sConnString, String.Empty) = 0) Then
                    objDBTemp = New DataAccess.DBAccess()

                Else
                    objDBTemp = New DataAccess.DBAccess(sConnString, sProviderString)
                End If

                ' Each active step is updated through objDBTemp because objReader keeps objDB's
                ' connection busy until the loop ends. A second command on that connection would
                ' fail while the reader is open.
                While objReader.Read()
                    ' Rows holding NULL_ID are ignored. The comparison is case-insensitive.
                    If String.Compare(objReader.GetValue(0).ToString(), NULL_ID, True) <> 0 Then

                        sbQuery.Replace(sbQuery.ToString(), String.Empty)
                        sbQuery.Append("UPDATE WorkflowProcessStepInstance SET StepStatus='SKP', UpdatedOn=GetDate() WHERE ProcessStepInstanceId=?")

                        arParameters.Add(New DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, objReader.GetValue(0)))


                        Dim iResult As Integer = objDBTemp.ExecuteNonQuery(sbQuery.ToString(), arParameters, CommandType.Text, iCommandTimeOut)
                        arParameters.Clear()

                        ' A skip log entry is written only when the update actually changed a row.
                        If iResult > 0 Then

                            arSubIn = New ArrayList
                            arSubIn.Add(objReader.GetValue(0).ToString())

                            objProcessLog.WFCreateSetSkipLog(oToken, arSubIn)

                        End If
                    End If

                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If

                If Not objDB Is Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If

                If Not objDBTemp Is Nothing Then
                    objDBTemp.ReleaseObjects()
                    objDBTemp = Nothing
                End If

            End Try
        End Sub


        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Cancels all Process Step instance in Workflow.ProcessStepInstance table.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Sub WFCancelSteps()
            Dim arIds As ArrayList = New ArrayList
            Dim sbQuery As StringBuilder = New StringBuilder
            Dim logitem As New Log.LogItem
            Dim objProcessLog As ProcessInstance.ProcessLog = Nothing
            Dim objDBTemp As DataAccess.DBAccess = Nothing
            Dim arParameters As ArrayList = New ArrayList

            Try
                If (String.Compare(sConnString, String.Empty) = 0) Then
                    objDBTemp = New DataAccess.DBAccess()

                Else
                    objDBTemp = New DataAccess.DBAccess(sConnString, sProviderString)
                End If

                If (sConnString = String.Empty) Then
                    objProcessLog = New ProcessInstance.ProcessLog
                Else
                    objProcessLog = New ProcessInstance.ProcessLog(sConnString, sProviderString)
                End If

                arIds = GetInCompleteSteps(structProcessStepInstance.ProcessInstanceId)

                ' Cancel logging and the step update happen only when there are incomplete steps.
                ' The process instance below is marked completed in either case.
                If arIds.Count > 0 Then
                    ' The process-level cancel log entry is written before the steps are updated.
                    ' The per-step cancel log follows afterwards, using the same ids.
                    objProcessLog.WFCreateSetCancelProcessDefLog(structProcessStepInstance.ResourceId, structProcessStepInstance.ProcessInstanceId)

                    With sbQuery
                        .Append(" UPDATE WorkflowProcessStepInstance ")
                        ' Cancelled steps are also marked Completed=1 and inactive, which keeps
                        ' them out of the skip statements that require Completed=0 or Active=1.
                        .Append(" SET Active = 0, Completed = 1, StepStatus = 'CAN', UpdatedBy = ?, UpdatedOn = GetDate() ")
                        .Append(" WHERE ProcessStepInstanceId IN(" + BuildParameters(arIds) + ")")
                    End With

                    ' UpdatedBy is added before the id list so the parameters follow the order of
                    ' the placeholders in the text.
                    arParameters.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structProcessStepInstance.ResourceId)))

                    arParameters.AddRange(AppendParameters(arIds, DbType.Guid, ""))

                    objDBTemp.ExecuteNonQuery(sbQuery.ToString(), arParameters, CommandType.Text, iCommandTimeOut)

                    arParameters.Clear()

                    objProcessLog.WFCreateSetCancelLog(structProcessStepInstance.ResourceId, arIds)
                End If

                sbQuery = New StringBuilder
                With sbQuery
                    .Append(" UPDATE WorkflowProcessInstance  ")
                    .Append(" SET completed = 1  ")
                    .Append(" WHERE wfprocessid = ? ")
                End With

                arParameters.Add(New DataAccess.CPDBParameter("@wfprocessid", DbType.Guid, Utility.GetGUID(structProcessStepInstance.ProcessInstanceId)))

                objDBTemp.ExecuteNonQuery(sbQuery.ToString(), arParameters, CommandType.Text, iCommandTimeOut)

                arParameters.Clear()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not objDBTemp Is Nothing Then
                    objDBTemp.ReleaseObjects()
                    objDBTemp = Nothing
                End If

            End Try
        End Sub

    End Class

End Namespace
