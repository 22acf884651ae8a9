' Turns queued WorkflowTrigger rows into workflow actions. Each row records a field's old and new
' values for an entity, and a changed row may cancel the entity's running workflow, pick its
' initial or current state, find an automatic transition, and then either create a workflow
' instance or move the entity to the transition's end state. The overload taking only a token and
' resource id drains the whole table, locking each entity while it works and re-running its query
' whenever an entity's rows run out. The entity-specific overload handles one entity, deletes only
' triggers no newer than a server timestamp taken at its start, then settles a final transition.
' HasChanged gates both loops, and every DBAccess comes from sConnString and sProviderString and
' is released in a Finally block.
Imports System.Diagnostics
Imports System.Reflection
Imports System.Text
Imports System.Xml
Imports Albezo.Core.Extensions
Imports Albezo.CommonServices
Imports System.Runtime.InteropServices

Imports Albezo.CommonServices.DataAccess
Imports System.Data.SqlClient
Imports Albezo.CommonServices.Enumerations

Namespace Workflow.Filters

    Partial Public Class Dialogs

#Region "Constant Variables"
#End Region

#Region "Executes Auto Config WF"
        ''' <summary>
        ''' Drains the WorkflowTrigger table for all entities. Rows arrive grouped by EntityId,
        ''' newest first. The first row of each group, detected by comparing against
        ''' sResourceIdPrevious, resolves the workflow definition and filter fields, and later rows
        ''' of the same group reuse those values. Each read row is deleted after handling, changed
        ''' or not, so the loop ends once the re-executed query returns no rows. An error in one row
        ''' is logged and that entity's triggers are discarded instead of stopping the run.
        ''' </summary>
        Private Sub ProcessAutoConfigHelper(ByVal oToken As Albezo.Core.SecurityToken, ByVal sResourceId As String)
            'Auto CONFIG 
            Dim o As New Albezo.Workflow.Instances.Process
            Dim odsWorkFlowInstanceCurrentStatus As DataSet = Nothing
            Dim odsWorkFlowInstanceToHave As DataSet = Nothing
            Dim odsWorkFlowInstance2Create As DataSet = Nothing
            Dim sStateDefID As String = String.Empty
            Dim sXMLFields As String = String.Empty
            Dim sCurrentTransitionId As String = String.Empty
            Dim sCurrentStatus As String = String.Empty
            Dim wsState As Object
            ' Filter field names of the current entity's definition, matched against lowercased
            ' field names and kept across rows of the same entity for the ElseIf branch.
            Dim arFilterFields As New ArrayList
            Dim sb As New StringBuilder
            ' EntityId of the group being handled; it starts empty, so the first row always counts
            ' as a new entity.
            Dim sResourceIdPrevious As String = String.Empty
            Dim bInstanceExist As Boolean = False
            Dim oWFDialogLog As ProcessInstance.ProcessLog = New ProcessInstance.ProcessLog(sConnString, sProviderString)
            Dim db As DBAccess = Nothing
            Dim sWorkflowId As String = String.Empty
            Dim bBelongsToFilters As Boolean = False
            Dim sField As String = String.Empty
            Dim iFieldPos As Integer = 0
            Dim sCurrentState As String = String.Empty
            Dim reader As IDataReader = Nothing
            Dim entityType As String = String.Empty

            Try

                o.sConnString = Me.sConnString

                ' An empty connection string falls back to the parameterless DBAccess constructor;
                ' every method here uses the same rule.
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    db = New DBAccess
                Else
                    db = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                ' Ordering by EntityId, then CreatedOn DESC, keeps an entity's triggers adjacent,
                ' which the sResourceIdPrevious check below depends on, and puts its newest change
                ' first.
                sb.Append(" SELECT EntityId, Entity, WorkflowTriggerId, Field, CurrentState, FromCodeValue, FromTextValue, FromDateValue, FromNumericValue, ToCodeValue, ToTextValue, ")
                sb.Append(" ToDateValue, ToNumericValue FROM WorkflowTrigger  WITH (NOLOCK)  ")
                sb.Append(" ORDER BY EntityId, CreatedOn DESC ")

                ' CloseConnection ties the connection's life to the reader, so each later Close
                ' followed by a re-execute opens a fresh connection.
                reader = db.ExecuteReader(sb.ToString, Nothing, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)

                While reader.Read

                    Try
                        ' sField drops as many leading characters as the entity name has, and
                        ' iFieldPos is where the entity name appears in the field, or -1. For
                        ' Entity "Project" and Field "ProjectStatus", sField is "status" and
                        ' iFieldPos is 0. Both are lowercased before they are matched against
                        ' filter fields.
                        sField = reader.GetString(3).ToLower.Substring(reader.GetString(1).Length)
                        iFieldPos = reader.GetString(3).ToLower.IndexOf(reader.GetString(1).ToLower)
                        entityType = reader.GetString(1)

                        ' Only a row whose values changed and whose entity is not locked for this
                        ' resource is processed; either way the row is still deleted further down.
                        If HasChanged(reader) AndAlso Not isEntityLocked(reader.GetValue(0).ToString, entityType, sResourceId) Then

                            ' Marking and locking come before any workflow work, so the entity
                            ' stays held until unLockEntityProcessed runs at the end of this
                            ' block.
                            MarkWFTriggerRecordAsProcessing(reader.GetValue(2).ToString)

                            'Applying lock on the entity id
                            lockEntityProcessed(reader.GetValue(0).ToString, sResourceId, entityType)

                            ' A new EntityId starts a new group: per-entity strings are cleared
                            ' and recomputed. Otherwise the ElseIf branch below reuses the group's
                            ' values.
                            If String.Compare(sResourceIdPrevious, reader.GetValue(0).ToString) <> 0 Then

                                sStateDefID = String.Empty
                                sXMLFields = String.Empty
                                sCurrentStatus = String.Empty
                                sCurrentState = String.Empty
                                sCurrentTransitionId = String.Empty
                                sResourceIdPrevious = reader.GetValue(0).ToString

                                odsWorkFlowInstanceCurrentStatus = EntityWorkflowProcess(reader.GetValue(0).ToString)

                                ' Row 0 of the first table describes the running instance. Its
                                ' column 1 is kept as the workflow id, and its column 2 is later
                                ' passed to Cancel.
                                If odsWorkFlowInstanceCurrentStatus.Tables(0).Rows.Count > 0 Then
                                    bInstanceExist = True
                                    sWorkflowId = odsWorkFlowInstanceCurrentStatus.Tables(0).Rows(0)(1).ToString
                                Else
                                    bInstanceExist = False
                                    sWorkflowId = String.Empty
                                End If

                                ' FindMissingWorkflowFiltersValues receives a DataSet already
                                ' holding the table from MakeDataTableForFilters, and its return
                                ' value replaces the local reference.
                                odsWorkFlowInstanceToHave = New DataSet
                                odsWorkFlowInstanceToHave.Tables.Add(MakeDataTableForFilters)

                                'find missing filters values for a specific resource
                                odsWorkFlowInstanceToHave = FindMissingWorkflowFiltersValues(reader.GetString(1).ToString, sResourceIdPrevious, sResourceId, odsWorkFlowInstanceToHave)

                                'Find Current Workflow Definitionid and CurrentStatus
                                sXMLFields = WorkflowFieldItems(odsWorkFlowInstanceToHave, False, sWorkflowId)
                                'extract from xml datastring getstatedefintionid
                                sStateDefID = ExtractXmlNode(sXMLFields, "//Results", "WFStateDefinitionID")

                                'check if state definition id exists in the dialogprocess
                                GetEntityStatus(reader.GetString(1), sResourceIdPrevious, sStateDefID)

                                ' VB And binds tighter than Or, so this reads (definition differs
                                ' from the running workflow id And a running workflow id exists)
                                ' Or matchedNewDefinition(...). And and Or do not short-circuit,
                                ' so matchedNewDefinition is called in every case. Example:
                                ' running workflow "W1" and newly matched "W2" give True whatever
                                ' matchedNewDefinition returns.
                                bBelongsToFilters = String.Compare(sStateDefID, sWorkflowId) <> 0 And sWorkflowId.Length > 0 Or matchedNewDefinition(sStateDefID, sResourceIdPrevious)

                                'aco-8318
                                If bBelongsToFilters And bInstanceExist Then
                                    ' When the entity now matches a different definition, the
                                    ' running instance is cancelled and the status is re-read.
                                    ' bInstanceExist becomes False only if no instance rows
                                    ' remain, which lets the creation branch below run.
                                    o.Cancel(oToken, odsWorkFlowInstanceCurrentStatus.Tables(0).Rows(0)(2).ToString)
                                    odsWorkFlowInstanceCurrentStatus.Clear()

                                    odsWorkFlowInstanceCurrentStatus = EntityWorkflowProcess(reader.GetValue(0).ToString)

                                    bInstanceExist = odsWorkFlowInstanceCurrentStatus.Tables(0).Rows.Count > 0

                                End If

                                'Create WF
                                If Not bInstanceExist AndAlso sStateDefID.Length > 0 Then

                                    ' Creation needs no instance and a resolved definition id; an
                                    ' empty WFStateDefinitionID skips creation for this group.
                                    oWFDialogLog.WFCreateStateLog(oToken, sStateDefID, sResourceIdPrevious)
                                    arFilterFields = GetFilterFields(sStateDefID)

                                    If bBelongsToFilters AndAlso arFilterFields.Count > 0 Then

                                        ' Taken when the changed field is not one of the
                                        ' definition's filter fields. The stripped sField is
                                        ' looked up when the entity name occurs in the field;
                                        ' otherwise the whole lowercased field is looked up. Such
                                        ' a change sends the entity to the definition's initial
                                        ' state.
                                        If (arFilterFields.IndexOf(sField) < 0 AndAlso iFieldPos > -1) OrElse _
                                           (arFilterFields.IndexOf(reader.GetString(3).ToLower) < 0 AndAlso iFieldPos = -1) Then

                                            ' InitialState returns a "|"-separated pair. Element 1
                                            ' goes to SetState and is stored as the current state,
                                            ' and element 0 goes to GetAutomaticTransition; for
                                            ' "A|B", SetState gets "B" and GetAutomaticTransition
                                            ' gets "A". A failed SetState jumps on with the
                                            ' transition id still empty, so no workflow is
                                            ' created.
                                            wsState = InitialState(sStateDefID).Split("|")
                                            If Not SetState(CStr(wsState(1)), sResourceIdPrevious) Then
                                                GoTo SkipToNext
                                            End If
                                            sCurrentTransitionId = GetAutomaticTransition(sStateDefID, CStr(wsState(0)), sResourceIdPrevious, String.Empty, reader.GetValue(1).ToString)
                                            sCurrentState = CStr(wsState(1))
                                            GoTo SkipToNext

                                        End If
                                    End If
                                    ' AndAlso binds tighter than OrElse, so this is
                                    ' bBelongsToFilters And ((iFieldPos > -1 And ResetWF(sField))
                                    ' Or ResetWF(whole lowercased field)). The whole field name is
                                    ' tried whenever the stripped name does not reset.
                                    If bBelongsToFilters = True AndAlso (iFieldPos > -1 AndAlso ResetWF(sField, reader.GetString(1)) OrElse _
                                            ResetWF(reader.GetString(3).ToLower, reader.GetString(1))) Then

                                        wsState = InitialState(sStateDefID).Split("|")
                                        If Not SetState(CStr(wsState(1)), sResourceIdPrevious) Then
                                            GoTo SkipToNext
                                        End If
                                        sCurrentTransitionId = GetAutomaticTransition(sStateDefID, CStr(wsState(0)), sResourceIdPrevious, String.Empty, reader.GetValue(1).ToString)
                                        sCurrentState = CStr(wsState(1))

                                    Else
                                        '*** Check that the state satisfies WF process criteria in the insert mode
                                        sCurrentStatus = ExtractXmlNode(sXMLFields, "//Results", "CurrentStatus")
                                        ' Without a reset, a transition is sought only when the
                                        ' XML CurrentStatus equals the trigger's CurrentState
                                        ' column; this overload of GetAutomaticTransition receives
                                        ' the whole reader row.
                                        If String.Compare(sCurrentStatus, reader.GetValue(4).ToString) = 0 Then
                                            sCurrentTransitionId = GetAutomaticTransition(sStateDefID, sCurrentStatus, reader)
                                            sCurrentState = sCurrentStatus
                                        End If
                                    End If
                                End If

                            ElseIf Not bInstanceExist AndAlso sCurrentTransitionId.Length = 0 AndAlso sStateDefID.Length > 0 Then

                                ' Reached for later rows of the same entity while no instance
                                ' exists, no transition has been found and a definition is known;
                                ' arFilterFields and sXMLFields still hold the group's first-row
                                ' values. A change to a non-filter field needs the status match,
                                ' and a mismatch skips to the end with no transition.
                                If arFilterFields.Count > 0 Then
                                    If (arFilterFields.IndexOf(sField) < 0 AndAlso iFieldPos > -1) OrElse _
                                       (arFilterFields.IndexOf(reader.GetString(3).ToLower) < 0 AndAlso iFieldPos = -1) Then
                                        sCurrentStatus = ExtractXmlNode(sXMLFields, "//Results", "CurrentStatus")
                                        If String.Compare(sCurrentStatus, reader.GetValue(4).ToString) <> 0 Then
                                            GoTo SkipToNext
                                        End If
                                        sCurrentTransitionId = GetAutomaticTransition(sStateDefID, sCurrentStatus, reader)
                                        sCurrentState = sCurrentStatus
                                        GoTo SkipToNext
                                    End If
                                End If

                                ' Otherwise a transition from the initial state is attempted only
                                ' when the XML result flags InitialState as True.
                                If CheckXMLNode4Value(sXMLFields, "//Results", "InitialState", "True") Then
                                    wsState = InitialState(sStateDefID).Split("|")
                                    If SetState(CStr(wsState(1)), sResourceIdPrevious) Then
                                        sCurrentTransitionId = GetAutomaticTransition(sStateDefID, CStr(wsState(0)), sResourceIdPrevious, String.Empty, reader.GetValue(1).ToString)
                                        sCurrentState = CStr(wsState(1))
                                    End If

                                End If
                            End If

