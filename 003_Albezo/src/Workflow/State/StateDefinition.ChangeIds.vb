' Re-keys a workflow state definition held in a DataSet so it can be saved as a new copy, and
' reads and writes the definition row and its entity filters in the database. Each ChangeId_
' method walks one table, gives every row a fresh GUID and stamps audit columns from
' structStateDefinition.ResourceId. Before a parent key is overwritten, UpdateField rewrites the
' matching foreign-key column in dependent tables, so links between rows survive the re-keying.
' The WF methods build parameterised SQL from structStateDefinition through DBAccess. The filter
' and layout saves run their statements through a transaction that is committed at the end or
' rolled back on failure.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Xml
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Utility

Imports System.Web.UI.WebControls

Namespace Workflow.State
Partial Public Class StateDefinition
    Inherits Core.BusinessBase

#Region "Change the state definition related Ids"

#Region "Change Id for State Trasaction Access"
    ''' <summary>
    ''' Gives each WorkflowStateTransitionAccess row a new primary key and resets its audit columns
    ''' to the current resource and local time. No other table is updated here, so nothing that
    ''' points at the old access ids is carried over.
    ''' </summary>
    Private Sub ChangeId_StateTransitionAccess(ByVal oDataSet As DataSet)
        Dim oDataRow As DataRow
        Dim oDataTable As New DataTable()
        Dim sGUID As String = [String].Empty
        Try
            ' A DataSet without this table is left alone; the method only acts on tables that are
            ' present.
            If oDataSet.Tables.Contains("WorkflowStateTransitionAccess") Then
                oDataTable = oDataSet.Tables("WorkflowStateTransitionAccess")
                For Each oDataRow In oDataTable.Rows
                    ' A new GUID is generated for each row, so no two rows end up sharing a key
                    ' even if they shared one before.
                    sGUID = Guid.NewGuid().ToString()
                    oDataRow("WorkflowStateTransAccessId") = GetGUID(sGUID)
                    oDataRow("CreatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                    oDataRow("CreatedOn") = DateTime.Now
                    ' Both update columns must exist before either is written; a table with only
                    ' one of them gets neither.
                    If oDataTable.Columns.Contains("UpdatedBy") And oDataTable.Columns.Contains("UpdatedOn") Then
                        oDataRow("UpdatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                        oDataRow("UpdatedOn") = DateTime.Now
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

#End Region

#Region "Change Id for State Access"
    ''' <summary>
    ''' Same pattern as the transition-access re-keying, applied to WorkflowStateEntityAccess rows
    ''' and their WorkflowEntityAccessid key. ProcessStatusFlag is not touched here.
    ''' </summary>
    Private Sub ChangeId_StateAccess(ByVal oDataSet As DataSet)
        Dim oDataRow As DataRow
        Dim oDataTable As New DataTable()
        Dim sGUID As String = [String].Empty
        Try
            If oDataSet.Tables.Contains("WorkflowStateEntityAccess") Then
                oDataTable = oDataSet.Tables("WorkflowStateEntityAccess")
                For Each oDataRow In oDataTable.Rows
                    sGUID = Guid.NewGuid().ToString()
                    oDataRow("WorkflowEntityAccessid") = GetGUID(sGUID)
                    oDataRow("CreatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                    oDataRow("CreatedOn") = DateTime.Now
                    If oDataTable.Columns.Contains("UpdatedBy") And oDataTable.Columns.Contains("UpdatedOn") Then
                        oDataRow("UpdatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                        oDataRow("UpdatedOn") = DateTime.Now
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

#End Region

#Region "Change Id for State Step"
    ''' <summary>
    ''' Re-keys every state step and carries the new id into every table listed below that refers to
    ''' it, then marks the step and stamps its audit columns.
    ''' </summary>
    Private Sub ChangeId_StateStep(ByVal oDataSet As DataSet)
        Dim oDataRow As DataRow
        Dim oDataTable As New DataTable()
        Dim sGUID As String = [String].Empty
        Dim iCount As Integer
        ' Each entry is table, referencing column, and a flag that tells UpdateField whether to
        ' set ProcessStatusFlag on the rows it changes. The Boolean literals are stored as the
        ' strings "True"/"False" and turned back into Booleans with CBool. Transitions are listed
        ' twice so that both their source and target step references follow the step.
        Dim sRelatedTables(,) As String = {{"WorkflowStateTransition", "FromStateId", True}, {"WorkflowStateTransition", "ToStateId", True}, {"WorkflowStateEntityAccess", "StateStepId", True}, {"WorkflowShapeLayout", "ShapeId", True}, {"WorkflowAutoTransitionConfig", "StateStepId", True}}
        Try
            If oDataSet.Tables.Contains("WorkflowStateStep") Then
                oDataTable = oDataSet.Tables("WorkflowStateStep")
                For Each oDataRow In oDataTable.Rows
                    sGUID = Guid.NewGuid().ToString()
                    ' Tables in the list that the DataSet lacks are skipped, so a partial DataSet
                    ' can be re-keyed.
                    For iCount = 0 To sRelatedTables.GetLength(0) - 1
                        If oDataSet.Tables.Contains(sRelatedTables(iCount, 0)) Then
                            ' The old id is read from the row here, before the row itself is
                            ' changed. Dependent rows are matched on that old value, so
                            ' overwriting StateStepId first would leave them pointing at an id
                            ' that no longer exists.
                            UpdateField(oDataRow("StateStepId").ToString(), sGUID, sRelatedTables(iCount, 1), oDataSet.Tables(sRelatedTables(iCount, 0)), CBool(sRelatedTables(iCount, 2)))
                        End If
                    Next
                    oDataRow("ProcessStatusFlag") = 1
                    ' Only now is the step's own key replaced, after all dependents have been
                    ' moved to the same new GUID.
                    oDataRow("StateStepId") = GetGUID(sGUID)
                    oDataRow("CreatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                    oDataRow("CreatedOn") = DateTime.Now
                    If oDataTable.Columns.Contains("UpdatedBy") And oDataTable.Columns.Contains("UpdatedOn") Then
                        oDataRow("UpdatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                        oDataRow("UpdatedOn") = DateTime.Now
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

#End Region

#Region "Change Id for State Definition"
    ''' <summary>
    ''' Re-keys the single definition row to the id supplied by the caller rather than a generated
    ''' one. The new id is carried into filters, steps, shape layouts and process definitions that
    ''' reference the old id. The copy is then set inactive and editable.
    ''' </summary>
    Private Sub ChangeId_StateDefinition(ByVal oDataSet As DataSet, ByVal sNewDefinitionId As String)
        Dim oDataRow As DataRow
        Dim oDataTable As New DataTable()
        Dim iCount As Integer
        ' Only filter rows get ProcessStatusFlag set by UpdateField. Steps, layouts and process
        ' definitions just have the definition id swapped.
        Dim sRelatedTables(,) As String = {{"WorkflowStateEntityFilter", "WorkflowStateDefinitionId", True}, {"WorkflowStateStep", "WorkflowStateDefinitionId", False}, {"WorkflowShapeLayout", "DefinitionId", False}, {"WorkflowProcessDefinition", "WorkflowStateDefinitionId", False}}
        Try
            If oDataSet.Tables.Contains("WorkflowStateDefinition") Then
                oDataTable = oDataSet.Tables("WorkflowStateDefinition")
                ' Only the first row is treated as the definition; any further rows in the table
                ' are not re-keyed.
                oDataRow = oDataTable.Rows(0)
                If oDataRow Is Nothing Then
                    Exit Sub
                End If
                ' As in the step re-keying, dependents are matched on the old definition id, so
                ' this loop has to run before that id is overwritten.
                For iCount = 0 To sRelatedTables.GetLength(0) - 1
                    If oDataSet.Tables.Contains(sRelatedTables(iCount, 0)) Then
                        UpdateField(oDataRow("WorkflowStateDefinitionId").ToString(), sNewDefinitionId, sRelatedTables(iCount, 1), oDataSet.Tables(sRelatedTables(iCount, 0)), CBool(sRelatedTables(iCount, 2)))
                    End If
                Next
                oDataRow("ProcessStatusFlag") = 1
                oDataRow("WorkflowStateDefinitionId") = GetGUID(sNewDefinitionId)
                ' A freshly copied definition starts inactive and editable. This matches
                ' WFCreateStateDefinition, where Editable is the negation of Active.
                oDataRow("Active") = False
                oDataRow("Editable") = True
                oDataRow("CreatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                oDataRow("CreatedOn") = DateTime.Now
                If oDataTable.Columns.Contains("UpdatedBy") And oDataTable.Columns.Contains("UpdatedOn") Then
                    oDataRow("UpdatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                    oDataRow("UpdatedOn") = DateTime.Now
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

#End Region

#Region "Change Id for Workflow Process Split Decision Table"
    ''' <summary>
    ''' Gives each split-decision row a new DecisionId by matching on the row's current DecisionId
    ''' within the same table. All rows that shared the old value are moved together to the first
    ''' GUID generated for it. The table's presence is checked by the outer If, so no per-entry
    ''' check is needed.
    ''' </summary>
    Private Sub ChangeId_WorkflowProcessSplitDecision(ByVal oDataSet As DataSet)
        Dim oDataRow As DataRow
        Dim oDataTable As New DataTable()
        Dim sGUID As String = [String].Empty
        Dim iCount As Integer
        Dim sRelatedTables(,) As String = {{"WorkflowProcessSplitDecision", "DecisionId", True}}
        Try
            If oDataSet.Tables.Contains("WorkflowProcessSplitDecision") Then
                oDataTable = oDataSet.Tables("WorkflowProcessSplitDecision")
                For Each oDataRow In oDataTable.Rows
                    sGUID = Guid.NewGuid().ToString()
                    For iCount = 0 To sRelatedTables.GetLength(0) - 1
                        ' UpdateField sets ProcessStatusFlag on the matched rows because the flag
                        ' in the list is True, and it stamps UpdatedBy/UpdatedOn when that column
                        ' exists.
                        UpdateField(oDataRow("DecisionId").ToString(), sGUID, sRelatedTables(iCount, 1), oDataSet.Tables(sRelatedTables(iCount, 0)), CBool(sRelatedTables(iCount, 2)))
                    Next
                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

#End Region

#Region "Change Id for Workflow Process Notification Table"
    ''' <summary>
    ''' Assigns each notification row a new NotificationId and marks it. No audit columns are
    ''' stamped and no other table is searched for the old id.
    ''' </summary>
    Private Sub ChangeId_WorkflowProcessNotification(ByVal oDataSet As DataSet)
        Dim oDataRow As DataRow
        Dim oDataTable As New DataTable()
        Dim sGUID As String = [String].Empty
        Try
            If oDataSet.Tables.Contains("WorkflowProcessNotification") Then
                oDataTable = oDataSet.Tables("WorkflowProcessNotification")
                For Each oDataRow In oDataTable.Rows
                    sGUID = Guid.NewGuid().ToString()
                    oDataRow("NotificationId") = GetGUID(sGUID)
                    oDataRow("ProcessStatusFlag") = 1
                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

#End Region

#Region "Change Id for Workflow Process Escalation Table"
    ''' <summary>
    ''' Same handling as notifications, applied to escalation rows and their EscalationId.
    ''' </summary>
    Private Sub ChangeId_WorkflowProcessEscalation(ByVal oDataSet As DataSet)
        Dim oDataRow As DataRow
        Dim oDataTable As New DataTable()
        Dim sGUID As String = [String].Empty
        Try
            If oDataSet.Tables.Contains("WorkflowProcessEscalation") Then
                oDataTable = oDataSet.Tables("WorkflowProcessEscalation")
                For Each oDataRow In oDataTable.Rows
                    sGUID = Guid.NewGuid().ToString()
                    oDataRow("EscalationId") = GetGUID(sGUID)
                    oDataRow("ProcessStatusFlag") = 1
                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

#End Region

#Region "Change Id for Workflow Process Step Prj Config"
    ''' <summary>
    ''' Re-keys project configuration rows of a process step and moves their phase rows to the new
    ''' configuration id before replacing the key. The move has to come first for the same reason as
    ''' in the state-step re-keying.
    ''' </summary>
    Private Sub ChangeId_WorkflowProcessStepPrjConfig(ByVal oDataSet As DataSet)
        Dim oDataRow As DataRow
        Dim oDataTable As New DataTable()
        Dim sGUID As String = [String].Empty
        Dim iCount As Integer
        ' The flag is False, so phase rows moved here do not get ProcessStatusFlag from
        ' UpdateField. The phase re-keying sets that flag on every phase row separately.
        Dim sRelatedTables(,) As String = {{"WorkflowProcessStepPrjPhase", "ProcessStepPrjConfigId", False}}
        Try
            If oDataSet.Tables.Contains("WorkflowProcessStepPrjConfig") Then
                oDataTable = oDataSet.Tables("WorkflowProcessStepPrjConfig")
                For Each oDataRow In oDataTable.Rows
                    sGUID = Guid.NewGuid().ToString()
                    For iCount = 0 To sRelatedTables.GetLength(0) - 1
                        If oDataSet.Tables.Contains(sRelatedTables(iCount, 0)) Then
                            UpdateField(oDataRow("ProcessStepPrjConfigId").ToString(), sGUID, sRelatedTables(iCount, 1), oDataSet.Tables(sRelatedTables(iCount, 0)), CBool(sRelatedTables(iCount, 2)))
                        End If
                    Next
                    oDataRow("ProcessStatusFlag") = 1
                    oDataRow("ProcessStepPrjConfigId") = GetGUID(sGUID)
                    oDataRow("CreatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                    oDataRow("CreatedOn") = DateTime.Now
                    If oDataTable.Columns.Contains("UpdatedBy") And oDataTable.Columns.Contains("UpdatedOn") Then
                        oDataRow("UpdatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                        oDataRow("UpdatedOn") = DateTime.Now
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

#End Region

#Region "Change Id for Workflow Process Step Prj Phase"
    ''' <summary>
    ''' Gives each project phase row a new key, stamps audit columns and marks it. Nothing refers to
    ''' the phase id inside this code, so there is no cascading.
    ''' </summary>
    Private Sub ChangeId_WorkflowProcessStepPrjPhase(ByVal oDataSet As DataSet)
        Dim oDataRow As DataRow
        Dim oDataTable As New DataTable()
        Dim sGUID As String = [String].Empty
        Try
            If oDataSet.Tables.Contains("WorkflowProcessStepPrjPhase") Then
                oDataTable = oDataSet.Tables("WorkflowProcessStepPrjPhase")
                For Each oDataRow In oDataTable.Rows
                    sGUID = Guid.NewGuid().ToString()
                    oDataRow("ProcessStepPrjPhaseId") = GetGUID(sGUID)
                    oDataRow("CreatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                    oDataRow("CreatedOn") = DateTime.Now
                    If oDataTable.Columns.Contains("UpdatedBy") And oDataTable.Columns.Contains("UpdatedOn") Then
                        oDataRow("UpdatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                        oDataRow("UpdatedOn") = DateTime.Now
                    End If
                    oDataRow("ProcessStatusFlag") = 1
                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

#End Region

#Region "Change Id for KM Attachment"
    ''' <summary>
    ''' Re-keys attachments and moves their availability and edit-permission rows to the new
    ''' attachment id first. Unlike the other tables, UpdatedBy/UpdatedOn on the attachment row
    ''' itself are not set.
    ''' </summary>
    Private Sub ChangeId_KMAttachment(ByVal oDataSet As DataSet)
        Dim oDataRow As DataRow
        Dim oDataTable As New DataTable()
        Dim sGUID As String = [String].Empty
        Dim iCount As Integer
        ' Both dependent tables are linked by AttachmentId, and both get ProcessStatusFlag set on
        ' the rows that move.
        Dim sRelatedTables(,) As String = {{"KMAvailableTo", "AttachmentId", True}, {"KMAllowEditTo", "AttachmentId", True}}
        Try
            If oDataSet.Tables.Contains("KMAttachment") Then
                oDataTable = oDataSet.Tables("KMAttachment")
                For Each oDataRow In oDataTable.Rows
                    sGUID = Guid.NewGuid().ToString()
                    For iCount = 0 To sRelatedTables.GetLength(0) - 1
                        If oDataSet.Tables.Contains(sRelatedTables(iCount, 0)) Then
                            UpdateField(oDataRow("AttachmentId").ToString(), sGUID, sRelatedTables(iCount, 1), oDataSet.Tables(sRelatedTables(iCount, 0)), CBool(sRelatedTables(iCount, 2)))
                        End If
                    Next
                    ' Overwritten only after both dependent tables have been switched from the old
                    ' id.
                    oDataRow("AttachmentId") = GetGUID(sGUID)
                    oDataRow("CreatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                    oDataRow("CreatedOn") = DateTime.Now
                    oDataRow("ProcessStatusFlag") = 1
                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Moves every row of oDataTable whose sKey equals sOldId over to sNewId. When bUpdateFlag is
    ''' set it also sets ProcessStatusFlag, and it stamps update audit columns when the table has
    ''' them. If no row matches, nothing changes.
    ''' </summary>
    Private Sub UpdateField(ByVal sOldId As String, ByVal sNewId As String, ByVal sKey As String, ByVal oDataTable As DataTable, ByVal bUpdateFlag As Boolean)
        Dim oDataRow As DataRow
        Dim bUpdateRequired As Boolean = True

        Try
            ' Only the UpdatedBy column is checked; a table that has it is also expected to have
            ' UpdatedOn.
            If oDataTable.Columns("UpdatedBy") Is Nothing Then
                bUpdateRequired = False
            End If

            ' Builds a filter expression such as FromStateId='old-guid' and iterates the rows
            ' DataTable.Select returns. Rows that no longer match after their key is changed are
            ' not revisited.
            For Each oDataRow In oDataTable.Select(sKey & "='" & sOldId & "'")
                oDataRow(sKey) = GetGUID(sNewId)
                ' The caller's flag comes from the third column of its related-table list,
                ' converted with CBool.
                If bUpdateFlag Then
                    oDataRow("ProcessStatusFlag") = 1
                End If
                If bUpdateRequired Then
                    oDataRow("UpdatedBy") = GetGUID(Me.structStateDefinition.ResourceId)
                    oDataRow("UpdatedOn") = DateTime.Now
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "State Definition related WorkflowSave Functions"

#Region "Create State Definition in to database"
    ''' <summary>
    ''' Inserts the definition held in structStateDefinition as a new row. CreatedOn is taken from
    ''' the database server clock and Deleted is fixed at 0.
    ''' </summary>
    Private Sub WFCreateStateDefinition()
        Dim sSQL As New StringBuilder
        Dim oDBAccess As New DBAccess()
        Dim oParamList As New ArrayList

        Try
            sSQL.Append("INSERT INTO WorkflowStateDefinition (WorkflowStateDefinitionId, Entity,Name,Field,Description, Active,Revision, CreatedBy, CreatedOn, Deleted, GroupId,editable) ")
            ' The ten ? placeholders are positional, so the parameters below must be added in
            ' exactly the column order of the INSERT list.
            sSQL.Append("VALUES (?,?,?,?,?,?,?,?, GetDate(), 0, ?,? )")
            With Me.structStateDefinition
                oParamList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(.StateDefinitionId)))
                oParamList.Add(New CPDBParameter("@Entity", DbType.[String], (.Entity)))
                oParamList.Add(New CPDBParameter("@Name", DbType.[String], (.Name)))
                oParamList.Add(New CPDBParameter("@Field", DbType.[String], (.Field)))
                oParamList.Add(New CPDBParameter("@Description", DbType.[String], (.Description)))
                oParamList.Add(New CPDBParameter("@Active", DbType.[Boolean], (.Active)))
                oParamList.Add(New CPDBParameter("@Revision", DbType.[String], (.Revision)))
                oParamList.Add(New CPDBParameter("@CreatedBy", DbType.Guid, GetGUID(.ResourceId)))
                oParamList.Add(New CPDBParameter("@GroupId", DbType.Guid, GetGUID(.GroupId)))
                ' Editable is stored as the opposite of Active: an active definition is saved
                ' locked, an inactive one editable.
                oParamList.Add(New CPDBParameter("@Editable", DbType.[Boolean], (IIf(.Active, False, True))))
                oDBAccess.ExecuteNonQuery(sSQL.ToString(), oParamList, CommandType.Text, 0)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
            End If
        End Try
    End Sub

#End Region

#Region "Update State Definition in to database"
    ''' <summary>
    ''' Updates the stored definition row identified by StateDefinitionId with the current field
    ''' values from structStateDefinition. UpdatedOn comes from the server clock.
    ''' </summary>
    Private Sub WFSaveStateDefinition()
        Dim sSQL As String = [String].Empty
        Dim oDBAccess As New DBAccess()
        Dim oParamList As New ArrayList

        Try
            ' Entity is not in the SET list, so an existing definition keeps its entity. The WHERE
            ' id is the last placeholder, so its parameter must be added last.
            sSQL = "UPDATE WorkflowStateDefinition SET Name=?, Description=?, Groupid=?,Active=?, Revision=?, Updatedby=?, UpdatedOn=GetDate(), Field=?, Editable = ? " & _
                    "WHERE WorkflowStateDefinitionId=?"
            With Me.structStateDefinition
                oParamList.Add(New CPDBParameter("@Name", DbType.[String], (.Name)))
                oParamList.Add(New CPDBParameter("@Description", DbType.[String], (.Description)))
                oParamList.Add(New CPDBParameter("@Groupid", DbType.Guid, GetGUID(.GroupId)))
                oParamList.Add(New CPDBParameter("@Active", DbType.[Boolean], (.Active)))
                oParamList.Add(New CPDBParameter("@Revision", DbType.[String], (.Revision)))
                oParamList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(.ResourceId)))
                oParamList.Add(New CPDBParameter("@Field", DbType.[String], (.Field)))
                ' An active definition is always saved as not editable, whatever Editable holds.
                ' An inactive one keeps its current Editable value; for example Active=False with
                ' Editable=False stays False.
                oParamList.Add(New CPDBParameter("@Editable", DbType.[Boolean], (IIf(.Active, False, .Editable))))
                oParamList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(.StateDefinitionId)))
                oDBAccess.ExecuteNonQuery(sSQL, oParamList, CommandType.Text, 0)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
            End If
        End Try
    End Sub

