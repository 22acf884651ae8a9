' Builds the workflow parts of the Dialogs class: each method runs SQL against the metadata and
' workflow tables through DBAccess and returns a comma list, a DataSet or an XML string. Every
' query method picks its DBAccess from the shared sConnString and sProviderString fields and uses
' the shared iCommandTimeOut. It always releases the reader and the DBAccess in Finally and
' rethrows any error wrapped in a new Exception. WorkflowFieldItems counts filter votes to find
' the state definition whose filters all match the entity's field values, then calls
' FindChangeType and EntityWorkflowProcess and converts the sorted states with DataView2DataTable.
' FindInitialStateforClientPortal uses the same vote method to pick an initial state code.
Imports System.Web
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports System.Web.HttpContext
Imports Albezo.CommonServices.Extensions
Imports Albezo.Integration.BusinessServices
Imports System.Text
Imports System.Data
Imports Dapper

Namespace Workflow.Filters


    Partial Public Class Dialogs

#Region "Variables Declaration..."

#Region "Class level variables"

#End Region

#End Region

#Region "Methods Declaration"

#Region "Workflow"

        ''' <summary>
        ''' Function to retrieve the subform workflow list for an entity with that allows workflow and add the ability to reset the workflow filters or show the current filter.
        ''' </summary>
        ''' <param name="strEntity">current entity name</param>
        ''' <returns>string</returns>
        ''' <remarks>
        ''' The []Albezo stored procedures have been moved to the DataModel component []
        ''' </remarks>
        Private Function WorkflowFiltersReset(strEntity As String, Optional sField As String = "") As String

            ' sbTabs collects the comma-joined result, and the builder keeps any values read
            ' before a failure only until the rethrow.
            Dim sbSQLAppendString As New StringBuilder, sbTabs As New StringBuilder
            Dim dataReader As IDataReader = Nothing
            Dim dbAccess As Albezo.CommonServices.DataAccess.DBAccess = Nothing
            Dim paramArrayList As New System.Collections.ArrayList

            Try

                ' Only visible fields (Hidden=0) with FieldFormat 1 of the entity are read,
                ' ordered by Field so the returned list has a stable order.
                With sbSQLAppendString
                    .Append(" select  c.Field,c.ResetWF from CPMetadata c ")
                    .Append(" where c.FieldFormat = 1 AND c.Entity = ? and c.Hidden=0 ")
                    If sField <> "" Then
                        .Append(" and c.Field IN (" & Albezo.CommonServices.DataAccess.CPProviderFactory.BuildParameters(sField) & ") ")
                    End If
                    .Append(" order by c.Field ")
                End With

                ' An empty class connection string selects the parameterless DBAccess constructor.
                ' Otherwise the class's connection and provider strings are used.
                If String.Compare(sConnString, String.Empty) = 0 Then
                    dbAccess = New Albezo.CommonServices.DataAccess.DBAccess()
                Else
                    dbAccess = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                'Parameters
                paramArrayList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", System.Data.DbType.String, strEntity))
                ' The entity parameter is added first because its placeholder comes before the IN
                ' list in the SQL text. Values are split on commas, the same separator sField
                ' uses.
                If sField <> "" Then
                    paramArrayList.AddRange(Albezo.CommonServices.DataAccess.CPProviderFactory.AppendParameters(sField, DbType.String, ","c, ""))
                End If

                'Execute SQL
                dataReader = dbAccess.ExecuteReader(sbSQLAppendString.ToString(), paramArrayList, System.Data.CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)

                ' The second column (ResetWF), not Field, is collected. For example, rows with
                ' ResetWF "A" and "B" give "A,B".
                While dataReader.Read()
                    With sbTabs
                        ' While the builder is still empty, the first value goes in without a
                        ' leading comma. A null ResetWF turns into an empty string, which still
                        ' takes a slot in the list.
                        If String.Compare(sbTabs.ToString(), String.Empty) = 0 Then
                            .Append(dataReader(1).ToString)
                        Else
                            .Append("," & dataReader(1).ToString)
                        End If
                    End With
                End While

            Catch ex As Exception
                ' The original exception is kept as InnerException, so the caller sees the same
                ' message with the full cause attached.
                Throw New Exception(ex.Message, ex)
            Finally
                ' The reader is closed before the DBAccess is released, because it was opened with
                ' CloseConnection and still holds the connection.
                paramArrayList = Nothing
                If dataReader IsNot Nothing Then
                    If dataReader.IsClosed = False Then dataReader.Close()
                    dataReader.Dispose()
                    dataReader = Nothing
                End If
                If dbAccess IsNot Nothing Then
                    dbAccess.ReleaseObjects()
                    dbAccess = Nothing
                End If
                sbSQLAppendString = Nothing
            End Try
            ' An entity with no matching rows returns an empty string, not Nothing.
            Return sbTabs.ToString
        End Function

        ''' <summary>
        ''' Function to get the metadata field name knowledge base object id for an entity with that allows workflow
        ''' </summary>
        ''' <param name="strEntity">current entity name</param>
        ''' <returns>string</returns>
        ''' <remarks>
        ''' The []Albezo stored procedures have been moved to the DataModel component []
        ''' </remarks>
        Private Function WorkflowFieldObjID(strEntity As String) As String

            ' Same reader pattern as WorkflowFiltersReset, but it returns the Field names
            ' themselves.
            Dim sbSQLAppendString As New StringBuilder, sbTabs As New StringBuilder
            Dim dataReader As IDataReader = Nothing
            Dim dbAccess As Albezo.CommonServices.DataAccess.DBAccess = Nothing
            Dim paramArrayList As New ArrayList

            Try

                ' Only fields flagged AllowWF = 1 for the entity are returned. No order is given,
                ' so if there are several fields, their order in the list is up to the database.
                sbSQLAppendString.Append(" SELECT Field FROM cpmetadata WHERE AllowWF = 1 AND entity = ? ")

                If String.Compare(sConnString, String.Empty) = 0 Then
                    dbAccess = New Albezo.CommonServices.DataAccess.DBAccess()
                Else
                    dbAccess = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                'Parameters
                paramArrayList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", System.Data.DbType.String, strEntity))

                'Execute SQL
                dataReader = dbAccess.ExecuteReader(sbSQLAppendString.ToString(), paramArrayList, System.Data.CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)

                ' Values are joined with commas, without a leading comma. For example, fields
                ' "Status" and "Stage" give "Status,Stage".
                While dataReader.Read()
                    With sbTabs
                        If String.Compare(sbTabs.ToString(), String.Empty) = 0 Then
                            .Append(dataReader(0))
                        Else
                            .Append("," + dataReader(0))
                        End If
                    End With
                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                paramArrayList = Nothing
                If dataReader IsNot Nothing Then
                    If dataReader.IsClosed = False Then dataReader.Close()
                    dataReader.Dispose()
                    dataReader = Nothing
                End If
                If dbAccess IsNot Nothing Then
                    dbAccess.ReleaseObjects()
                    dbAccess = Nothing
                End If
                sbSQLAppendString = Nothing
            End Try

            ' Returns an empty string when the entity has no workflow-enabled field.
            Return sbTabs.ToString
        End Function

        ''' <summary>
        ''' Function to pass the workflow process for a given entity, and return the status and current stateid for that process
        ''' </summary>
        ''' <param name="strEntityID">current entity id</param>
        ''' <returns>dataset</returns>
        Private Function EntityWorkflowProcess(strEntityID As String) As DataSet
            ' dsResults starts as a new empty DataSet, so the method never returns Nothing.
            Dim sbSQLAppendString As New StringBuilder
            Dim dsResults As New DataSet
            Dim oDBA As Albezo.CommonServices.DataAccess.DBAccess = Nothing
            Dim paramArrayList As New ArrayList

            Try

                ' An empty entity id skips the query and returns a DataSet with no tables. Callers
                ' must check for this before reading Tables(0), as WorkflowFieldItems does by
                ' testing sEntity.Length first.
                If String.Compare(strEntityID, String.Empty) = 0 Then
                    Exit Try
                End If

                With sbSQLAppendString
                    ' DISTINCT folds the many step-instance rows of one process into one row for
                    ' each process definition and instance.
                    .Append(" SELECT distinct wfpd.Name, wfpd.WorkflowStateDefinitionId, wfpi.WFProcessID, wfpi.DesiredState ")
                    .Append(" FROM WorkflowProcessDefinition wfpd  WITH (NOLOCK) INNER JOIN WorkflowProcessInstance wfpi  WITH (NOLOCK) INNER JOIN WorkflowProcessStepInstance wfpsi  WITH (NOLOCK) ")
                    .Append(" ON wfpi.WFProcessId = wfpsi.WFProcessId ON wfpd.WorkflowProcessDefinitionId = wfpi.WFDefinitionProcessId ")
                    ' Only process instances not yet completed for this entity id are returned.
                    ' The id is passed as a Guid built by GetGUID from the string.
                    .Append(" WHERE wfpi.Completed = 0x0 AND wfpi.EntityId = ? ")
                End With

                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBA = New Albezo.CommonServices.DataAccess.DBAccess()
                Else
                    oDBA = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                'Parameters
                paramArrayList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", System.Data.DbType.Guid, Albezo.CommonServices.Utility.GetGUID(strEntityID)))

                ' The result table holds the definition name, its state definition id, the process
                ' id and the desired state, in that column order.
                dsResults = oDBA.ExecuteDataSet(sbSQLAppendString.ToString(), paramArrayList, System.Data.CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                paramArrayList = Nothing
                If oDBA IsNot Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If
                sbSQLAppendString = Nothing
            End Try

            ' A row count above zero here means the entity has at least one open workflow process.
            Return dsResults
        End Function

        ''' <summary>
        ''' Function to find the initial state for the client portal "Add New" link
        ''' </summary>
        ''' <param name="oDS">Dataset of Detail's metadata row</param>
        Private Function FindInitialStateforClientPortal(oDS As DataSet) As String
            ' Expects oDS row 0 to hold the entity in column 0, a value in column 1 copied into
            ' vote rows, comma lists of workflow fields and their values in columns 3 and 4, and
            ' writable columns 2 to 4 for the output.
            Dim sbSQLAppendString As New StringBuilder
            Dim iCharPosition As Integer = 0
            Dim ds As New DataSet
            Dim dt As New DataTable
            Dim dr As DataRow
            Dim bFound As Boolean = False
            ' These defaults are returned when no state definition matches: class name "NEW", an
            ' all-zero state definition id and an empty filter field name.
            Dim sClassName As String = "NEW"
            Dim sFilterFieldName As String = String.Empty
            Dim sDefaultStateDefId As String = Guid.Empty.ToString
            Dim sEntity As String = String.Empty
            Dim oReader As IDataReader = Nothing
            Dim oDBA As Albezo.CommonServices.DataAccess.DBAccess = Nothing
            Dim oParamArrayList As New ArrayList
            Dim sDssXml As String = String.Empty

            Try

                ' Reading Rows(0) throws if oDS has no table or no row; the Catch then wraps and
                ' rethrows the error.
                dr = oDS.Tables(0).Rows(0)

                sEntity = dr(0).ToString

                With sbSQLAppendString
                    ' For each active state definition of the entity, this counts how many filters
                    ' it defines for each workflow field. Rows with the most filters come first,
                    ' so the most specific definition is tried first.
                    .Append(" SELECT wfef.WorkflowStateDefinitionId, wfef.WorkflowField, COUNT(1) AS NumOfFilters ")
                    .Append(" FROM WorkflowStateEntityFilter wfef  WITH (NOLOCK) INNER JOIN WorkflowStateDefinition wfsd  WITH (NOLOCK) ON ")
                    .Append(" wfef.WorkflowStateDefinitionId = wfsd.WorkflowStateDefinitionId ")
                    .Append(" WHERE wfef.Deleted = 0 AND wfsd.Deleted = 0 AND wfsd.Active = 1 and wfsd.Entity=? ")
                    .Append(" GROUP BY wfef.WorkflowStateDefinitionId, wfef.WorkflowField ")
                    .Append(" ORDER BY NumOfFilters DESC, wfef.WorkflowField ")
                End With

                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBA = New Albezo.CommonServices.DataAccess.DBAccess()
                Else
                    oDBA = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                'Parameters
                oParamArrayList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", System.Data.DbType.String, sEntity))

                'Execute SQL
                ds = oDBA.ExecuteDataSet(sbSQLAppendString.ToString(), oParamArrayList, System.Data.CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)

                ' The list is cleared after each query because the same list is reused for the
                ' next query's parameters.
                oParamArrayList.Clear()

                'Init the vote dataset
                dt.TableName = "EntityFilterVotes"
                ' The vote table gets one row per matching filter. Its Vote column is always 1, so
                ' summing it counts the filters that matched.
                With dt.Columns
                    .Add("StateDefID", System.Type.GetType("System.Guid"))
                    .Add("Entity", System.Type.GetType("System.String"))
                    .Add("WorkflowField", System.Type.GetType("System.String"))
                    .Add("Vote", System.Type.GetType("System.Int32"))
                End With

                With sbSQLAppendString
                    ' Replacing the builder's whole text with an empty string clears it, so the
                    ' next query can be built in the same builder.
                    .Replace(.ToString, String.Empty)
                    .Append(" SELECT wfef.WorkflowStateDefinitionId, wfef.FilterField ")
                    .Append(" FROM WorkflowStateEntityFilter wfef  WITH (NOLOCK) INNER JOIN WorkflowStateDefinition wfsd  WITH (NOLOCK) ON ")
                    .Append(" wfef.WorkflowStateDefinitionId = wfsd.WorkflowStateDefinitionId ")
                    .Append(" WHERE wfef.Deleted = 0 AND wfsd.Active = 1 AND wfsd.Deleted = 0 ")
                    .Append(" GROUP BY wfef.WorkflowStateDefinitionId, wfef.FilterField, wfef.WorkflowField, wfef.FilterFieldValue ")
                    ' Finds the filters, from any active definition, whose FilterField and
                    ' FilterFieldValue equal the pair passed in.
                    .Append(" HAVING wfef.FilterFieldValue = ? AND wfef.FilterField = ? ")
                End With

                ' The field and value lists are read from dr before the loop below reuses dr for
                ' new vote rows. Both lists are paired by index, so the value list needs at least
                ' as many entries as the field list.
                Dim sWorkflowFieldArray As String() = dr(3).ToString().Split(",")
                Dim sFieldValueArray As String() = dr(4).ToString().Split(",")
                Dim iFieldValueCurPos As Integer = 0
                ' Runs the filter query once for each field and value pair. For example, fields
                ' "Type,Region" with values "{A},{B}" run it for (Type, A) and then for (Region,
                ' B).
                While (iFieldValueCurPos < sWorkflowFieldArray.Length)

                    'Parameters
                    oParamArrayList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FilterFieldValue", System.Data.DbType.String, (sFieldValueArray(iFieldValueCurPos).ToString().Replace("{", String.Empty)).Replace("}", String.Empty)))
                    oParamArrayList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FilterField", System.Data.DbType.String, sWorkflowFieldArray(iFieldValueCurPos)))

                    'SQL execution
                    oReader = oDBA.ExecuteReader(sbSQLAppendString.ToString(), oParamArrayList, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, iCommandTimeOut)

                    ' The list is cleared right after the reader opens, so the next pair starts
                    ' with an empty list.
                    oParamArrayList.Clear()
                    While oReader.Read()
                        ' dr no longer points to the metadata row from here on, which is why the
                        ' column 1 value is read straight from oDS.
                        dr = dt.NewRow
                        dr(0) = oReader.GetValue(0)
                        dr(1) = oDS.Tables(0).Rows(0)(1)
                        dr(2) = oReader.GetValue(1)
                        dr(3) = 1
                        ' iCharPosition only grows across all pairs, so each vote is placed after
                        ' the earlier ones.
                        dt.Rows.InsertAt(dr, iCharPosition)
                        dt.AcceptChanges()
                        iCharPosition = iCharPosition + 1
                    End While

                    oReader.Close()
                    iFieldValueCurPos = iFieldValueCurPos + 1
                End While

                ' The vote table is added beside the first query's result, so votes can be
                ' selected from it by the name "EntityFilterVotes".
                ds.Tables.Add(dt)
                ds.AcceptChanges()

                ' Tables(0) is the per-definition filter count result from the first query, and
                ' this loop walks it.
                dt = ds.Tables(0)

                Dim iTotolVoteNumber As Integer = 0
                ' Once bFound is set, the remaining rows are skipped, so the first fully matched
                ' definition in filter-count order wins.
                For Each dr In dt.Rows
                    If Not bFound Then
                        sFilterFieldName = dr(1).ToString
                        'Check out the current state definition vote
                        Dim drFitler As DataRow() = ds.Tables("EntityFilterVotes").Select(" StateDefID='" & dr(0).ToString.ToLower & "' ", "StateDefID asc")

                        ' Adds up the votes of the current definition. iCharPosition is reused
                        ' here as a plain loop index.
                        For iCharPosition = 0 To drFitler.Length - 1
                            iTotolVoteNumber = iTotolVoteNumber + drFitler(iCharPosition).ItemArray(3)
                        Next
                        dt = ds.Tables("Results")
                        ' A definition qualifies only when every one of its filters got a vote.
                        ' For example, NumOfFilters 2 needs two matching pairs, so a single match
                        ' (total 1) is skipped.
                        If iTotolVoteNumber = dr(2) Then
                            With sbSQLAppendString
                                .Replace(.ToString, String.Empty)
                                ' Reads the definition's non-deleted initial steps ordered by
                                ' code, together with how many process definitions are tied to
                                ' transitions into each step.
                                .Append(" SELECT  wfss_ToState.code, wfss_ToState.Name, wfss_ToState.WorkflowStateDefinitionId, wfss_ToState.InitialState, ")
                                .Append(" (select count(1) from WorkflowStateTransition t join WorkflowProcessDefinition d on d.TransitionId=t.TransitionId where t.tostateid=wfss_ToState.StateStepId) as process ")
                                .Append(" FROM WorkflowStateStep wfss_ToState  WITH (NOLOCK) ")
                                .Append(" WHERE wfss_ToState.Deleted = 0 and wfss_ToState.WorkflowStateDefinitionId = ?  ")
                                .Append(" and wfss_ToState.InitialState  = 1 ")
                                .Append(" order by Code ")
                            End With

                            'Parameter
                            oParamArrayList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ToStateWorkflowStateDefinitionId", System.Data.DbType.Guid, dr(0)))

                            'SQL execution
                            oReader = oDBA.ExecuteReader(sbSQLAppendString.ToString(), oParamArrayList, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, iCommandTimeOut)

                            oParamArrayList.Clear()
                            ' Only the first initial step is used, and its code in upper case
                            ' becomes the class name. If the definition has no initial step, the
                            ' search goes on to the next row.
                            If oReader.Read Then
                                sClassName = oReader(0).ToString.ToUpper
                                sDefaultStateDefId = dr(0).ToString
                                bFound = True
                            End If
                            oReader.Close()
                        End If
                        ' The vote total is reset so that the next definition is counted from
                        ' zero.
                        iTotolVoteNumber = 0
                        drFitler = Nothing
                    End If
                Next

                ' Fallback when no filtered definition matched: take one active definition of the
                ' entity that has no live filters, together with its initial step code.
                If Not bFound Then
                    Dim odsData As New DataSet
                    With sbSQLAppendString
                        .Replace(.ToString, String.Empty)
                        ' The subqueries must each give at most one value: the entity's AllowWF
                        ' field and the definition's single initial, non-deleted step.
                        .Append(" select top 1 workflowstatedefinitionid, (select field from cpmetadata where entity=? and allowwf=1) as field, ")
                        .Append("(select code from WorkflowStateStep ss where  ss.WorkflowStateDefinitionId=s.WorkflowStateDefinitionId and ss.initialstate=1 and ss.deleted=0) ")
                        .Append(" from workflowstatedefinition s where not exists( select * from WorkflowStateEntityFilter f ")
                        .Append(" where s.WorkflowStateDefinitionId=f.WorkflowStateDefinitionId and f.deleted=0) and active=1 and deleted = 0 and entity=? ")
                    End With

                    'Parameters
                    oParamArrayList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", System.Data.DbType.String, sEntity))
                    ' The entity is passed twice because the SQL has two placeholders, one in the
                    ' field subquery and one in the outer WHERE.
                    oParamArrayList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity1", System.Data.DbType.String, sEntity))

                    'Execute SQL
                    odsData = oDBA.ExecuteDataSet(sbSQLAppendString.ToString(), oParamArrayList, System.Data.CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                    oParamArrayList.Clear()

                    ' When no unfiltered definition exists either, the defaults set at the top of
                    ' the method are kept.
                    If odsData.Tables(0).Rows.Count > 0 Then
                        dr = odsData.Tables(0).Rows(0)
                        sDefaultStateDefId = dr(0).ToString
                        sFilterFieldName = dr(1).ToString()
                        sClassName = dr(2).ToString.ToUpper
                    End If
                    odsData = Nothing
                End If

                ' The chosen state definition id, filter field name and class name are written
                ' into columns 2 to 4 of the caller's row before it is serialized.
                oDS.Tables(0).Rows(0)(2) = sDefaultStateDefId
                oDS.Tables(0).Rows(0)(3) = sFilterFieldName
                oDS.Tables(0).Rows(0)(4) = sClassName
                oDS.AcceptChanges()

                ' The returned XML is the only carrier of the result, because the Finally below
                ' also disposes the caller's oDS.
                sDssXml = oDS.GetXml
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                sbSQLAppendString = Nothing
                dr = Nothing
                dt = Nothing
                oParamArrayList = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
                ' The DataSet passed in by the caller is disposed here, so the caller must not
                ' rely on it after this call.
                If oDS IsNot Nothing Then
                    oDS.Dispose()
                    oDS = Nothing
                End If
                If oReader IsNot Nothing Then
                    If oReader.IsClosed = False Then oReader.Close()
                    oReader.Dispose()
                    oReader = Nothing
                End If
                If oDBA IsNot Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If
            End Try
            Return sDssXml
        End Function

        ''' <summary>
        ''' Convert data view to data table schema
        ''' </summary>
        ''' <param name="dvInput">input dataView</param>
        ''' <returns>output dataTable</returns>
        Private Function DataView2DataTable(dvInput As DataView) As DataTable
            ' Clone copies only the columns and constraints, so the new table starts empty with
            ' the same schema.
            Dim dtOutput As DataTable = dvInput.Table.Clone
            Dim oDRV As DataRowView
            Dim oDR As DataRow
            Dim shCell As Short
            ' Rows are copied in the view's current sort and filter order, which is how the sorted
            ' state list becomes a plain table.
            For Each oDRV In dvInput
                oDR = dtOutput.NewRow
                ' Values are copied by column position, which works because the clone has the same
                ' column order as the source.
                For shCell = 0 To dvInput.Table.Columns.Count - 1
                    oDR(shCell) = oDRV(shCell)
                Next
                dtOutput.Rows.Add(oDR)
            Next

            Return dtOutput
        End Function

        ''' <summary>
        ''' Analysis workflow filters, addes the workflow field's element and its attributes into Detail's metadata row. 
        ''' </summary>
        Private Function WorkflowFieldItems(dsWFFilters As DataSet, bReset As Boolean, sOrgStateDefinitionId As String) As String
            ' Expects dsWFFilters table 0 row 0 to hold the workflow field in column 1, an
            ' empty-value marker in column 4 and the entity id in column 5. Each row must also
            ' carry "value" and "filter" columns.
            Dim sbSQLAppendString As New StringBuilder
            Dim sbSQLString As New StringBuilder
            Dim iCharPosition As Integer = 0
            Dim sExpectedEmptyValue As String = String.Empty
            Dim sEntity As String = String.Empty
            Dim sWFField As String = String.Empty
            Dim sCurrentStatus As String = String.Empty
            Dim bFound As Boolean = False
            Dim iChangeType As Integer = 0
            Dim sSort As String = String.Empty
            Dim sFilter As String = String.Empty
            Dim sFieldValue As String = String.Empty
            Dim drsMain() As DataRow
            Dim dsEntityFilter As New DataSet
            Dim dtEntityFilter As New DataTable
            Dim drEntityFilter As DataRow
            Dim dsStates As New DataSet
            Dim dtStates As New DataTable("Results")
            Dim dtProcess As New DataTable
            Dim drProcess As DataRow
            Dim dsFilterDefinitions As New DataSet
            Dim dsCurEntityFilters As New DataSet
            Dim oDBA As Albezo.CommonServices.DataAccess.DBAccess = Nothing
            Dim paramArrayList As New ArrayList
            Dim sWFDssXml As String = String.Empty

            Try

                ' Only the first table is read, and row 0 supplies the shared settings for the
                ' whole method.
                dtProcess = dsWFFilters.Tables(0)

                sExpectedEmptyValue = dtProcess.Rows(0)(4).ToString
                sEntity = dtProcess.Rows(0)(5).ToString
                sWFField = dtProcess.Rows(0)(1).ToString

                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBA = New Albezo.CommonServices.DataAccess.DBAccess()
                Else
                    oDBA = New Albezo.CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                'Init the vote dataset
                dtEntityFilter.TableName = "EntityFilterVotes"
                With dtEntityFilter.Columns
                    .Add("StateDefID", System.Type.GetType("System.Guid"))
                    .Add("Entity", System.Type.GetType("System.String"))
                    .Add("WorkflowField", System.Type.GetType("System.String"))
                    .Add("Vote", System.Type.GetType("System.Int32"))
                End With

                ' Get entity status with the workflow field for each entity by definitionid
                With sbSQLString
                    ' For each active definition, counts its filters per workflow field. The most
                    ' specific definitions come first, and ties are ordered by field and by
                    ' definition name.
                    .Append(" SELECT wfef.WorkflowStateDefinitionId, wfef.WorkflowField, COUNT(1) AS NumOfFilters ")
                    .Append(" FROM WorkflowStateEntityFilter wfef  WITH (NOLOCK) INNER JOIN WorkflowStateDefinition wfsd  WITH (NOLOCK) ON ")
                    .Append(" wfef.WorkflowStateDefinitionId = wfsd.WorkflowStateDefinitionId and wfsd.Entity=? ")
                    .Append(" WHERE wfef.Deleted = 0x0 AND wfsd.Deleted = 0x0 AND wfsd.Active = 0x1 ")
                    .Append(" GROUP BY wfef.WorkflowStateDefinitionId, wfef.WorkflowField, wfsd.name ")
                    .Append(" ORDER BY NumOfFilters DESC, wfef.WorkflowField, wfsd.name ")
                End With

                With sbSQLAppendString
                    ' Loads every live filter field and value pair of the active definitions once,
                    ' so it can be searched in memory with DataTable.Select instead of one query
                    ' per pair.
                    .Append(" SELECT WorkflowStateEntityFilter.WorkflowStateDefinitionId, WorkflowStateEntityFilter.FilterField, WorkflowStateEntityFilter.FilterFieldValue ")
                    .Append(" FROM dbo.WorkflowStateEntityFilter  ")
                    .Append(" INNER JOIN dbo.WorkflowStateDefinition  ON WorkflowStateEntityFilter.WorkflowStateDefinitionId=WorkflowStateDefinition.WorkflowStateDefinitionId ")
                    .Append(" AND WorkflowStateDefinition.Deleted = 0x0 AND WorkflowStateDefinition.Active =0x1 AND WorkflowStateDefinition.Entity=? ")
                    .Append(" WHERE WorkflowStateEntityFilter.Deleted = 0x0 ORDER BY WorkflowStateEntityFilter.WorkflowStateDefinitionId  ")
                End With

                'Parameters
                paramArrayList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", System.Data.DbType.String, sWFField))

                'execute SQL
                dsFilterDefinitions = oDBA.ExecuteDataSet(sbSQLAppendString.ToString(), paramArrayList, System.Data.CommandType.Text, MissingSchemaAction.Add, 0)

                ' The same one-item parameter list feeds both queries, so each query must keep
                ' exactly one placeholder.
                dsEntityFilter = oDBA.ExecuteDataSet(sbSQLString.ToString(), paramArrayList, System.Data.CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                paramArrayList.Clear()
                ' Rows with a blank "value" cast no votes, so a field left empty never counts
                ' toward a definition's filter total.
                For Each drProcess In dtProcess.Rows
                    If (drProcess("value").ToString.Trim.Length > 0) Then
                        sFieldValue = CStr(drProcess("value"))
                        ' Single quotes are doubled and braces removed so the value can go inside
                        ' a quoted DataTable.Select expression. For example, "{O'Neil}" becomes
                        ' 'O''Neil'.
                        sFilter = " FilterField='" & drProcess("filter").ToString.Replace("'", "''") & "' AND FilterFieldValue='" & sFieldValue.Replace("{", String.Empty).Replace("}", String.Empty).Replace("'", "''") & "'"

                        'Currently we can't figure out which is previous one, must check all
                        drsMain = dsFilterDefinitions.Tables(0).Select(sFilter)

                        ' Every definition whose filter matches this field and value gets one vote
                        ' row.
                        While iCharPosition < drsMain.Length
                            drEntityFilter = dtEntityFilter.NewRow
                            drEntityFilter(0) = drsMain(iCharPosition)(0)
                            drEntityFilter(1) = drProcess(1)
                            drEntityFilter(2) = drsMain(iCharPosition)(1)
                            drEntityFilter(3) = 1
                            ' iCharPosition restarts at 0 for each process row, so later votes are
                            ' inserted ahead of earlier ones. This is harmless, since only the
                            ' count per definition is used.
                            dtEntityFilter.Rows.InsertAt(drEntityFilter, iCharPosition)
                            dtEntityFilter.AcceptChanges()
                            iCharPosition = iCharPosition + 1
                        End While
                    End If
                    ' Reset after each process row so that the next row's matches start inserting
                    ' at position 0.
                    iCharPosition = 0

                Next

                dsCurEntityFilters.Tables.Add(dtEntityFilter)
                dsCurEntityFilters.AcceptChanges()

                sCurrentStatus = CurrentStatus(sWFField, sEntity)

                With dtStates.Columns
                    .Add("Field", System.Type.GetType("System.String"))
                    .Add("Code", System.Type.GetType("System.String"))
                    .Add("Name", System.Type.GetType("System.String"))
                    .Add("WFStateDefinitionID", System.Type.GetType("System.String"))
                    .Add("CurrentStatus", System.Type.GetType("System.String"))
                    .Add("InitialState", System.Type.GetType("System.Boolean"))
                    .Add("Process", System.Type.GetType("System.String"))
                    .Add("ToGoState", System.Type.GetType("System.String"))
                    .Add("Transition", System.Type.GetType("System.String"))
                End With

                ' From here the loop walks the per-definition filter counts, most filters first.
                dtEntityFilter = dsEntityFilter.Tables(0)
                'Check out every filter of states in the state definition
                For Each drEntityFilter In dtEntityFilter.Rows
                    sSort = "StateDefID asc"
                    ' get the current entity filter row 
                    sFilter = " StateDefID='" & drEntityFilter(0).ToString & "'"
                    drsMain = dsCurEntityFilters.Tables("EntityFilterVotes").Select(sFilter, sSort)
                    ' A definition matches only when its vote rows equal its NumOfFilters. For
                    ' example, 3 filters need 3 matched field and value pairs.
                    If drsMain.Length = drEntityFilter(2) Then
                        ' After states have been found once, later matching definitions are
                        ' ignored.
                        If Not bFound Then

                            ' The change type depends on the reset flag, the original and
                            ' candidate definition ids, and the current status.
                            iChangeType = FindChangeType(bReset, sOrgStateDefinitionId, drEntityFilter(0).ToString, sCurrentStatus)
                            If iChangeType = 1 Then
                                If sEntity.Length > 0 Then
                                    ' For change type 1 with an open process on the entity, the
                                    ' original definition id replaces the candidate's id, so
                                    ' states are looked up under the definition the entity is
                                    ' already in. This writes into the row of the dsEntityFilter
                                    ' table.
                                    If EntityWorkflowProcess(sEntity).Tables(0).Rows.Count > 0 Then
                                        'Return the stateid of current entity in this state definition
                                        drEntityFilter(0) = Albezo.CommonServices.Utility.GetGUID(sOrgStateDefinitionId)
                                    End If
                                End If
                            End If

                            ' dtStates is passed in and taken back, so rows from this call build
                            ' on whatever the table already holds.
                            dtStates = FindStates4StateDefinition(dtStates, drEntityFilter, drEntityFilter(1).ToString, sCurrentStatus, iChangeType, sExpectedEmptyValue, sWFField, sEntity)
                            If dtStates.Rows.Count > 0 Then bFound = True
                        End If
                    End If
                    drsMain = Nothing
                Next

                ' Fallback when no filtered definition produced states: use one active definition
                ' of the entity that has no live filters.
                If Not bFound Then
                    Dim odsData As New DataSet
                    With sbSQLAppendString
                        .Replace(.ToString, String.Empty)
                        ' The third column is a literal 0, because FindStates4StateDefinition
                        ' reads column 1 as the field and this row has no filter count.
                        .Append(" select top 1 workflowstatedefinitionid, (select field from cpmetadata  WITH (NOLOCK) where entity=? and allowwf=0x1 ) as field,0 ")
                        .Append(" from workflowstatedefinition s  WITH (NOLOCK) where not exists( select top 1 1 from WorkflowStateEntityFilter f  WITH (NOLOCK) ")
                        .Append(" where s.WorkflowStateDefinitionId=f.WorkflowStateDefinitionId and f.deleted=0x0 ) and deleted = 0x0 and active=0x1 and entity=? ")
                    End With

                    'Parameters
                    paramArrayList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", System.Data.DbType.String, sWFField))
                    ' The workflow field value is bound to both placeholders, in the same order as
                    ' the two ? marks.
                    paramArrayList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity1", System.Data.DbType.String, sWFField))

                    'Execute SQL
                    odsData = oDBA.ExecuteDataSet(sbSQLAppendString.ToString(), paramArrayList, System.Data.CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                    paramArrayList.Clear()
                    If odsData.Tables(0).Rows.Count > 0 Then
                        drEntityFilter = odsData.Tables(0).Rows(0)
                        iChangeType = FindChangeType(bReset, sOrgStateDefinitionId, drEntityFilter(0).ToString, sCurrentStatus)
                        If iChangeType = 1 Then
                            If sEntity.Length > 0 Then
                                If EntityWorkflowProcess(sEntity).Tables(0).Rows.Count > 0 Then
                                    'Return the stateid of current entity in this state definition
                                    drEntityFilter(0) = Albezo.CommonServices.Utility.GetGUID(sOrgStateDefinitionId)
                                End If
                            End If
                        End If
                        ' The same change-type and open-process handling as the filtered path is
                        ' applied before the states are looked up.
                        dtStates = FindStates4StateDefinition(dtStates, drEntityFilter, drEntityFilter(1).ToString, sCurrentStatus, iChangeType, sExpectedEmptyValue, sWFField, sEntity)
                        If dtStates.Rows.Count > 0 Then bFound = True
                    End If
                    If odsData IsNot Nothing Then
                        odsData.Dispose()
                        odsData = Nothing
                    End If
                End If

                ' If still nothing was found but the entity has a status, FindObsoliteState is
                ' asked for that status instead.
                If (Not bFound) And (sCurrentStatus <> "") Then
                    dtStates = FindObsoliteState(dtStates, sCurrentStatus, sWFField, "")
                End If

                ' Sorting by Name on the default view, and then copying through
                ' DataView2DataTable, makes the XML list the states in name order.
                dtStates.DefaultView.Sort = "Name"

                ' The copied table has no name set here, while the fallback XML uses a Results
                ' element.
                Dim dtReturn As DataTable = DataView2DataTable(dtStates.DefaultView)

                dsStates.Tables.Add(dtReturn)
                dsStates.AcceptChanges()

                ' When the table has no rows, GetXml gives just the empty DataSet element, which
                ' the next check looks for.
                sWFDssXml = dsStates.GetXml

                ' A new entity (no current status) with no states still gets one placeholder
                ' Results row, so the client always has a status field to draw.
                If (sCurrentStatus.Length = 0) And (String.Compare(sWFDssXml, "<NewDataSet />") = 0) Then
                    ' The placeholder uses field "Status", empty code and name, Process 0, and
                    ' all-zero GUIDs for the target state and transition.
                    sWFDssXml = "<NewDataSet>" _
                              + " <Results>" _
                              + " <Field>Status</Field>" _
                              + " <Code></Code>" _
                              + " <Name></Name>" _
                              + " <WFStateDefinitionID></WFStateDefinitionID>" _
                              + " <CurrentStatus />" _
                              + " <InitialState></InitialState>" _
                              + " <Process>0</Process>" _
                              + " <ToGoState>{00000000-0000-0000-0000-000000000000}</ToGoState>" _
                              + " <Transition>{00000000-0000-0000-0000-000000000000}</Transition>" _
                              + " </Results>" _
                              + " </NewDataSet>"
                End If

            Catch ex As Exception
                ' Wrapping keeps the message and passes the original exception on as
                ' InnerException.
                Throw New Exception(ex.Message, ex)
            Finally
                sbSQLAppendString = Nothing
                dtProcess = Nothing
                drProcess = Nothing
                drEntityFilter = Nothing
                dtEntityFilter = Nothing
                dtStates = Nothing
                paramArrayList = Nothing
                If dsEntityFilter IsNot Nothing Then
                    dsEntityFilter.Dispose()
                    dsEntityFilter = Nothing
                End If
                If dsStates IsNot Nothing Then
                    dsStates.Dispose()
                    dsStates = Nothing
                End If
                If oDBA IsNot Nothing Then
                    oDBA.ReleaseObjects()
                    oDBA = Nothing
                End If
            End Try
            Return sWFDssXml
        End Function

        ''' <summary>
        ''' Analysis items's filters and graphs the corresponding mark or value
        ''' </summary>
        Private Function FindChangeType(bReset As Boolean, sOrgStateDefinitionId As String, sNewStateDefinitionId As String, sCurrentStatus As String) As Integer
            ' Result codes: 0 when there is no current status; 1 when there is no original
            ' definition, the same definition, or a definition that uses the same filter; 2 for a
            ' different definition without reset; 3 for a different definition with reset.
            Dim iChangeType As Integer = 0
            ' An empty status means the entity has no workflow state yet, so the code is 0
            ' whatever the other arguments are.
            If String.Compare(sCurrentStatus, String.Empty) = 0 Then
                iChangeType = 0
            Else
                ' VB And and Or do not short-circuit, so UsesSameFilter is called here even when
                ' the two ids are equal or the original id is empty.
                If ((sCurrentStatus.Length > 0) And (String.Compare(sOrgStateDefinitionId, String.Empty) = 0)) _
                   Or (String.Compare(sOrgStateDefinitionId, sNewStateDefinitionId) = 0) _
                   Or ((String.Compare(sOrgStateDefinitionId, sNewStateDefinitionId) <> 0) _
                   And (UsesSameFilter(sOrgStateDefinitionId, sNewStateDefinitionId))) Then
                    iChangeType = 1
                    If (String.Compare(sOrgStateDefinitionId, sNewStateDefinitionId) <> 0) _
                       And (Not UsesSameFilter(sOrgStateDefinitionId, sNewStateDefinitionId)) _
                       And (sOrgStateDefinitionId.Length > 0) Then
                        iChangeType = 3
                    End If
                ElseIf (Not bReset) And (String.Compare(sOrgStateDefinitionId, sNewStateDefinitionId) <> 0) Then
                    ' For example, status "Open", original "X", candidate "Y", no shared filter
                    ' and bReset False give 2.
                    iChangeType = 2
                Else
                    ' When this branch is reached the ids differ and bReset is True, so the result
                    ' is 3.
                    If bReset Then iChangeType = 3
                End If
            End If
            ' The code returned here is what decides the iChangeType == 1 id substitution in
            ' WorkflowFieldItems and is passed on to FindStates4StateDefinition.
            Return iChangeType
        End Function

#End Region

#End Region


    End Class

End Namespace
