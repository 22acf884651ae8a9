' Checks imported workflow-state data against the database, either pruning the imported DataSet or
' reporting whether the referenced records are still valid. CheckImportDefinitionFilters removes
' entity-filter rows whose value matches neither a configured lookup statement nor a code detail.
' CheckImportAutoTransitionConfig instead sets the Deleted column on auto-transition rows whose
' values cannot be found, using one of three helper functions chosen by the row's FieldType. The
' three Validate functions each run a query keyed by a state definition id and return False once
' any row comes back, meaning some participant, email template or survey reference is not current.
' Every method creates its own DBAccess and calls ReleaseObjects in its Finally block.
Imports System.Data
Imports System.Text
Imports Albezo.Core
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.DataAccess

Namespace Workflow.State
Partial Public Class Validate
    ''' <summary>
    ''' Expects a WorkflowStateDefinition table with at least one row, because its Entity is read
    ''' from Rows(0). WorkflowStateEntityFilter may be absent, in which case nothing is checked.
    ''' Each filter row is kept only if its FilterFieldValue is found, first through the lookup
    ''' metadata and then through codedetail.
    ''' </summary>
    Private Sub CheckImportDefinitionFilters(ByVal oDataSet As DataSet)

        Dim oDataTable As DataTable
        Dim oDataRow As DataRow
        Dim strEntity As String = String.Empty
        Dim strField As String = String.Empty
        Dim strFilterFieldValue As String = String.Empty
        Dim strLookupstatement As String = String.Empty
        Dim strlookupKeyIDName As String = String.Empty
        Dim strKeyIDDataType As String = String.Empty
        Dim strSQLStatementValidate As String = String.Empty
        Dim strSQLStatementMeatadata As String = String.Empty
        Dim odrMetaData As IDataReader = Nothing
        ' One DBAccess serves the metadata reader and both scalar queries, so ReleaseObjects is
        ' called after the reader closes and before the same instance is reused.
        Dim dba As New DBAccess

        Dim arParams As ArrayList = Nothing
        Dim i As Integer = 0
        Dim bHasValue As Boolean = False
        Try
            ' Every filter row is checked against this single entity, taken from the definition's
            ' first row.
            strEntity = CType(oDataSet.Tables("WorkflowStateDefinition").Rows(0)("Entity"), String)
            oDataTable = oDataSet.Tables("WorkflowStateEntityFilter")
            If (Not (oDataTable Is Nothing)) Then
                ' An index loop is used instead of For Each because rows are removed inside the
                ' loop, and Rows.Count is re-read on every pass.
                Do While (i <= (oDataTable.Rows.Count - 1))
                    oDataRow = oDataTable.Rows(i)
                    strField = CType(oDataRow("FilterField"), String)
                    strFilterFieldValue = CType(oDataRow("FilterFieldValue"), String)
                    ' These are reset per row, so a filter whose field has no metadata row does
                    ' not reuse the previous filter's lookup statement.
                    bHasValue = False
                    strLookupstatement = String.Empty
                    strlookupKeyIDName = String.Empty
                    strKeyIDDataType = String.Empty
                    strSQLStatementMeatadata = "select Lookupstatement, keyIDName, KeyIDDataType from cpmetadataextension where entity = ? and field = ?"
                    arParams = New ArrayList
                    arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@strEntity", DbType.String, strEntity))
                    arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@field", DbType.String, strField))
                    odrMetaData = dba.ExecuteReader(strSQLStatementMeatadata, arParams, CommandType.Text, CommandBehavior.CloseConnection)
                    ' If several metadata rows match the entity and field, the values from the
                    ' last row read are used.
                    While (odrMetaData.Read())
                        strLookupstatement = CType(odrMetaData.Item(0), String)
                        strlookupKeyIDName = CType(odrMetaData.Item(1), String)
                        strKeyIDDataType = CType(odrMetaData.Item(2), String)
                    End While
                    ' The reader was opened with CloseConnection, so closing it also closes its
                    ' connection before the validation queries run.
                    If (Not (odrMetaData Is Nothing)) Then
                        odrMetaData.Close()
                        odrMetaData.Dispose()
                    End If
                    If (Not (dba Is Nothing)) Then
                        dba.ReleaseObjects()
                    End If
                    ''''validation the referenced record exist or not
                    If (String.Compare(strLookupstatement, String.Empty) <> 0) Then
                        ' The configured statement is wrapped as a derived table and filtered on
                        ' its key column. For example, statement S and key K give "select * from
                        ' (S) t WHERE K=?", and the filter value is bound as the parameter.
                        strSQLStatementValidate = "select * from (" & strLookupstatement & ") t WHERE " & strlookupKeyIDName & "=?"
                        arParams = New ArrayList
                        ' The key type is compared case-insensitively. GUID values are converted
                        ' with GetGUID, and STRING, empty or any other type is bound as a string.
                        If (String.Compare(strKeyIDDataType, "STRING", True) = 0) Then
                            arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Field", DbType.String, strFilterFieldValue))
                        ElseIf (String.Compare(strKeyIDDataType, "GUID", True) = 0) Then
                            arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Field", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(strFilterFieldValue)))
                        Else
                            arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Field", DbType.String, strFilterFieldValue))
                        End If
                        ' A Nothing result from ExecuteScalar means no row matched the key.
                        If Not (dba.ExecuteScalar(strSQLStatementValidate, arParams, CommandType.Text) Is Nothing) Then
                            bHasValue = True
                        End If
                    End If
                    ''''validate the code value existing or not
                    If (bHasValue = False) Then
                        strSQLStatementMeatadata = " select codedetail from codedetail where deleted = 0 and codetype = ? and codedetail = ? "
                        arParams = New ArrayList
                        arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@codetype", DbType.String, strEntity & strField))
                        arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@codedetail", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(strFilterFieldValue)))
                        If Not (dba.ExecuteScalar(strSQLStatementMeatadata, arParams, CommandType.Text) Is Nothing) Then
                            bHasValue = True
                        End If
                    End If

                    If (bHasValue = False) Then
                        ' Removing the row shifts later rows down one slot. Decrementing i cancels
                        ' the increment below, so the row that moved into this index is checked
                        ' next. For example, after removing row 2 of 5, the old row 3 is checked
                        ' at index 2.
                        oDataTable.Rows.Remove(oDataRow)
                        i = i - 1
                    End If

                    strSQLStatementValidate = String.Empty
                    strSQLStatementMeatadata = String.Empty
                    i = i + 1
                Loop
                ' Commits the removals so the pruned table is the DataSet's current state.
                oDataSet.AcceptChanges()
            End If

        Catch exp As Exception
            Throw exp
        Finally
            ' The reader and DBAccess are closed again here so that an exception thrown mid-loop
            ' still releases them.
            oDataRow = Nothing
            oDataTable = Nothing
            If (Not (odrMetaData Is Nothing)) Then
                odrMetaData.Close()
                odrMetaData.Dispose()
            End If
            If (Not (dba Is Nothing)) Then
                dba.ReleaseObjects()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing when the DataSet has no WorkflowAutoTransitionConfig table. Failing rows are
    ''' flagged through the Deleted column rather than removed, so row indices stay stable and the
    ''' loop needs no index adjustment.
    ''' </summary>
    Private Sub CheckImportAutoTransitionConfig(ByVal oDataSet As DataSet)
        Dim oDataTable As DataTable
        Dim oDataRow As DataRow
        Dim i As Integer = 0
        Dim bHasValue As Boolean = False
        ' These are the three value columns tried in this order. A name the table does not contain
        ' is skipped.
        Dim arLookupCode As New ArrayList
        Dim ii As Integer = 0
        Dim strFieldType As String = String.Empty
        Try
            If (oDataSet.Tables.Contains("WorkflowAutoTransitionConfig")) Then
                With arLookupCode
                    .Add("ThresHoldCodeValue")
                    .Add("FromCodeValue")
                    .Add("ToCodeValue")
                End With
                oDataTable = oDataSet.Tables("WorkflowAutoTransitionConfig")

                Do While (i <= (oDataTable.Rows.Count - 1))
                    oDataRow = oDataTable.Rows(i)
                    bHasValue = False
                    ' Rows are evaluated only when the FieldType column exists. Without it, every
                    ' row is left unchanged.
                    If Not (oDataSet.Tables("WorkflowAutoTransitionConfig").Columns("FieldType") Is Nothing) Then
                        ' A row is kept without any lookup when its Field is missing or empty and
                        ' its FieldType is also empty. OrElse skips reading Field when that column
                        ' does not exist.
                        If (((oDataSet.Tables("WorkflowAutoTransitionConfig").Columns("Field") Is Nothing) OrElse (String.Compare(oDataRow("Field").ToString, String.Empty) = 0)) And (String.Compare(oDataRow("FieldType").ToString, String.Empty) = 0)) Then
                            bHasValue = True
                        Else
                            strFieldType = oDataRow("FieldType").ToString
                            ' FieldType is matched as text. "1" checks codedetail, "2" to "4"
                            ' check the metadata field format, and any other value checks
                            ' titledefinition formula results.
                            Select Case strFieldType
                                Case "1"
                                    ''''lookup Value
                                    ii = 0
                                    ' The bHasValue guard stops further lookups once one column's
                                    ' value is found, so a row survives if any of its three values
                                    ' matches.
                                    Do While (ii <= (arLookupCode.Count - 1))
                                        If ((bHasValue = False) And (oDataTable.Columns.Contains(CType(arLookupCode.Item(ii), String)))) Then
                                            bHasValue = _CodeDetailLooking(oDataRow, CType(arLookupCode.Item(ii), String))
                                        End If
                                        ii = ii + 1
                                    Loop

                                ' For types 2 to 4 the FieldType itself is the expected field
                                ' format. Only the Field column is checked, not the three value
                                ' columns.
                                Case "2"
                                    ''''only validate extended field
                                    bHasValue = _CPMetaDataLooking(oDataRow, CType(oDataRow("FieldType"), Integer))
                                Case "3"
                                    ''''only validate extended field
                                    bHasValue = _CPMetaDataLooking(oDataRow, CType(oDataRow("FieldType"), Integer))
                                Case "4"
                                    ''''only validate extended field
                                    bHasValue = _CPMetaDataLooking(oDataRow, CType(oDataRow("FieldType"), Integer))
                                Case Else
                                    ''''validate the field exists or not
                                    ii = 0
                                    ' Uses the same first-match-wins scan over the three columns,
                                    ' but checks each value against the rows returned by the
                                    ' field's titledefinition formula.
                                    Do While (ii <= (arLookupCode.Count - 1))
                                        If ((bHasValue = False) And (oDataTable.Columns.Contains(CType(arLookupCode.Item(ii), String)))) Then
                                            bHasValue = _TitledefinitionLooking(oDataRow, CType(arLookupCode.Item(ii), String))
                                        End If
                                        ii = ii + 1
                                    Loop

                            End Select
                        End If

                        If (bHasValue = False) Then
                            ' The table must have a Deleted column. The row stays in the table
                            ' with Deleted set to True, and AcceptChanges below commits that
                            ' value.
                            oDataRow("Deleted") = True
                        End If
                    End If
                    i = i + 1
                Loop
                oDataSet.AcceptChanges()
            End If
        Catch exp As Exception
            Throw exp
        Finally
            oDataTable = Nothing
            oDataRow = Nothing
            arLookupCode = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when a cpmetadata row has entity and field concatenated equal to the row's
    ''' Field value, and its fieldformat equals intDataType. For example, Field "CaseStatus" matches
    ''' entity "Case" with field "Status".
    ''' </summary>
    Private Function _CPMetaDataLooking(ByVal oDataRow As DataRow, ByVal intDataType As Integer) As Boolean
        Dim bhasValue As Boolean = False
        Dim strSQLStatement As String = String.Empty
        Dim oData As Object = Nothing
        Dim dba As New DBAccess
        Dim arParams As New ArrayList
        Try
            strSQLStatement = " select fieldformat from cpmetadata where entity + field = ? "
            arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Field", DbType.String, oDataRow("Field").ToString))
            oData = dba.ExecuteScalar(strSQLStatement, arParams, CommandType.Text)
            If (Not (oData Is Nothing)) Then
                ' The value from ExecuteScalar is an Object, so this comparison with the Integer
                ' uses late-bound equality.
                If (oData = intDataType) Then
                    bhasValue = True
                End If
            End If
            oData = Nothing
            Return bhasValue
        Catch exp As Exception
            Throw exp
        Finally
            If (Not (oData Is Nothing)) Then
                oData = Nothing
            End If
            If (Not (dba Is Nothing)) Then
                dba.ReleaseObjects()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns True when a non-deleted codedetail row exists whose codetype is the row's Field
    ''' value and whose codedetail equals the named column's value converted to a GUID. A blank
    ''' value returns False without querying.
    ''' </summary>
    Private Function _CodeDetailLooking(ByVal odatarow As DataRow, ByVal strColumnName As String) As Boolean
        Dim bhasValue As Boolean = False
        Dim strSQLStatement As String = String.Empty
        Dim strstatestepid As String
        Dim strCodetype As String
        Dim strCodedetail As String
        Dim oData As Object = Nothing
        Dim dba As New DBAccess
        Dim arParams As New ArrayList
        Try
            strSQLStatement = " select codedetail from codedetail where deleted = 0 and codetype = ? and codedetail = ? "
            strstatestepid = odatarow("StateStepid").ToString
            strCodetype = odatarow("Field").ToString
            ' The value is trimmed, so whitespace-only counts as blank and skips the query.
            strCodedetail = odatarow(strColumnName).ToString.Trim
            If (String.Compare(strCodedetail, String.Empty) <> 0) Then
                arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@codetype", DbType.String, strCodetype))
                arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@codedetail", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(strCodedetail)))
                oData = dba.ExecuteScalar(strSQLStatement, arParams, CommandType.Text)
                If (Not (oData Is Nothing)) Then
                    bhasValue = True
                End If
                oData = Nothing
            End If


            Return bhasValue
        Catch exp As Exception
            Throw exp
        Finally
            If (Not (oData Is Nothing)) Then
                oData = Nothing
            End If
            If (Not (dba Is Nothing)) Then
                dba.ReleaseObjects()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Finds the titledefinition formula whose item equals the row's Field, runs that formula text
    ''' as a parameterless query, and returns True if any result row's first column equals the
    ''' trimmed column value. With no formula, or an empty formula, it returns False.
    ''' </summary>
    Private Function _TitledefinitionLooking(ByVal odatarow As DataRow, ByVal strColumnName As String) As Boolean
        Dim bhasValue As Boolean = False

        Dim strCodetype As String
        Dim strCodedetail As String
        Dim oData As Object = Nothing
        Dim dba As New DBAccess
        Dim arParams As New ArrayList
        Dim strSQLStatement As String = String.Empty
        Dim strformula As String
        Dim odrDrs As IDataReader = Nothing
        Try
            ' Unlike the codedetail helper, a blank value is not short-circuited here. It matches
            ' only a result whose first column's text is empty.
            strCodedetail = odatarow(strColumnName).ToString.Trim
            strCodetype = odatarow("Field").ToString
            strSQLStatement = " select formula from titledefinition where formula is not null and item = ? "
            arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@codetype", DbType.String, strCodetype))
            oData = dba.ExecuteScalar(strSQLStatement, arParams, CommandType.Text)
            If (Not (oData Is Nothing)) Then
                strformula = oData.ToString.Trim
                If (String.Compare(strformula, String.Empty) <> 0) Then
                    ' The stored formula is executed as-is. Its first column is the set of
                    ' accepted values.
                    odrDrs = dba.ExecuteReader(strformula, Nothing, CommandType.Text, CommandBehavior.CloseConnection)
                    While (odrDrs.Read())
                        ' String.Compare without the ignore-case flag is case-sensitive, so "abc"
                        ' does not match "ABC". Reading stops at the first match.
                        If (String.Compare((odrDrs.Item(0)).ToString, strCodedetail) = 0) Then
                            bhasValue = True
                            Exit While
                        End If
                    End While
                End If
            End If
            oData = Nothing
            Return bhasValue
        Catch exp As Exception
            Throw exp
        Finally
            If (Not (oData Is Nothing)) Then
                oData = Nothing
            End If
            If Not (odrDrs Is Nothing) Then
                odrDrs.Close()
                odrDrs.Dispose()
            End If
            If (Not (dba Is Nothing)) Then
                dba.ReleaseObjects()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns True when no referenced participant is orphaned. It returns False when any RES or
    ''' UDR participant of this state definition is neither a non-deleted resource with a
    ''' non-historical workgroup membership nor an existing role.
    ''' </summary>
    Private Function ValidateParticipantID(ByVal sWorkflowStateDefinitionId As String) As Boolean
        Dim sbSqlStatement As New StringBuilder
        Dim CPDBAccess As New Albezo.CommonServices.DataAccess.DBAccess
        Dim oParamList As New System.Collections.ArrayList
        Dim bReturnValue As Boolean = True
        Dim reader As IDataReader = Nothing

        Try
            With sbSqlStatement
                ' The statement is a union of seven branches, one per place a participant can be
                ' referenced. These are state step entity access, process steps, escalations,
                ' notifications, attachment available-to, attachment allow-edit-to and transition
                ' access.
                .Append(" SELECT TOP 1 wfsea.ParticipantId ")
                .Append(" FROM WorkflowStateStep wfss  WITH (NOLOCK) INNER JOIN WorkflowStateEntityAccess wfsea  WITH (NOLOCK) ON wfss.StateStepId = wfsea.StateStepId ")
                .Append(" WHERE wfss.Deleted = 0x0 ")
                .Append(" and wfsea.Deleted = 0x0 ")
                .Append(" and wfsea.participanttype in ('RES', 'UDR') ")
                .Append(" AND wfsea.ParticipantId <> '00000000-0000-0000-0000-000000000000' ")
                .Append(" AND NOT EXISTS (SELECT r.ResourceID FROM resources r  WITH (NOLOCK) INNER JOIN WorkGroupMember wg  WITH (NOLOCK) on r.ResourceID = wg.ResourceID WHERE r.deleted = 0x0 and wg.historical = 0 AND r.resourceid = wfsea.ParticipantID) ")
                .Append(" AND NOT EXISTS (SELECT roleid FROM role  WITH (NOLOCK) WHERE roleid = wfsea.ParticipantID) ")
                .Append(" and wfss.WorkflowStateDefinitionId = ? ")
                .Append(" union ")
                .Append(" SELECT top 1 wfps.ParticipantId  ")
                .Append(" FROM WorkflowProcessStep wfps  WITH (NOLOCK) INNER JOIN  ")
                .Append(" WorkflowProcessDefinition wfpd  WITH (NOLOCK) ON wfps.WFProcessId = wfpd.WorkflowProcessDefinitionId  ")
                .Append(" WHERE wfpd.Deleted = 0x0 ")
                .Append(" AND wfps.Deleted = 0x0 ")
                .Append(" and wfps.participanttype in ('RES', 'UDR') ")
                .Append(" and wfps.ParticipantID <> '00000000-0000-0000-0000-000000000000'")
                .Append(" and not exists( select r.ResourceID from resources r  WITH (NOLOCK) INNER JOIN WorkGroupMember wg  WITH (NOLOCK) on r.ResourceID = wg.ResourceID where r.deleted = 0x0 and wg.historical = 0 and r.resourceid = wfps.ParticipantID ) ")
                .Append(" and not exists ( select roleid from role  WITH (NOLOCK) where roleid = wfps.ParticipantID ) ")
                .Append(" and wfpd.WorkflowStateDefinitionId = ? ")
                .Append(" union ")
                .Append(" SELECT TOP 1 wfpe.ParticipantId ")
                .Append(" FROM WorkflowProcessEscalation wfpe  WITH (NOLOCK) INNER JOIN ")
                .Append(" WorkflowProcessStep wfps  WITH (NOLOCK) ON wfpe.ProcessStepId = wfps.ProcessStepId INNER JOIN ")
                .Append(" WorkflowProcessDefinition wfd   WITH (NOLOCK) ON wfps.WFProcessId = wfd.WorkflowProcessDefinitionId ")
                .Append(" WHERE wfpe.Deleted = 0x0 ")
                .Append(" and wfpe.participanttype in ('RES', 'UDR') ")
                .Append(" AND wfps.Deleted = 0x0 ")
                .Append(" AND wfd.Deleted = 0x0 ")
                .Append(" AND wfpe.ParticipantId <> '00000000-0000-0000-0000-000000000000' ")
                .Append(" and not exists( select r.ResourceID from resources r  WITH (NOLOCK) INNER JOIN WorkGroupMember wg  WITH (NOLOCK)  on r.ResourceID = wg.ResourceID where r.deleted = 0x0 and wg.historical = 0 and r.resourceid = wfpe.ParticipantID ) ")
                .Append(" and not exists ( select roleid from role  WITH (NOLOCK) where roleid = wfpe.ParticipantID ) ")
                .Append(" and wfd.WorkflowStateDefinitionId = ? ")
                .Append(" union ")
                .Append(" SELECT TOP 1 wfpn.ParticipantId ")
                .Append(" FROM WorkflowProcessNotification wfpn  WITH (NOLOCK) INNER JOIN ")
                .Append(" WorkflowProcessStep wfps  WITH (NOLOCK) ON wfpn.ProcessStepId = wfps.ProcessStepId INNER JOIN ")
                .Append(" WorkflowProcessDefinition wfpd  WITH (NOLOCK) ON wfps.WFProcessId = wfpd.WorkflowProcessDefinitionId ")
                .Append(" WHERE wfpn.Deleted = 0x0 ")
                ' Notifications also accept DSB participants. For them, an id matching a survey
                ' email group counts as valid as well.
                .Append(" and wfpn.participanttype in ('RES', 'UDR', 'DSB') ")
                .Append(" AND wfps.Deleted = 0x0 ")
                .Append(" AND wfpd.Deleted = 0x0 ")
                .Append(" AND wfpn.ParticipantId <> '00000000-0000-0000-0000-000000000000' ")
                .Append(" AND NOT EXISTS (SELECT r.ResourceID FROM resources r  WITH (NOLOCK) INNER JOIN WorkGroupMember wg  WITH (NOLOCK)  on r.ResourceID = wg.ResourceID  WHERE r.deleted = 0x0 and wg.historical = 0 AND r.resourceid = wfpn.ParticipantID) ")
                .Append(" AND NOT EXISTS (SELECT roleid FROM role  WITH (NOLOCK) WHERE roleid = wfpn.ParticipantID) ")
                .Append(" and NOT EXISTS (SELECT SEG.GroupName FROM SurveyEmailGroup SEG  WITH (NOLOCK) WHERE SEG.EmailGroupId = wfpn.ParticipantID) ")
                .Append(" and wfpd.WorkflowStateDefinitionId = ? ")
                .Append(" union ")
                .Append(" SELECT TOP 1 KMAvailableTo.AvailableTo ")
                .Append(" FROM KMAttachment  WITH (NOLOCK) INNER JOIN ")
                .Append(" KMAvailableTo  WITH (NOLOCK) ON KMAttachment.AttachmentId = KMAvailableTo.AttachmentId INNER JOIN ")
                .Append(" WorkflowProcessStep  WITH (NOLOCK) ON KMAttachment.ReferenceId = WorkflowProcessStep.ProcessStepId INNER JOIN ")
                .Append(" WorkflowProcessDefinition  WITH (NOLOCK) ON WorkflowProcessStep.WFProcessId = WorkflowProcessDefinition.WorkflowProcessDefinitionId ")
                .Append(" WHERE WorkflowProcessDefinition.Deleted = 0x0  ")
                .Append(" and KMAvailableTo.KMAvailableToType in ('RES', 'UDR') ")
                .Append(" AND WorkflowProcessStep.Deleted = 0x0 ")
                .Append(" AND KMAttachment.Deleted =0x0 ")
                .Append(" and not exists ( select roleid from role where roleid =  KMAvailableTo.AvailableTo ) ")
                .Append(" and not exists( select r.ResourceID from resources r  WITH (NOLOCK) INNER JOIN WorkGroupMember wg  WITH (NOLOCK)  on r.ResourceID = wg.ResourceID  where r.deleted = 0x0 and wg.historical = 0 and r.resourceid =  KMAvailableTo.AvailableTo ) ")
                .Append(" and  KMAvailableTo.AvailableTo <> '00000000-0000-0000-0000-000000000000' ")
                .Append(" and WorkflowProcessDefinition.WorkflowStateDefinitionId = ? ")
                .Append(" union ")
                .Append(" SELECT top 1 KMAllowEditTo.AllowEditTo ")
                .Append(" FROM KMAttachment  WITH (NOLOCK) INNER JOIN ")
                .Append(" KMAllowEditTo  WITH (NOLOCK) ON KMAttachment.AttachmentId = KMAllowEditTo.AttachmentId INNER JOIN ")
                .Append(" WorkflowProcessStep  WITH (NOLOCK) ON KMAttachment.ReferenceId = WorkflowProcessStep.ProcessStepId INNER JOIN ")
                .Append(" WorkflowProcessDefinition  WITH (NOLOCK) ON WorkflowProcessStep.WFProcessId = WorkflowProcessDefinition.WorkflowProcessDefinitionId ")
                .Append(" WHERE WorkflowProcessDefinition.Deleted = 0x0  ")
                .Append(" and KMAllowEditTo.KMAllowEditToType in ('RES', 'UDR') ")
                .Append(" AND WorkflowProcessStep.Deleted = 0x0 ")
                .Append(" AND KMAttachment.Deleted =0x0 ")
                .Append(" and not exists( select r.ResourceID from resources r  WITH (NOLOCK) INNER JOIN WorkGroupMember wg  WITH (NOLOCK)  on r.ResourceID = wg.ResourceID  where r.deleted = 0x0 and wg.historical = 0 and r.resourceid =  KMAllowEditTo.AllowEditTo ) ")
                .Append(" and not exists ( select roleid from role where roleid =  KMAllowEditTo.AllowEditTo ) ")
                .Append(" and  KMAllowEditTo.AllowEditTo <> '00000000-0000-0000-0000-000000000000' ")
                .Append(" and WorkflowProcessDefinition.WorkflowStateDefinitionId = ? ")
                .Append(" union ")
                .Append(" SELECT TOP 1 wta.ParticipantId FROM WorkflowStateStep wss WITH (NOLOCK) ")
                .Append(" INNER JOIN WorkflowStateTransition wt WITH (NOLOCK) ON wss.StateStepId=wt.FromStateId ")
                .Append(" INNER JOIN WorkflowStateTransitionAccess wta WITH (NOLOCK) ON wt.TransitionId=wta.TransitionId ")
                .Append(" WHERE wta.Deleted=0x0 AND wt.Deleted=0x0 AND wss.Deleted=0x0 ")
                .Append(" AND wta.ParticipantType IN ('UDR', 'RES') ")
                .Append(" AND wta.ParticipantId <> '00000000-0000-0000-0000-000000000000' ")
                .Append(" AND wss.WorkflowStateDefinitionId=? ")
                .Append(" AND NOT EXISTS (SELECT r.ResourceId ")
                .Append("    FROM   Resources r WITH (NOLOCK) ")
                .Append("           INNER JOIN WorkGroupMember wg WITH (NOLOCK) ")
                .Append("             ON r.ResourceId = wg.ResourceId ")
                .Append("    WHERE  r.Deleted = 0x0 ")
                .Append("           AND wg.Historical = 0x0 ")
                .Append("           AND r.ResourceId = wta.ParticipantId) ")
                .Append(" AND NOT EXISTS (SELECT RoleId ")
                .Append("    FROM   ROLE WITH (NOLOCK) ")
                .Append("    WHERE  RoleId = wta.ParticipantId)")
            End With

            ' The statement has seven ? markers, one per union branch. Seven parameters carrying
            ' the same converted id are added in the order the branches appear.
            oParamList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId_1", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
            oParamList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId_2", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
            oParamList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId_3", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
            oParamList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId_4", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
            oParamList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId_5", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
            oParamList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId_6", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
            oParamList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId_7", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
            ' CloseConnection ties the connection's lifetime to the reader, which the Finally
            ' block closes.
            reader = CPDBAccess.ExecuteReader(sbSqlStatement.ToString, oParamList, CommandType.Text, CommandBehavior.CloseConnection)

            'Checking for participants that no longer exist as active resources or roles
            While (reader.Read())
                ' A single orphaned reference is enough to fail, so reading stops after the first
                ' row.
                bReturnValue = False
                Exit While
            End While
            Return bReturnValue
        Catch exp As Exception
            ' The error is rethrown as a new Exception that keeps the original message and inner
            ' exception.
            Throw New Exception(exp.Message, exp.InnerException)
        Finally
            If Not (reader Is Nothing) Then
                reader.Close()
                reader.Dispose()
            End If
            If (Not (CPDBAccess Is Nothing)) Then
                CPDBAccess.ReleaseObjects()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns False when any non-deleted process step of this definition with Email set has a
    ''' TemplateId that has no non-deleted, enabled email row. Distinct lists each such template
    ''' once, but the first row alone decides the result.
    ''' </summary>
    Private Function ValidateTemplateID(ByVal sWorkflowStateDefinitionId As String) As Boolean
        Dim sbSqlStatement As New StringBuilder
        Dim CPDBAccess As New Albezo.CommonServices.DataAccess.DBAccess
        Dim oParamList As New System.Collections.ArrayList
        Dim bReturnValue As Boolean = True
        Dim reader As IDataReader = Nothing

        Try
            With sbSqlStatement
                .Append(" SELECT distinct WorkflowProcessStep.TemplateId ")
                .Append(" FROM WorkflowProcessStep  WITH (NOLOCK) INNER JOIN WorkflowProcessDefinition  WITH (NOLOCK)  ON WorkflowProcessStep.WFProcessId = WorkflowProcessDefinition.WorkflowProcessDefinitionId ")
                .Append(" WHERE WorkflowProcessStep.Deleted = 0x0 ")
                .Append(" AND WorkflowProcessDefinition.Deleted = 0x0 ")
                .Append(" and WorkflowProcessStep.Email = 0x1 ")
                .Append(" and not exists( select emailid from email where deleted = 0x0 and enabled = 0x1 and emailid = WorkflowProcessStep.TemplateId ) ")
                .Append(" and WorkflowProcessDefinition.WorkflowStateDefinitionId = ? ")
            End With
            oParamList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
            reader = CPDBAccess.ExecuteReader(sbSqlStatement.ToString, oParamList, CommandType.Text, CommandBehavior.CloseConnection)

            'Checking for template Id is exist in master table or template is inactive
            While (reader.Read())
                ' Any returned row means at least one template reference is missing or inactive.
                bReturnValue = False
                Exit While
            End While
            Return bReturnValue
        Catch exp As Exception
            Throw New Exception(exp.Message, exp.InnerException)
        Finally
            If Not (reader Is Nothing) Then
                reader.Close()
                reader.Dispose()
            End If
            If (Not (CPDBAccess Is Nothing)) Then
                CPDBAccess.ReleaseObjects()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns False when any survey linked to a non-deleted process step of this definition fails
    ''' the acceptance test. To pass, a survey must be non-deleted, have an ExpireDate no earlier
    ''' than dbo.f_droptime(getdate()), have a null or empty TriggerType, and have either status 'S'
    ''' (compared in upper case) or Manualtags set.
    ''' </summary>
    Private Function ValidateSurveyID(ByVal sWorkflowStateDefinitionId As String) As Boolean
        Dim sbSqlStatement As New StringBuilder
        Dim CPDBAccess As New Albezo.CommonServices.DataAccess.DBAccess
        Dim oParamList As New System.Collections.ArrayList
        Dim bReturnValue As Boolean = True
        Dim reader As IDataReader = Nothing

        Try
            With sbSqlStatement
                .Append(" SELECT WorkflowProcessStepSurvey.SurveyId ")
                .Append(" FROM WorkflowProcessStepSurvey  WITH (NOLOCK) INNER JOIN ")
                .Append(" WorkflowProcessStep  WITH (NOLOCK) ON WorkflowProcessStepSurvey.ProcessStepId = WorkflowProcessStep.ProcessStepId INNER JOIN  ")
                .Append(" WorkflowProcessDefinition  WITH (NOLOCK) ON WorkflowProcessStep.WFProcessId = WorkflowProcessDefinition.WorkflowProcessDefinitionId ")
                .Append(" WHERE WorkflowProcessStepSurvey.Deleted = 0x0 ")
                .Append(" AND WorkflowProcessStep.Deleted = 0x0  ")
                .Append(" AND WorkflowProcessDefinition.Deleted = 0x0 ")
                .Append(" and not exists (select Surveyid from Survey  WITH (NOLOCK) where deleted = 0x0 and ExpireDate >= dbo.f_droptime(getdate()) AND (TriggerType IS NULL OR TriggerType='') AND (UPPER(Surveystatus) ='S' OR Manualtags = 0x1 ) and Surveyid =  WorkflowProcessStepSurvey.SurveyId ) ")
                .Append(" and WorkflowProcessDefinition.WorkflowStateDefinitionId = ? ")
            End With

            ' The statement has one ? marker, so a single parameter carries the converted
            ' definition id.
            oParamList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
            reader = CPDBAccess.ExecuteReader(sbSqlStatement.ToString, oParamList, CommandType.Text, CommandBehavior.CloseConnection)

            'Checking for Survey Id is exist in master table or Survey is inactive
            While (reader.Read())
                ' The first failing survey ends the check. The loop exits after one row.
                bReturnValue = False
                Exit While
            End While
            Return bReturnValue
        Catch exp As Exception
            ' The error is rethrown as a new Exception with the original message and inner
            ' exception, matching the other validation functions.
            Throw New Exception(exp.Message, exp.InnerException)
        Finally
            If Not (reader Is Nothing) Then
                reader.Close()
                reader.Dispose()
            End If
            If (Not (CPDBAccess Is Nothing)) Then
                CPDBAccess.ReleaseObjects()
            End If
        End Try
    End Function
End Class
End Namespace