#End Region

#Region "Insert state definition filter based on workflow field"
    ''' <summary>
    ''' Replaces all entity filters of the current definition with the entries in sFilterCriteria,
    ''' deleting the old ones and inserting the new ones in one transaction.
    ''' </summary>
    Private Sub WFSaveWorkflowFilter(ByVal sFilterCriteria As String)
        Dim sSQL As String = [String].Empty
        Dim oDBAccess As New DBAccess()
        Dim oParamList As ArrayList = Nothing
        Dim oSearchList As New ArrayList()
        Dim oFieldValuelist As New ArrayList()
        Dim slBound As Integer
        Dim i As Integer
        Dim oCommonUIComponents As New CommonUIComponents

        Try
            ' Top-level entries are taken using the "||" delimiter. Each entry is then taken apart
            ' with "|" further down.
            oSearchList = oCommonUIComponents.ExtractField(sFilterCriteria, "||")
            slBound = oSearchList.Count - 1
            ' The old filters are deleted unconditionally. An empty criteria string therefore
            ' leaves the definition with no filters once the transaction commits.
            sSQL = "DELETE FROM WorkflowStateEntityFilter WHERE WorkflowStateDefinitionId=?"
            oParamList = New ArrayList()
            oParamList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
            oDBAccess.ExecuteWithTran(sSQL, oParamList, CommandType.Text, 0)

            ' Inserts are skipped when there are no entries or the first entry is empty. In those
            ' cases the transaction only contains the delete.
            If slBound > -1 AndAlso oSearchList(0).ToString().Length > 0 Then
                For i = 0 To slBound
                    oFieldValuelist = oCommonUIComponents.ExtractField(CStr(oSearchList(i)), "|")

                    sSQL = "INSERT INTO WorkflowStateEntityFilter (WorkflowStateDefinitionId, WorkflowField, FilterField, FilterFieldValue, Deleted) " & _
                    "VALUES(?,?,?,?,0)"
                    oParamList = New ArrayList()

                    oParamList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                    oParamList.Add(New CPDBParameter("@WorkflowField", DbType.[String], (structStateDefinition.Field)))
                    ' Only the first and third parts of each entry are stored, as field and value;
                    ' the second part is not saved. Each entry must yield at least three parts or
                    ' the index below fails and the whole transaction rolls back.
                    oParamList.Add(New CPDBParameter("@FilterField", DbType.[String], (oFieldValuelist(0))))
                    oParamList.Add(New CPDBParameter("@FilterFieldValue", DbType.[String], (oFieldValuelist(2))))
                    oDBAccess.ExecuteWithTran(sSQL, oParamList, CommandType.Text, 0)
                Next
            End If
            ' The delete and all inserts go through ExecuteWithTran and are committed together
            ' here.
            oDBAccess.CommitTran()
        Catch ex As Exception
            ' On any failure the delete is rolled back as well, so the previous filters stay in
            ' place.
            oDBAccess.RollbackTran()
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
            End If
        End Try
    End Sub