' Shared exit for every branch. A workflow is created only if some branch found a transition;
' afterwards the filter values and XML are recomputed, so later rows of this entity see the new
' state.
SkipToNext:

                            If sCurrentTransitionId.Length > 0 Then
                                odsWorkFlowInstance2Create = DataSetForCreateWFInstance(reader.GetString(1), sResourceIdPrevious, sStateDefID, sCurrentState, sCurrentTransitionId)
                                o.CreateWorkFlow(oToken, odsWorkFlowInstance2Create, 0, True)
                                odsWorkFlowInstanceToHave.Clear()
                                'find missing filters values for a specific resource
                                odsWorkFlowInstanceToHave = FindMissingWorkflowFiltersValues(reader.GetValue(1).ToString, sResourceIdPrevious, sResourceId, odsWorkFlowInstanceToHave)
                                'Find Current Workflow Definitionid and CurrentStatus
                                sXMLFields = WorkflowFieldItems(odsWorkFlowInstanceToHave, False, sWorkflowId)

                            End If

                            ' Releases the lock taken by lockEntityProcessed before the trigger
                            ' row is removed.
                            unLockEntityProcessed(reader.GetValue(0).ToString, sResourceId)
                        End If

                        ' Every read row is deleted by its WorkflowTriggerId, whether it was
                        ' processed or skipped, so the table shrinks on each pass.
                        DeleteWorkflowTriggerRecords(reader.GetValue(2).ToString)

                        ' When the entity has no triggers left, the query runs again from the
                        ' start, picking up rows inserted meanwhile; the loop ends when that query
                        ' returns nothing.
                        If Not IsThereTriggerRecordToProcessEntityId(reader.GetValue(0).ToString) Then
                            reader.Close()
                            reader = db.ExecuteReader(sb.ToString, Nothing, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                        End If

                    Catch ex As Exception
                        ' A failure discards all of this entity's trigger rows, cancels its
                        ' process workflow and restarts the query, so one failing entity does not
                        ' stop the loop.
                        Utility.RaiseErrorToEventLog(Utility.CPEventSource.WFRules, EventLogEntryType.Error, ex)
                        DeletedAffectedRecordFromWorkflowTrigger(reader.GetValue(0).ToString)
                        CancelEntityProcessWF(oToken, reader.GetValue(0).ToString, sResourceId)
                        reader.Close()
                        reader = db.ExecuteReader(sb.ToString, Nothing, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                    End Try
                End While

            Catch ex As Exception
                ' Failures outside the per-row handler, such as in the initial query, are logged
                ' and not rethrown.
                Utility.RaiseErrorToEventLog(Utility.CPEventSource.WFRules, EventLogEntryType.Error, ex)
            Finally
                o = Nothing

                odsWorkFlowInstanceCurrentStatus = Nothing
                odsWorkFlowInstanceToHave = Nothing
                odsWorkFlowInstance2Create = Nothing

                arFilterFields = Nothing
                sb = Nothing

                oWFDialogLog = Nothing

                ' A restart may already have closed the reader, so it is closed only if still
                ' open, then disposed.
                If Not reader Is Nothing Then
                    If Not reader.IsClosed Then
                        reader.Close()
                    End If

                    reader.Dispose()
                    reader = Nothing

                End If

                If Not db Is Nothing Then
                    db.ReleaseObjects()
                    db = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Handles the triggers of one entity. Unless its records are locked, it reads the server
        ''' time, walks that entity's changed trigger rows newest first, and creates workflows until
        ''' one has been generated, then deletes the rows it could have seen. Afterwards it resolves
        ''' the current status again and either moves the entity with GotoState or creates an
        ''' instance when the transition has a process.
        ''' </summary>
        Private Sub ProcessAutoConfigHelper(ByVal oToken As Albezo.Core.SecurityToken, ByVal sResourceId As String, sEntity As String, sEntityId As String, sStateStepId As String, sPreviousTransitionId As String, Optional ByVal bUseStepStatus As Boolean = True)
            'Auto CONFIG 
            Dim o As New Albezo.Workflow.Instances.Process
            Dim ods As New DataSet
            Dim odsNewInstance As DataSet
            Dim dt As New DataTable
            Dim sDialogProcessId As String = String.Empty
            Dim sXMLFields As String = String.Empty
            Dim sCurrentTransitionId As String = String.Empty
            Dim sCurrentStatus As String = String.Empty

            Dim wsState As Object
            Dim arFilterFields As New ArrayList
            Dim sb As New StringBuilder
            Dim reader As IDataReader = Nothing
            Dim bInstanceExist As Boolean = False
            ' Set once a workflow was generated in this call but the database still shows no
            ' instance for the entity. From then on rows are skipped, and the end of the method
            ' uses GotoState.
            Dim bInCurrentDialogProcess As Boolean = False
            Dim bDialogProcessGenerated As Boolean = False
            Dim sEndStateId As String = String.Empty
            Dim datLastChangedOn As Object = Nothing
            Dim dateNow As Object
            Dim db As DBAccess = Nothing
            Dim lParameters As New ArrayList

            Try

                If Not RecordsLocked(sEntityId) Then

                    If String.Compare(Me.sConnString, String.Empty) = 0 Then
                        db = New DBAccess
                    Else
                        db = New DBAccess(Me.sConnString, Me.sProviderString)
                    End If

                    ' Server time captured before reading; only triggers created at or before it
                    ' are deleted afterwards.
                    sb.Append("SELECT GetDate()")
                    dateNow = db.ExecuteScalar(sb.ToString, Nothing, CommandType.Text, iCommandTimeOut)

                    If Not dateNow Is Nothing Then
                        datLastChangedOn = dateNow
                    End If

                    ' Replacing the builder's whole text with an empty string clears it for reuse.
                    sb.Replace(sb.ToString, String.Empty)
                    sb.Append("SELECT EntityId, Entity, WorkflowTriggerId, Field, CurrentState, FromCodeValue, FromTextValue, FromDateValue, FromNumericValue, ToCodeValue, ToTextValue, ")
                    ' Unlike the full drain, this query also returns CreatedOn and is limited to
                    ' one entity through the positional ? parameter.
                    sb.Append("ToDateValue, ToNumericValue, CreatedOn FROM WorkflowTrigger  WITH (NOLOCK)  WHERE EntityId=? ORDER BY CreatedOn DESC")

                    lParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                    reader = db.ExecuteReader(sb.ToString, lParameters, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                    lParameters.Clear()

                    While reader.Read

                        If HasChanged(reader) Then

                            MarkWFTriggerRecordAsProcessing(reader.GetValue(2).ToString)

                            ' An instance found in the database stops workflow work for this row.
                            ' If none is found but one was generated earlier in this loop, both
                            ' flags are set, so later rows do nothing.
                            If Not bInCurrentDialogProcess Then
                                If EntityWorkflowProcess(sEntityId).Tables(0).Rows.Count > 0 Then
                                    bInstanceExist = True
                                ElseIf bDialogProcessGenerated Then
                                    bInCurrentDialogProcess = True
                                    bInstanceExist = True
                                End If

                                If Not bInstanceExist Then
                                    'Find Current Workflow Definitionid and CurrentStatus
                                    If sDialogProcessId.Length = 0 Then
                                        dt = MakeDataTableForFilters()
                                        ods.Tables.Add(dt)

                                        ods = FindMissingWorkflowFiltersValues(sEntity, sEntityId, sResourceId, ods)

                                        sXMLFields = WorkflowFieldItems(ods, False, "")
                                        'extract from xml datastring getstatedefintionid
                                        sDialogProcessId = ExtractXmlNode(sXMLFields, "//Results", "WFStateDefinitionID")


                                        'check if state definition id exists in the dialogprocess
                                        If sDialogProcessId.Length > 0 Then arFilterFields = GetFilterFields(sDialogProcessId)

                                    End If

                                    'check if state definition id exists in the dialogprocess
                                    If sDialogProcessId.Length > 0 Then
                                        ' The changed field, lowercased and with the first
                                        ' sEntity.Length characters removed, is looked up among
                                        ' the filter fields; for sEntity "Task" and Field
                                        ' "TaskOwner" that is "owner".
                                        If arFilterFields.IndexOf(reader.GetString(3).ToLower.Substring(sEntity.Length)) > -1 Then
                                            'aco-8318
                                            ' fix for 8318, check reset wf with entity field name also
                                            If ResetWF(reader.GetString(3).ToLower.Substring(reader.GetString(1).Length), reader.GetString(1)) Then
                                                ' A reset starts from the InitialState pair, as in
                                                ' the full drain, and passes sPreviousTransitionId
                                                ' to GetAutomaticTransition; a workflow is created
                                                ' only when a transition id comes back.
                                                wsState = InitialState(sDialogProcessId).Split("|")
                                                GetEntityStatus(reader.GetString(1), sEntityId, sDialogProcessId)

                                                If SetState(CStr(wsState(1)), sEntityId) Then
                                                    sCurrentTransitionId = GetAutomaticTransition(sDialogProcessId, CStr(wsState(0)), sEntityId, sPreviousTransitionId, sEntity)
                                                    ' After each creation, bDialogProcessGenerated is
                                                    ' set and the filter values and XML are rebuilt, so
                                                    ' the final step sees the state the new workflow
                                                    ' left.
                                                    If sCurrentTransitionId.Length > 0 Then
                                                        bDialogProcessGenerated = True
                                                        odsNewInstance = DataSetForCreateWFInstance(sEntity, sEntityId, sDialogProcessId, CStr(wsState(1)), sCurrentTransitionId)
                                                        'PASS CONN STRING and PROVIDER STRING
                                                        o.sConnString = Me.sConnString
                                                        o.CreateWorkFlow(oToken, odsNewInstance, 0, True)
                                                        'find missing filters values for a specific resource
                                                        ods.Clear()
                                                        ods = FindMissingWorkflowFiltersValues(sEntity, sEntityId, sResourceId, ods)
                                                        'Find Current Workflow Definitionid and CurrentStatus
                                                        sXMLFields = WorkflowFieldItems(ods, False, "")
                                                    End If
                                                End If
                                            Else
                                                sCurrentStatus = ExtractXmlNode(sXMLFields, "//Results", "CurrentStatus")

                                                ' With bUseStepStatus False, a transition is sought
                                                ' even when the XML CurrentStatus differs from the
                                                ' trigger's CurrentState.
                                                If String.Compare(sCurrentStatus, reader.GetValue(4).ToString) = 0 Or Not bUseStepStatus Then
                                                    sCurrentTransitionId = GetAutomaticTransition(sDialogProcessId, sCurrentStatus, reader)
                                                    If sCurrentTransitionId.Length > 0 Then
                                                        bDialogProcessGenerated = True
                                                        odsNewInstance = DataSetForCreateWFInstance(reader.GetString(1), sEntityId, sDialogProcessId, sCurrentStatus, sCurrentTransitionId)
                                                        o.sConnString = Me.sConnString
                                                        o.CreateWorkFlow(oToken, odsNewInstance, 0, True)
                                                        'find missing filters values for a specific resource
                                                        ods.Clear()
                                                        ods = FindMissingWorkflowFiltersValues(sEntity, sEntityId, sResourceId, ods)
                                                        'Find Current Workflow Definitionid and CurrentStatus
                                                        sXMLFields = WorkflowFieldItems(ods, False, "")
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' A change to a field outside the filters follows the
                                            ' same status-matching path as a filter change that
                                            ' does not reset.
                                            sCurrentStatus = ExtractXmlNode(sXMLFields, "//Results", "CurrentStatus")
                                            If String.Compare(sCurrentStatus, reader.GetValue(4).ToString) = 0 Or Not bUseStepStatus Then
                                                sCurrentTransitionId = GetAutomaticTransition(sDialogProcessId, sCurrentStatus, reader)
                                                If sCurrentTransitionId.Length > 0 Then
                                                    bDialogProcessGenerated = True
                                                    odsNewInstance = DataSetForCreateWFInstance(reader.GetString(1), sEntityId, sDialogProcessId, sCurrentStatus, sCurrentTransitionId)
                                                    o.sConnString = Me.sConnString
                                                    o.CreateWorkFlow(oToken, odsNewInstance, 0, True)
                                                    'find missing filters values for a specific resource
                                                    ods.Clear()
                                                    ods = FindMissingWorkflowFiltersValues(sEntity, sEntityId, sResourceId, ods)
                                                    'Find Current Workflow Definitionid and CurrentStatus
                                                    sXMLFields = WorkflowFieldItems(ods, False, "")
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End While

                    ' Triggers inserted while this method ran stay for a later pass. If GetDate
                    ' returned Nothing, no rows are deleted.
                    If Not datLastChangedOn Is Nothing Then

                        sb.Replace(sb.ToString, String.Empty)
                        sb.Append("DELETE FROM WorkflowTrigger WHERE EntityId=? AND CreatedOn<=?")

                        lParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                        lParameters.Add(New CPDBParameter("@CreatedOn", DbType.DateTime, datLastChangedOn))

                        db.ExecuteNonQuery(sb.ToString, lParameters, CommandType.Text, iCommandTimeOut)
                        lParameters.Clear()

                    End If

                End If

                ' Runs even when RecordsLocked was True or no row produced XML, so the final step
                ' has a definition and status to work from.
                If sXMLFields.Trim.Length = 0 Then
                    dt = MakeDataTableForFilters()
                    ods.Tables.Add(dt)

                    ods = FindMissingWorkflowFiltersValues(sEntity, sEntityId, sResourceId, ods)
                    sXMLFields = WorkflowFieldItems(ods, False, "")
                    sDialogProcessId = ExtractXmlNode(sXMLFields, "//Results", "WFStateDefinitionID")
                End If

                ' Taken only when a transition had been found and bInCurrentDialogProcess was
                ' later set. The entity is moved to that transition's end state through the Shapes
                ' provider instead of getting a new instance.
                If bInCurrentDialogProcess And sCurrentTransitionId.Length > 0 Then
                    sEndStateId = GetEndStateId(sCurrentTransitionId)
                    Call New Shapes.Provider(oToken, sEndStateId, sConnString, sProviderString).oShape.GotoState(oToken, sDialogProcessId, sCurrentTransitionId, sEndStateId, sEntityId, sEntity)

                Else
                    If sXMLFields.Length > 0 Then
                        sCurrentStatus = ExtractXmlNode(sXMLFields, "//Results", "CurrentStatus")
                        ' The XML CurrentStatus is turned into a state id with GetStateId before
                        ' the automatic transition is requested; empty XML leaves no transition,
                        ' and nothing further happens.
                        sCurrentTransitionId = GetAutomaticTransition(sDialogProcessId, GetStateId(sDialogProcessId, sCurrentStatus), sEntityId, sPreviousTransitionId, sEntity)
                    Else
                        sCurrentTransitionId = String.Empty
                    End If

                    If sCurrentTransitionId.Length > 0 Then
                        ' A transition with a process creates a workflow instance, but only when
                        ' the entity has none. A transition without a process goes straight to its
                        ' end state through GotoState.
                        If HasProcess(sCurrentTransitionId) Then
                            If EntityWorkflowProcess(sEntityId.ToString).Tables(0).Rows.Count = 0 Then
                                odsNewInstance = DataSetForCreateWFInstance(sEntity, sEntityId, sDialogProcessId, sCurrentStatus, sCurrentTransitionId)
                                o.sConnString = Me.sConnString
                                o.CreateWorkFlow(oToken, odsNewInstance, 0, False)
                            End If
                        Else
                            sEndStateId = GetEndStateId(sCurrentTransitionId)
                            Call New Shapes.Provider(oToken, sEndStateId, sConnString, sProviderString).oShape.GotoState(oToken, sDialogProcessId, sCurrentTransitionId, sEndStateId, sEntityId, sEntity)
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Rethrows as a plain Exception carrying the caught message and that exception's
                ' InnerException, so callers see the message but not the original exception type.
                Throw New Exception(ex.Message, ex.InnerException)

            Finally

                If Not reader Is Nothing Then
                    If Not reader.IsClosed Then
                        reader.Close()
                    End If

                    reader.Dispose()
                    reader = Nothing

                End If

                If Not db Is Nothing Then
                    db.ReleaseObjects()
                    db = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        '''  This method is to find out if the row is a new or has it changed?
        ''' Added this Method as part of aco-12816
        ''' </summary>
        ''' <param name="oReader"></param>
        ''' <returns></returns>
        Private Function HasChanged(ByVal oReader As IDataReader) As Boolean
            ' Compares four from/to pairs in order: text, code (read as Guid), date, numeric. For
            ' each pair, both NULL moves on, exactly one NULL returns True, both present and equal
            ' returns False, and both present and different moves on to the next pair. If no pair
            ' decides, the result is True, which includes an all-NULL row.
            Try
                ' Example: text "A" to "B" moves on; if the code pair then holds the same Guid on
                ' both sides, the row counts as unchanged. If codes, dates and numerics are all
                ' NULL instead, it counts as changed.
                If oReader.IsDBNull(COL_FROMTEXTVALUE) = True And oReader.IsDBNull(COL_TOTEXTVALUE) = True Then
                Else
                    If oReader.IsDBNull(COL_FROMTEXTVALUE) = True Or oReader.IsDBNull(COL_TOTEXTVALUE) = True Then
                        Return True
                    ElseIf oReader.GetString(COL_FROMTEXTVALUE) = oReader.GetString(COL_TOTEXTVALUE) Then
                        Return False
                    End If
                End If

                If oReader.IsDBNull(COL_FROMCODEVALUE) = True And oReader.IsDBNull(COL_TOCODEVALUE) = True Then
                Else
                    If oReader.IsDBNull(COL_FROMCODEVALUE) = True Or oReader.IsDBNull(COL_TOCODEVALUE) = True Then
                        Return True
                    ElseIf oReader.GetGuid(COL_FROMCODEVALUE) = oReader.GetGuid(COL_TOCODEVALUE) Then
                        Return False
                    End If
                End If

                If oReader.IsDBNull(COL_FROMDATEVALUE) = True And oReader.IsDBNull(COL_TODATEVALUE) = True Then
                Else
                    If oReader.IsDBNull(COL_FROMDATEVALUE) = True Or oReader.IsDBNull(COL_TODATEVALUE) = True Then
                        Return True
                    ElseIf oReader.GetDateTime(COL_FROMDATEVALUE) = oReader.GetDateTime(COL_TODATEVALUE) Then
                        Return False
                    End If
                End If

                If oReader.IsDBNull(COL_FROMNUMERICVALUE) = True And oReader.IsDBNull(COL_TONUMERICVALUE) = True Then
                Else
                    If oReader.IsDBNull(COL_FROMNUMERICVALUE) = True Or oReader.IsDBNull(COL_TONUMERICVALUE) = True Then
                        Return True
                    ElseIf oReader.GetValue(COL_FROMNUMERICVALUE) = oReader.GetValue(COL_TONUMERICVALUE) Then
                        Return False
                    End If
                End If

                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Function

        ''' <summary>
        ''' Deletes trigger rows by WorkflowTriggerId by default, or all rows of an entity when
        ''' bEntityId is True. sId is converted with Utility.GetGUID and bound as a Guid to the
        ''' positional ? placeholder.
        ''' </summary>
        Private Sub DeleteWorkflowTriggerRecords(ByVal sId As String, Optional ByVal bEntityId As Boolean = False)
            Dim sb As New StringBuilder
            Dim db As DBAccess = Nothing
            Dim lParameters As New ArrayList

            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    db = New DBAccess
                Else
                    db = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                If Not bEntityId Then
                    sb.Append("DELETE FROM WorkflowTrigger Where WorkflowTriggerId=?")
                Else
                    sb.Append("DELETE FROM WorkflowTrigger WHERE EntityId=?")
                End If

                lParameters.Add(New CPDBParameter("@sId", DbType.Guid, Utility.GetGUID(sId)))
                db.ExecuteNonQuery(sb.ToString, lParameters, CommandType.Text, iCommandTimeOut)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                lParameters = Nothing

                If Not db Is Nothing Then
                    db.ReleaseObjects()
                    db = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Returns True when at least one WorkflowTrigger row still exists for the EntityId; the
        ''' full drain uses this to decide when an entity's group is finished and the query must be
        ''' rerun.
        ''' </summary>
        Private Function IsThereTriggerRecordToProcessEntityId(ByVal sId As String) As Boolean
            Dim sb As New StringBuilder
            Dim db As DBAccess = Nothing
            Dim lParameters As New ArrayList

            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    db = New DBAccess
                Else
                    db = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                sb.Append("SELECT EntityId FROM WorkflowTrigger WHERE EntityId=?")
                lParameters.Add(New CPDBParameter("@sId", DbType.Guid, Utility.GetGUID(sId)))

                ' The Using block disposes the reader when either Return leaves it, and the
                ' Finally then releases the DBAccess.
                Using reader As IDataReader = db.ExecuteReader(sb.ToString, lParameters, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                    If reader.Read Then
                        Return True
                    Else
                        Return False
                    End If
                End Using

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                lParameters = Nothing

                If Not db Is Nothing Then
                    db.ReleaseObjects()
                    db = Nothing
                End If
            End Try
        End Function
#End Region

    End Class
End Namespace
