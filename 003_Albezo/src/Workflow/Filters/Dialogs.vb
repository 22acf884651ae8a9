' Workflow filter and state services for an entity: public methods take a SecurityToken, delegate
' to private helpers, and rethrow any failure as a new Exception carrying the original message and
' inner exception. Connection settings live in public fields set by the constructors, and every
' private data method here opens its own DBAccess, using sConnString when it is non-empty and the
' default constructor otherwise, then releases it in Finally. FindMissingWorkflowFiltersValues is
' the main pipeline: it finds the entity's active filter fields, fills missing values through
' GetFilterValue and GetSearchId, then replicates the rows once per workflow-enabled field.
' WorkflowFilterObjID supplies the comma-separated field list that seeds the state code when no
' filter rows are passed in, as GetWFInstanceData does.
Imports System.Web
Imports System.Configuration
Imports System.Text
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Diagnostics
Imports Albezo.CommonServices.CustomExceptions
Imports Albezo.CommonServices.Logging
Imports Albezo.Core
Imports Albezo.CommonServices.MemCache
Imports Albezo.Workflow.Instances
Imports Dapper
Imports Albezo.CommonServices.Enumerations


Namespace Workflow.Filters
Partial Public Class Dialogs
    ''' <summary>
    ''' An empty value makes each data method use DBAccess's parameterless constructor instead of
    ''' this string and sProviderString.
    ''' </summary>
    Public sConnString As String = String.Empty
    Public sProviderString As String = "SqlClient"
    ''' <summary>
    ''' Passed as the timeout to every text query below; the stored procedure call in
    ''' WFGetMatchingStateDefinition passes 0 instead.
    ''' </summary>
    Public iCommandTimeOut As Integer = 30

    Private structEntityInfo As EntityInfo

    Private Const COL_FROMCODEVALUE As Integer = 5
    Private Const COL_FROMTEXTVALUE As Integer = 6
    Private Const COL_FROMDATEVALUE As Integer = 7
    Private Const COL_FROMNUMERICVALUE As Integer = 8
    Private Const COL_TOCODEVALUE As Integer = 9
    Private Const COL_TOTEXTVALUE As Integer = 10
    Private Const COL_TODATEVALUE As Integer = 11
    Private Const COL_TONUMERICVALUE As Integer = 12

    ''' <summary>
    ''' An empty ConnString falls back to the SQLSettings app setting and ignores sProvider, so the
    ''' provider stays "SqlClient"; otherwise both arguments replace the defaults.
    ''' </summary>
    Sub New(ByVal ConnString As String, ByVal sProvider As String)
        If ConnString = String.Empty Then
            sConnString = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")
        Else
            sConnString = ConnString
            sProviderString = sProvider

        End If
    End Sub

    ''' <summary>
    ''' Leaves sConnString empty, so every query goes through the default DBAccess connection.
    ''' </summary>
    Sub New()

    End Sub
    ''' <summary>
    ''' The token is not used by this wrapper or by most of the others below; they only forward the
    ''' arguments and wrap exceptions.
    ''' </summary>
    Public Function GetWorkflowFilters(ByVal oToken As SecurityToken, ByVal strEntity As String) As String
        Try
            Return WorkflowFilterObjID(strEntity)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    ''' <summary>
    ''' sField defaults to an empty string and is forwarded unchanged.
    ''' </summary>
    Public Function GetWorkflowFiltersResetFlag(ByVal oToken As SecurityToken, ByVal strEntity As String, Optional ByVal sField As String = "") As String
        Try
            Return WorkflowFiltersReset(strEntity, sField)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    Public Function GetFieldObjID(ByVal oToken As SecurityToken, ByVal strEntity As String) As String
        Try
            Return WorkflowFieldObjID(strEntity)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    Public Function GetEntityCurrentProcess(ByVal oToken As SecurityToken, ByVal strEntityID As String) As DataSet
        Try
            Return EntityWorkflowProcess(strEntityID)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    Public Function GetNewWorkflowFieldItems(ByVal oToken As SecurityToken, ByVal dsWFFilters As DataSet, ByVal bReset As Boolean, ByVal sOrgStateDefinitionId As String) As String
        Try
            Return WorkflowFieldItems(dsWFFilters, bReset, sOrgStateDefinitionId)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    Public Function CreateWorkflowDDList(ByVal oToken As SecurityToken, ByVal strEntityID As String, ByVal strEntity As String, ByVal strResourceID As String, Optional blnIsDotNetPage As Boolean = True) As String
        Try
            Return InjectHiddenFields(strEntityID, strEntity, strResourceID, blnIsDotNetPage)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    Public Function GetClientPortalStateDef(ByVal oToken As SecurityToken, ByVal oDS As DataSet) As String
        Try
            Return FindInitialStateforClientPortal(oDS)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    Public Function GetCurrentStatus(ByVal oToken As SecurityToken, ByVal strEntity As String, ByVal strEntityID As String) As String
        Try
            Return CurrentStatus(strEntity, strEntityID)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    Public Function GetCurrentStateName(ByVal oToken As SecurityToken, ByVal strEntity As String, ByVal strEntityID As String, ByVal strCurrentStatus As String) As String
        Try
            Return CurrentStateName(strEntity, strEntityID, strCurrentStatus)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    ''' <summary>
    ''' The WorkflowStateLog lookup wins; StateName is only consulted when that lookup returns an
    ''' empty string.
    ''' </summary>
    Public Function FindStateName(ByVal oToken As SecurityToken, ByVal strEntity As String, ByVal strEntityID As String) As String
        Dim sRet As String = String.Empty
        Try
            sRet = GetStateNameFromLog(oToken, strEntity, strEntityID) 'query from WorkflowStateLog table to get the beginstatus which holds the stateDefinitionName.
            If sRet.Length > 0 Then
                Return sRet
            Else
                Return StateName(oToken, strEntity, strEntityID)
            End If
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    Public Function CheckWorkflowEnabled(ByVal oToken As SecurityToken, ByVal strEntity As String) As Integer
        Try
            Return IsWorkflowEnabled(strEntity)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    Public Function GetMissingWorkflowFiltersValues(ByVal oToken As SecurityToken, ByVal strEntity As String, ByVal strEntityID As String, ByVal strResourceID As String, ByVal oDataSet As DataSet) As DataSet
        Try
            Return FindMissingWorkflowFiltersValues(strEntity, strEntityID, strResourceID, oDataSet)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the longer overload with True and an empty string, resolving the entity from the
    ''' state definition id first.
    ''' </summary>
    Public Function GetAutomaticTransition(ByVal oToken As SecurityToken, ByVal sWorkflowStateDefinitionId As String, ByVal sStateCode As String, ByVal sEntityId As String) As String
        Try
            Return GetAutomaticTransition(sWorkflowStateDefinitionId, sStateCode, sEntityId, True, String.Empty, GetEntity(sWorkflowStateDefinitionId))
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    ''' <summary>
    ''' Both ProcessAutoConfig overloads take the resource id from the token rather than from a
    ''' separate argument.
    ''' </summary>
    Public Sub ProcessAutoConfig(ByVal oToken As SecurityToken)
        Try
            ProcessAutoConfigHelper(oToken, oToken.ResourceId)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Sub

    Public Sub DeleteRecordsFromWorkflowTrigger(ByVal oToken As SecurityToken, ByVal sEntityId As String)
        Try
            DeleteWorkflowTriggerRecords(sEntityId, True)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Sub

    ''' <summary>
    ''' sTransitionId defaults to empty and bUseStateStatus to True before being forwarded.
    ''' </summary>
    Public Sub ProcessAutoConfig(ByVal oToken As SecurityToken, ByVal sEntity As String, ByVal sEntityId As String, ByVal sStateStepId As String, Optional sTransitionId As String = "", Optional bUseStateStatus As Boolean = True)
        Try
            ProcessAutoConfigHelper(oToken, oToken.ResourceId, sEntity, sEntityId, sStateStepId, sTransitionId, bUseStateStatus)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Sub
    Public Function ValidateEntityWorkflow(ByVal oToken As SecurityToken, ByVal iAction As Integer, ByVal sEntity As String, ByVal sEntityId As String, oDataSet As DataSet) As String
        Try
            Return ValidateWorkflowForEntity(oToken, iAction, sEntity, sEntityId, oDataSet)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    ''' <summary>
    ''' Chains three steps: an empty filter table is completed from the database, turned into a
    ''' trigger definition string, then wrapped in a save dataset for iAction.
    ''' </summary>
    Public Function GetWFInstanceData(ByVal oToken As SecurityToken, ByVal sEntity As String, ByVal sEntityId As String, ByVal iAction As Integer) As DataSet
        Dim dsWFFilterDataSet As New DataSet
        Dim dsWFDataSet As New DataSet
        Dim oAction As New Instances.Process()
        Dim sTriggerDefinition As String
        Dim oDTWorkflowFilters As New DataTable
        Try
            ' Because the table starts with no rows, FindMissingWorkflowFiltersValues derives the
            ' state code from the first field of WorkflowFieldObjID and uses sEntityId as the
            ' entity id.
            oDTWorkflowFilters = MakeDataTableForFilters()
            dsWFFilterDataSet.Tables.Add(oDTWorkflowFilters)
            dsWFFilterDataSet = FindMissingWorkflowFiltersValues(sEntity, sEntityId, oToken.ResourceId, dsWFFilterDataSet)
            sTriggerDefinition = WorkflowFieldItems(dsWFFilterDataSet, False, String.Empty)
            dsWFDataSet = CreateDataSetForSave(iAction, sEntity, sEntityId, sTriggerDefinition, "", False)
            ' A copy is returned because the Finally block disposes dsWFDataSet once the return
            ' value has been evaluated.
            Return dsWFDataSet.Copy()
        Catch e As Exception
            Throw New Exception(e.Message, e)
        Finally
            dsWFFilterDataSet.Dispose()
            dsWFDataSet.Dispose()
        End Try
    End Function

    Public Function FindMissingWorkflowFilters(ByVal oToken As SecurityToken, ByVal sEntity As String, ByVal sEntityID As String, ByVal sResourceID As String, ByVal oDSFilters As DataSet) As DataSet
        Try
            Return FindMissingWorkflowFiltersValues(sEntity, sEntityID, sResourceID, oDSFilters)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    ''' <summary>
    ''' InitialState yields a pipe-delimited string and only the second segment is returned; for
    ''' example "x|Open" gives "Open", while a result with no pipe gives an empty string.
    ''' </summary>
    Public Function GetInitialState(ByVal oToken As SecurityToken, ByVal sWorkflowStateDefinitionId As String) As String
        Dim sReturn As String = String.Empty
        Try
            sReturn = InitialState(sWorkflowStateDefinitionId)
            If sReturn.Length > 0 AndAlso sReturn.IndexOf("|") > -1 Then
                Return sReturn.Split("|"c)(1)
            Else
                Return String.Empty
            End If

        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function
    Public Function GetMatchingStateDefinition(ByVal oToken As SecurityToken, ByVal sEntity As String, ByVal sEntityID As String) As String
        Try
            Return WFGetMatchingStateDefinition(sEntity, sEntityID)
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function

    Private Function WFGetMatchingStateDefinition(ByVal sEntity As String, ByVal sEntityID As String) As String
        Dim sSQLc As String = String.Empty
        Dim oDBAccess As DBAccess = Nothing
        Dim oParameters As New ArrayList()
        Dim oReturnValues As Hashtable = Nothing
        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            With oParameters
                .Add(New CPDBParameter("@EntityId", DbType.Guid, GetGUID(sEntityID)))
                .Add(New CPDBParameter("@Entity", DbType.String, sEntity))
                ' The output parameter starts as DBNull and is filled in by the procedure.
                .Add(New CPDBParameter("@MatchedWorkflowDefinitionId", DbType.Guid, DBNull.Value, ParameterDirection.Output))
            End With

            oReturnValues = oDBAccess.ExecuteSPWithOutputValue("WFGetMatchingStateDefinition", oParameters, CommandType.StoredProcedure, 0)
            ' When DBAccess returns no hashtable the method yields an empty string rather than
            ' failing.
            If Not oReturnValues Is Nothing Then
                Return oReturnValues("@MatchedWorkflowDefinitionId").ToString()
            Else
                Return String.Empty
            End If

        Catch e As Exception
            Throw New Exception(e.Message, e)
        Finally
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' True only when some WorkflowTrigger row for the entity has Processing=1; no matching row
    ''' leaves the scalar as Nothing and the result False.
    ''' </summary>
    Private Function RecordsLocked(ByVal sEntityId As String) As Boolean
        Dim strSQL As String = String.Empty
        Dim oReturned As Object
        Dim oDBAccess As DBAccess = Nothing
        Dim oParams As New ArrayList()
        Dim bReturn As Boolean = False
        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            ' The ? placeholders are bound by position from the parameter list, so the parameter
            ' names do not need to match anything in the SQL.
            strSQL = "SELECT 1 FROM WorkflowTrigger " & _
                                " WITH (NOLOCK) WHERE EntityId=? and Processing=1"

            oParams.Add(New CPDBParameter("@EntityId", DbType.Guid, GetGUID(sEntityId)))

            oReturned = oDBAccess.ExecuteScalar(strSQL, oParams, CommandType.Text, iCommandTimeOut)

            oParams.Clear()

            If Not oReturned Is Nothing Then
                bReturn = CBool(oReturned)
            End If

        Catch e As Exception
            Throw New Exception(e.Message, e)
        Finally
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Reads the WorkflowEntity SearchId for the entity; GetFilterValue uses it as the column name
    ''' that identifies an entity row. Returns an empty string when no row matches.
    ''' </summary>
    Private Function GetSearchId(ByVal sEntity As String) As String
        Dim sbSQL As StringBuilder = New StringBuilder()
        Dim oDBAccess As DBAccess = Nothing
        Dim oParameters As ArrayList = New ArrayList()
        Dim oReturned As Object
        Dim sSearchId As String = String.Empty
        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            sbSQL.Append("Select SearchId FROM WorkflowEntity WHERE Entity=?")
            oParameters.Add(New CPDBParameter("@Entity", DbType.String, sEntity))

            oReturned = oDBAccess.ExecuteScalar(sbSQL.ToString(), oParameters, CommandType.Text, iCommandTimeOut)

            oParameters.Clear()
            If Not oReturned Is Nothing Then
                sSearchId = oReturned.ToString()
            End If
        Catch e As Exception
            Throw New Exception(e.Message, e)
        Finally
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return sSearchId
    End Function

    ''' <summary>
    ''' Looks up the current stored value of one filter field for one entity record, choosing the
    ''' query from metadata; returns an empty string when there is no metadata row, no search id or
    ''' no value.
    ''' </summary>
    Private Function GetFilterValue(ByVal sEntity As String, ByVal sEntityId As String, ByVal sFilterField As String) As String
        Dim sbSQL As StringBuilder = New StringBuilder()
        Dim oReturned As Object
        Dim sSearchID As String = GetSearchId(sEntity)
        Dim oDR As Data.IDataReader = Nothing
        Dim sFilterValue As String = String.Empty
        Dim oDBAccess As DBAccess = Nothing
        Dim oParameters As ArrayList = New ArrayList()
        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            ' Column 0 is the physical column, 1 the table, 2 the field name and 3 the optional
            ' extra lookup statement, which ISNULL turns into an empty string when no extension
            ' row exists.
            sbSQL.Append("SELECT c.ColumnName, c.TableName, c.Field, isnull(x.AdditionalLookUpStatement,'')" & _
                                " FROM CPMetadata c " & _
                                " WITH (NOLOCK) LEFT JOIN CPMetaDataExtension x " & _
                                " WITH (NOLOCK) on c.Entity=x.Entity and c.Field=x.Field WHERE c.Entity=? and c.Field=? ")

            oParameters.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
            oParameters.Add(New CPDBParameter("@Field", DbType.String, sFilterField))

            oDR = oDBAccess.ExecuteReader(sbSQL.ToString(), oParameters, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)

            oParameters.Clear()

            ' Without a search id no query could be built for the record, so the value stays empty
            ' even when metadata exists.
            If oDR.Read() AndAlso sSearchID.Trim().Length > 0 Then

                'we need to query the database for the value and reset the SQL StringBuilder object
                'get based on value of sSearchID
                If oDR(3).ToString().Length <> 0 Then
                    ' Replacing the whole current text with an empty string clears the builder so
                    ' it can hold the second query.
                    sbSQL.Replace(sbSQL.ToString(), String.Empty)
                    sbSQL.Append(oDR.GetString(3).ToString())
                    oParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, GetGUID(sEntityId)))
                ElseIf InStr(oDR.GetString(2), "code", CompareMethod.Text) = 1 Then
                    sbSQL.Replace(sbSQL.ToString(), String.Empty)
                    sbSQL.Append("SELECT UDFCode FROM UDFCode WHERE EntityId=? and ItemName=?")
                    oParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, GetGUID(sEntityId)))
                    oParameters.Add(New CPDBParameter("@ItemName", DbType.String, sEntity.Trim & sFilterField.Trim))
                Else
                    sbSQL.Replace(sbSQL.ToString(), String.Empty)
                    ' Otherwise the mapped column is read from the entity's own table when the
                    ' metadata table matches the entity name, ignoring case, or from the metadata
                    ' table when it differs, with the search id column matched to the entity id.
                    If String.Compare(oDR.GetString(1), sEntity, True) = 0 Then
                        sbSQL.Append("SELECT " & oDR.GetString(0) & " FROM " & sEntity & " NOLOCK WHERE " & sSearchID & "=?")
                    Else
                        sbSQL.Append("SELECT " & oDR.GetString(0) & " FROM " & oDR.GetString(1) & " NOLOCK WHERE " & sSearchID & "=?")
                    End If
                    oParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, GetGUID(sEntityId)))
                End If

                ' The metadata reader is closed before the second query runs; the Finally block
                ' closes and disposes it again.
                oDR.Close()
                oDR.Dispose()

                oReturned = oDBAccess.ExecuteScalar(sbSQL.ToString(), oParameters, CommandType.Text, iCommandTimeOut)

                If Not oReturned Is Nothing Then
                    sFilterValue = oReturned.ToString()
                End If
            End If
        Catch e As Exception
            Throw New Exception(e.Message, e)
        Finally
            If Not oDR Is Nothing Then
                oDR.Close()
                oDR.Dispose()
            End If
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try

        Return sFilterValue
    End Function

    ''' <summary>
    ''' Returns a copy of the caller's filter table extended with rows for active filter fields it
    ''' lacks, then replicated once per workflow-enabled field with that field as State; the
    ''' caller's dataset itself is not modified.
    ''' </summary>
    Private Function FindMissingWorkflowFiltersValues(ByVal strEntity As String, ByVal strEntityID As String, ByVal strResourceID As String, ByVal oDSFilters As DataSet) As DataSet
        Dim sbSQL As StringBuilder = New StringBuilder()
        Dim oDBParameters As New ArrayList
        Dim GetMissingFiltersDS As New DataSet
        Dim oDT As New DataTable
        Dim oDSFilterFieldValue As New DataSet
        Dim oDTFieldValue As New DataTable
        Dim oDTFilterValue As New DataTable
        Dim oDTNewFilterDataTable As New DataTable
        Dim oDR As DataRow
        Dim oDR2 As DataRow
        Dim sStateCode As String = String.Empty
        Dim oDSValues As New DataSet
        Dim sEntityIdData As String = String.Empty
        Dim dsTableHolder As New DataSet
        Dim dtTableHolder As New DataTable
        Dim oDBAccess As DBAccess = Nothing

        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            'first find all filters that are not supposed to be in the dialog
            With sbSQL
                ' Selects metadata fields with FieldFormat 1 that some active state definition for
                ' the entity uses as a filter field.
                .Append("SELECT meta.Field FROM CPMetadata meta WITH (NOLOCK) INNER JOIN ")
                .Append("(SELECT Distinct wef.FilterField FROM WorkflowStateEntityFilter wef " & _
                                " WITH (NOLOCK) INNER JOIN ")
                .Append("WorkflowStateDefinition wd " & _
                    " WITH (NOLOCK) ON wd.WorkflowStateDefinitionID=wef.WorkflowStateDefinitionID and wd.Active=1")
                .Append("WHERE wd.Entity=?) ActiveFilters ON ActiveFilters.FilterField=meta.Field ")
                .Append("WHERE meta.Fieldformat=1 and meta.Entity=?")
            End With

            ' Both placeholders take the same entity value; the two names only distinguish the
            ' positional parameters.
            oDBParameters.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
            oDBParameters.Add(New CPDBParameter("@Entity2", DbType.String, strEntity))

            oDSValues = oDBAccess.ExecuteDataSet(sbSQL.ToString(), oDBParameters, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)

            oDT = oDSValues.Tables(0)

            oDTFilterValue = oDSFilters.Tables(0)
            ' All additions go into this copy, so rows already supplied by the caller are kept and
            ' the input dataset stays unchanged.
            dsTableHolder = oDSFilters.Copy()
            dtTableHolder = dsTableHolder.Tables(0)

            ' With no input rows the state code is the first entry of WorkflowFieldObjID's comma
            ' list (e.g. "CodeA,CodeB" gives "CodeA"); otherwise State and entityId come from the
            ' first input row only.
            If oDTFilterValue.Rows.Count = 0 Then
                sStateCode = WorkflowFieldObjID(strEntity)
                sStateCode = sStateCode.Split(","c)(0)
            Else
                sStateCode = CStr(oDTFilterValue.Rows(0)("State"))
                sEntityIdData = CStr(oDTFilterValue.Rows(0)("entityId"))
            End If

            ' When the entity has no active filter fields a single placeholder row with empty
            ' Filter and Value is added, so later steps still have a row to replicate.
            If oDT.Rows.Count = 0 Then
                oDR2 = dtTableHolder.NewRow()
                oDR2("State") = sStateCode
                oDR2("Entity") = strEntity
                oDR2("Filter") = String.Empty
                oDR2("Value") = String.Empty
                oDR2("Resource") = strResourceID
                ' An entity id carried by the input rows takes precedence over the strEntityID
                ' argument.
                If sEntityIdData.Trim.Length > 0 Then
                    oDR2("EntityId") = sEntityIdData
                Else
                    oDR2("EntityId") = strEntityID
                End If

                dtTableHolder.Rows.Add(oDR2)
                oDR2 = Nothing
            Else
                For Each oDR In oDT.Rows
                    ' Only filter fields not already present in the caller's rows are added, so
                    ' caller-supplied values are never overwritten.
                    If oDTFilterValue.Select("filter='" & oDR(0) & "'").Length = 0 Then
                        oDR2 = dtTableHolder.NewRow()
                        oDR2("State") = sStateCode
                        oDR2("Entity") = strEntity
                        oDR2("Filter") = oDR(0)
                        ' The stored value is looked up with the strEntityID argument, even when
                        ' EntityId is set from the input rows.
                        oDR2("Value") = GetFilterValue(strEntity, strEntityID, CStr(oDR(0)))
                        oDR2("Resource") = strResourceID
                        If sEntityIdData.Trim.Length > 0 Then
                            oDR2("EntityId") = sEntityIdData
                        Else
                            oDR2("EntityId") = strEntityID
                        End If

                        dtTableHolder.Rows.Add(oDR2)
                        oDR2 = Nothing
                    End If
                Next
            End If

            oDBParameters.Clear()
            sbSQL.Replace(sbSQL.ToString(), String.Empty)


            With sbSQL
                .Append("SELECT Field FROM CPMetadata " & _
                        " WITH (NOLOCK) WHERE AllowWF=1 and Entity=? and Field!=?")
            End With

            ' Fetches every workflow-enabled field of the entity except the current state code,
            ' each of which becomes a further State value.
            oDBParameters.Add(New CPDBParameter("@FiltersEntity", DbType.String, strEntity))
            oDBParameters.Add(New CPDBParameter("@Field", DbType.String, sStateCode))

            GetMissingFiltersDS = oDBAccess.ExecuteDataSet(sbSQL.ToString(), oDBParameters, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)

            oDTFieldValue = GetMissingFiltersDS.Tables(0)
            oDR = Nothing

            ' Each pass copies the whole table as it stands after earlier merges, sets State on
            ' every copied row to the field name, and merges it back; whether Merge appends or
            ' overwrites depends on whether table 0 has a primary key.
            For Each oDRField As DataRow In oDTFieldValue.Rows
                oDSFilterFieldValue = dsTableHolder.Copy()
                sStateCode = CStr(oDRField("Field"))
                For Each oDR In oDSFilterFieldValue.Tables(0).Rows
                    oDR("State") = sStateCode
                Next

                dsTableHolder.Merge(oDSFilterFieldValue)
                oDSFilterFieldValue.Dispose()
                oDSFilterFieldValue = Nothing
            Next


        Catch e As Exception
            Throw New Exception(e.Message, e)
        Finally
            If Not GetMissingFiltersDS Is Nothing Then
                GetMissingFiltersDS.Dispose()
            End If
            If Not oDSValues Is Nothing Then
                oDSValues.Dispose()
            End If
            If Not oDTFieldValue Is Nothing Then
                oDTFieldValue.Dispose()
            End If
            If Not oDT Is Nothing Then
                oDT.Dispose()
            End If
            If Not oDTNewFilterDataTable Is Nothing Then
                oDTNewFilterDataTable.Dispose()
            End If
            If Not oDTFilterValue Is Nothing Then
                oDTFilterValue.Dispose()
            End If

            oDBParameters = Nothing

            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        ' The copy is what callers receive; dsTableHolder itself is not disposed here.
        Return dsTableHolder.Copy()

    End Function

    ''' <summary>
    ''' Builds a comma-separated, field-sorted list of the entity's visible FieldFormat 1 fields
    ''' that are either filter fields of active, non-deleted state definitions or workflow-enabled;
    ''' returns an empty string when none match.
    ''' </summary>
    Private Function WorkflowFilterObjID(ByVal strEntity As String) As String
        Dim strSQL As New System.Text.StringBuilder
        Dim strFields As New System.Text.StringBuilder
        Dim oDR As Data.IDataReader = Nothing
        Dim oDBAccess As DBAccess = Nothing
        Dim oDBParameters As New ArrayList

        Try
            'This SQL retrieves the metadata fields that are involved in field filters
            With strSQL
                .Append("SELECT FilterList.Field FROM ")
                .Append(" (SELECT field FROM cpmetadata " & _
                        " WITH (NOLOCK) WHERE FieldFormat = 1" & _
                        " AND Entity = ? AND hidden = 0 ")
                ' The compare is case-sensitive, so only the exact entity name "Request" also
                ' pulls in Opportunity fields whose names start with "code".
                If String.Compare(strEntity, "Request") = 0 Then
                    .Append(" UNION ")
                    .Append(" SELECT field FROM cpmetadata " & _
                            " WITH (NOLOCK) WHERE FieldFormat = 1" & _
                            " AND Entity = 'Opportunity' AND hidden = 0 and field like 'code%' ")
                End If
                ' A field is kept only if it is in this set: filter fields of active definitions
                ' united with the entity's AllowWF fields.
                .Append(") FilterList WHERE FilterList.field IN ( ")

                .Append("SELECT distinct wef.FilterField FROM WorkflowStateDefinition wd " & _
                    " WITH (NOLOCK) ")
                .Append("INNER JOIN WorkflowStateEntityFilter wef " & _
                        " WITH (NOLOCK) ON wef.WorkflowStateDefinitionID=wd.WorkflowStateDefinitionID ")
                .Append("WHERE wd.Entity=? and wd.Active=1 and wd.Deleted=0 ")
                .Append("UNION ")
                'com-6240 we need to add in the UDFs because we cannot filter on these
                .Append("SELECT field FROM cpmetadata " & _
                        " WITH (NOLOCK) WHERE Entity=? and AllowWF=1) ")
                .Append("order by FilterList.field ")
            End With

            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            ' Three positional placeholders are bound in order, all to the same entity; the
            ' Opportunity branch uses a literal and adds none.
            oDBParameters.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
            oDBParameters.Add(New CPDBParameter("@Entity2", DbType.String, strEntity))
            oDBParameters.Add(New CPDBParameter("@Entity3", DbType.String, strEntity))

            oDR = oDBAccess.ExecuteReader(strSQL.ToString(), oDBParameters, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)

            While oDR.Read
                With strFields
                    ' The first field is written without a leading comma, so three rows produce
                    ' e.g. "A,B,C".
                    If String.Compare(strFields.ToString(), String.Empty) = 0 Then
                        .Append(oDR(0))
                    Else
                        .Append("," + oDR(0))
                    End If
                End With
            End While

        Catch e As Exception
            Throw New Exception(e.Message, e)
        Finally
            oDBParameters = Nothing
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If

            ' The reader is checked for IsClosed before Close so that it is only closed if still
            ' open, then disposed.
            If Not oDR Is Nothing Then
                If Not oDR.IsClosed Then
                    oDR.Close()
                End If
                oDR.Dispose()
                oDR = Nothing
            End If

            strSQL = Nothing
        End Try

        Return strFields.ToString()
    End Function
End Class
End Namespace
