' Builds the rows of a dialog grid that list the workflow states a record can move to, then trims
' them by access and duplicates. FindStates4StateDefinition runs one of two state queries
' depending on iChanged and turns each reader row into a table row through AddToResultsTable. It
' then passes the table to checkTransitionAccess, which drops rows the resource may not reach. If
' no state row was found, FindObsoliteState adds one for the current code, and RemoveDuplicate
' runs last. Each query method opens and releases its own DBAccess, built from the class fields
' sConnString and sProviderString.
Imports Albezo.CommonServices.Extensions


Namespace Workflow.Filters
    Partial Public Class Dialogs

#Region "Private SubRoutines"

        ''' <summary>
        ''' Gets DataTable for populating Transition part of Dialog's Grid
        ''' </summary>
        ''' <param name="oDataTable">DataTable definition object</param>
        ''' <param name="oDataRow">DataRow definition object</param>
        ''' <param name="strCurrentStatus">Denotes Current Status of the dialog</param>
        ''' <param name="iChanged">Integer value to determine which part of Workflow had been changed</param>
        ''' <param name="strEntityID">ID of the Entity dialog points to</param>
        ''' <returns>DataTable</returns>
        ''' <remarks></remarks>
        Private Function FindStates4StateDefinition(ByVal oDataTable As DataTable, _
                ByVal oDataRow As DataRow, ByVal strWFField As String, _
                ByVal strCurrentStatus As String, ByVal iChanged As Integer, ByVal sResourceID As String, _
                ByVal sEntity As String, Optional ByVal strEntityID As String = "") As DataTable
            ' Fills oDataTable from one of two queries and returns the filtered table. Every row
            ' follows the nine-item layout written by AddToResultsTable. Each new row is inserted
            ' at a running index rather than appended, so the query's rows come first and keep
            ' their query order.
            Dim strQueryString As New Text.StringBuilder
            Dim iDisplayOrder As Integer = 0
            Dim oDataReader As IDataReader = Nothing
            Dim bInitialState As Integer = 0
            Dim dsWorkFlow As New DataSet
            Dim sPreviousTransitionID As String = String.Empty
            Dim strCurrentTransition As String = String.Empty
            Dim sStateDefinitionId As String = oDataRow(0).ToString
            Dim sLocalResourceId = String.Empty
            Dim oDataReader2 As IDataReader = Nothing
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = Nothing
            Dim oCollection As New ArrayList
            Try

                ' An empty sConnString selects the parameterless DBAccess constructor. Otherwise
                ' the class's connection and provider strings are passed in. The other methods in
                ' this file repeat this choice.
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                Else
                    oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                ' Values 1 and 2 run this branch, and 0 and 3 run the next one, so for those four
                ' values exactly one query runs. Any other value runs neither query, and the table
                ' only goes through the access filter and the duplicate removal.
                If iChanged = 1 Or iChanged = 2 Then 'if workflow second part changed

                    ' The lookup runs only when an entity id is given. With an empty id,
                    ' bInitialState stays 0, so iChanged = 1 still gets the reachable-state half
                    ' of the query.
                    If strEntityID.Length > 0 Then
                        If EntityWorkflowProcess(strEntityID).Tables(0).Rows.Count > 0 Then
                            bInitialState = 1
                        End If
                    End If

                    With strQueryString
                        ' This half lists the states in the definition that are targets of
                        ' transitions leaving the step whose code is the current status. Its
                        ' process column counts non-deleted transitions into that state, from
                        ' those source steps, that have a non-deleted WorkflowProcessDefinition.
                        If iChanged = 1 And bInitialState = 0 Then 'change definition and don't have process, add default state

                            .Append(" SELECT  wfss_ToState.code, wfss_ToState.Name, wfss_ToState.WorkflowStateDefinitionId, wfss_ToState.InitialState, ")
                            .Append(" (  select count(1) from WorkflowStateTransition t  WITH (NOLOCK) inner join WorkflowProcessDefinition d  WITH (NOLOCK) on d.TransitionId=t.TransitionId and d.Deleted=0x0 ")
                            .Append("    where t.ToStateId=wfss_ToState.StateStepId and t.Deleted=0x0 and t.FromStateId in ")
                            .Append("   ( ")
                            .Append("       Select wfst_FromState.Fromstateid FROM WorkflowStateStep wfss_FromState  WITH (NOLOCK) INNER JOIN  ")
                            .Append(" " & vbTab & vbTab & "WorkflowStateTransition wfst_FromState  WITH (NOLOCK) ON wfss_FromState.StateStepId = wfst_FromState.FromStateId ")
                            .Append(" " & vbTab & vbTab & "WHERE wfss_FromState.Deleted = 0x0 AND wfst_FromState.Deleted = 0x0  and wfss_FromState.Code = ? AND wfss_FromState.WorkflowStateDefinitionId = ? ")
                            .Append(" " & vbTab & ") ")
                            .Append(" ) as process, ")
                            .Append(" '{00000000-0000-0000-0000-000000000000}' as togostate, '{00000000-0000-0000-0000-000000000000}' as InitialTransition ")
                            .Append(" FROM WorkflowStateStep wfss_ToState  WITH (NOLOCK) ")
                            .Append(" WHERE wfss_ToState.Deleted = 0x0 and wfss_ToState.WorkflowStateDefinitionId = ?  ")
                            .Append(" and wfss_ToState.StateStepId in ( ")
                            .Append("   Select wfst_FromState.ToStateId ")
                            .Append("   FROM WorkflowStateStep wfss_FromState  WITH (NOLOCK) INNER JOIN ")
                            .Append("   WorkflowStateTransition wfst_FromState  WITH (NOLOCK) ON wfss_FromState.StateStepId = wfst_FromState.FromStateId ")
                            .Append("   WHERE wfss_FromState.Deleted = 0x0 AND wfst_FromState.Deleted = 0x0 ")
                            .Append("   and wfss_FromState.Code = ? AND wfss_FromState.WorkflowStateDefinitionId = ? ) ")
                            ' UNION, not UNION ALL, so identical rows from both halves collapse
                            ' into one. The current-state row carries 0 in the process column, so
                            ' it stays separate from a reachable row for the same code whose count
                            ' is nonzero.
                            .Append(" UNION ")
                        End If
                        ' This half is always present and returns only the step whose code equals
                        ' the current status. Because it follows the UNION, the ORDER BY Name
                        ' sorts the combined result.
                        .Append(" SELECT wfss.code, wfss.name, wfss.WorkflowStateDefinitionId, wfss.InitialState, 0, '{00000000-0000-0000-0000-000000000000}' ,")
                        .Append("'{00000000-0000-0000-0000-000000000000}' as InitialTransition ")
                        .Append(" FROM WorkflowStateStep wfss  WITH (NOLOCK) ")
                        .Append(" WHERE wfss.WorkflowStateDefinitionId = ?  and Code = ? and wfss.Deleted=0 ")
                        .Append(" order by Name ")
                    End With

                    ' The ? markers are bound by position, so the parameter names are only labels
                    ' and the order of Add calls must match the text. These five fill, in order:
                    ' the two markers in the process subquery (code, definition), the outer
                    ' definition id, then the IN subquery's code and definition.
                    If iChanged = 1 And bInitialState = 0 Then 'change definition and don't have process, add default state
                        oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FromCode", DbType.String, strCurrentStatus))
                        oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FromWorkflowStateDefinitionId", DbType.Guid, oDataRow(0)))
                        oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ToStateWorkflowStateDefinitionId", DbType.Guid, oDataRow(0)))
                        oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Code", DbType.String, strCurrentStatus))
                        oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FromStateWorkflowStateDefinitionId", DbType.Guid, oDataRow(0)))
                    End If
                    ' These two are always added last because the final half of the text ends with
                    ' "WorkflowStateDefinitionId = ? and Code = ?".
                    oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Union_StateDefID", DbType.Guid, oDataRow(0)))
                    oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Union_Code", DbType.String, strCurrentStatus))
                    oDataReader = oDBAccess.ExecuteReader(strQueryString.ToString, oCollection, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                    oCollection.Clear()
                    ' Insertion at iDisplayOrder keeps query order ahead of any rows already in
                    ' the table. For example, if the table holds rows X and Y and the reader
                    ' yields A then B, the result is A, B, X, Y.
                    While (oDataReader.Read())
                        oDataRow = AddToResultsTable(oDataTable, oDataRow, strWFField, oDataReader, strCurrentStatus)
                        oDataTable.Rows.InsertAt(oDataRow, iDisplayOrder)
                        oDataTable.AcceptChanges()
                        iDisplayOrder += 1
                    End While
                    oDataReader.Close()
                    ' Replacing the whole text with an empty string clears the builder so that any
                    ' later query text starts fresh.
                    strQueryString.Replace(strQueryString.ToString, String.Empty)
                End If

                ' This branch lists only the definition's steps flagged InitialState. Its rows
                ' therefore all carry a true InitialState value, which later exempts them from the
                ' access check.
                If iChanged = 0 Or iChanged = 3 Then 'if workflow first part changed or creating dialog

                    With strQueryString
                        .Append(" SELECT wfss_ToState.code, wfss_ToState.Name, wfss_ToState.WorkflowStateDefinitionId, wfss_ToState.InitialState, ")
                        ' The process count joins WorkflowProcessDefinition on the passed
                        ' transition id rather than on t. It is therefore nonzero only when a
                        ' non-deleted definition exists for that id and the state has non-deleted
                        ' outgoing transitions.
                        .Append(" (select count(1) from WorkflowStateTransition t  WITH (NOLOCK) INNER JOIN WorkflowProcessDefinition d  WITH (NOLOCK) on d.TransitionId=? and d.Deleted=0x0 ")
                        .Append(" where t.Fromstateid=wfss_ToState.StateStepId and t.Deleted=0x0) as process, ")
                        ' togostate is the code of the non-deleted target step of the transition
                        ' with the passed id. When no such row exists, ISNULL substitutes the same
                        ' literal used for the other columns.
                        .Append(" isnull((select ts.Code from WorkflowStateTransition t  WITH (NOLOCK) inner join WorkflowStateStep ts  WITH (NOLOCK) on t.ToStateId=ts.StateStepId and ts.Deleted=0x0 ")
                        .Append(" where t.TransitionId=? and t.Deleted=0x0),'{00000000-0000-0000-0000-000000000000}') as togostate, ")
                        .Append("'{00000000-0000-0000-0000-000000000000}' as InitialTransition ")
                        .Append(" FROM WorkflowStateStep wfss_ToState  WITH (NOLOCK) ")
                        .Append(" WHERE wfss_ToState.Deleted = 0x0 and wfss_ToState.WorkflowStateDefinitionId = ? ")
                        .Append(" and wfss_ToState.InitialState  = 0x1 ")
                    End With

                    ' Both transition-id markers receive the same value, converted to a Guid by
                    ' GetGUID from this literal.
                    sPreviousTransitionID = "{00000000-0000-0000-0000-000000000000}"
                    oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@TransitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sPreviousTransitionID)))
                    oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@TransitionId2", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sPreviousTransitionID)))
                    oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ToStateWorkflowStateDefinitionId", DbType.Guid, oDataRow(0)))
                    oDataReader2 = oDBAccess.ExecuteReader(strQueryString.ToString, oCollection, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                    oCollection.Clear()

                    ' Clearing the status gives every row an empty from-code in item 4.
                    ' RemoveDuplicate then searches for an empty Code.
                    strCurrentStatus = String.Empty
                    While (oDataReader2.Read())
                        oDataRow = AddToResultsTable(oDataTable, oDataRow, strWFField, oDataReader2, strCurrentStatus)
                        oDataTable.Rows.InsertAt(oDataRow, iDisplayOrder)
                        oDataTable.AcceptChanges()
                        iDisplayOrder += 1
                    End While
                    oDataReader2.Close()
                End If

                ' The connection is released before checkTransitionAccess, which opens its own
                ' DBAccess. Setting the variable to Nothing keeps the Finally block from releasing
                ' it a second time.
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If

                'add resource type check
                oDataTable = checkTransitionAccess(oDataTable, sResourceID, strEntityID, sEntity)

                ' A zero count with iChanged 1 or 2 means even the UNION's final half found no
                ' step with the current code in this definition. Because the read loop never ran,
                ' oDataRow is still the caller's row, so Item(0) is the same definition id used in
                ' the query parameters.
                If (iDisplayOrder = 0 And iChanged = 1) Or (iDisplayOrder = 0 And iChanged = 2) Then   'change workflow definition and no process attached.
                    oDataTable = FindObsoliteState(oDataTable, strCurrentStatus, sEntity, oDataRow.Item(0).ToString)
                End If
                ' Duplicate removal runs last, after FindObsoliteState may have inserted its row.
                Return RemoveDuplicate(oDataTable, strCurrentStatus)

            Catch ex As Exception
                ' The message is rethrown with the original exception kept as the inner exception.
                ' The other methods do the same.
                Throw (New Exception(ex.Message, ex))

            Finally
                strQueryString = Nothing
                ' The readers are closed and disposed here too, covering an exception thrown
                ' before the normal Close calls were reached.
                If oDataReader IsNot Nothing Then
                    If Not (oDataReader.IsClosed) Then oDataReader.Close()
                    oDataReader.Dispose()
                    oDataReader = Nothing
                End If
                If oDataReader2 IsNot Nothing Then
                    If Not (oDataReader2.IsClosed) Then oDataReader2.Close()
                    oDataReader2.Dispose()
                    oDataReader2 = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Function

        'Remove current state added by FindObsoliteState from the AvailableTransitionState table
        Private Function RemoveDuplicate(ByVal oDataTable As DataTable, ByVal sCurrentStatus As String) As DataTable
            Try
                ' The filter uses the caller's column names Code and Process. Only the first
                ' matching row is removed; with no match, the table is returned unchanged.
                Dim drs() As DataRow = oDataTable.Select("Code='" + sCurrentStatus + "' and Process=1")
                If drs.Length > 0 Then oDataTable.Rows.Remove(drs(0))
                Return oDataTable
            Catch ex As Exception
                Throw (New Exception(ex.Message, ex))
            End Try
        End Function

        ''' <summary>
        ''' Get the state has been removed from the state definition, but still has some dialog records belongs to it.
        ''' </summary>
        ''' <param name="oTable">datatable contains available transitions</param>
        ''' <param name="strCurrentStatus">current code value in the dialog record</param>
        ''' <param name="sEntity">current entity</param>
        ''' <param name="sStateDefId">state definition id for the dialog record</param>
        ''' <returns>insert a state just removed from the state definition to the AvailableTransitionState table  </returns>
        ''' <remarks></remarks>
        Private Function FindObsoliteState(ByVal oTable As DataTable, ByVal strCurrentStatus As String, _
               ByVal sEntity As String, ByVal sStateDefId As String) As DataTable

            ' Looks up a display name for a status code through the entity's workflow field
            ' metadata. It then inserts a row for that code at the top of the table, using the
            ' same nine-item layout as AddToResultsTable.
            Dim strQueryString As New Text.StringBuilder
            Dim sDataSet As New DataSet
            Dim drFilterInfo As DataTable = New DataTable
            Dim tmpDataSet As New DataSet
            Dim r As DataRow
            Dim strName As String = String.Empty

            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = Nothing
            Dim oCollection As New ArrayList

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                Else
                    oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                ' The query returns the extension rows for fields of the given entity whose
                ' CPMetaData entry has AllowWF = 1. Each row holds the lookup SQL, the key column
                ' name, the key data type and the field name.
                With strQueryString
                    .Append("select ext.LookUpStatement,ext.KeyIdName,ext.KeyIdDataType,ext.Field ")
                    .Append("from CPMetaDataExtension ext  WITH (NOLOCK) inner join CPMetaData c  WITH (NOLOCK) ")
                    .Append("on c.Entity=ext.Entity and c.AllowWF=1 and c.Entity=? and c.Field=ext.Field ")
                End With

                oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, sEntity))
                sDataSet = oDBAccess.ExecuteDataSet(strQueryString.ToString, oCollection, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                oCollection.Clear()
                drFilterInfo = sDataSet.Tables(0)

                ' Only the first metadata row is used. Its LookUpStatement must already be a query
                ' that accepts an appended " and <key>=?" condition, such as one ending in a WHERE
                ' clause.
                If drFilterInfo.Rows.Count > 0 Then
                    With strQueryString
                        .Replace(strQueryString.ToString, String.Empty)
                        .Append(drFilterInfo.Rows(0).Item(0))
                        .Append(" and ")
                        .Append(drFilterInfo.Rows(0).Item(1))
                        .Append("=? ")
                    End With
                    ' The type name is compared in upper case, so "guid" and "Guid" both bind a
                    ' Guid parameter. Any other value binds the code as a string.
                    If drFilterInfo.Rows(0).Item(2).ToString.ToUpper = "GUID" Then
                        oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Code", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(strCurrentStatus)))
                    Else 'string 
                        oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Code", DbType.String, strCurrentStatus))
                    End If
                    tmpDataSet = oDBAccess.ExecuteDataSet(strQueryString.ToString, oCollection, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                    oCollection.Clear()
                    ' The name is read from the second column of the first lookup row. When the
                    ' lookup returns no rows, or no metadata row exists, the name stays empty.
                    If tmpDataSet.Tables(0).Rows.Count > 0 Then strName = tmpDataSet.Tables(0).Rows(0).Item(1)
                End If
                r = oTable.NewRow
                ' Without a metadata row, item 0 is left at its default value.
                If drFilterInfo.Rows.Count > 0 Then r.Item(0) = drFilterInfo.Rows(0)("Field")
                r.Item(1) = strCurrentStatus
                r.Item(2) = strName
                r.Item(3) = sStateDefId
                ' Items 1 and 4 both hold the current code, so the row describes the current state
                ' itself. The caller inserts it after checkTransitionAccess has run, so the access
                ' filter never removes it.
                r.Item(4) = strCurrentStatus
                r.Item(5) = 0
                r.Item(6) = 0
                r.Item(7) = "{00000000-0000-0000-0000-000000000000}"
                r.Item(8) = "{00000000-0000-0000-0000-000000000000}"
                ' Index 0 puts the current state first in the grid.
                oTable.Rows.InsertAt(r, 0)
                oTable.AcceptChanges()
                Return oTable
            Catch ex As Exception
                Throw (New Exception(ex.Message, ex))
            Finally
                strQueryString = Nothing
                If tmpDataSet IsNot Nothing Then
                    tmpDataSet.Dispose()
                    tmpDataSet = Nothing
                End If
                If sDataSet IsNot Nothing Then
                    sDataSet.Dispose()
                    sDataSet = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Function


        'remove invalid transitions from the AvailableTransitionState table
        'in case they are already there. Fix for CPIN 2169
        Private Function checkTransitionAccess(ByVal oTable As DataTable, ByVal sResourceId As String, ByVal sEntityId As String, ByVal sEntity As String) As DataTable
            ' Removes each row whose transition carries access entries that none of the resource's
            ' identities satisfy. Rows with no access entries at all are kept.
            Dim strQueryString As New Text.StringBuilder
            Dim strQueryString2 As New Text.StringBuilder
            Dim sDataSet As New DataSet
            Dim drFilterInfo As DataTable = New DataTable
            Dim r As DataRow
            Dim bHasAccess As Boolean = False
            Dim iCount As Integer = 0

            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = Nothing
            Dim oCollection As New ArrayList
            Dim oDataReader As IDataReader = Nothing

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                Else
                    oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                'for each row in available transitions, find out who the Participant is
                With strQueryString
                    ' For one row, the query finds the access entries of the non-deleted
                    ' transition from the step with code item 4 to the step with code item 1, both
                    ' in definition item 3. Markers bind in the order: target code, definition,
                    ' source code, definition.
                    .Append("select a.ParticipantType, a.ParticipantCode, a.ParticipantId ")
                    .Append("from WorkflowStateTransitionAccess a join WorkflowStateTransition t on a.TransitionId=t.TransitionId and t.Deleted=0 ")
                    .Append("join WorkflowStateStep ts on t.ToStateId=ts.StateStepId and ts.Deleted=0 and ts.Code=? and ts.WorkflowStateDefinitionId=? ")
                    .Append("join WorkflowStateStep fs on t.FromStateId=fs.StateStepId and fs.Code=? and fs.Deleted=0 and fs.WorkflowStateDefinitionId=? where a.Deleted = 0 ")
                End With
                ' Used for UDR participants; a returned row means the resource holds the role.
                strQueryString2.Append("select ResourceId from ResourceRole where RoleId=? and ResourceId=?")
                'Fix for CPIN 2169 where Role was entered to the transition table instead of Resource
                'Added code to inspect the role assignments for the resource and see if the resource has the
                'required role to view that transition

                While (iCount <= oTable.Rows.Count - 1)
                    ' A While loop with a manual index is used because removing a row shifts the
                    ' rows after it down by one.
                    r = oTable.Rows(iCount)
                    ' Rows whose code equals the from-code (case-insensitive) or whose item 5
                    ' (InitialState) is true are kept without a check. All rows from the
                    ' initial-state query fall into this group.
                    If String.Compare(r(1).ToString.ToUpper, r(4).ToString.ToUpper) <> 0 And r(5) = False Then
                        oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@code", DbType.String, r(1)))
                        oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StateDefId1", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(r(3))))
                        oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@fromcode", DbType.String, r(4)))
                        oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StateDefId2", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(r(3))))
                        sDataSet = oDBAccess.ExecuteDataSet(strQueryString.ToString, oCollection, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                        oCollection.Clear()

                        drFilterInfo = sDataSet.Tables(0)
                        bHasAccess = False
                        ' Each entry is tested in turn, and the first one that grants access stops
                        ' the loop.
                        If drFilterInfo.Rows.Count > 0 Then

                            For Each dr As DataRow In drFilterInfo.Rows
                                ' RES passes when the participant id text occurs anywhere inside
                                ' the resource id text, ignoring case. Braces around the resource
                                ' id therefore do not stop a match.
                                If String.Compare(dr("ParticipantType").ToString.ToUpper, "RES") = 0 Then
                                    If InStr(sResourceId.ToUpper, dr("ParticipantId").ToString.ToUpper) > 0 Then
                                        bHasAccess = True
                                        Exit For
                                    End If
                                ElseIf String.Compare(dr("ParticipantType").ToString.ToUpper, "UDR") = 0 Then
                                    ' UDR treats ParticipantId as a role id and checks
                                    ' ResourceRole for that role paired with the resource.
                                    oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RoleId", DbType.Guid, dr("ParticipantId")))
                                    oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sResourceId)))
                                    oDataReader = oDBAccess.ExecuteReader(strQueryString2.ToString, oCollection, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                                    oCollection.Clear()
                                    ' On a match the reader is closed before leaving the loop;
                                    ' otherwise it is disposed before the next entry. The Finally
                                    ' block handles whichever reader remains.
                                    If oDataReader.Read Then
                                        bHasAccess = True
                                        oDataReader.Close()
                                        Exit For
                                    End If
                                    oDataReader.Dispose()
                                ElseIf String.Compare(dr("ParticipantType").ToString.ToUpper, "SDR") = 0 Then
                                    Dim sdr As New DataTable
                                    ' SDR asks a Process object, given the same connection string,
                                    ' for the entity record's participant table for this code.
                                    Dim p As New Albezo.Workflow.Instances.Process With {
                                        .sConnString = sConnString
                                    }
                                    sdr = p.GetSDR(sEntity, sEntityId, dr("ParticipantCode").ToString.ToUpper)
                                    If sdr IsNot Nothing Then
                                        sdr.Columns(0).ColumnName = "id"
                                        ' The first column is renamed to id so the filter can name
                                        ' it. Braces are stripped from the resource id so that it
                                        ' compares with the returned ids in their text form.
                                        If sdr.Select("id ='" & sResourceId.Replace("{", String.Empty).Replace("}", String.Empty) & "'").Length > 0 Then
                                            bHasAccess = True
                                            Exit For
                                        End If
                                    Else
                                        ' A Nothing result denies access and stops checking, even
                                        ' if a later entry would have granted it.
                                        bHasAccess = False
                                        Exit For
                                    End If
                                    'resource is a member of the workgroup
                                ElseIf String.Compare(dr("ParticipantType").ToString.ToUpper, "WGP") = 0 Then
                                    Dim sQuery3 As New Text.StringBuilder
                                    ' WGP checks non-historical membership in the workgroup named
                                    ' by ParticipantId.
                                    sQuery3.Append("select WorkgroupId from workgroupMember where WorkgroupId=? and ResourceId=? and Historical=0")
                                    oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkgroupID", DbType.Guid, dr("ParticipantId")))
                                    oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceID", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sResourceId)))
                                    oDataReader = oDBAccess.ExecuteReader(sQuery3.ToString, oCollection, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                                    oCollection.Clear()
                                    If oDataReader.Read Then
                                        bHasAccess = True
                                        oDataReader.Close()
                                        Exit For
                                    End If
                                    oDataReader.Dispose()
                                ElseIf String.Compare(dr("ParticipantType").ToString.ToUpper, "GGP") = 0 Then
                                    Dim sQuery3 As New Text.StringBuilder
                                    ' GGP makes the same check, but matches GlobalWorkgroupId
                                    ' instead of WorkgroupId.
                                    sQuery3.Append("select GlobalWorkgroupId from workgroupMember where GlobalWorkgroupId=? and ResourceId=? and Historical=0")
                                    oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkgroupID", DbType.Guid, dr("ParticipantId")))
                                    oCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceID", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sResourceId)))
                                    oDataReader = oDBAccess.ExecuteReader(sQuery3.ToString, oCollection, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                                    oCollection.Clear()
                                    If oDataReader.Read Then
                                        bHasAccess = True
                                        oDataReader.Close()
                                        Exit For
                                    End If
                                    oDataReader.Dispose()
                                End If
                            Next
                        Else
                            bHasAccess = True
                        End If
                        ' The result rows are cleared before the next table row runs its own
                        ' query. Entries with an unrecognised participant type grant nothing, so
                        ' if every entry is unrecognised the row is removed.
                        drFilterInfo.Clear()
                        drFilterInfo.AcceptChanges()

                        If Not bHasAccess Then
                            oTable.Rows.Remove(r)
                            ' The decrement cancels the increment below, so the row that moved
                            ' into this index is checked next. For example, removing the row at
                            ' index 1 of three leaves iCount at 1, and the former index 2 row is
                            ' tested.
                            iCount -= 1
                        End If
                    End If
                    iCount += 1
                End While
                ' AcceptChanges commits the removals before the table is handed back.
                oTable.AcceptChanges()
                Return oTable
            Catch ex As Exception
                Throw (New Exception(ex.Message, ex))
            Finally
                strQueryString = Nothing
                strQueryString2 = Nothing
                If sDataSet IsNot Nothing Then
                    sDataSet.Dispose()
                    sDataSet = Nothing
                End If
                If oDataReader IsNot Nothing Then
                    If Not (oDataReader.IsClosed) Then oDataReader.Close()
                    oDataReader.Dispose()
                    oDataReader = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Check state definition in dialog against the selected workflow
        ''' </summary>
        ''' <param name="sOrgStateDefinitionID">guid for the state declared in the dialog</param>
        ''' <param name="sNewStateDefinitionId">guid for the newly selected workflow declared in the dialog</param>
        ''' <returns>return true if two workflow uses same state definition, otherwise return false</returns>
        ''' <remarks></remarks>
        Private Function UsesSameFilter(ByVal sOrgStateDefinitionID As String, ByVal sNewStateDefinitionId As String) As Boolean
            ' Returns True when both definition ids exist and belong to the same GroupId. A
            ' missing id, a different group or a NULL GroupId produces no row, and the method
            ' returns False.
            Dim sbSQL As New Text.StringBuilder
            Dim oDBAccess As CommonServices.DataAccess.DBAccess = Nothing
            Dim arrParams As New ArrayList
            Try
                sbSQL.Append("SELECT 1 FROM WorkflowStateDefinition ws1  WITH (NOLOCK) INNER JOIN ")
                sbSQL.Append("WorkflowStateDefinition ws2  WITH (NOLOCK) ON ws1.GroupId=ws2.GroupId ")
                sbSQL.Append("WHERE ws1.WorkflowStateDefinitionID=? and ")
                sbSQL.Append("ws2.WorkflowStateDefinitionID=? ")

                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                Else
                    oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                arrParams.Add(New CommonServices.DataAccess.CPDBParameter("@OrigWorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sOrgStateDefinitionID)))
                arrParams.Add(New CommonServices.DataAccess.CPDBParameter("@NewWorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sNewStateDefinitionId)))
                ' ExecuteScalar yields Nothing when the query returns no row, so the result
                ' depends only on whether a joined row exists.
                If oDBAccess.ExecuteScalar(sbSQL.ToString, arrParams, CommandType.Text, 0) Is Nothing Then
                    Return False
                End If
                Return True
            Catch ex As Exception
                Throw (New Exception(ex.Message, ex))
            End Try
        End Function

        ''' <summary>
        ''' Builds DataRow object for populating Grid data
        ''' </summary>
        ''' <param name="oDataTable">DataTable definition object</param>
        ''' <param name="oDataRow">DataRow definition object</param>
        ''' <param name="strField">Represents WorkflowStateDefinitionId Field</param>
        ''' <param name="oReader">DataReader object</param>
        ''' <param name="strCurrentStatus">Represents Current Status of Dialog</param>
        ''' <returns>DataRow</returns>
        ''' <remarks></remarks>
        Private Function AddToResultsTable(ByVal oDataTable As DataTable, ByVal oDataRow As DataRow, _
        ByVal strField As String, ByVal oReader As IDataReader, ByVal strCurrentStatus As String) As DataRow
            ' The row passed in is ignored and replaced by a new, unattached row. The caller must
            ' insert it into the table itself.
            oDataRow = oDataTable.NewRow
            ' Set the values for FieldLabel, FieldName and FieldValue on change of Workflow
            oDataRow.Item(0) = strField
            ' The reader's column ordinals must follow the SELECT lists above: code, name,
            ' definition id, InitialState, process, togostate, InitialTransition. These go to
            ' items 1, 2, 3, 5, 6, 7 and 8.
            oDataRow.Item(1) = oReader.GetValue(0)
            oDataRow.Item(2) = oReader.GetValue(1)
            oDataRow.Item(3) = oReader.GetValue(2)
            ' Item 4 keeps the from-state code that checkTransitionAccess compares with item 1 to
            ' build its transition lookup.
            oDataRow.Item(4) = strCurrentStatus
            oDataRow.Item(5) = oReader.GetValue(3)
            oDataRow.Item(6) = oReader.GetValue(4)
            oDataRow.Item(7) = oReader.GetValue(5)
            oDataRow.Item(8) = oReader.GetValue(6)
            Return oDataRow
        End Function

    End Class
End Namespace
