' Reads workflow metadata and an entity's current workflow state from the database, builds the
' hidden HTML inputs that a workflow page posts back, shapes the DataTables used for filters and
' saves, and pulls values out of XML result strings. Each database method follows the same
' pattern: it builds a DBAccess from the class-level connection and provider strings (or a default
' one when the connection string is empty), adds parameters in the order of the ? placeholders,
' runs its queries with the shared command timeout, and releases the reader and connection objects
' in Finally. CurrentStatus reads the raw status code that CurrentStateName, GetStateNameFromLog
' and StateName then turn into a step name. Failures are rethrown as a plain Exception carrying
' the original message.
Imports System.Data.SqlTypes
Imports Dapper
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.DataAccess.Dapper
Imports Albezo.CommonServices.Extensions
Imports Albezo.Security.SecureStore
Imports Albezo.Team.BusinessServices
Imports Albezo.Workflow.State
Imports System.Xml
Imports Albezo.CommonServices.Localization

Namespace Workflow.Filters

Partial Public Class Dialogs

    ''' <summary>
    ''' Builds the markup for a fixed set of hidWF-style hidden inputs, followed by a hidden select
    ''' and a disabled text box for each workflow-enabled, non-hidden field of the entity. Only the
    ''' resource ID, the entity ID, the .NET flag, hidisProfile (1) and hidProcess (0) are
    ''' prefilled. The other inputs start empty.
    ''' </summary>
    Private Function InjectHiddenFields(ByVal strEntityID As String, ByVal strEntity As String, ByVal strResourceID As String, ByVal blnIsDotNetPage As Boolean) As String
        Dim strSqlFields As New Text.StringBuilder
        Dim strFields As New Text.StringBuilder
        Dim dataReader As IDataReader = Nothing
        Dim oDB As DBAccess = Nothing
        Dim alParams As New ArrayList

        Try
            With strSqlFields
                ' The two queries differ only in the separator that goes into the element IDs. For
                ' entity Request and field Status, a .NET page gets selWF_RequestStatus and any
                ' other page gets selWF_Request|Status.
                If blnIsDotNetPage Then
                    'Field name as "Entity" + "Field" - First dot is drop .Net will give us the proper ID
                    .Append(" SELECT Entity + Field as WorkflowFields FROM cpmetadata " + WITH_NO_LOCK + " WHERE  allowwf = 1 and hidden = 0 and entity = ? ")
                Else
                    'Field name as "Entity" + "|" + "Field" - First | is use for a split for simplicity
                    .Append(" SELECT Entity + '|' + Field as WorkflowFields FROM cpmetadata " + WITH_NO_LOCK + " WHERE  allowwf = 1 and hidden = 0 and entity = ? ")
                End If
            End With

            ' An empty connection string means the default DBAccess constructor is used. Otherwise
            ' the class-level connection and provider strings are passed in. Every database method
            ' here repeats this choice.
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess()
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            alParams.Add(New CPDBParameter("@entity", DbType.String, strEntity))

            ' With CommandBehavior.CloseConnection, closing the reader also closes its connection,
            ' so the reader cleanup in Finally frees the connection as well.
            dataReader = oDB.ExecuteReader(strSqlFields.ToString, alParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)

            With strFields
                'Inject fields used by the Workflow
                .Append("<input type='hidden' value='" + System.Net.WebUtility.HtmlEncode(strResourceID) + "' id='hidWFResourceID' name='hidWFResourceID'>")
                .Append("<input type='hidden' value='' id='hidWFFilters' name='hidWFFilters'>")
                .Append("<input type='hidden' value='' id='hidWFFiltersReset' name='hidWFFiltersReset'>")
                .Append("<input type='hidden' value='' id='hidWFFields' name='hidWFFields'>")
                .Append("<input type='hidden' value='' id='hidEntity' name='hidEntity'>")
                .Append("<input type='hidden' value='" + System.Net.WebUtility.HtmlEncode(strEntityID) + "' id='hidWFEntityID' name='hidWFEntityID'>")
                .Append("<input type='hidden' value='' id='hidWFStateDefID' name='hidWFStateDefID'>")
                .Append("<input type='hidden' value='' id='hidWFFieldValues' name='hidWFFieldValues'>")
                .Append("<input type='hidden' value='' id='hidCurrentValue' name='hidCurrentValue'>")
                .Append("<input type='hidden' value='' id='hidDesireValue' name='hidDesireValue'>")
                .Append("<input type='hidden' value='' id='hidOrgStateDef' name='hidOrgStateDef'>")
                ' Boolean.ToString gives True or False, and lowercasing turns the value into true
                ' or false.
                .Append("<input type='hidden' value='" + blnIsDotNetPage.ToString().ToLower() + "' id='hidisNet' name='hidisNet'>")
                .Append("<input type='hidden' value='' id='hidWFFilterValues' name='hidWFFilterValues'>")
                .Append("<input type='hidden' value='' id='hidInitialState' name='hidInitialState'>")
                .Append("<input type='hidden' value='1' id='hidisProfile' name='hidisProfile'>")
                .Append("<input type='hidden' value='0' id='hidProcess' name='hidProcess'>")

                'Inject hidden fields for Workflow
                While dataReader.Read
                    ' Each metadata row yields a select and a text box named from the same column
                    ' value, with the selWF_ and txtWF_ prefixes. An entity with no matching rows
                    ' gets only the fixed inputs above.
                    .Append("<select id='selWF_" & dataReader.GetValue(0) & "' name='selWF_" & dataReader.GetValue(0) & "'  style='display:none;'><option></option></select>")
                    .Append("<input type='text' style='display:none;' DISABLED name='txtWF_" & dataReader.GetValue(0) & "' id='txtWF_" & dataReader.GetValue(0) & "' >")
                End While

                ' Closed here on success. Finally closes the reader only if it is still open, then
                ' disposes it.
                dataReader.Close()
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            strSqlFields = Nothing
            alParams = Nothing

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
                dataReader.Dispose()
                dataReader = Nothing
            End If

            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
        End Try

        ' Runs only when no exception was thrown, because the Catch block always rethrows.
        Return strFields.ToString
    End Function

    ''' <summary>
    ''' Gets the entity's current status code in two queries. The first reads the metadata row that
    ''' names the workflow column, its table and the key column for this entity. The second selects
    ''' that column for the record whose key equals the entity ID. The result is upper-cased, and it
    ''' is an empty string when no record matches.
    ''' </summary>
    Private Function CurrentStatus(ByVal strEntity As String, ByVal strEntityID As String) As String
        Dim sSQL As String = String.Empty
        Dim oDataset As New DataSet
        Dim dr As DataRow
        Dim sCurrentValue As String = String.Empty
        Dim dataReader As IDataReader = Nothing
        Dim oDB As DBAccess = Nothing
        Dim alParams As New ArrayList

        Try
            ' The join with workflowentity supplies searchid, which is used as the key column of
            ' the entity's table. allowWF=1 keeps only columns that take part in workflow.
            sSQL = "select c.columnname,c.tablename, w.searchid from cpmetadata c " + WITH_NO_LOCK + " join workflowentity w " + WITH_NO_LOCK + " on w.entity=c.entity where c.entity=? and c.allowWF=1"

            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess()
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            alParams.Add(New CPDBParameter("@Entity", DbType.String, strEntity))

            oDataset = oDB.ExecuteDataSet(sSQL, alParams, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
            alParams.Clear()

            ' Only the first metadata row is used. An entity with no such row makes Rows(0) throw,
            ' and that exception is rethrown below.
            dr = oDataset.Tables(0).Rows(0)

            ' Table and column names cannot be bound as parameters, so they are concatenated from
            ' the metadata row. Only the record ID is bound.
            sSQL = "select " & dr(0) & " from " & dr(1) & " " + WITH_NO_LOCK + " where " & dr(2) & "=?"

            alParams.Add(New CPDBParameter("@ID", DbType.Guid, Utility.GetGUID(strEntityID)))

            dataReader = oDB.ExecuteReader(sSQL, alParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)

            ' If several rows come back, the last one read sets the result.
            While dataReader.Read
                sCurrentValue = dataReader.GetValue(0).ToString.ToUpper
            End While
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            alParams = Nothing
            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
                dataReader.Dispose()
                dataReader = Nothing
            End If

            If Not oDataset Is Nothing Then
                oDataset.Dispose()
                oDataset = Nothing
            End If

            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
        End Try

        Return sCurrentValue
    End Function

    ''' <summary>
    ''' Returns 1 when a non-deleted WorkflowEntity row for the entity has Enabled set, and 0
    ''' otherwise, including when no row exists.
    ''' </summary>
    Private Function IsWorkflowEnabled(ByVal strEntity As String) As Integer
        Dim strSql As New Text.StringBuilder
        Dim iEnabled As Integer = 0
        Dim dataReader As IDataReader = Nothing
        Dim oDB As DBAccess = Nothing
        Dim alParams As New ArrayList

        Try
            strSql.Append(" SELECT Enabled FROM WorkflowEntity " + WITH_NO_LOCK + " WHERE Deleted = 0 " _
                & " AND Entity = ? ")

            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess()
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            alParams.Add(New CPDBParameter("@Entity", DbType.String, strEntity))

            dataReader = oDB.ExecuteReader(strSql.ToString, alParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)

            While dataReader.Read
                ' Any enabled row sets the result to 1, and a later disabled row does not reset it
                ' to 0.
                If dataReader.GetBoolean(0) Then iEnabled = 1
            End While

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            strSql = Nothing
            alParams = Nothing

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
                dataReader.Dispose()
                dataReader = Nothing
            End If

            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
        End Try

        Return iEnabled
    End Function

    ''' <summary>
    ''' Builds the in-memory shape of a workflow save. Entity, entityid and transitionid must be
    ''' non-null, the other columns may be null, and reset is the only Boolean column.
    ''' </summary>
    Private Function MakeDataTableForSave() As DataTable
        Dim dt As DataTable = New DataTable("workflowfilter")
        Dim dc As DataColumn = New DataColumn

        ' Type.GetType with the full type name resolves the column's .NET type. Every column below
        ' is declared the same way.
        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = False
        dc.ColumnName = "entity"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = False
        dc.ColumnName = "entityid"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = True
        dc.ColumnName = "statedefid"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = True
        dc.ColumnName = "field"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = True
        dc.ColumnName = "value"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = True
        dc.ColumnName = "orgvalue"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = True
        dc.ColumnName = "orgstate"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.Boolean")
        dc.AllowDBNull = True
        dc.ColumnName = "reset"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = False
        ' The empty-string default means new rows that never set transitionid still satisfy
        ' AllowDBNull = False.
        dc.DefaultValue = String.Empty
        dc.ColumnName = "transitionid"
        dt.Columns.Add(dc)

        Return dt
    End Function

    ''' <summary>
    ''' Builds the filter table that StateName hands to FindMissingWorkflowFiltersValues. State and
    ''' entity are required, resource holds a Guid, and the table has the same name as the save
    ''' table.
    ''' </summary>
    Private Function MakeDataTableForFilters() As DataTable
        Dim dt As DataTable = New DataTable("workflowfilter")
        Dim dc As DataColumn = New DataColumn

        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = False
        dc.ColumnName = "state"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = False
        dc.ColumnName = "entity"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = True
        dc.ColumnName = "filter"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = True
        dc.ColumnName = "value"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.Guid")
        dc.AllowDBNull = True
        dc.ColumnName = "resource"
        dt.Columns.Add(dc)

        dc = New DataColumn()
        dc.DataType = System.Type.GetType("System.String")
        dc.AllowDBNull = True
        dc.ColumnName = "entityid"
        dt.Columns.Add(dc)

        Return dt
    End Function

    ''' <summary>
    ''' Returns the name of the step whose code equals the given status, within the state definition
    ''' reached from the entity record's process instance. The query joins the process instance to
    ''' its process definition and then to that definition's state steps, skipping deleted
    ''' definitions and deleted steps. It returns an empty string when nothing matches.
    ''' </summary>
    Private Function CurrentStateName(ByVal strEntity As String, ByVal strEntityID As String, ByVal strCurrentStatus As String) As String
        Dim strSql As New Text.StringBuilder
        Dim dataReader As IDataReader = Nothing
        Dim strCurrentStateName As String = String.Empty
        Dim oDB As DBAccess = Nothing
        Dim alParams As New ArrayList

        Try
            With strSql
                .Append(" SELECT wss.Name FROM WorkflowProcessInstance wpi " + WITH_NO_LOCK + " INNER JOIN ")
                .Append(" WorkflowProcessDefinition wpd " + WITH_NO_LOCK + " on wpi.WFDefinitionProcessID = wpd.WorkflowProcessDefinitionID INNER JOIN ")
                .Append(" WorkflowStateStep wss " + WITH_NO_LOCK + " on wss.WorkflowStateDefinitionID =  wpd.WorkflowStateDefinitionID ")
                .Append(" WHERE wpd.deleted = 0x0 and wss.deleted = 0x0 ")
                .Append(" and wpi.Entity = ? and wpi.EntityID = ? and wss.code = ? ")
            End With

            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess()
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            ' Parameters are added in the same order as the three ? placeholders: entity, entity
            ' ID, then step code.
            alParams.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
            alParams.Add(New CPDBParameter("@EntityID", DbType.Guid, Utility.GetGUID(strEntityID)))
            alParams.Add(New CPDBParameter("@Code", DbType.String, strCurrentStatus))

            dataReader = oDB.ExecuteReader(strSql.ToString, alParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
            alParams.Clear()

            While dataReader.Read
                ' When several rows match, the name from the last row read is returned.
                strCurrentStateName = dataReader(0)
            End While
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            alParams = Nothing
            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
                dataReader.Dispose()
                dataReader = Nothing
            End If

            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
        End Try

        Return strCurrentStateName
    End Function

    ''' <summary>
    ''' Takes the state definition from the entity's most recent WorkflowLog row, meaning the one
    ''' with the highest LogOrder. It then looks up the step carrying the entity's current status
    ''' code within that definition, provided the definition is active. If that lookup finds
    ''' nothing, it searches active definitions in the same group. With no log row it returns an
    ''' empty string and makes no further queries.
    ''' </summary>
    Private Function GetStateNameFromLog(ByVal oToken As Core.SecurityToken, ByVal strEntity As String, ByVal strEntityID As String) As String
        Dim strSql As New Text.StringBuilder
        Dim strCurrentStatus As String = String.Empty
        Dim strCurrentStatusDefId As String = String.Empty
        Dim objStateDefID As Object
        Dim oDB As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim strStateName As String = String.Empty

        Try
            ' Top 1 combined with ORDER BY LogOrder desc picks only the latest log entry for the
            ' entity.
            strSql.Append("SELECT Top 1 WorkflowStateDefinitionId FROM WorkflowLog " + WITH_NO_LOCK + " WHERE EntityId=? ORDER BY LogOrder desc")

            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess()
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            alParams.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(strEntityID)))
            objStateDefID = oDB.ExecuteScalar(strSql.ToString(), alParams, CommandType.Text, iCommandTimeOut)
            alParams.Clear()

            ' A Nothing result is treated as "no log entry", which skips every name lookup.
            If Not objStateDefID Is Nothing Then
                strCurrentStatus = CurrentStatus(strEntity, strEntityID)
                ' Replacing the builder's entire text with an empty string clears it, so the same
                ' builder can hold the next query.
                strSql.Replace(strSql.ToString(), String.Empty)
                strCurrentStatusDefId = objStateDefID.ToString()

                strSql.Append("SELECT wss.Name FROM WorkflowStateStep wss " + WITH_NO_LOCK + " ")
                strSql.Append("JOIN WorkflowStateDefinition wsd " + WITH_NO_LOCK + " ON wsd.WorkflowStateDefinitionId=wss.WorkflowStateDefinitionId ")
                ' Active=1 sits in the join condition, so an inactive logged definition produces
                ' no row and the code falls through to the group lookup.
                strSql.Append("And wsd.Active=1 WHERE wss.Code=? AND wss.WorkflowStateDefinitionId=?")

                alParams.Add(New CPDBParameter("@Code", DbType.String, strCurrentStatus))
                ' This parameter is named @EntityId, but it carries the logged state definition ID
                ' for the second placeholder.
                alParams.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(strCurrentStatusDefId)))

                objStateDefID = oDB.ExecuteScalar(strSql.ToString(), alParams, CommandType.Text, iCommandTimeOut)
                alParams.Clear()

                If Not objStateDefID Is Nothing Then
                    strStateName = objStateDefID.ToString()
                Else 'Modify SP to return statename in case it is configured with a different workflow, but used the same status
                    'and is marked as inactive
                    strSql.Replace(strSql.ToString(), String.Empty)
                    ' Fallback lookup: find a step with the same code in any active definition
                    ' that shares a GroupId with the logged definition. For example, if the log
                    ' points to inactive definition A in group G, and active definition B in G has
                    ' a step with that code, the name of B's step is returned.
                    strSql.Append("SELECT Name FROM WorkflowStateStep " + WITH_NO_LOCK + " ")
                    strSql.Append("WHERE Code=? AND WorkflowStateDefinitionId IN (")
                    strSql.Append("SELECT WorkflowStateDefinitionId FROM WorkflowStateDefinition " + WITH_NO_LOCK + " WHERE GroupId IN (")
                    strSql.Append("SELECT GroupId FROM WorkflowStateDefinition " + WITH_NO_LOCK + " ")
                    strSql.Append("WHERE WorkflowStateDefinitionId=?) AND Active=1) ")

                    alParams.Add(New CPDBParameter("@Code", DbType.String, strCurrentStatus))
                    alParams.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(strCurrentStatusDefId)))

                    objStateDefID = oDB.ExecuteScalar(strSql.ToString(), alParams, CommandType.Text, iCommandTimeOut)
                    alParams.Clear()

                    If Not objStateDefID Is Nothing Then
                        strStateName = objStateDefID.ToString()
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            alParams = Nothing
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
        End Try

        Return strStateName
    End Function

    ''' <summary>
    ''' Fills an empty filter table through FindMissingWorkflowFiltersValues for the entity and the
    ''' token's resource. It turns that table into an XML list of steps with WorkflowFieldItems,
    ''' then parses the XML back into a DataSet. If exactly one step comes back, its Name is used
    ''' whatever its code; otherwise the step whose Code equals the current status is used.
    ''' </summary>
    Private Function StateName(ByVal oToken As Core.SecurityToken, ByVal strEntity As String, ByVal strEntityID As String) As String
        Dim oData As New DataSet
        Dim oTable As New DataTable
        Dim strFilters As String
        Dim strStateName As String = String.Empty
        Dim strCurrentStatus As String = String.Empty
        Dim strResourceID As String
        Dim oValidate As New Validate()

        Try
            ' The resource ID comes from the security token, so the lookup depends on the calling
            ' user's resource.
            strResourceID = oToken.ResourceId
            oTable = MakeDataTableForFilters()
            oData.Tables.Add(oTable)
            oData = FindMissingWorkflowFiltersValues(strEntity, strEntityID, strResourceID, oData)
            strCurrentStatus = CurrentStatus(strEntity, strEntityID)
            strFilters = WorkflowFieldItems(oData, False, String.Empty)
            oData = New DataSet
            oData = oValidate.ConvertXML2DataSet(strFilters)

            If oData.Tables(0).Rows.Count = 1 Then
                strStateName = oData.Tables(0).Rows(0)("Name").ToString()
            Else
                ' When no row has the current code, or the table is empty, indexing (0) throws,
                ' and the exception is rethrown below.
                strStateName = (oData.Tables(0).Select("Code='" & strCurrentStatus & "'"))(0)("Name").ToString
            End If

            Return strStateName

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            oData = Nothing
            oTable = Nothing
            oValidate = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the inner text of child sNode under the first node matched by the XPath sRoot. It
    ''' returns an empty string when sRoot matches nothing. A matched root that lacks the child
    ''' makes InnerText throw on Nothing.
    ''' </summary>
    Private Function ExtractXmlNode(ByVal sXml As String, ByVal sRoot As String, ByVal sNode As String) As String
        Dim doc As New XmlDocument
        Dim sResult As String = String.Empty
        Try
            doc.LoadXml(sXml)
            If doc.SelectNodes(sRoot).Count > 0 Then
                sResult = doc.SelectNodes(sRoot).Item(0).SelectSingleNode(sNode).InnerText
            End If
            Return sResult
        Catch ex As Exception
            ' The new exception keeps the original message, but its inner exception is the
            ' original's inner exception, not the original itself. The XML helpers and the two
            ' lookups below that use Catch all share this.
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when sRoot matches at least one node and any element named sTagName converts to
    ''' bValue. GetElementsByTagName searches the whole document, not just the matched root. For
    ''' example, with bValue True,
    ''' &lt;Results&gt;&lt;Reset&gt;False&lt;/Reset&gt;&lt;Reset&gt;True&lt;/Reset&gt;&lt;/Results&gt;
    ''' returns True on the second element.
    ''' </summary>
    Private Function CheckXMLNode4Value(ByVal sXml As String, ByVal sRoot As String, ByVal sTagName As String, ByVal bValue As Boolean) As Boolean
        Dim doc As New XmlDocument
        Try
            doc.LoadXml(sXml)
            If doc.SelectNodes(sRoot).Count > 0 Then
                Dim xmlNodes As XmlNodeList = doc.GetElementsByTagName(sTagName)
                Dim i As Integer
                For i = 0 To xmlNodes.Count - 1
                    ' CBool converts the text. Text that is not a recognisable Boolean throws, and
                    ' the exception is rethrown.
                    If CBool(xmlNodes(i).InnerText) = bValue Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Function


    ''' <summary>
    ''' Same logic as ExtractXmlNode, with the root fixed to //Results and the child fixed to
    ''' WFStateDefinitionID.
    ''' </summary>
    Private Function GetStateDefinitionId(ByVal sXml As String) As String
        Dim doc As New XmlDocument
        Dim sResult As String = String.Empty
        Try
            doc.LoadXml(sXml)
            If doc.SelectNodes("//Results").Count > 0 Then
                sResult = doc.SelectNodes("//Results").Item(0).SelectSingleNode("WFStateDefinitionID").InnerText
            End If
            Return sResult
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when a non-deleted WorkflowProcessDefinition row references the given
    ''' transition ID. ExecuteScalar's single value is used only to check that a row exists.
    ''' </summary>
    Private Function HasProcess(ByVal sTransitionId As String) As Boolean
        Dim strSql As String = String.Empty
        Dim oDB As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim bResult As Boolean = False

        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess()
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If
            strSql = "SELECT 1 FROM WorkflowProcessDefinition " + WITH_NO_LOCK + " WHERE TransitionId=? and Deleted=0"

            alParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(sTransitionId)))

            Dim objResult As Object = oDB.ExecuteScalar(strSql.ToString(), alParams, CommandType.Text, iCommandTimeOut)
            alParams.Clear()

            If Not objResult Is Nothing Then
                bResult = True
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Returns True when a Request row with this ID has RequestType 'PR', and False when no such
    ''' row exists.
    ''' </summary>
    Private Function IsPlanningRequest(ByVal sEntityId As String) As Boolean
        Dim strSql As New System.Text.StringBuilder
        Dim oDB As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim bResult As Boolean = False

        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDB = New DBAccess()
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If

            strSql.Append("SELECT 1 FROM Request " + WITH_NO_LOCK + " WHERE RequestId=? and RequestType='PR' ")

            alParams.Add(New CPDBParameter("@RequestId", DbType.Guid, Utility.GetGUID(sEntityId)))

            Dim objResult As Object = oDB.ExecuteScalar(strSql.ToString(), alParams, CommandType.Text, iCommandTimeOut)
            alParams.Clear()

            If Not objResult Is Nothing Then
                bResult = True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Returns an extra AND clause for the Request entity and an empty string for every other
    ''' entity. The clause keeps a field when its UDFRequestTypeAccess rows include the request's
    ''' type, or when it has no such rows at all. It also requires a TitleDefinition with UnUsed=0
    ''' for the field.
    ''' </summary>
    Private Function GetQueryForNotCondition(ByVal iEntity As Dialogs.Entity) As String
        Dim strSql As New Text.StringBuilder

        If iEntity = Entity.Request Then
            ' The clause refers to the alias wat and the named parameter @EntityId, so the query
            ' it is appended to must define wat with a Field column and bind @EntityId.
            strSql.Append("AND (EXISTS(SELECT 1 FROM UDFRequestTypeAccess udfa " + WITH_NO_LOCK + " JOIN Request r " + WITH_NO_LOCK + " ON r.RequestId=@EntityId AND ")
            strSql.Append("r.RequestType=udfa.RequestType WHERE udfa.Field=wat.Field) ")
            strSql.Append("OR NOT EXISTS(SELECT 1 FROM UDFRequestTypeAccess udfa2 " + WITH_NO_LOCK + " WHERE udfa2.Field=wat.Field)) ")
            strSql.Append("AND EXISTS(SELECT 1 FROM TitleDefinition td " + WITH_NO_LOCK + " WHERE td.UnUsed=0 and td.Item=wat.Field) ")
        End If

        Return strSql.ToString()
    End Function
End Class
End Namespace
