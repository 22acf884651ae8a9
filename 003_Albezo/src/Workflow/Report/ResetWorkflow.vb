' Lets an administrator view and reset workflow state for entity records. Each public method
' checks the security token and a feature flag, then hands off to a private WF method that builds
' SQL and runs it through DBAccess. The lookup methods list the enabled workflow entities, their
' workflow-enabled fields, the states a field can take, the process definitions that still have
' open instances, and records matching a search text. ResetState cancels a record's open process
' instance and writes the new state straight into the entity table. ResetProcess cancels an
' instance and starts a new one on the active definition. The language and ITD values set by the
' constructor are read only by the entity list query.
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Data
Imports Albezo.CommonServices.BO
Imports Albezo.Workflow.ProcessInstance
Imports Albezo.Workflow.Instances
Imports Albezo.Workflow.Shapes
Imports Albezo.CommonServices
Imports System.Text

Namespace Workflow.Report
    ''' <summary>
    ''' Each private method creates its own DBAccess and releases it in its Finally block, so no
    ''' connection is kept between calls. Only the language and ITD fields carry over from one call
    ''' to the next.
    ''' </summary>
    Public Class ResetWorkflow
        Private oGlobal As New Globalization
        ''' <summary>
        ''' Stays "0" when the parameterless constructor is used. It is bound as the second ? of
        ''' F_GetStringLookUp in WFGetEntity.
        ''' </summary>
        Private sITD As String = "0"
        ''' <summary>
        ''' Stays empty unless the two-argument constructor sets it. It is bound as the first ? of
        ''' F_GetStringLookUp in WFGetEntity.
        ''' </summary>
        Private sLangId As String = String.Empty
        Private sCodeId As String = String.Empty

        ''' <summary>
        ''' Leaves sLangId empty and sITD at "0", and WFGetEntity passes those values on to
        ''' F_GetStringLookUp.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="sLanguageId">Language ID</param>
        ''' <param name="sITDPlatform">ITD Platform/ Native Language Flag</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal sLanguageId As String, ByVal sITDPlatform As String)
            sITD = sITDPlatform
            sLangId = sLanguageId
        End Sub
        ''' <summary>
        ''' All public methods follow the same guard order. A null token raises ArgumentException. A
        ''' token whose resource lacks the WFA feature raises a plain Exception naming the method.
        ''' Only after both checks is the private worker called, so no database work happens for a
        ''' rejected caller.
        ''' </summary>
        Public Function GetEntity(ByVal oToken As Core.SecurityToken) As System.Data.DataSet
            If oToken Is Nothing Then Throw New ArgumentException()
            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") Then Throw New Exception("Albezo.Workflow.Report.ResetWorkflow.GetEntity() - User Does not have required feature!")
            Try
                Return WFGetEntity()
            Catch ex As System.Exception
                Throw ex
            End Try
        End Function
        Public Function GetField(ByVal oToken As Core.SecurityToken, ByVal strEntity As String) As System.Data.DataSet
            ' Or does not short-circuit, but every operand is only a null test, so evaluating all
            ' of them has no side effect.
            If oToken Is Nothing Or strEntity Is Nothing Then Throw New ArgumentException()
            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") Then Throw New Exception("Albezo.Workflow.Report.ResetWorkflow.GetField() - User does not have required feature!")
            Try
                Return WFGetField(strEntity)
            Catch ex As System.Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' blnRemoveDeleted is passed through unchanged. When True, WFGetState rewrites the field's
        ''' stored lookup statement so that deleted rows come back with their Deleted flag.
        ''' </summary>
        Public Function GetState(ByVal oToken As Core.SecurityToken, ByVal strEntity As String, ByVal strField As String, ByVal blnRemoveDeleted As Boolean) As System.Data.DataSet
            If oToken Is Nothing Or strEntity Is Nothing Or strField Is Nothing Then Throw New ArgumentException()
            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") Then Throw New Exception("Albezo.Workflow.Report.ResetWorkflow.GetState() - User Does not have required feature!")
            Try
                Return WFGetState(strEntity, strField, blnRemoveDeleted)
            Catch ex As System.Exception
                Throw ex
            End Try
        End Function
        Public Function GetProcess(ByVal oToken As Core.SecurityToken, ByVal strEntity As String) As System.Data.DataSet
            If oToken Is Nothing Or strEntity Is Nothing Then Throw New ArgumentException()
            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") Then Throw New Exception("Albezo.Workflow.Report.ResetWorkflow.GetProcess() - User Does not have required feature!")
            Try
                Return WFGetProcess(strEntity)
            Catch ex As System.Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' strSearch is not null-checked here. WFSearchState calls Trim on it, so a null search
        ''' text fails inside the worker and comes back wrapped in a new Exception. An empty
        ''' strState picks the branch that joins the state lookup to return state names.
        ''' </summary>
        Public Function SearchState(ByVal oToken As Core.SecurityToken, ByVal strEntity As String, ByVal strField As String, ByVal strState As String, ByVal strSearch As String) As System.Data.DataSet
            If oToken Is Nothing Or strEntity Is Nothing Or strField Is Nothing Or strState Is Nothing Then Throw New ArgumentException()
            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") Then Throw New Exception("Albezo.Workflow.Report.ResetWorkflow.SearchState() - User Does not have required feature!")
            Try
                Return WFSearchState(strEntity, strField, strState, strSearch)
            Catch ex As System.Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' strSearch is not null-checked here either, and WFSearchProcess trims it. strProcessDefId
        ''' is turned into a Guid parameter by Utility.GetGUID inside the worker.
        ''' </summary>
        Public Function SearchProcess(ByVal oToken As Core.SecurityToken, ByVal strEntity As String, ByVal strProcessDefId As String, ByVal strSearch As String) As System.Data.DataSet
            If oToken Is Nothing Or strEntity Is Nothing Or strProcessDefId Is Nothing Then Throw New ArgumentException()
            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") Then Throw New Exception("Albezo.Workflow.Report.ResetWorkflow.SearchProcess() - User Does not have required feature!")
            Try
                Return WFSearchProcess(strEntity, strProcessDefId, strSearch)
            Catch ex As System.Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Returns False when the metadata column name or the id column name resolves to Nothing.
        ''' Otherwise it returns True, and that includes the Request case where the stored state
        ''' already equals strNewState and nothing is written.
        ''' </summary>
        Public Function ResetState(ByVal oToken As Core.SecurityToken, ByVal strEntity As String, ByVal strEntityId As String, ByVal strField As String, ByVal strNewState As String) As Boolean
            If oToken Is Nothing Or strEntity Is Nothing Or strEntityId Is Nothing Or strField Is Nothing Or strNewState Is Nothing Then Throw New ArgumentException()
            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") Then Throw New Exception("Albezo.Workflow.Report.ResetWorkflow.ResetState() - User Does not have required feature!")
            Try
                Return WFResetState(oToken, strEntity, strEntityId, strField, strNewState)
            Catch ex As System.Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Returns True after a new instance has been started. It returns False when the definition
        ''' is inactive and has no active counterpart. It also returns False, as the Boolean
        ''' default, when no uncompleted instance of that definition exists for the record.
        ''' </summary>
        Public Function ResetProcess(ByVal oToken As Core.SecurityToken, ByVal strEntity As String, ByVal strEntityId As String, ByVal strProcessDefId As String) As Boolean
            If oToken Is Nothing Or strEntity Is Nothing Or strEntityId Is Nothing Or strProcessDefId Is Nothing Then Throw New ArgumentException()
            If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") Then Throw New Exception("Albezo.Workflow.Report.ResetWorkflow.ResetProcess() - User Does not have required feature!")
            Try
                Return WFResetProcess(oToken, strEntity, strEntityId, strProcessDefId)
            Catch ex As System.Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Lists workflow entities that are both not deleted and enabled. The Name column is the
        ''' raw name when PageContentId is NULL, and otherwise the string F_GetStringLookUp returns
        ''' for the language and ITD values. Parameters are added in the same order as the ? marks
        ''' they fill: language first, then ITD.
        ''' </summary>
        Private Function WFGetEntity() As System.Data.DataSet

            Dim oDb As New DBAccess()
            Dim oResult As System.Data.DataSet = New DataSet
            Dim oParameters As New ArrayList()
            Dim sSQL As String


            Try
                ' ORDER BY Name sorts on the computed display name, so translated names determine
                ' the order.
                sSQL = "SELECT Entity, case when PageContentId IS NULL then name else dbo.F_GetStringLookUp(?, PageContentId, ? ) end as Name FROM WorkflowEntity  WITH (NOLOCK) Where " & _
                    "Deleted=0x0 and Enabled=0x1 ORDER BY Name"
                oParameters.Add(New CPDBParameter("@LangId", DbType.String, sLangId))
                oParameters.Add(New CPDBParameter("@ITD", DbType.String, sITD))
                oResult = oDb.ExecuteDataSet(sSQL, oParameters, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, DBCommandTimeout.None)
                ' A copy is returned because the DataSet that was filled is disposed in Finally.
                ' The caller owns the copy, and the same pattern ends every DataSet-returning
                ' worker here.
                Return oResult.Copy
            Catch ex As Exception
                ' The new exception keeps the database error's message and chains the original as
                ' its inner exception.
                Throw New System.Exception(ex.Message, ex)
            Finally
                If oResult IsNot Nothing Then
                    oResult.Dispose()
                    oResult = Nothing
                End If
                If oDb IsNot Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                sSQL = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns the fields of the entity whose cpMetadata row has allowWF=1. Field is selected
        ''' twice, so the result has two columns holding identical values. An unknown entity gives
        ''' an empty table, not an error.
        ''' </summary>
        Private Function WFGetField(ByVal strEntity As String) As System.Data.DataSet
            Dim oDb As New DBAccess()
            Dim oParameters As New ArrayList()
            Dim oResult As New System.Data.DataSet
            Dim sSQL As String

            Try
                sSQL = "select Field, Field from cpMetadata  WITH (NOLOCK) where Entity=? and allowWF=1"
                oParameters.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
                oResult = oDb.ExecuteDataSet(sSQL, oParameters, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, DBCommandTimeout.None)
                Return oResult.Copy
            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex)
            Finally
                If oResult IsNot Nothing Then
                    oResult.Dispose()
                End If
                If oDb IsNot Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                oParameters = Nothing
                sSQL = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Reads the field's LookupStatement from cpMetadataExtension and runs that stored text as
        ''' the query. " Order by 2" is appended, so rows sort on the second selected column. If no
        ''' extension row exists for the entity and field, the initial empty DataSet is copied and
        ''' returned.
        ''' </summary>
        Private Function WFGetState(ByVal strEntity As String, ByVal strField As String, ByVal blnRemoveDeleted As Boolean) As System.Data.DataSet
            Dim oDb As New DBAccess()
            Dim oParameters As New ArrayList()
            Dim oResult As New System.Data.DataSet
            Dim oDr As IDataReader = Nothing
            Dim sSQL As String

            Try
                sSQL = "select LookupStatement from cpMetadataExtension  WITH (NOLOCK) where Entity=? and Field=?"
                oParameters.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
                oParameters.Add(New CPDBParameter("@Field", DbType.String, strField))
                oDr = oDb.ExecuteReader(sSQL, oParameters, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, DBCommandTimeout.None)
                If oDr.Read() Then
                    ' The stored statement is run as written. It must select at least two columns
                    ' for " Order by 2", and it must carry no ORDER BY of its own.
                    sSQL = oDr("LookupStatement").ToString()
                    If blnRemoveDeleted Then
                        ' When blnRemoveDeleted is True, a Deleted column is inserted before the
                        ' first " FROM" and everything from the first " WHERE" to the end is
                        ' dropped. Rows the stored filter would hide therefore come back with
                        ' their Deleted flag. Example: "SELECT Code, Name FROM S WHERE Deleted=0"
                        ' becomes "SELECT Code, Name , Deleted  FROM S". If the statement has no "
                        ' FROM", IndexOf returns -1 and Insert throws ArgumentOutOfRangeException.
                        ' A statement with no " WHERE" is kept whole.
                        sSQL = sSQL.Insert(sSQL.ToUpper().IndexOf(" FROM"), " , Deleted ")
                        Dim iWhere As Integer = sSQL.ToUpper().IndexOf(" WHERE")
                        If iWhere >= 0 Then sSQL = sSQL.Remove(iWhere)
                    End If

                    ' When blnRemoveDeleted is False, any WHERE in the stored statement stays in
                    ' place, and the ORDER BY is appended after it.
                    sSQL = sSQL + " Order by 2"
                    ' No parameters are passed, so the stored statement must not contain ?
                    ' placeholders.
                    oResult = oDb.ExecuteDataSet(sSQL, Nothing, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, DBCommandTimeout.None)
                End If
                Return oResult.Copy
            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex)
            Finally
                If oDr IsNot Nothing Then
                    If Not oDr.IsClosed Then oDr.Close()
                    oDr.Dispose()
                    oDr = Nothing
                End If
                If oResult IsNot Nothing Then
                    oResult.Dispose()
                    oResult = Nothing
                End If
                If oDb IsNot Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                oParameters = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Searches the entity's own table using the search and id columns configured in
        ''' WorkflowEntity and the field's column from cpMetaData. With a state value, it returns
        ''' records whose state column equals that value. With an empty state, it joins the field's
        ''' lookup statement and adds the state name as a fourth column. Both branches match the
        ''' search column with LIKE '%text%' and, when HasDeletedField is set, keep only rows with
        ''' deleted = 0.
        ''' </summary>
        Private Function WFSearchState(ByVal strEntity As String, ByVal strField As String, ByVal strState As String, ByVal strSearch As String) As System.Data.DataSet
            Dim oDb As New DBAccess()
            Dim oParameters As New ArrayList()
            Dim oResult As New System.Data.DataSet
            Dim oDr As IDataReader = Nothing
            Dim sSQL As String = String.Empty
            Dim soSQL As New StringBuilder
            Dim sSearchId As String = String.Empty
            Dim sSearchName As String = String.Empty
            Dim sColumnName As String = String.Empty
            Dim sLookupStatement As String = String.Empty
            Dim sKeyIdName As String = String.Empty
            Dim blnDeletedField As Boolean
            Dim sTableName As String = String.Empty

            Try
                ' isnull(tablename, entity) falls back to the entity name, so an entity whose
                ' table has the same name needs no TableName value.
                sSQL = "select SearchId, SearchName, HasDeletedField,isnull(tablename,entity) as TableName from WorkflowEntity  WITH (NOLOCK) where Entity=?"
                oParameters.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
                oDr = oDb.ExecuteReader(sSQL, oParameters, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, DBCommandTimeout.None)
                If oDr.Read() Then
                    sSearchId = oDr("SearchId").ToString().Trim()
                    sSearchName = oDr("SearchName").ToString().Trim()
                    ' HasDeletedField is converted implicitly to Boolean, so a NULL value in that
                    ' column throws at this point.
                    blnDeletedField = oDr("HasDeletedField")
                    sTableName = oDr("TableName").ToString().Trim()
                    oDr.Close()
                    oDr.Dispose()
                End If

                ' The parameter list is cleared before reuse, so the entity parameter from the
                ' first lookup is not sent again with a different query.
                oParameters.Clear()
                ' Joins the field's metadata to its extension row. ColumnName is the state column
                ' on the entity table, LookupStatement lists the possible states, and KeyIdName is
                ' the lookup column that matches the state column.
                sSQL = "SELECT m.ColumnName, me.LookupStatement, me.KeyIdName FROM cpMetaData m  WITH (NOLOCK), cpMetaDataExtension me WHERE m.Entity=me.Entity AND m.Field=me.Field AND m.Entity=? AND m.Field=?"
                oParameters.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
                oParameters.Add(New CPDBParameter("@Field", DbType.String, strField))
                oDr = oDb.ExecuteReader(sSQL, oParameters, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, DBCommandTimeout.None)
                If oDr.Read() Then
                    sColumnName = oDr("ColumnName").ToString().Trim()
                    sLookupStatement = oDr("LookupStatement").ToString().Trim()
                    sKeyIdName = oDr("KeyIdName").ToString().Trim()
                    oDr.Close()
                    oDr.Dispose()
                End If

                oParameters.Clear()
                ' Both SearchId and SearchName must be configured. If either is missing, a query
                ' that yields no rows is used instead, and the caller gets an empty table rather
                ' than an error.
                If sSearchId.Length > 0 And sSearchName.Length > 0 Then
                    If strState.Length > 0 Then
                        ' The literal 0 fills the second column, so rows follow the same id, 0,
                        ' name layout that WFSearchProcess returns.
                        soSQL.Append(" SELECT o." & sSearchId & ", 0, o." & sSearchName)
                        soSQL.Append(" FROM " & sTableName & " o  WITH (NOLOCK)")
                        ' The search ? comes before the state ? in this branch, which matches the
                        ' order in which parameters are added after the If block.
                        soSQL.Append(" WHERE o." & sSearchName & " like ?")
                        soSQL.Append(" AND o." & sColumnName & "=?")
                        If blnDeletedField Then
                            soSQL.Append(" AND o.deleted = 0 ")
                        End If
                        soSQL.Append(" ORDER BY o." & sSearchName)
                    Else
                        soSQL.Append("SELECT o." & sSearchId & ", 0, o." & sSearchName & ", t.Name")
                        soSQL.Append(" FROM " & sTableName & " o  WITH (NOLOCK),")
                        ' The lookup statement becomes the derived table t. It must expose a
                        ' column named after KeyIdName and a column called Name, or the join and
                        ' the select list fail.
                        soSQL.Append(" (" & sLookupStatement & ") t ")
                        soSQL.Append(" WHERE o." & sColumnName & "=t." & sKeyIdName)
                        If blnDeletedField Then
                            soSQL.Append(" AND o.deleted = 0 ")
                        End If
                        soSQL.Append(" AND o." & sSearchName & " like ?")
                        soSQL.Append(" ORDER BY o." & sSearchName)
                    End If
                Else
                    soSQL.Append("select 1 where 1=0")
                End If

                ' The search text is trimmed and wrapped in wildcards. For example, " ab " becomes
                ' "%ab%" and matches any value containing "ab". The state parameter is added only
                ' when a state was given, which matches the branch that holds the second ?.
                oParameters.Add(New CPDBParameter("@" & sSearchName, DbType.String, "%" & strSearch.Trim() & "%"))
                If strState.Length > 0 Then oParameters.Add(New CPDBParameter("@" & sColumnName, DbType.String, strState))
                oResult = oDb.ExecuteDataSet(soSQL.ToString(), oParameters, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, DBCommandTimeout.None)
                Return oResult.Copy
            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex)
            Finally
                If oDr IsNot Nothing Then
                    If Not oDr.IsClosed Then oDr.Close()
                    oDr.Dispose()
                    oDr = Nothing
                End If
                If oResult IsNot Nothing Then
                    oResult.Dispose()
                End If
                If oDb IsNot Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                oParameters = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Lists process definitions that have at least one uncompleted instance for the entity.
        ''' Each row carries the definition id, the state definition's name, the process
        ''' definition's name and the state definition's Active flag. DISTINCT collapses the many
        ''' instances of one definition into a single row.
        ''' </summary>
        Private Function WFGetProcess(ByVal strEntity As String) As System.Data.DataSet
            Dim oDb As New DBAccess()
            Dim oParameters As New ArrayList()
            Dim oResult As New System.Data.DataSet
            Dim soSQL As New StringBuilder

            Try
                soSQL.Append("select distinct wfpd.WorkflowProcessDefinitionId, wfsd.Name, wfpd.Name, wfsd.Active from WorkflowStateDefinition wfsd  WITH (NOLOCK) ")
                soSQL.Append("inner join WorkflowProcessDefinition wfpd  WITH (NOLOCK) on wfsd.WorkflowStatedefinitionid=wfpd.WorkflowStatedefinitionid ")
                soSQL.Append("inner join WorkflowProcessInstance wfpi  WITH (NOLOCK) on wfpd.WorkflowProcessDefinitionId=wfpi.WFDefinitionProcessId ")
                soSQL.Append("where wfpi.Completed = 0 and wfpi.Entity=? order by wfsd.Name, wfpd.Name, wfsd.active ")

                oParameters.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
                oResult = oDb.ExecuteDataSet(soSQL.ToString(), oParameters, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, DBCommandTimeout.None)
                Return oResult.Copy
            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex)
            Finally
                If oResult IsNot Nothing Then
                    oResult.Dispose()
                    oResult = Nothing
                End If
                If oDb IsNot Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                oParameters = Nothing
                soSQL = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Finds records of the entity that have an uncompleted instance of the given process
        ''' definition and whose search column matches LIKE '%text%'. DISTINCT removes repeats when
        ''' one record has several open instances of that definition. If SearchId or SearchName is
        ''' not configured, a query with no rows is run instead.
        ''' </summary>
        Private Function WFSearchProcess(ByVal strEntity As String, ByVal strProcessDefId As String, ByVal strSearch As String) As System.Data.DataSet
            Dim oDb As New DBAccess()
            Dim oParameters As New ArrayList()
            Dim oResult As New System.Data.DataSet
            Dim oDr As IDataReader = Nothing
            Dim sSQL As String = String.Empty
            Dim sSearchId As String = String.Empty
            Dim sSearchName As String = String.Empty
            Dim sTableName As String = String.Empty

            Try
                sSQL = "select SearchId, SearchName,isnull(tablename,entity) as TableName from WorkflowEntity  WITH (NOLOCK) where Entity=?"
                oParameters.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
                oDr = oDb.ExecuteReader(sSQL, oParameters, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, DBCommandTimeout.None)
                If oDr.Read() Then
                    sSearchId = oDr("SearchId").ToString().Trim()
                    sSearchName = oDr("SearchName").ToString().Trim()
                    sTableName = oDr("TableName").ToString().Trim()
                    oDr.Close()
                    oDr.Dispose()
                End If
                oParameters.Clear()
                If sSearchId.Length > 0 And sSearchName.Length > 0 Then
                    ' The record is linked to its instances by comparing its SearchId column to
                    ' wfpi.EntityId, so SearchId must hold the same key stored in EntityId.
                    sSQL = "select distinct o." & sSearchId & ", 0, o." & sSearchName & " from " & sTableName & " o  WITH (NOLOCK), WorkflowProcessInstance wfpi  WITH (NOLOCK) where o." & sSearchId & "=wfpi.EntityId and wfpi.Completed=0 and wfpi.WFDefinitionProcessId=? and o." & sSearchName & " like ? ORDER BY o." & sSearchName
                Else
                    sSQL = "select 1 where 1=0"
                End If

                ' The definition id is added first and the search text second, matching the order
                ' of the two ? marks in the query.
                oParameters.Add(New CPDBParameter("@WFDefinitionProcessId", DbType.Guid, Utility.GetGUID(strProcessDefId)))
                oParameters.Add(New CPDBParameter("@" & sSearchName, DbType.String, "%" & strSearch.Trim() & "%"))
                oResult = oDb.ExecuteDataSet(sSQL, oParameters, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, DBCommandTimeout.None)
                Return oResult.Copy
            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex)
            Finally
                If oDr IsNot Nothing Then
                    If Not oDr.IsClosed Then oDr.Close()
                    oDr.Dispose()
                    oDr = Nothing
                End If
                If oResult IsNot Nothing Then
                    oResult.Dispose()
                    oResult = Nothing
                End If
                If oDb IsNot Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                oParameters = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Overwrites a record's state column directly. It first finds the record's uncompleted
        ''' process instance, then resolves the state column, the table and the id column. For
        ''' Request, everything is skipped when the stored state already equals the new one,
        ''' ignoring case. Otherwise it logs and cancels the open instance, runs an UPDATE that, for
        ''' some entities, also sets other columns, and writes request history for Request records.
        ''' </summary>
        Private Function WFResetState(ByVal oToken As Core.SecurityToken, ByVal strEntity As String, ByVal strEntityId As String, ByVal strField As String, ByVal strNewState As String) As Boolean
            Dim soSQL As New StringBuilder
            Dim oDb As New DBAccess()
            Dim oParameters As New ArrayList()
            Dim oDr As IDataReader = Nothing
            Dim oProcess As New Instances.Process
            Dim sProcessInstanceId As String = String.Empty
            Dim oFL As New FunctionLibrary
            Dim sColumnName As String
            Dim oDs As New DataSet
            Dim strIDName As String
            Dim blnCloseRequest As Boolean = True
            Dim sTable As String
            Dim oTransaction As ProcessLog = New ProcessLog


            Try
                soSQL.Append("SELECT wfpi.WFProcessId")
                soSQL.Append(" FROM WorkflowProcessInstance wfpi  WITH (NOLOCK)")
                soSQL.Append(" WHERE wfpi.EntityId=? and wfpi.Completed=0")
                oParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(strEntityId)))
                oDr = oDb.ExecuteReader(soSQL.ToString(), oParameters, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, DBCommandTimeout.None)
                ' Only the first uncompleted instance returned is used. If there is none,
                ' sProcessInstanceId stays empty and no log or cancel takes place later.
                If oDr.Read Then
                    sProcessInstanceId = oDr(0).ToString
                End If
                oParameters.Clear()

                ' The column name comes from FunctionLibrary metadata for the entity and field,
                ' not from the cpMetaData query used by WFSearchState.
                sColumnName = oFL.GetMetaDataColumnName(oToken, strEntity, strField)
                soSQL = New StringBuilder
                ' Single quotes in the entity name are doubled before being placed in the literal.
                ' For example, O'Neil becomes O''Neil, which keeps the string literal intact.
                soSQL.Append("select SearchId,isnull(tablename,entity) as TableName from WorkflowEntity  WITH (NOLOCK) where Entity='" & strEntity.Replace("'", "''") & "'")
                oDs = oFL.GetDataSetFromSql(soSQL.ToString)
                ' Row 0 is read without checking the row count, so an entity with no
                ' WorkflowEntity row throws here, and the Catch rethrows it. Column 0 is the id
                ' column name and column 1 is the table name.
                strIDName = Trim(CType(oDs.Tables(0).Rows(0)(0), String))
                sTable = Trim(CType(oDs.Tables(0).Rows(0)(1), String))

                If sColumnName Is Nothing Or strIDName Is Nothing Then Return False

                ' bug 6517 begin
                ' Check whether the new state is the SAME as current state for Request. If yes, don't reset the request.
                If strEntity.ToLower = "request" Then

                    soSQL = New StringBuilder
                    ' The record id is quoted, with single quotes doubled. For example, column C,
                    ' table T and id column K give Select C from T where K='<id>'.
                    soSQL.Append(String.Format("Select {0} from {1} where {2}='{3}'", sColumnName, sTable, strIDName, strEntityId.Replace("'", "''")))
                    oDs = oFL.GetDataSetFromSql(soSQL.ToString)
                    ' The comparison ignores case, so a stored "open" and a new state "OPEN" count
                    ' as equal. In that case nothing is cancelled or written, and the method still
                    ' returns True.
                    If oDs.Tables(0).Rows.Count > 0 AndAlso String.Compare(oDs.Tables(0).Rows(0)(0), strNewState, True) = 0 Then
                        blnCloseRequest = False
                    End If
                End If


                If blnCloseRequest Then

                    ' The open instance is logged and cancelled only when the update below runs.
                    ' If Cancel throws, the log entry has already been written.
                    If sProcessInstanceId.Length > 0 Then
                        oTransaction.WFCreateResetStateLog(oToken, sProcessInstanceId)
                        oProcess.Cancel(oToken, sProcessInstanceId)
                    End If

                    soSQL = New StringBuilder

                    ' Entity names are compared in lower case. ResourceRequest also sets FROMUI =
                    ' 1. A Request moved to CLO or CAN, in any letter case, also has ResourceId
                    ' and QueueId cleared. Every other entity gets the plain UPDATE.
                    If strEntity.ToLower = "resourcerequest" Then
                        soSQL.Append("update " & sTable & " set " & sColumnName & " = ?, FROMUI = 1 where " & strIDName & " = ?")
                    ElseIf strEntity.ToLower = "request" Then
                        'code if change state from closed/cancelled
                        If strNewState.ToUpper = "CLO" OrElse strNewState.ToUpper = "CAN" Then
                            soSQL.Append("update " & sTable & " set " & sColumnName & " = ?, ResourceId = NULL, QueueId = NULL where " & strIDName & " = ?")
                        Else
                            soSQL.Append("update " & sTable & " set " & sColumnName & " = ? where " & strIDName & " = ?")
                        End If
                    Else
                        soSQL.Append("update " & sTable & " set " & sColumnName & " = ? where " & strIDName & " = ?")
                    End If

                    ' If ValidateGuid accepts the new state, it is bound as a Guid. Otherwise it
                    ' is bound as a string, so the same UPDATE serves both GUID-keyed and
                    ' code-valued state columns.
                    If CPUtilities.ValidateGuid(strNewState) Then
                        oParameters.Add(New CPDBParameter("@" & sColumnName, DbType.Guid, Utility.GetGUID(strNewState)))
                    Else
                        oParameters.Add(New CPDBParameter("@" & sColumnName, DbType.String, strNewState))
                    End If
                    ' The record id is always bound as a Guid. The two parameters follow the ?
                    ' order in every UPDATE variant: the new value first, then the id.
                    oParameters.Add(New CPDBParameter("@" & strIDName, DbType.Guid, Utility.GetGUID(strEntityId)))
                    oDb.ExecuteNonQuery(soSQL.ToString(), oParameters, System.Data.CommandType.Text, DBCommandTimeout.None)

                    If strEntity.ToLower = "request" Then
                        ' Request history is written only after the UPDATE succeeds, and only for
                        ' Request records.
                        oTransaction.WFCreateRequestHistory(oToken, strEntity, strField, strEntityId, strNewState)
                    End If

                End If

                'end of Bug 6517


                Return True

            Catch ex As Exception
                ' The new exception keeps the message but chains ex.InnerException, which is
                ' Nothing when the caught exception had no inner exception.
                Throw New System.Exception(ex.Message, ex.InnerException)
            Finally
                If oDr IsNot Nothing Then
                    If Not oDr.IsClosed Then oDr.Close()
                    oDr.Dispose()
                    oDr = Nothing
                End If
                If oDs IsNot Nothing Then
                    oDs.Dispose()
                    oDs = Nothing
                End If
                If oDb IsNot Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                oParameters = Nothing
                If oTransaction IsNot Nothing Then
                    oTransaction = Nothing
                End If
                If oFL IsNot Nothing Then
                    oFL = Nothing
                End If
                If oProcess IsNot Nothing Then
                    oProcess = Nothing
                End If
            End Try
        End Function
        ''' <summary>
        ''' Restarts a record's open instance of one process definition. A single query reads the
        ''' instance, the state definition's Active flag and GroupId, and the from and to state
        ''' codes of the definition's transition. If that state definition is not active,
        ''' WFGetActiveProcessDefId finds the definition with the same group, entity and from/to
        ''' codes under the active state definition. The old instance is then logged and cancelled,
        ''' a new instance is built on the chosen definition, and its initial step is processed.
        ''' </summary>
        Private Function WFResetProcess(ByVal oToken As Core.SecurityToken, ByVal strEntity As String, ByVal strEntityId As String, ByVal strProcessDefId As String) As Boolean
            Dim soSQL As New StringBuilder
            Dim oDb As New DBAccess()
            Dim oParameters As New ArrayList()
            Dim oDr As IDataReader = Nothing
            Dim oProcess As New Instances.Process
            Dim sStateCodePrev As String = String.Empty
            Dim sStateCodeNext As String = String.Empty
            Dim sProcessInstanceId As String = String.Empty
            Dim sStateNextStep As String = String.Empty
            Dim sStateGroupId As String = String.Empty
            Dim strActiveStateDefId As String = String.Empty
            Dim oTransaction As ProcessLog = New ProcessLog

            Try
                With soSQL
                    .Append(" SELECT wfpi.WFProcessId, wfsd.Active, wfsd.GroupId, wss1.Code, wss2.Code ")
                    .Append(" FROM WorkflowProcessDefinition wfpd  WITH (NOLOCK) INNER JOIN ")
                    .Append(" WorkflowProcessInstance wfpi  WITH (NOLOCK) ON wfpd.WorkflowProcessDefinitionId = wfpi.WFDefinitionProcessId INNER JOIN ")
                    .Append(" WorkflowStateDefinition wfsd  WITH (NOLOCK) ON wfpd.WorkflowStateDefinitionId = wfsd.WorkflowStateDefinitionId INNER JOIN ")
                    .Append(" WorkflowStateTransition wst  WITH (NOLOCK) ON wst.TransitionId = wfpd.TransitionId INNER JOIN ")
                    .Append(" WorkflowStateStep wss1  WITH (NOLOCK) ON wss1.StateStepId = wst.FromStateId INNER JOIN ")
                    .Append(" WorkflowStateStep wss2  WITH (NOLOCK) ON wss2.StateStepId = wst.ToStateId ")
                    ' 0x0 compares the bit column Completed to 0, so only instances that are still
                    ' open qualify.
                    .Append(" WHERE wfpi.Completed = 0x0 and wfpi.EntityId=? and wfpd.WorkflowProcessDefinitionId=?")
                End With

                oParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(strEntityId)))
                oParameters.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, Utility.GetGUID(strProcessDefId)))

                oDr = oDb.ExecuteReader(soSQL.ToString(), oParameters, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, DBCommandTimeout.None)
                If oDr.Read Then
                    sProcessInstanceId = oDr("WFProcessId").ToString
                    Dim blnActive As Boolean = CBool(oDr("Active"))
                    sStateGroupId = oDr("GroupId").ToString
                    ' These two values are read by position because both columns are named Code.
                    ' Position 3 is the from-state code and position 4 is the to-state code.
                    sStateCodePrev = oDr.GetValue(3).ToString
                    sStateCodeNext = oDr.GetValue(4).ToString
                    oDr.Close()
                    oDr.Dispose()
                    ' An active definition is reused as it is. An inactive one is mapped onto the
                    ' active state definition, matching by group and by the two state codes.
                    If blnActive Then
                        strActiveStateDefId = strProcessDefId
                    Else
                        strActiveStateDefId = WFGetActiveProcessDefId(sStateGroupId, sStateCodePrev, sStateCodeNext, strEntity)
                    End If

                    ' Returning here, before any log or cancel, leaves the old instance untouched
                    ' when no active counterpart exists.
                    If strActiveStateDefId Is Nothing Then
                        Return False
                    End If

                    oTransaction.WFCreateResetProcessLog(oToken, sProcessInstanceId)
                    oProcess.Cancel(oToken, sProcessInstanceId)
                    'start new process instance
                    sProcessInstanceId = oProcess.AddProcess(oToken, strEntity, strEntityId, oToken.ResourceId, strActiveStateDefId)
                    ' The step, transition, escalation, notification, survey notification, split
                    ' and join records are added one after another for the new instance. The step
                    ' and transition calls also take the chosen definition id.
                    oProcess.AddProcessStep(oToken, strActiveStateDefId, sProcessInstanceId, strEntity, strEntityId)
                    'create transitions
                    oProcess.AddWFProcessTransitionInstance(oToken, strActiveStateDefId, sProcessInstanceId)
                    'create Escalation
                    oProcess.AddWFEscalationInstance(oToken, sProcessInstanceId)
                    'create notification
                    oProcess.AddNotificationInstance(oToken, sProcessInstanceId)
                    'create sys survey notification
                    oProcess.AddSystemSurveyNotificationInstance(oToken, sProcessInstanceId)
                    'create splits
                    oProcess.AddWFSplit(oToken, sProcessInstanceId)
                    'create Join
                    oProcess.AddJoin(oToken, sProcessInstanceId)

                    ' The initial step of the new instance is looked up and passed to a Provider
                    ' built with "SqlClient", and that Provider's shape processes the step.
                    sStateNextStep = oProcess.GetInitialStep(oToken, sProcessInstanceId)
                    Dim oShape As New Provider(oToken, sStateNextStep, "", "SqlClient")
                    oShape.oShape.process(oToken, sStateNextStep)
                    Return True
                End If
            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex.InnerException)
            Finally
                If oDr IsNot Nothing Then
                    If Not oDr.IsClosed Then oDr.Close()
                    oDr.Dispose()
                    oDr = Nothing
                End If
                If oDb IsNot Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                oParameters = Nothing
                If oProcess IsNot Nothing Then
                    oProcess = Nothing
                End If
            End Try
        End Function
        ''' <summary>
        ''' Maps a transition onto the active state definition of a group and entity. It finds the
        ''' non-deleted step with the from code and the one with the to code inside that active
        ''' definition, then the non-deleted transition between them, then the non-deleted process
        ''' definition on that transition. It returns Nothing when no row is found.
        ''' </summary>
        Private Function WFGetActiveProcessDefId(ByVal strStateGroupId As String, ByVal sFromStateCode As String, ByVal sToStateCode As String, ByVal strEntity As String) As String
            Dim soSQL As New StringBuilder
            Dim oDb As New DBAccess()
            Dim oParameters As New ArrayList()
            Dim oDr As IDataReader = Nothing

            Try
                With soSQL
                    .Append(" SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK)")
                    ' vbTab only adds whitespace between WHERE and the condition.
                    .Append(" WHERE" & vbTab & "deleted = 0x0 and TransitionId = ")
                    .Append(" ( ")
                    .Append("   SELECT TransitionId FROM WorkflowStateTransition  WITH (NOLOCK) ")
                    .Append("   WHERE Deleted=0x0 and FromStateId = ")
                    .Append("   ( ")
                    .Append("      SELECT StateStepId FROM WorkflowStateStep  WITH (NOLOCK) ")
                    .Append("      WHERE Deleted=0x0 and Code=? ")
                    ' Each nested subquery is compared with =, so it must yield at most one row.
                    ' More than one active state definition for a group and entity, or duplicate
                    ' codes, makes SQL Server raise an error.
                    .Append("      and WorkflowStateDefinitionId = (SELECT WorkflowStateDefinitionId FROM WorkflowStateDefinition  WITH (NOLOCK) WHERE GroupId=? AND Active=0x1 and entity =  ? ) ")
                    .Append("   ) ")
                    .Append("   AND ToStateId= ")
                    .Append("   ( ")
                    .Append("      SELECT StateStepId FROM WorkflowStateStep  WITH (NOLOCK) ")
                    .Append("      WHERE Deleted=0x0 and Code=? ")
                    .Append("      and WorkflowStateDefinitionId = (SELECT WorkflowStateDefinitionId FROM WorkflowStateDefinition  WITH (NOLOCK) WHERE GroupId=? AND Active=0x1 and entity =  ? ) ")
                    .Append("   ) ")
                    .Append(" ) ")
                End With

                ' Six parameters fill the six ? marks in order: from code, group and entity, then
                ' the same three for the to step. The group and entity are bound twice because
                ' each ? needs its own value.
                oParameters.Add(New CPDBParameter("@Code1", DbType.String, sFromStateCode))
                oParameters.Add(New CPDBParameter("@FromGroupId", DbType.Guid, Utility.GetGUID(strStateGroupId)))
                oParameters.Add(New CPDBParameter("@FromEntity", DbType.String, strEntity))

                oParameters.Add(New CPDBParameter("@Code2", DbType.String, sToStateCode))
                oParameters.Add(New CPDBParameter("@ToGroupId", DbType.Guid, Utility.GetGUID(strStateGroupId)))
                oParameters.Add(New CPDBParameter("@ToEntity", DbType.String, strEntity))

                oDr = oDb.ExecuteReader(soSQL.ToString(), oParameters, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, DBCommandTimeout.None)
                If oDr.Read Then
                    ' Only the first matching definition id is returned, as a string.
                    Return oDr("WorkflowProcessDefinitionId").ToString
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex.InnerException)
            Finally
                If oDr IsNot Nothing Then
                    If Not oDr.IsClosed Then oDr.Close()
                    oDr.Dispose()
                    oDr = Nothing
                End If
                If oDb IsNot Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                oParameters = Nothing
            End Try
        End Function
    End Class

End Namespace
