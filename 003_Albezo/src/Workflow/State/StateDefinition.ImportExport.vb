' Private helpers of the StateDefinition partial class that move workflow state data between the
' database and import or export DataSets. They check whether a state code is already in an
' entity's lookup table (RequestStatus, ProjectPhase or OpportunityStatus), add new lookup rows,
' rewrite the stored ImportXML row, and read single columns of a WorkflowStateDefinition row.
' MapImportStates drives the import remapping: it loads the import DataSet, resolves each missing
' state to a mapped or new code, rewrites state codes in the step tables, inserts lookup rows for
' new codes and saves the XML back. structStateDefinition is shared state: WFExport and WFImport
' set its ResourceId or StateDefinitionId, and MapImportStates and the GetIs* and name getters
' read them. Each method that queries through DBAccess creates its own instance, releases it in
' Finally and rethrows failures wrapped in a new Exception.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text

Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Logging
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Extensions
Imports Albezo.Core

Imports Csla
Imports Csla.Validation
Imports Albezo.CommonServices
Imports System.Linq
Imports System.Configuration.ConfigurationManager

Namespace Workflow.State
Partial Public Class StateDefinition
    Inherits BusinessBase

#Region "Private Methods"

  ''' <summary>
  ''' Returns True when strCode is already a code in the lookup table of the given entity. Only
  ''' REQUEST, PROJECT and OPPORTUNITY build a query. Request codes are compared as strings, while
  ''' the other two are converted to GUIDs with Utility.GetGUID.
  ''' </summary>
  Private Function StateExistance(ByVal strEntity As String, ByVal strCode As String) As Boolean

    Dim strQuery As New Text.StringBuilder()
    Dim cmdDB As New DBAccess()
    Dim arlParams As New ArrayList()

    Try

      ' ToUpper makes the entity match case-insensitive, so "Project" and "PROJECT" both pick the
      ' ProjectPhase query.
      Select Case strEntity.ToUpper
        Case "REQUEST"
          strQuery.Append(" select top 1 code from  RequestStatus where code = ? ")
        Case "PROJECT"
          strQuery.Append(" select top 1 code from  ProjectPhase where code = ? ")
        Case "OPPORTUNITY"
          strQuery.Append(" select top 1 code from  OpportunityStatus where code = ? ")
      End Select

      ' The parameter type follows the column type: a string for RequestStatus and a GUID for
      ' ProjectPhase and OpportunityStatus.
      Select Case strEntity.ToUpper
        Case "REQUEST"
          arlParams.Add(New CPDBParameter("@Code", DbType.String, strCode))
        Case "PROJECT"
          arlParams.Add(New CPDBParameter("@Code", DbType.Guid, Utility.GetGUID(strCode)))
        Case "OPPORTUNITY"
          arlParams.Add(New CPDBParameter("@Code", DbType.Guid, Utility.GetGUID(strCode)))
      End Select

      ' With top 1, the scalar is the first matching code, or Nothing when no row matches, so any
      ' non-Nothing result means the code exists.
      If cmdDB.ExecuteScalar(strQuery.ToString(), arlParams) IsNot Nothing Then
        Return True
      End If


      Return False

    Catch exp As Exception
      ' The new exception keeps the original message and holds the original exception as its
      ' InnerException.
      Throw New Exception(exp.Message, exp)
    Finally
      ' Releasing in Finally frees the DBAccess resources both after the Return statements and
      ' after a throw.
      If cmdDB IsNot Nothing Then
        cmdDB.ReleaseObjects()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Only the PROJECT entity produces an insert into SystemLookup. For any other entity the query
  ''' stays empty and the length check below skips execution, so the call does nothing.
  ''' </summary>
  Private Sub WFInsertSYSReference(ByVal strEntity As String, ByVal strCode As String)

    'Implemented to insert into table SystemLookup
    Dim strQuery As New Text.StringBuilder()
    Dim cmdDB As New DBAccess()
    Dim arlParams As New ArrayList()

    Try

      Select Case strEntity.ToUpper
        Case "PROJECT"
          With strQuery
            .Append(" Insert into SystemLookup (TableId, Code ) ")
            .Append(" values (?, ? )")
          End With
      End Select

      Select Case strEntity.ToUpper
        Case "PROJECT"
          ' TableId is always the same fixed GUID literal, and Code is the state code converted to
          ' a GUID. The parameters are added in the same order as the two placeholders.
          arlParams.Add(New CPDBParameter("@TableID", DbType.Guid, Utility.GetGUID("B67321E3-7937-4769-9405-B89F16007CCD")))
          arlParams.Add(New CPDBParameter("@Code", DbType.Guid, Utility.GetGUID(strCode)))
      End Select
      If strQuery.Length > 0 Then
        cmdDB.ExecuteNonQuery(strQuery.ToString(), arlParams)
      End If

    Catch exp As Exception
      Throw New Exception(exp.Message, exp)
    Finally
      If cmdDB IsNot Nothing Then
        cmdDB.ReleaseObjects()
      End If
    End Try

  End Sub

  ''' <summary>
  ''' Adds a row for a new state to the entity's own lookup table, with strName as its code. Request
  ''' rows get Language 'E' and WFImported 1, and strResourceID is not used for them. Project and
  ''' Opportunity rows record strResourceID as creator and updater with GETDATE(). Opportunity rows
  ''' also get Probability 0.
  ''' </summary>
  Private Sub WFInsertEntityLookupList(ByVal strEntity As String, ByVal strName As String, ByVal strDescription As String, ByVal strResourceID As String)

    'Implemented to insert into Entity Lookup list as corresponding table as per enitity
    Dim strQuery As New Text.StringBuilder()
    Dim cmdDB As New DBAccess()
    Dim arlParams As New ArrayList()

    Try

      Select Case strEntity.ToUpper
        Case "REQUEST"
          With strQuery
            .Append(" INSERT INTO RequestStatus ( Language, Code, Description, WFImported ) ")
            .Append(" VALUES('E', ?, ?, 1) ")
          End With
        Case "PROJECT"
          With strQuery
            .Append(" INSERT INTO ProjectPhase ( Code, Description , CreatedBy , CreatedOn, UpdatedBy, UpdatedOn ) ")
            .Append(" VALUES( ?, ?, ?, GETDATE(), ?, GETDATE()  ) ")
          End With
        Case "OPPORTUNITY"
          With strQuery
            .Append(" INSERT INTO OpportunityStatus ( Code, Description, Probability , CreatedBy, UpdatedOn, UpdatedBy ) ")
            .Append(" VALUES (?, ?, 0, ?, GETDATE(), ? ) ")
          End With
      End Select

      ' Parameters follow the placeholder order: code, description, then the resource ID twice,
      ' once for CreatedBy and once for UpdatedBy.
      Select Case strEntity.ToUpper
        Case "REQUEST"
          arlParams.Add(New CPDBParameter("@Code", DbType.String, strName))
          arlParams.Add(New CPDBParameter("@Description", DbType.String, strDescription))
        Case "PROJECT"
          arlParams.Add(New CPDBParameter("@Code", DbType.Guid, Utility.GetGUID(strName)))
          arlParams.Add(New CPDBParameter("@Description", DbType.String, strDescription))
          arlParams.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(strResourceID)))
          arlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(strResourceID)))
        Case "OPPORTUNITY"
          arlParams.Add(New CPDBParameter("@Code", DbType.Guid, Utility.GetGUID(strName)))
          arlParams.Add(New CPDBParameter("@Description", DbType.String, strDescription))
          arlParams.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(strResourceID)))
          arlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(strResourceID)))
      End Select

      cmdDB.ExecuteNonQuery(strQuery.ToString(), arlParams)

    Catch exp As Exception
      Throw New Exception(exp.Message, exp)
    Finally
      If cmdDB IsNot Nothing Then
        cmdDB.ReleaseObjects()
      End If
    End Try

  End Sub

  ''' <summary>
  ''' Overwrites XMLData of the ImportXML row with the given ImportID. XMLSchema is written only
  ''' when strSchema is non-empty; otherwise the stored schema is left unchanged.
  ''' </summary>
  Private Sub UpdateImportXML(strImportID As String, strData As String, Optional strSchema As String = "")

    Dim oDb As New DBAccess()
    Dim oImportXmlParam As New ArrayList()
    Dim strQuery As New Text.StringBuilder()

    Try

      With strQuery
        .Append(" UPDATE ImportXML SET XMLData = ? ")
        ' This test matches the one used for the parameters, so the number of placeholders always
        ' equals the number of parameters, and ImportID is added last because its placeholder
        ' comes last.
        If String.Compare(strSchema, String.Empty) <> 0 Then
          .Append(" , XMLSchema = ? ")
        End If
        .Append(" where ImportID = ? ")
      End With

      oImportXmlParam.Add(New CPDBParameter("@XMLData", DbType.String, strData))
      If String.Compare(strSchema, String.Empty) <> 0 Then
        oImportXmlParam.Add(New CPDBParameter("@XMLSchema", DbType.String, strSchema))
      End If
      oImportXmlParam.Add(New CPDBParameter("@ImportID", DbType.Guid, Utility.GetGUID(strImportID)))
      oDb.ExecuteNonQuery(strQuery.ToString(), oImportXmlParam)

    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    Finally
      If oDb IsNot Nothing Then
        oDb.ReleaseObjects()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Expects table "a" (missingstateid, mappedstateid) in oDSMapStates and table "MissingStates"
  ''' (StateCode, Entity, StateName) in oDSMissingStates. If either table is absent, nothing is
  ''' changed and the XML is not saved. After all states are processed, the whole import DataSet is
  ''' written back with UpdateImportXML, without a schema, so XMLSchema keeps its stored value.
  ''' </summary>
  Private Sub MapImportStates(oDSMapStates As DataSet, oDSMissingStates As DataSet, strImportID As String)

    Dim strStateCode As String = String.Empty
    Dim oDSImportXML As New DataSet()
    Dim oDTWFData As New DataTable()
    Dim oDR As DataRow
    Dim oDTMapStates As New DataTable()
    Dim oDTMissingStates As New DataTable()
    Dim oDRMissing As DataRow
    Dim oConfiguration As New Validate()
    Dim oStateConfiguration As New StateConfiguration()
    Dim oDrArr() As DataRow
    Dim counter As Integer
    Dim isNew As Boolean = False
    'column name for table for mapping record to be changed
    Dim strColumnName(,) As String = {{"WorkflowStateStep", "StateStepId", "Code"},
                                     {"WorkflowProcessStep", "Code", "Code"}}


    Try

      oDSImportXML = oConfiguration.GetWFImportXMLData(strImportID)

      If oDSMapStates.Tables.Contains("a") And oDSMissingStates.Tables.Contains("MissingStates") Then
        oDTMapStates = oDSMapStates.Tables("a")
        oDTMissingStates = oDSMissingStates.Tables("MissingStates")

        'missing state will be fetched from mapstatets 
        For Each oDRMissing In oDTMissingStates.Rows
          ' isNew is reset for each missing state, so a lookup insert for one state never carries
          ' over to the next.
          isNew = False
          ' Single quotes are doubled for the DataTable filter syntax, so the code O'K becomes
          ' 'O''K' inside the expression.
          oDrArr = oDTMapStates.Select("missingstateid='" & oDRMissing.Item("StateCode").ToString().Replace("'", "''") & "'")
          strStateCode = oDrArr(0).Item("mappedstateid").ToString   'MappedStateID
          ' An empty mapping means the missing code is kept and created as a new state. If that
          ' code already exists in the entity's lookup table, a fresh GUID is used instead, so the
          ' later insert does not reuse an existing code. Example: missing code X with a blank
          ' mapping stays X when X is not in ProjectPhase, but becomes a new GUID when it is.
          If String.Compare(strStateCode, String.Empty) = 0 Then
            strStateCode = oDrArr(0).Item("missingstateid").ToString
            isNew = True
            If StateExistance(oDRMissing.Item("Entity"), strStateCode) Then
              strStateCode = Guid.NewGuid().ToString()
            End If
          End If

          'at present state code is changed in 2 tables
          For counter = 0 To strColumnName.GetLength(0) - 1
            If oDSImportXML.Tables.Contains(strColumnName(counter, 0)) Then
              If oDSImportXML.Tables(strColumnName(counter, 0)).Columns.Contains(strColumnName(counter, 1)) Then
                oDTWFData = oDSImportXML.Tables(strColumnName(counter, 0))
                For Each oDR In oDTWFData.Rows
                  ' String.Compare without options is case-sensitive, so only Code values that
                  ' exactly equal the missing StateCode are replaced.
                  If String.Compare(oDR(strColumnName(counter, 2)).ToString(), oDRMissing.Item("StateCode").ToString()) = 0 Then
                    oDR(strColumnName(counter, 2)) = strStateCode
                    ' Lookup rows are inserted at the first data row that matches, and isNew is
                    ' then cleared for both tables. A new state is therefore inserted at most
                    ' once, and not at all if no step row uses its code.
                    If isNew = True Then 'add an entry in sysreference and entity lookup
                      'insert records in SYSreference and Entity Lookup
                      WFInsertSYSReference(oDRMissing.Item("Entity"), strStateCode)
                      ' structStateDefinition.ResourceId is recorded as the creator, so it must be
                      ' set before this method runs.
                      WFInsertEntityLookupList(oDRMissing.Item("Entity"), strStateCode, oDRMissing.Item("StateName"), structStateDefinition.ResourceId)
                      isNew = False
                    End If
                  End If
                Next
                ' AcceptChanges commits the edited rows as current values before the DataSet is
                ' serialized with GetXml.
                oDTWFData.AcceptChanges()
              End If
              oDSImportXML.AcceptChanges()
            End If
          Next

        Next
        'update actual XML

        UpdateImportXML(strImportID, oDSImportXML.GetXml())
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    Finally

      oDSImportXML = Nothing
      oDTWFData = Nothing
      oDR = Nothing
      oDTMapStates = Nothing
      oDTMissingStates = Nothing
      oDRMissing = Nothing
      oConfiguration = Nothing
      strColumnName = Nothing

    End Try
  End Sub

  ''' <summary>
  ''' Deletes the stored ImportXML row for the given import ID.
  ''' </summary>
  Private Sub RemoveImport(sttImportedID As String)
    Dim strSQL As String = String.Empty
    Dim oDb As New DBAccess
    Dim oImportXmlParam As New ArrayList

    Try

      strSQL = "delete from importxml where ImportID = ?"
      oImportXmlParam.Add(New CPDBParameter("@ImportID", DbType.Guid, Utility.GetGUID(sttImportedID)))

      oDb.ExecuteNonQuery(strSQL, oImportXmlParam)
    Catch ex As Exception
      Throw New Exception(ex.Message, ex.InnerException)
    Finally
      If oDb IsNot Nothing Then
        oDb.ReleaseObjects()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Stores the resource and definition IDs in structStateDefinition before calling FillDataSet,
  ''' and returns that DataSet unchanged.
  ''' </summary>
  Private Overloads Function WFExport(ByVal strEntityID As String, ByVal strResourceID As String) As DataSet
    Dim ds As New DataSet()

    With structStateDefinition
      .ResourceId = strResourceID
      .StateDefinitionId = strEntityID
    End With

    Return FillDataSet()


  End Function

  ''' <summary>
  ''' Inserts every definition row of oDataSet inside a single transaction on oConnection. Any
  ''' failure rolls back all inserts and rethrows. oDataSet is disposed in Finally whether the
  ''' import succeeds or fails.
  ''' </summary>
  Private Overloads Sub WFImport(oDataSet As DataSet, strResourceID As String)

    Dim transaction As IDbTransaction = Nothing
    Dim workflowstateDefDT As DataTable
    Dim strNewWorkFlowDefinitionID As String

    Try

      structStateDefinition.ResourceId = strResourceID

      ' The transaction starts before any insert and is passed to each WFInsertDefinitionToDB
      ' call, so the definitions are committed together or not at all.
      transaction = oConnection.BeginTransaction()

      'Workflow State Definition Table
      workflowstateDefDT = oDataSet.Tables("WorkflowStateDefinition")

      ' For each definition row, a new GUID is generated and applied through WFChangeDefinitionID
      ' before the insert, so the imported definition gets a new identity.
      For Each dr As DataRow In workflowstateDefDT.Rows
        'Set WorkflowStateDefinitionID to a new guid
        strNewWorkFlowDefinitionID = System.Guid.NewGuid().ToString()
        WFChangeDefinitionID(oDataSet, strNewWorkFlowDefinitionID)
        oDataSet.Tables("workflowstatedefinition").Rows(0)("Imported") = True


        WFInsertDefinitionToDB(oDataSet, transaction)
      Next

      transaction.Commit()


    Catch e As Exception
      If transaction IsNot Nothing Then
        transaction.Rollback()
      End If

      Throw New Exception(e.Message, e)
    Finally
      If Not oDataSet Is Nothing Then
        oDataSet.Dispose()
      End If

      workflowstateDefDT = Nothing

    End Try

  End Sub

  ''' <summary>
  ''' Reads Active for the non-deleted definition whose ID is
  ''' structStateDefinition.StateDefinitionId, and returns False when no such row exists.
  ''' </summary>
  Private Function GetIsActive() As Boolean
    Dim strSQL As String = String.Empty
    Dim oDb As New DBAccess
    Dim oParams As New ArrayList
    Dim isActive As Object

    Try
      ' NOLOCK lets SQL Server read without waiting for other transactions' locks, so the value
      ' can reflect uncommitted changes.
      strSQL = "SELECT Active FROM WorkflowStateDefinition  WITH (NOLOCK) WHERE Deleted=0 and WorkflowStateDefinitionId=?"
      oParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
      isActive = oDb.ExecuteScalar(strSQL, oParams)
      If isActive IsNot Nothing Then
        Return CBool(isActive)
      End If

      Return False
    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    Finally
      If oDb IsNot Nothing Then
        oDb.ReleaseObjects()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Same lookup as GetIsActive, but it reads Editable and returns True when no non-deleted row
  ''' exists.
  ''' </summary>
  Private Function GetIsEditable() As Boolean
    Dim strSQL As String = String.Empty
    Dim oDb As New DBAccess
    Dim oParams As New ArrayList
    Dim isEditable As Object

    Try
      strSQL = "SELECT Editable FROM WorkflowStateDefinition  WITH (NOLOCK) WHERE Deleted=0 and WorkflowStateDefinitionId=?"
      oParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
      isEditable = oDb.ExecuteScalar(strSQL, oParams)
      If isEditable IsNot Nothing Then
        Return CBool(isEditable)
      End If

      Return True
    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    Finally
      If oDb IsNot Nothing Then
        oDb.ReleaseObjects()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Returns the definition name for structStateDefinition.StateDefinitionId, or an empty string
  ''' when no non-deleted row matches.
  ''' </summary>
  Private Function GetWorkflowStateDefinitionName() As String
    Dim strSQL As String = String.Empty
    Dim oDb = New DBAccess
    Dim oParams As New ArrayList
    Dim oName As Object

    Try

      strSQL = "SELECT Name FROM WorkflowStateDefinition WHERE WorkflowStateDefinitionId=? and Deleted=0"
      oParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))

      oName = oDb.ExecuteScalar(strSQL, oParams)

      If Not oName Is Nothing Then
        Return oName.ToString
      Else
        Return String.Empty
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    Finally
      If oDb IsNot Nothing Then
        oDb.ReleaseObjects()
      End If

    End Try
  End Function

  ''' <summary>
  ''' Unlike the getters above, this takes the definition ID as an argument instead of reading
  ''' structStateDefinition. It returns an empty string when no non-deleted row is found.
  ''' </summary>
  Private Function GetStateDefinitionEntity(strStateDefID As String) As String
    Dim strSQL As String = String.Empty
    Dim oDb As New DBAccess
    Dim oParams As New ArrayList
    Dim oReturnValue As Object

    Try

      strSQL = " SELECT Entity FROM WorkflowStateDefinition WHERE Deleted = 0x0 and WorkflowStateDefinitionId = ? "
      oParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(strStateDefID)))

      oReturnValue = oDb.ExecuteScalar(strSQL, oParams)
      If oReturnValue IsNot Nothing Then
        Return oReturnValue.ToString()
      Else
        Return String.Empty
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    Finally
      If oDb IsNot Nothing Then
        oDb.ReleaseObjects()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Same lookup as GetStateDefinitionEntity, but it reads the Field column.
  ''' </summary>
  Private Function GetStateDefinitionField(strStateDefID As String) As String
    Dim strSQL As String = String.Empty
    Dim oDb As New DBAccess
    Dim oParams As New ArrayList
    Dim oReturnValue As Object

    Try

      strSQL = " SELECT Field FROM WorkflowStateDefinition WHERE Deleted = 0x0 and WorkflowStateDefinitionId = ? "
      oParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(strStateDefID)))

      oReturnValue = oDb.ExecuteScalar(strSQL, oParams)
      If oReturnValue IsNot Nothing Then
        Return oReturnValue.ToString()
      Else
        Return String.Empty
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    Finally
      If oDb IsNot Nothing Then
        oDb.ReleaseObjects()
      End If
    End Try
  End Function

#End Region

End Class
End Namespace
