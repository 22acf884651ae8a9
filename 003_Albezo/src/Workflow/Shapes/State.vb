' Moves a workflow-tracked business record into a new state code and does the bookkeeping that
' goes with it. Process is driven by a step instance: it either handles the process's first step
' by setting its desired state, or writes the step's code into the entity's workflow column, logs
' history, closes the remaining steps and runs auto-transition configuration. GotoState is driven
' by a state definition and a target state step instead. Both paths first fill the shared
' structProcessInstance through a PopulateProcessInstanceInfo overload, and the update, status,
' queue and auto-transition helpers all read it, so it must be populated before them.
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices
Imports Albezo.Workflow.Instance
Imports Albezo.Workflow.Filters
Imports System.Text
Imports Albezo.Workflow.Log
Imports System

Namespace Workflow.Shapes
    Public Class State
        Inherits Albezo.Workflow.Shapes.ShapeBase

#Region " Fields "

        ''' <summary>
        ''' Resolved context for one state change: the step instance, the entity name and row id,
        ''' the workflow column and the code written into it, and the table and key column that
        ''' address the row. The PopulateProcessInstanceInfo overloads fill it and the update and
        ''' follow-up helpers read it.
        ''' </summary>
        Private Structure ProcessInstanceInfo

            Public StepInstanceId As String
            Public Entity As String
            Public EntityId As String
            ''' <summary>
            ''' Column name taken from CPMetadata.ColumnName; it is concatenated into the SQL text
            ''' rather than bound as a parameter.
            ''' </summary>
            Public WFfield As String
            ''' <summary>
            ''' Code written into WFfield and passed to the history logs; on the Process path it is
            ''' the step instance's own Code, on the GotoState path the target WorkflowStateStep
            ''' Code.
            ''' </summary>
            Public WFfieldCode As String
            ''' <summary>
            ''' Table name from CPMetadata.TableName; UpdateState(oToken) compares it to decide
            ''' whether FromUI is also set.
            ''' </summary>
            Public EntityTable As String
            ''' <summary>
            ''' Key column from WorkflowEntity.SearchId, with trailing whitespace trimmed before it
            ''' goes into a WHERE clause.
            ''' </summary>
            Public EntityTableKey As String

        End Structure

        ''' <summary>
        ''' Resource id of the calling token, reset on every Process or GotoState call and written
        ''' as UpdatedBy and into resource request history.
        ''' </summary>
        Private sResourceId As String = String.Empty
        Private structProcessInstance As ProcessInstanceInfo
        ''' <summary>
        ''' Created anew in each Process or GotoState call, with the default constructor when
        ''' ConnString is empty.
        ''' </summary>
        Private oProcessLog As ProcessInstance.ProcessLog = Nothing
        ''' <summary>
        ''' Process reads the step's log details through this; its connection settings are copied
        ''' from the shape only when ConnString is set.
        ''' </summary>
        Private oEntry As Entry = New Entry()

#End Region

#Region " Constructors "

        Public Sub New()

            ' IsEndStep is True for every State instance, and the shape needs no user action.
            Me.ShapeActionType = ShapeType.SYSTEM_ACTIONED
            Me.ShapeDescription = Shape.State
            Me.IsEndStep = True

        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Handles a State step instance. The first step of a process only sets the desired state
        ''' and runs the step; any later step writes the step's code into the entity, and only when
        ''' that update touches a row does it log, close the process's other steps and run
        ''' auto-transition. hashStepId, when given, is passed through unchanged to
        ''' ProcessStep.Process.
        ''' </summary>
        Public Overrides Sub Process(ByVal oToken As Core.SecurityToken, ByVal sStepInstanceId As String, Optional ByVal hashStepId As Hashtable = Nothing)

            Dim oProcessStep As ProcessStep = New ProcessStep(sStepInstanceId, ConnString, sProviderString)
            Dim oEntryInfo As Entry.EntryInfo = New Entry.EntryInfo
            Dim oDialogs As Dialogs = New Dialogs(ConnString, sProviderString)

            ' The token check comes after the helper objects are built but before any database
            ' work.
            If (oToken Is Nothing) Then
                Throw New ArgumentException
            End If

            Try

                ' StepInstanceId must be stored first, because PopulateProcessInstanceInfo() reads
                ' it to find the process instance.
                Me.structProcessInstance.StepInstanceId = sStepInstanceId
                Me.sResourceId = oToken.ResourceId

                ' With no connection string the log uses its default constructor; otherwise the
                ' connection settings are also copied onto the step and entry helpers.
                If (ConnString = String.Empty) Then
                    Me.oProcessLog = New ProcessInstance.ProcessLog
                Else
                    Me.oProcessLog = New ProcessInstance.ProcessLog(ConnString, sProviderString)
                    oProcessStep.sConnString = ConnString
                    oProcessStep.sProviderString = sProviderString
                    Me.oEntry.sConnString = ConnString
                    Me.oEntry.sProviderString = sProviderString
                End If

                ' On the first step the entity's workflow column is not written; the desired state
                ' comes from the definition's transition instead.
                If IsFirstStep(sStepInstanceId) Then

                    ' Runs before the step is processed, so DesiredState is already set on the
                    ' process instance when ProcessStep.Process is called.
                    UpdateDesiredState(sStepInstanceId)
                    If hashStepId Is Nothing Then
                        oProcessStep.Process(oToken, Me)
                    Else
                        oProcessStep.Process(oToken, Me, hashStepId)
                    End If
                    ' Populated after processing only to obtain EntityId, which selects the
                    ' workflow trigger rows to delete.
                    Me.PopulateProcessInstanceInfo()
                    oDialogs.DeleteRecordsFromWorkflowTrigger(oToken, Me.structProcessInstance.EntityId)

                Else

                    ' UpdateState also fills structProcessInstance; when it returns False because
                    ' no row matched, nothing else in this branch runs.
                    If Me.UpdateState(oToken) Then

                        If hashStepId Is Nothing Then
                            oProcessStep.Process(oToken, Me)
                        Else
                            oProcessStep.Process(oToken, Me, hashStepId)
                        End If

                        ' The log details supply the start time and the entity name that chooses
                        ' the history log below.
                        oEntryInfo = oEntry.GetLogDetailInfo(sStepInstanceId)

                        Me.oProcessLog.StartTime = oEntryInfo.StepStartTime
                        ' Logs the code resolved by UpdateState, the same value just written to
                        ' the entity row.
                        Me.oProcessLog.WFCreateStateStepLog(oToken, Me.structProcessInstance.StepInstanceId, Me.structProcessInstance.WFfieldCode)

                        ' Entity names are compared in upper case, so any casing of Request takes
                        ' this branch; entities other than the three listed get no entity-specific
                        ' history.
                        If oEntryInfo.Entity.ToUpper = "REQUEST" Then

                            ' Or evaluates both operands, so both status queries run; a match on
                            ' either code clears the request's resource and queue.
                            If Me.CheckRequestStatus("CLO") Or CheckRequestStatus("CAN") Then
                                ClearResourceQueueAssignment()
                            End If

                            Me.oProcessLog.WFCreateRequestHistoryLog(oToken, oEntryInfo, Me.structProcessInstance.WFfieldCode, "")

                        ElseIf oEntryInfo.Entity.ToUpper = "OPPORTUNITY" Then
                            ' Called only after the entity row has been updated, so the status
                            ' lookup sees the row as it now stands.
                            SetProbability(oEntryInfo.EntityID)
                            Me.oProcessLog.WFCreateOpportunityHistoryLog(oToken, oEntryInfo, Me.structProcessInstance.WFfieldCode)
                        ElseIf oEntryInfo.Entity.ToUpper = "RESOURCEREQUEST" Then
                            Me.oProcessLog.WFCreateResourceRequestHistoryLog(oToken, oEntryInfo.EntityID, Me.sResourceId, Me.structProcessInstance.WFfieldCode)
                        End If

                        ' Each call resolves the process instance id afresh from the step
                        ' instance; remaining steps are skipped before all are marked complete.
                        oProcessStep.SkipRemainingSteps(oToken, ProcessInstanceId(sStepInstanceId))
                        oProcessStep.MarkAllComplete(oToken, ProcessInstanceId(sStepInstanceId))

                        ' Runs last and relies on StepInstanceId, Entity and EntityId already
                        ' being in structProcessInstance.
                        ProcessAutoTransition(oToken)

                    End If

                End If

            Catch ex As Exception

                ' A failure is logged against the step, the process's steps are cancelled, and the
                ' exception is thrown on to the caller.
                oProcessLog.WFCreateErrorLog(oToken, sStepInstanceId, ex.Message)
                oProcessStep.CancelSteps(oToken, ProcessInstanceId(sStepInstanceId))
                Throw ex

            End Try

        End Sub

        ''' <summary>
        ''' Moves an entity straight to state step sToStateId of state definition
        ''' sStateDefinitionId, with no step instance involved. When UpdateState reports that the
        ''' target step exists, auto configuration runs for sTransitionId with its last argument
        ''' False, whereas ProcessAutoTransition passes True.
        ''' </summary>
        Public Overrides Sub GotoState(oToken As Core.SecurityToken, sStateDefinitionId As String, sTransitionId As String, sToStateId As String, sEntityId As String, sEntity As String)

            Dim oDialogs = New Dialogs(ConnString, sProviderString)

            If (oToken Is Nothing) Then
                Throw New ArgumentException
            End If

            Try

                Me.sResourceId = oToken.ResourceId

                If ConnString = String.Empty Then
                    Me.oProcessLog = New ProcessInstance.ProcessLog
                Else
                    Me.oProcessLog = New ProcessInstance.ProcessLog(ConnString, sProviderString)
                    Me.oEntry.sConnString = ConnString
                    Me.oEntry.sProviderString = sProviderString
                End If

                ' True whenever the target state step has a code, even if the entity already held
                ' that state and no row changed; False skips auto configuration.
                If UpdateState(oToken, sStateDefinitionId, sToStateId, sEntityId, sEntity) Then

                    oDialogs.ProcessAutoConfig(oToken, sEntity, sEntityId, sToStateId, sTransitionId, False)
                    ' PopulateProcessInstanceInfo inside UpdateState has already stored the same
                    ' value.
                    Me.structProcessInstance.EntityId = sEntityId

                End If

            Catch ex As Exception
                ' Failures surface as a plain Exception carrying the original message; this path
                ' writes no error log and cancels no steps.
                Throw New Exception(ex.Message, ex.InnerException)
            End Try

        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Builds the EntryInfo the history logs need on the GotoState path, where there is no step
        ''' instance to read log details from. Field comes from the CPMetadata row for the entity
        ''' with AllowWF=1 and stays unset when there is none; Entity and EntityID are copied from
        ''' the structure argument, which arrives as a copy because structures pass by value.
        ''' </summary>
        Private Function PopulateEntityObject(structProcessInstance As ProcessInstanceInfo, sEntity As String) As Entry.EntryInfo

            Dim oEntryInfo As New Entry.EntryInfo
            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList
            Dim sSql As New StringBuilder

            Try
                If ConnString = String.Empty Then
                    oDBA = New DBAccess
                Else
                    oDBA = New DBAccess(ConnString, sProviderString)
                End If

                ' If several rows for the entity allow workflow, only the single scalar value
                ' returned is used.
                sSql.Append("SELECT Field FROM CPMetadata  WITH (NOLOCK) WHERE Entity=? and AllowWF=1")

                rparams.Add(New CPDBParameter("@Entity", DbType.String, sEntity))

                Dim o As Object = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text)

                If Not o Is Nothing Then
                    oEntryInfo.Field = o.ToString
                End If
                oEntryInfo.EntityID = structProcessInstance.EntityId
                oEntryInfo.Entity = structProcessInstance.Entity

                Return oEntryInfo

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                ' As in every helper here, the DBAccess objects are released whether the query
                ' succeeded or threw.
                If Not oDBA Is Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If

                rparams = Nothing
                sSql = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Reads the step instance's FirstStep flag; a step instance the query does not find counts
        ''' as not first, which sends Process down the UpdateState path.
        ''' </summary>
        Private Function IsFirstStep(ByVal sStepInstanceId As String) As Boolean

            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList
            Dim sSql As New StringBuilder

            Try

                If ConnString = String.Empty Then
                    oDBA = New DBAccess
                Else
                    oDBA = New DBAccess(ConnString, sProviderString)
                End If

                sSql.Append("SELECT FirstStep FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceID=?")

                ' Parameters are added in the order of the ? placeholders; the string id is
                ' converted by Utility.GetGUID.
                rparams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))

                Dim o As Object = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text)

                If Not o Is Nothing Then
                    Return CType(o, Boolean)
                Else
                    Return False
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not oDBA Is Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If

                rparams = Nothing
                sSql = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns the owning WFProcessId as text, or an empty string when the step instance is not
        ''' found. Process calls it for SkipRemainingSteps, MarkAllComplete and CancelSteps,
        ''' querying again each time.
        ''' </summary>
        Private Function ProcessInstanceId(ByVal sStepInstanceId As String) As String

            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList
            Dim sSql As String = String.Empty

            Try

                If ConnString = String.Empty Then
                    oDBA = New DBAccess
                Else
                    oDBA = New DBAccess(ConnString, sProviderString)
                End If

                sSql = "SELECT WFProcessId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?"

                rparams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))

                Dim o As Object = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text)

                If Not o Is Nothing Then
                    Return o.ToString
                Else
                    Return String.Empty
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not oDBA Is Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If

                rparams = Nothing
                sSql = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Writes the step instance's code into the entity's workflow column.
        ''' PopulateProcessInstanceInfo() resolves table, column, key, id and code first, so
        ''' StepInstanceId must already be set. Returns True when at least one row changed; oToken
        ''' is not read, and UpdatedBy comes from sResourceId.
        ''' </summary>
        Private Function UpdateState(oToken As Core.SecurityToken) As Boolean

            Dim sSql As New StringBuilder
            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList

            Try

                If ConnString = String.Empty Then
                    oDBA = New DBAccess
                Else
                    oDBA = New DBAccess(ConnString, sProviderString)
                End If

                PopulateProcessInstanceInfo()

                ' With hypothetical metadata table T, column C and key K the final text is UPDATE
                ' T SET C=?,  UpdatedOn=GetDate(), UpdatedBy=? WHERE K=?. Empty metadata leaves no
                ' table or column name, so the statement cannot run and an exception follows.
                sSql.Append("UPDATE " & structProcessInstance.EntityTable & " SET " & structProcessInstance.WFfield & "=?, ")

                ' This overload chooses FromUI by table name, while the GotoState overload chooses
                ' it by entity name.
                If String.Compare(structProcessInstance.EntityTable.ToUpper(), "PROJECTEDRESOURCESREQUEST") = 0 Then
                    sSql.Append(" FromUI=1, ")
                End If

                sSql.Append(" UpdatedOn=GetDate(), UpdatedBy=? ")

                sSql.Append("WHERE " & structProcessInstance.EntityTableKey & "=?")

                ' Bound in placeholder order: code, updater, key value.
                rparams.Add(New CPDBParameter("@WFfield", DbType.String, structProcessInstance.WFfieldCode))
                rparams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
                rparams.Add(New CPDBParameter("@SearchKey", DbType.String, structProcessInstance.EntityId))

                Dim entriesAffected As Integer = oDBA.ExecuteNonQuery(sSql.ToString, rparams, CommandType.Text, Nothing)

                ' There is no check that the column already holds the code, so running the same
                ' step again still updates the row and returns True.
                If entriesAffected > 0 Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not oDBA Is Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If
                rparams = Nothing

            End Try

        End Function

        ''' <summary>
        ''' This is for the situation where the 'Update State' works from a behavior rule such as an event
        ''' </summary>
        Private Function UpdateState(oToken As Core.SecurityToken, sStateDefinitionId As String, sStateId As String, sEntityId As String, sEntity As String) As Boolean

            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList
            Dim sSql As New StringBuilder
            Dim oEntryInfo As New Entry.EntryInfo

            Try

                ' Resolves entity, table, column, key and code from the state definition and the
                ' target state step; StepInstanceId in the structure is left as it was.
                PopulateProcessInstanceInfo(sStateDefinitionId, sStateId, sEntityId, sEntity)

                If ConnString = String.Empty Then
                    oDBA = New DBAccess
                Else
                    oDBA = New DBAccess(ConnString, sProviderString)
                End If

                ' A target state step with no Code row makes the method return False before any
                ' update.
                sSql.Append("SELECT Code FROM WorkflowStateStep  WITH (NOLOCK) WHERE StateStepId=?")

                rparams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(sStateId)))

                Dim objectResult As Object = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text)

                If Not objectResult Is Nothing Then

                    ' Replacing the whole current text with an empty string clears the builder for
                    ' the next statement.
                    sSql.Replace(sSql.ToString, String.Empty)

                    sSql.Append("UPDATE " & structProcessInstance.EntityTable & " SET " & structProcessInstance.WFfield & "=?, ")

                    ' FromUI is set only when the entity name, upper-cased, is RESOURCEREQUEST.
                    If String.Compare(sEntity.ToUpper(), "RESOURCEREQUEST") = 0 Then
                        sSql.Append(" FromUI=1, ")
                    End If

                    sSql.Append(" UpdatedOn=GetDate(), UpdatedBy=? ")

                    ' The extra condition skips a row that already holds the target code: with
                    ' code X and a row whose column is X, no row is affected and no history is
                    ' written, though the method still returns True. A null column counts as
                    ' different.
                    sSql.Append("WHERE " & structProcessInstance.EntityTableKey & "=? and (" & structProcessInstance.WFfield & " is null or " & structProcessInstance.WFfield & "!=?)")

                    rparams.Clear()
                    ' The code is bound twice, for the SET value and for the != comparison,
                    ' matching the four placeholders in order.
                    rparams.Add(New CPDBParameter("@WFfield", DbType.String, objectResult.ToString()))
                    rparams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
                    rparams.Add(New CPDBParameter("@SearchKey", DbType.String, sEntityId))
                    rparams.Add(New CPDBParameter("@WFfield2", DbType.String, objectResult.ToString()))

                    Dim entriesAffected As Integer = oDBA.ExecuteNonQuery(sSql.ToString, rparams, CommandType.Text, Nothing)

                    If entriesAffected > 0 Then

                        ' History logging needs an EntryInfo, which here is built from the
                        ' populated structure.
                        oEntryInfo = PopulateEntityObject(Me.structProcessInstance, sEntity)

                        If oEntryInfo.Entity.ToUpper = "REQUEST" Then

                            If Me.CheckRequestStatus("CLO") Or CheckRequestStatus("CAN") Then
                                ClearResourceQueueAssignment()
                            End If

                            Me.oProcessLog.WFCreateRequestHistoryLog(oToken, oEntryInfo, Me.structProcessInstance.WFfieldCode, "")

                        ElseIf oEntryInfo.Entity.ToUpper = "OPPORTUNITY" Then
                            SetProbability(oEntryInfo.EntityID)
                            Me.oProcessLog.WFCreateOpportunityHistoryLog(oToken, oEntryInfo, Me.structProcessInstance.WFfieldCode)
                        ElseIf oEntryInfo.Entity.ToUpper = "RESOURCEREQUEST" Then
                            Me.oProcessLog.WFCreateResourceRequestHistoryLog(oToken, sEntityId, Me.sResourceId, Me.structProcessInstance.WFfieldCode)
                        End If
                    End If

                    ' True means only that the target state step exists, whether or not the entity
                    ' row changed.
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not oDBA Is Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If
                rparams = Nothing

            End Try

        End Function

        ''' <summary>
        ''' Tests whether the request in structProcessInstance.EntityId currently has the given
        ''' status code; any returned row gives True, so EntityId must be populated first.
        ''' </summary>
        Private Function CheckRequestStatus(ByVal sStatusCode As String) As Boolean

            Dim sSql As New StringBuilder
            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList

            Try

                If ConnString = String.Empty Then
                    oDBA = New DBAccess
                Else
                    oDBA = New DBAccess(ConnString, sProviderString)
                End If

                sSql.Append("SELECT 1 FROM Request  WITH (NOLOCK) WHERE RequestStatus=? AND RequestId=?")

                rparams.Add(New CPDBParameter("@RequestStatus", DbType.String, sStatusCode))
                rparams.Add(New CPDBParameter("@RequestId", DbType.Guid, Utility.GetGUID(Me.structProcessInstance.EntityId)))

                Dim o As Object = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text, Nothing)

                If Not o Is Nothing Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not oDBA Is Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If
                rparams = Nothing

            End Try

        End Function

        ''' <summary>
        ''' Follows step instance to process instance to process definition and returns the
        ''' definition's TransitionId; a missing link or a null TransitionId gives an empty string.
        ''' </summary>
        Private Function GetTransitionId(sStepInstanceId As String) As String

            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList
            Dim sSql As New StringBuilder

            Try

                If ConnString = String.Empty Then
                    oDBA = New DBAccess
                Else
                    oDBA = New DBAccess(ConnString, sProviderString)
                End If

                sSql.Append("SELECT TransitionId FROM WorkflowProcessDefinition WHERE WorkflowProcessDefinitionId=( ")
                sSql.Append("SELECT WFDefinitionProcessId FROM WorkflowProcessInstance  WITH (NOLOCK) WHERE WFProcessId=( ")
                sSql.Append("SELECT WFProcessId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?)) ")

                rparams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))

                Dim objectResult As Object = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text)

                If Not objectResult Is Nothing Then
                    Return objectResult.ToString
                Else
                    Return String.Empty
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not oDBA Is Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If
                rparams = Nothing

            End Try

        End Function

        ''' <summary>
        ''' Finds the state step, in the process definition's state definition, whose Code equals
        ''' the current step instance's Code, and passes it with the definition's transition to
        ''' Dialogs.ProcessAutoConfig with the final flag True. No matching state step means no auto
        ''' configuration.
        ''' </summary>
        Private Sub ProcessAutoTransition(oToken As Core.SecurityToken)

            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList
            Dim oDialogs As New Dialogs(ConnString, sProviderString)
            Dim sSql As New StringBuilder

            If ConnString = String.Empty Then
                oDBA = New DBAccess
            Else
                oDBA = New DBAccess(ConnString, sProviderString)
            End If

            ' Chain: step instance to process step, to its non-deleted process definition, to its
            ' state definition, then the state step whose Code matches the non-deleted step
            ' instance.
            sSql.Append("SELECT StateStepId FROM WorkflowStateStep  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=(")
            sSql.Append("SELECT WorkflowStateDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE Deleted=0 AND WorkflowProcessDefinitionId=(")
            sSql.Append("SELECT WFProcessId FROM WorkflowProcessStep  WITH (NOLOCK)  WHERE ProcessStepId=(")
            sSql.Append("SELECT ProcessStepId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ")
            sSql.Append("ProcessStepInstanceId=?) AND Deleted=0)) AND ")
            sSql.Append("Code=(SELECT Code FROM WorkflowProcessStepInstance  WITH (NOLOCK)  WHERE ProcessStepInstanceId=? AND Deleted=0)")

            ' The same step instance id is bound twice because the query has one placeholder in
            ' each of two subqueries.
            rparams.Add(New CPDBParameter("@ProcessStepInstanceId1", DbType.Guid, Utility.GetGUID(structProcessInstance.StepInstanceId)))
            rparams.Add(New CPDBParameter("@ProcessStepInstanceId2", DbType.Guid, Utility.GetGUID(structProcessInstance.StepInstanceId)))

            Dim o As Object = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text)

            If Not o Is Nothing Then
                ' GetTransitionId runs its own query against the same step instance id.
                oDialogs.ProcessAutoConfig(oToken, structProcessInstance.Entity, structProcessInstance.EntityId, o.ToString, GetTransitionId(structProcessInstance.StepInstanceId), True)
            End If

        End Sub

        ''' <summary>
        ''' Fills structProcessInstance for GotoState: Entity and EntityId come from the arguments,
        ''' the field name from the state definition, table and column from CPMetadata, the key
        ''' column from WorkflowEntity, and WFfieldCode from the target state step. Each lookup that
        ''' finds nothing leaves its member empty.
        ''' </summary>
        Private Sub PopulateProcessInstanceInfo(sWorkflowStateDefinitionId As String, sStateId As String, sEntityId As String, sEntity As String)

            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList
            Dim sSql As New StringBuilder
            Dim o As Object
            Dim Reader As IDataReader = Nothing
            Dim sWFfield As String = String.Empty

            Try

                If ConnString = String.Empty Then
                    oDBA = New DBAccess
                Else
                    oDBA = New DBAccess(ConnString, sProviderString)
                End If

                structProcessInstance.Entity = sEntity
                structProcessInstance.EntityId = sEntityId

                sSql.Append("Select Field FROM WorkflowStateDefinition  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=?")

                rparams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
                ' If the state definition is missing, sWFfield stays empty and the metadata lookup
                ' below runs with an empty field name.
                o = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text)
                rparams.Clear()

                If Not o Is Nothing Then
                    sWFfield = o.ToString
                End If

                sSql.Replace(sSql.ToString, String.Empty)
                sSql.Append("Select TableName, ColumnName From CPMetadata  WITH (NOLOCK) WHERE Entity=? and Field=?")
                rparams.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
                rparams.Add(New CPDBParameter("@Field", DbType.String, sWFfield))

                Reader = oDBA.ExecuteReader(sSql.ToString, rparams, CommandType.Text, CommandBehavior.CloseConnection)

                ' Only the first matching metadata row is read; column 0 is the table and column 1
                ' the column, stored crosswise into EntityTable and WFfield.
                If Reader.Read() Then
                    structProcessInstance.WFfield = Reader.GetString(1)
                    structProcessInstance.EntityTable = Reader.GetString(0)
                Else
                    structProcessInstance.WFfield = String.Empty
                    structProcessInstance.EntityTable = String.Empty
                End If

                ' The reader is closed before the next command runs on the same DBAccess;
                ' CloseConnection closes its connection along with it.
                Reader.Close()
                oDBA.ReleaseObjects()

                rparams.Clear()
                sSql.Replace(sSql.ToString, String.Empty)
                sSql.Append("Select SearchId FROM WorkflowEntity WHERE Entity=?")
                rparams.Add(New CPDBParameter("@Entity", DbType.String, sEntity))

                o = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text)

                If Not o Is Nothing Then
                    structProcessInstance.EntityTableKey = o.ToString.TrimEnd()
                Else
                    structProcessInstance.EntityTableKey = String.Empty
                End If

                rparams.Clear()
                sSql.Replace(sSql.ToString, String.Empty)
                sSql.Append("SELECT Code FROM WorkflowStateStep  WITH (NOLOCK) WHERE StateStepId=?")
                ' The value bound is the state step id sStateId, whatever the parameter is named.
                rparams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStateId)))
                o = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text)

                If Not o Is Nothing Then
                    structProcessInstance.WFfieldCode = o.ToString
                Else
                    structProcessInstance.WFfieldCode = String.Empty
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not Reader Is Nothing Then
                    Reader.Close()
                    Reader.Dispose()
                End If

                If Not oDBA Is Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If

                rparams = Nothing

            End Try

        End Sub

        ''' <summary>
        ''' Fills structProcessInstance from the step instance in StepInstanceId: Entity and
        ''' EntityId from its process instance, the field through process instance, process
        ''' definition and state definition, table, column and key from metadata, and WFfieldCode
        ''' from the step instance's own Code.
        ''' </summary>
        Private Sub PopulateProcessInstanceInfo()

            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList
            Dim sSql As New StringBuilder
            Dim o As Object
            Dim Reader As IDataReader = Nothing
            Dim sWFfield As String = String.Empty

            Try

                If ConnString = String.Empty Then
                    oDBA = New DBAccess
                Else
                    oDBA = New DBAccess(ConnString, sProviderString)
                End If

                sSql.Append("Select EntityId, Entity From WorkflowProcessInstance  WITH (NOLOCK) Where WFProcessId=( ")
                sSql.Append("Select WFProcessId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?)")

                rparams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(structProcessInstance.StepInstanceId)))

                Reader = oDBA.ExecuteReader(sSql.ToString, rparams, CommandType.Text, CommandBehavior.CloseConnection)

                If Reader.Read() Then
                    ' GetValue with ToString turns a non-string key column such as a Guid into
                    ' text; Entity is read with GetString, so it must be a string column.
                    structProcessInstance.EntityId = Reader.GetValue(0).ToString
                    structProcessInstance.Entity = Reader.GetString(1)
                Else
                    structProcessInstance.Entity = String.Empty
                    structProcessInstance.EntityId = String.Empty
                End If
                Reader.Close()

                oDBA.ReleaseObjects()
                sSql.Replace(sSql.ToString, String.Empty)
                rparams.Clear()

                ' Nested lookup from step instance to process instance to process definition to
                ' the state definition's Field.
                sSql.Append("Select Field FROM WorkflowStateDefinition  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=( ")
                sSql.Append("Select WorkflowStateDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE WorkflowProcessDefinitionId=( ")
                sSql.Append("Select WFDefinitionProcessId From WorkflowProcessInstance  WITH (NOLOCK) Where WFProcessId=( ")
                sSql.Append("Select WFProcessId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?)))")

                rparams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(structProcessInstance.StepInstanceId)))
                o = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text)
                rparams.Clear()

                If Not o Is Nothing Then
                    sWFfield = o.ToString
                End If

                sSql.Replace(sSql.ToString, String.Empty)
                sSql.Append("Select TableName, ColumnName From CPMetadata  WITH (NOLOCK) WHERE Entity=? and Field=?")
                rparams.Add(New CPDBParameter("@Entity", DbType.String, structProcessInstance.Entity))
                rparams.Add(New CPDBParameter("@Field", DbType.String, sWFfield))

                Reader = oDBA.ExecuteReader(sSql.ToString, rparams, CommandType.Text, CommandBehavior.CloseConnection)

                If Reader.Read() Then
                    structProcessInstance.WFfield = Reader.GetString(1)
                    structProcessInstance.EntityTable = Reader.GetString(0)
                Else
                    structProcessInstance.WFfield = String.Empty
                    structProcessInstance.EntityTable = String.Empty
                End If

                Reader.Close()
                oDBA.ReleaseObjects()

                rparams.Clear()
                sSql.Replace(sSql.ToString, String.Empty)
                sSql.Append("Select SearchId FROM WorkflowEntity WHERE Entity=?")
                rparams.Add(New CPDBParameter("@Entity", DbType.String, structProcessInstance.Entity))

                o = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text)

                If Not o Is Nothing Then
                    structProcessInstance.EntityTableKey = o.ToString.TrimEnd()
                Else
                    structProcessInstance.EntityTableKey = String.Empty
                End If

                rparams.Clear()
                sSql.Replace(sSql.ToString, String.Empty)
                ' This code comes from the step instance itself; ProcessAutoTransition later
                ' matches it against WorkflowStateStep.Code.
                sSql.Append("Select Code FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?")
                rparams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(structProcessInstance.StepInstanceId)))
                o = oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text)

                If Not o Is Nothing Then
                    structProcessInstance.WFfieldCode = o.ToString
                Else
                    structProcessInstance.WFfieldCode = String.Empty
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not Reader Is Nothing Then
                    Reader.Close()
                    Reader.Dispose()
                End If

                If Not oDBA Is Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If

                rparams = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Sets ResourceId and QueueId to null on the request in structProcessInstance.EntityId;
        ''' skipped when EntityId is empty, as it is when no process instance was found.
        ''' </summary>
        Private Sub ClearResourceQueueAssignment()

            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList
            Dim sSql As New StringBuilder

            Try

                If ConnString = String.Empty Then
                    oDBA = New DBAccess
                Else
                    oDBA = New DBAccess(ConnString, sProviderString)
                End If

                If Me.structProcessInstance.EntityId.Length > 0 Then

                    sSql.Append("UPDATE Request SET ResourceId=null, QueueId=null  WHERE RequestId=?")
                    rparams.Add(New CPDBParameter("@RequestId", DbType.Guid, Utility.GetGUID(Me.structProcessInstance.EntityId)))
                    oDBA.ExecuteNonQuery(sSql.ToString, rparams, CommandType.Text, Nothing)

                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not oDBA Is Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If
                rparams = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Set the probability of the Opportunity.
        ''' </summary>
        Private Sub SetProbability(ByVal EntityID As String)

            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList

            Try

                If ConnString = String.Empty Then
                    oDBA = New DBAccess
                Else
                    oDBA = New DBAccess(ConnString, sProviderString)
                End If

                ' Reads the probability tied to the opportunity's current Status code, only for
                ' non-deleted statuses flagged EffectProbability.
                Dim sSql As String = "SELECT OS.Probability FROM OpportunityStatus OS, Opportunity O where OS.Deleted = 0 and OS.EffectProbability = 1 and OS.Code = O.Status AND O.OpportunityId = ?"

                rparams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, Utility.GetGUID(EntityID)))
                ' If the lookup returns Nothing, CDec yields 0.
                Dim Probability As Decimal = CDec(oDBA.ExecuteScalar(sSql.ToString, rparams, CommandType.Text))

                rparams.Clear()
                ' A zero probability, stored or from no match, leaves the opportunity unchanged;
                ' for example a status with probability 25 writes 25, one with 0 writes nothing.
                If Probability <> 0 Then
                    sSql = "update Opportunity set Probability = ? where OpportunityId = ?"
                    rparams.Add(New CPDBParameter("@Probability", DbType.Decimal, Probability))
                    rparams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, Utility.GetGUID(EntityID)))
                    Probability = oDBA.ExecuteNonQuery(sSql.ToString, rparams, CommandType.Text, Nothing)
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If Not oDBA Is Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If
                rparams = Nothing

            End Try

        End Sub

        ''' <summary>
        ''' Update the DesiredState of the process once the first step is completed or saved.
        ''' </summary>
        Private Sub UpdateDesiredState(sStepInstanceId As String)
            Dim oDBA As DBAccess = Nothing
            Dim rparams As New ArrayList
            Dim sSql As New StringBuilder
            Dim reader As IDataReader = Nothing
            Dim sState As String = String.Empty
            Dim sProcessID As String = String.Empty

            Try

                If ConnString = String.Empty Then
                    oDBA = New DBAccess
                Else
                    oDBA = New DBAccess(ConnString, sProviderString)
                End If
                'get the state for finding the desired state
                sSql.Append("SELECT wss.Code, wpi.WFProcessId  ")
                ' Joins step instance, process instance, process definition, its transition and
                ' the transition's target state step, giving the target code and the process id.
                sSql.Append("FROM   WorkflowProcessStepInstance (NOLOCK ) wpsi ")
                sSql.Append("       INNER JOIN WorkflowProcessInstance (NOLOCK ) wpi ON wpi.WFProcessId = wpsi.WFProcessId ")
                sSql.Append("       INNER JOIN WorkflowProcessDefinition (NOLOCK ) wp ON wp.WorkflowProcessDefinitionId = wpi.WFDefinitionProcessID")
                ' A definition with no TransitionId, or a transition whose target step is missing,
                ' drops out of the inner joins, so no row is read and nothing is updated.
                sSql.Append("       INNER JOIN WorkflowStateTransition (NOLOCK ) wt ON wt.TransitionId = wp.TransitionId ")
                sSql.Append("       INNER JOIN WorkflowStateStep (NOLOCK ) wss ON wss.StateStepId = wt.ToStateId ")
                sSql.Append("WHERE  wpsi.ProcessStepInstanceId = ?")
                rparams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))
                reader = oDBA.ExecuteReader(sSql.ToString(), rparams, CommandType.Text, CommandBehavior.CloseConnection)

                'if desired state is found, update the process instance
                If reader.Read Then
                    ' Code is read with GetString, so it must be non-null whenever a row matches.
                    sState = reader.GetString(0)
                    If Not reader.IsDBNull(1) Then
                        sProcessID = reader.GetGuid(1).ToString
                    End If

                    ' Closed before the update because CloseConnection ties the connection to the
                    ' reader.
                    reader.Close()

                    ' Setting Length to 0 empties the builder for the update statement.
                    sSql.Length = 0
                    rparams.Clear()

                    ' A null process id leaves sProcessID empty and skips the update.
                    If (sProcessID.Length > 0) Then
                        sSql.Append("UPDATE WorkflowProcessInstance SET DesiredState = ? WHERE WFProcessId=?")
                        rparams.Add(New CPDBParameter("@DesiredStatus", DbType.String, sState))
                        rparams.Add(New CPDBParameter("@ProcessId", DbType.Guid, Utility.GetGUID(sProcessID)))
                        oDBA.ExecuteNonQuery(sSql.ToString, rparams, CommandType.Text, Nothing)
                    End If

                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
                If Not oDBA Is Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If
                rparams = Nothing
            End Try
        End Sub

#End Region

    End Class
End Namespace