#End Region

#End Region

#Region "State Definition related Workflow Get Functions"

#Region "Get state definition details"
    ''' <summary>
    ''' Loads the stored definition named by structStateDefinition.StateDefinitionId back into the
    ''' structure's fields. With an empty id, or when no row matches, the structure is left
    ''' unchanged.
    ''' </summary>
    Private Sub WFGetStateDefinition()

        Dim sSQL As String = [String].Empty
        Dim oDBAccess As New DBAccess()
        Dim oParamList As New ArrayList
        Dim oDataReader As IDataReader = Nothing

        Try
            ' Length is read directly, so StateDefinitionId must not be Nothing here.
            If structStateDefinition.StateDefinitionId.Length > 0 Then
                sSQL = "SELECT Name, Description, Active, Revision, Field, GroupId, Editable, Entity " & _
                        "From WorkflowStateDefinition  WITH (NOLOCK) " & _
                        "WHERE WorkflowStateDefinitionId=?"
                ' The parameter's name does not matter to the single positional placeholder; only
                ' the id value bound to it does.
                oParamList.Add(New CPDBParameter("@Name", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                ' With CloseConnection, closing the reader in the Finally block also closes the
                ' connection it used.
                oDataReader = oDBAccess.ExecuteReader(sSQL, oParamList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                If oDataReader.Read() Then
                    With Me.structStateDefinition
                        .Name = oDataReader.GetString(0)
                        .Description = oDataReader.GetString(1)
                        .Active = CBool(oDataReader.GetValue(2))
                        .Revision = (oDataReader.GetString(3))
                        .Field = (oDataReader.GetString(4))
                        ' The reader indexes follow the column order of the SELECT. GroupId is
                        ' read with GetValue and converted to its string form rather than read as
                        ' a string.
                        .GroupId = (oDataReader.GetValue(5)).ToString()
                        .Editable = CBool(oDataReader.GetValue(6))
                        .Entity = (oDataReader.GetString(7))
                    End With
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' The reader is closed before DBAccess releases its objects, so the connection is
            ' freed even when reading throws.
            If oDataReader IsNot Nothing Then
                oDataReader.Close()
                oDataReader.Dispose()
            End If
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
            End If
        End Try
    End Sub

#End Region

#End Region

#Region "Layout related workflowsave/get functions"

#Region "Save Layout class shapes"
    ''' <summary>
    ''' Saves layout shapes from the XML document through UpdateLayoutShapes, sharing one DBAccess
    ''' so all its writes can be committed together or rolled back.
    ''' </summary>
    Private Sub WFSaveLayoutShapes(ByVal oXMLDoc As XmlDocument)
        Dim sSQL As New StringBuilder
        Dim oDBAccess As New DBAccess()

        Try
            ' UpdateLayoutShapes receives this DBAccess instance, which is why the commit and
            ' rollback here apply to the writes it makes.
            UpdateLayoutShapes(oXMLDoc, oDBAccess)
            oDBAccess.CommitTran()
        Catch ex As Exception
            oDBAccess.RollbackTran()
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
            End If
        End Try
    End Sub

#End Region

#End Region

End Class
End Namespace
