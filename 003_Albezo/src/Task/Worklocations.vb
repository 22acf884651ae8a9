' Holds a task's default work location group, work location, work code category and work code, and
' moves them between the database and the caller. Setting one of the four ID properties records a
' typed column entry in a shared Hashtable. AddTaskWorkDefaults and UpdateTaskWorkDefaults later
' walk that table to build a parameterised INSERT or UPDATE on TaskWorkDefaults, run through the
' caller's DBAccess. PopulateLocWorkDefault reads project or task defaults and returns a new
' instance filled by AssignLocWorkDefault. PopulateLocWorkCodeTaxList returns a stored procedure's
' result as a DataSet through ExecuteSPToDataset.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Extensions
Imports Albezo.CommonServices

Namespace Task

Public Class Worklocations

    ''' <summary>
    ''' Pending column values keyed by column name, each stored as a CPStructure. Only keys present
    ''' here are written by the insert and update builders, so a property that was never set leaves
    ''' its column out of the SQL entirely.
    ''' </summary>
    Protected oHashTable As Hashtable = New Hashtable
    Public oUtility As CommonServices.Utility
    ''' <summary>
    ''' Reused as the loop variable by the insert and update builders; it holds no state between
    ''' calls.
    ''' </summary>
    Private oCPStructure As CPStructure
    ''' <summary>
    ''' The four name fields live outside the Hashtable, so they are never written back to the
    ''' database; only an "edit" read fills them.
    ''' </summary>
    Private W_WorkLocationGroupName As String
    Private W_WorkLocationName As String
    Private W_WorkCodeCategoryName As String
    Private W_WorkCodeName As String

    Private Const W_WorkLocationGroupID As String = "WorkLocationGroupID"
    Private Const W_WorkLocationID As String = "WorkLocationID"
    Private Const W_WorkCodeCategoryID As String = "WorkCodeCategoryID"
    Private Const W_WorkCodeID As String = "WorkCodeID"
    Private Const msOBJECT_NAME As String = "Albezo.Task"
    ''' <summary>
    ''' Returned by GetCPValue in place of an empty value for the "phase" column.
    ''' </summary>
    Public Const NULLID As String = "{00000000-0000-0000-0000-000000000000}"

    Private msProvider As String = String.Empty
    ''' <summary>
    ''' A connection string of length 0 or 1 makes the read methods fall back to the parameterless
    ''' DBAccess constructor.
    ''' </summary>
    Private msConnectionString As String = String.Empty
    Private miCommandTimeout As Integer = 0

    ''' <summary>
    ''' One pending column: its name (also used as the parameter name after "@"), its DbType, which
    ''' decides whether GetCPValue is applied, and the raw value.
    ''' </summary>
    Public Structure CPStructure
        Public CPColumnName As String
        Public CPDataType As System.Data.DbType
        Public CPValue As Object
    End Structure

#Region "New Instance"

    ''' <summary>
    ''' Keeps the settings so the read methods and the instance returned by PopulateLocWorkDefault
    ''' use the same provider, connection string and timeout.
    ''' </summary>
    Sub New(ByVal sProvider As String, ByVal sConnectionString As String, ByVal iCommandTimeout As Integer)
        msProvider = sProvider
        msConnectionString = sConnectionString
        miCommandTimeout = iCommandTimeout
    End Sub

    Public Sub New()
    End Sub

#End Region

#Region "Property"

    Public Property DbProvider() As String
        Get
            DbProvider = msProvider

        End Get
        Set(ByVal Value As String)
            msProvider = Value
        End Set
    End Property

    Public Property DbConnectionString() As String
        Get
            DbConnectionString = msConnectionString

        End Get
        Set(ByVal Value As String)
            msConnectionString = Value
        End Set
    End Property

    Public Property DbCommandTimeout() As Integer
        Get
            DbCommandTimeout = miCommandTimeout

        End Get
        Set(ByVal Value As Integer)
            miCommandTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns Nothing when the key was never set. The setter goes through
    ''' SetTaskProperty, so only the first assignment on an instance is kept.
    ''' </summary>
    Public Property WorkLocationGroupID() As String
        Get
            If oHashTable.ContainsKey(W_WorkLocationGroupID) Then
                Dim u As CPStructure = CType(oHashTable.Item(W_WorkLocationGroupID), CPStructure)
                WorkLocationGroupID = u.CPValue
            Else
                WorkLocationGroupID = Nothing
            End If
        End Get
        Set(ByVal Value As String)
            SetTaskProperty(oHashTable, W_WorkLocationGroupID, DbType.String, Value)
        End Set
    End Property

    Public Property WorkLocationID() As String
        Get
            If oHashTable.ContainsKey(W_WorkLocationID) Then
                Dim u As CPStructure = CType(oHashTable.Item(W_WorkLocationID), CPStructure)
                WorkLocationID = u.CPValue
            Else
                WorkLocationID = Nothing
            End If
        End Get
        Set(ByVal Value As String)
            SetTaskProperty(oHashTable, W_WorkLocationID, DbType.String, Value)
        End Set
    End Property

    Public Property WorkCodeCategoryID() As String
        Get
            If oHashTable.ContainsKey(W_WorkCodeCategoryID) Then
                Dim u As CPStructure = CType(oHashTable.Item(W_WorkCodeCategoryID), CPStructure)
                WorkCodeCategoryID = u.CPValue
            Else
                WorkCodeCategoryID = Nothing
            End If
        End Get
        Set(ByVal Value As String)
            SetTaskProperty(oHashTable, W_WorkCodeCategoryID, DbType.String, Value)
        End Set
    End Property

    Public Property WorkCodeID() As String
        Get
            If oHashTable.ContainsKey(W_WorkCodeID) Then
                Dim u As CPStructure = CType(oHashTable.Item(W_WorkCodeID), CPStructure)
                WorkCodeID = u.CPValue
            Else
                WorkCodeID = Nothing
            End If
        End Get
        Set(ByVal Value As String)
            SetTaskProperty(oHashTable, W_WorkCodeID, DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' Plain field-backed property, so unlike the ID properties a later assignment replaces the
    ''' earlier one.
    ''' </summary>
    Public Property WorkLocationGroupName() As String
        Get
            WorkLocationGroupName = W_WorkLocationGroupName
        End Get
        Set(ByVal Value As String)
            W_WorkLocationGroupName = Value
        End Set
    End Property

    Public Property WorkLocationName() As String
        Get
            WorkLocationName = W_WorkLocationName
        End Get
        Set(ByVal Value As String)
            W_WorkLocationName = Value
        End Set
    End Property

    Public Property WorkCodeCategoryName() As String
        Get
            WorkCodeCategoryName = W_WorkCodeCategoryName
        End Get
        Set(ByVal Value As String)
            W_WorkCodeCategoryName = Value
        End Set
    End Property

    Public Property WorkCodeName() As String
        Get
            WorkCodeName = W_WorkCodeName
        End Get
        Set(ByVal Value As String)
            W_WorkCodeName = Value
        End Set
    End Property

#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Adds an entry only when the key is absent and never overwrites one. For example, setting
    ''' WorkLocationID to "A" and then to "B" leaves "A" in the table and in the generated SQL.
    ''' </summary>
    Public Sub SetTaskProperty(ByRef oHashTable As Hashtable, ByVal ColumnName As String, ByVal DataType As System.Data.DbType, ByVal Value As Object)
        Dim oCPStructure As New CPStructure

        If Not oHashTable.ContainsKey(ColumnName) Then
            oCPStructure.CPColumnName = ColumnName
            oCPStructure.CPDataType = DataType
            oCPStructure.CPValue = Value
            oHashTable.Add(ColumnName, oCPStructure)
        End If
    End Sub

    ''' <summary>
    ''' Maps a string column's value before binding. An empty value for fixedfeeid, updatedby,
    ''' billingrole or functionid becomes DBNull; an empty "phase" becomes NULLID; any other column
    ''' or non-empty value passes unchanged. The four ID keys this class sets fall into the last
    ''' case.
    ''' </summary>
    Public Function GetCPValue(ByVal sColumnName As String, ByVal cpValue As Object) As Object
        Select Case LCase(sColumnName)
            'Fix for Merge Functionality 
            Case "fixedfeeid", "updatedby", "billingrole", "functionid"
                If cpValue.Equals(String.Empty) Then
                    GetCPValue = System.DBNull.Value
                Else
                    GetCPValue = cpValue
                End If
            Case "phase"
                If cpValue.Equals(String.Empty) Then
                    GetCPValue = Worklocations.NULLID.ToString
                Else
                    GetCPValue = cpValue
                End If
            Case Else
                GetCPValue = cpValue
        End Select
    End Function

    ''' <summary>
    ''' Runs LoadLocWorkCodeTaxList with fixed "T" taxation and time types and returns whatever
    ''' tables it produces.
    ''' </summary>
    Public Function PopulateLocWorkCodeTaxList(ByVal sProjectId As String, ByVal sListType As String, Optional ByVal sId As String = "", Optional ByVal sDefaultId As String = "") As System.Data.DataSet
        Dim oParameters As New ArrayList
        Dim oDataSet As New DataSet

        Try
            Dim sStoredProcedure As String = "LoadLocWorkCodeTaxList"

            oParameters.Add(New CPDBParameter("@TaxationType", DbType.String, "T", ParameterDirection.Input))
            ' sProjectId must be GUID text. New Guid throws on anything else, and the Catch
            ' rethrows it with this method's prefix.
            oParameters.Add(New CPDBParameter("@Id", DbType.Guid, New Guid(sProjectId.ToUpper), ParameterDirection.Input))
            oParameters.Add(New CPDBParameter("@ListType", DbType.String, sListType, ParameterDirection.Input))
            oParameters.Add(New CPDBParameter("@TimeType", DbType.String, "T", ParameterDirection.Input))
            ' An empty sId is still sent, as DBNull, while an empty sDefaultId below leaves
            ' @DefaultId out of the call.
            If sId = "" Then
                oParameters.Add(New CPDBParameter("@Id2", DbType.Guid, System.DBNull.Value, ParameterDirection.Input))
            Else
                oParameters.Add(New CPDBParameter("@Id2", DbType.Guid, New Guid(sId.ToUpper), ParameterDirection.Input))
            End If
            If Not sDefaultId = "" Then
                oParameters.Add(New CPDBParameter("@DefaultId", DbType.Guid, New Guid(sDefaultId.ToUpper), ParameterDirection.Input))
            End If

            ' An empty table name tells ExecuteSPToDataset to keep the default table names.
            Me.ExecuteSPToDataset(sStoredProcedure, oParameters, oDataSet, "")

        Catch oException As Exception
            ' Only the message text survives. Nested failures read like
            ' "Albezo.Task.PopulateLocWorkCodeTaxList -> ExecuteSPToDataset -> ...".
            Throw New Exception("Albezo.Task.PopulateLocWorkCodeTaxList -> " & oException.Message)
        Finally
            If Not oParameters Is Nothing Then
                oParameters.Clear()
                oParameters = Nothing
            End If
        End Try

        PopulateLocWorkCodeTaxList = oDataSet
    End Function

    ''' <summary>
    ''' Returns a new Worklocations and not Me. For "create", sId is a project id; for "edit" it is
    ''' a task id.
    ''' </summary>
    Public Function PopulateLocWorkDefault(ByVal sId As String, ByVal sAction As String) As Worklocations

        Dim oDbAccess As DBAccess = Nothing
        Dim oParameters As New ArrayList
        Dim oWorklocation As Worklocations
        Dim sSQL As String = String.Empty

        Dim oReader As IDataReader = Nothing


        Try
            If msConnectionString.Length > 1 Then
                oDbAccess = New DBAccess(msConnectionString, msProvider)
                ' The result has its own empty Hashtable, so values already set on Me neither leak
                ' into it nor block its assignments.
                oWorklocation = New Worklocations(msProvider, msConnectionString, miCommandTimeout)
            Else
                oDbAccess = New DBAccess
                oWorklocation = New Worklocations
            End If

            ' An empty sId skips the query and returns the blank instance.
            Select Case Len(sId)
                Case 0
                Case Else
                    Select Case LCase(sAction)
                        Case "create"
                            ' The four ID columns come back in a fixed order that
                            ' AssignLocWorkDefault reads by position 0 to 3.
                            sSQL = "SELECT WorkLocationGroupID, WorkLocationID, WorkCodeCategoryID, WorkCodeID FROM ProjectWorkDefaults  WITH (NOLOCK) WHERE ProjectId=?"
                            oParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sId.ToUpper)))
                        Case "edit"
                            ' The UNION tags location rows 'Loc' and category rows 'Cat' in column
                            ' 4. The inner joins drop either half whose group, category or code
                            ' row does not resolve.
                            sSQL = "SELECT twd.WorkLocationGroupID as WorkLocId1, twd.WorkLocationID as WorkLocId2, wlg.Name as WorkName1, wl.name as WorkName2,  'Loc' Type" & _
                                    " FROM TaskWorkDefaults twd  WITH (NOLOCK), WorkLocationGroups wlg  WITH (NOLOCK), WorkLocations wl  WITH (NOLOCK)" & _
                                    " WHERE wlg.WorkLocationGroupID = wl.WorkLocationGroupID AND twd.WorkLocationGroupID = wlg.WorkLocationGroupID" & _
                                            " AND twd.WorkLocationID = wl.WorkLocationID AND TaskId= ?" & _
                                    " UNION" & _
                                    " SELECT twd.WorkCodeCategoryID as WorkLocId1, twd.WorkCodeID as WorkLocId2, wcc.Name as WorkName1, wc.name as WorkName2,  'Cat' Type" & _
                                    " FROM TaskWorkDefaults twd  WITH (NOLOCK), WorkCodeCategories wcc  WITH (NOLOCK), WorkCodes wc  WITH (NOLOCK)" & _
                                    " WHERE wcc.WorkCodeCategoryID = wc.WorkCodeCategoryID AND twd.WorkCodeCategoryID = wcc.WorkCodeCategoryID" & _
                                            " AND twd.WorkCodeID = wc.WorkCodeID AND TaskId= ? "
                            ' The SQL has two positional placeholders, so the same task id is
                            ' bound twice, in order.
                            oParameters.Add(New CPDBParameter("@TaskId1", DbType.Guid, New Guid(sId.ToUpper)))
                            oParameters.Add(New CPDBParameter("@TaskId2", DbType.Guid, New Guid(sId.ToUpper)))
                    End Select
                    ' CloseConnection makes the reader's Close in Finally also close its
                    ' connection.
                    oReader = oDbAccess.ExecuteReader(sSQL, oParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                    ' If several rows match, the IDs come from the first row because
                    ' SetTaskProperty ignores repeats, while the names come from the last row.
                    While oReader.Read
                        AssignLocWorkDefault(oReader, oWorklocation, sAction)
                    End While

            End Select
        Catch oException As Exception

            Throw New Exception("Albezo.Task.PopulateLocWorkDefault -> " & oException.Message)

        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If

            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
                oDbAccess = Nothing
            End If
        End Try

        PopulateLocWorkDefault = oWorklocation
    End Function

    ''' <summary>
    ''' Inserts one TaskWorkDefaults row from the pending Hashtable, using the caller's DBAccess and
    ''' its transaction. The caller keeps ownership of that object, which is not released here.
    ''' </summary>
    Public Function AddTaskWorkDefaults(ByVal sTaskId As String, ByRef oDbAccess As DBAccess) As Long

        Dim oParameters As New ArrayList
        Dim sSQL As String = String.Empty
        Dim sSQLColumns As String = String.Empty
        Dim sSQLValues As String = String.Empty
        Dim sTableName As String = String.Empty
        Dim iParamCount As Int16
        Dim iStrCount As Int16
        Dim oValue As Object

        Try
            oCPStructure = New CPStructure
            sTableName = "TaskWorkDefaults"
            sSQL = "INSERT INTO " & sTableName & " ("
            sSQLValues = " VALUES ("

            ' With nothing pending, no SQL runs and the method still returns 1.
            If oHashTable.Count > 0 Then
                Dim oHashTableEnumerator As IDictionaryEnumerator = oHashTable.GetEnumerator


                ' Each iteration appends the column, its "?" and its parameter together. This
                ' keeps the positional placeholders aligned with the parameters whatever order the
                ' Hashtable enumerates in.
                While oHashTableEnumerator.MoveNext
                    oValue = oHashTableEnumerator.Current
                    oCPStructure = CType(oValue.value, CPStructure)
                    sSQL = sSQL + oCPStructure.CPColumnName + ", "
                    sSQLValues += " ?, "

                    Select Case oCPStructure.CPDataType
                        Case DbType.String
                            ' Only String entries go through GetCPValue; other types are bound as
                            ' stored.
                            oParameters.Add(New CPDBParameter("@" & oCPStructure.CPColumnName, oCPStructure.CPDataType, GetCPValue(oCPStructure.CPColumnName, oCPStructure.CPValue)))
                        Case Else
                            oParameters.Add(New CPDBParameter("@" & oCPStructure.CPColumnName, oCPStructure.CPDataType, oCPStructure.CPValue))
                    End Select
                    iStrCount += 1
                End While

                ' TaskId is always the last column and the last parameter. With two entries the
                ' SQL reads "INSERT INTO TaskWorkDefaults (WorkLocationID, WorkCodeID, TaskId)
                ' VALUES ( ?,  ?, ?)".
                sSQL = sSQL + "TaskId) "
                sSQLValues = sSQLValues + "?)"
                sSQL += sSQLValues
                oParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))

                ' Passes 0 as the timeout argument rather than DbCommandTimeout.
                oDbAccess.ExecuteWithTran(sSQL, oParameters, CommandType.Text, 0)
            End If


        Catch oException As Exception
            Throw New Exception("Albezo.Task.AddTaskWorkDefaults -> " & oException.Message)

        Finally
            If Not oParameters Is Nothing Then
                oParameters.Clear()
                oParameters = Nothing
            End If
        End Try

        ' The return value is always 1. Failures surface only as exceptions.
        AddTaskWorkDefaults = 1
    End Function

    ''' <summary>
    ''' Updates the TaskWorkDefaults row for sTaskId, setting only the pending columns, through the
    ''' caller's DBAccess and transaction.
    ''' </summary>
    Public Function UpdateTaskWorkDefaults(ByVal sTaskId As String, ByRef oDbAccess As DBAccess) As Long

        Dim oParameters As New ArrayList
        Dim sSQL As String = String.Empty
        Dim sTableName As String = String.Empty
        Dim iParamCount As Int16

        Try
            oCPStructure = New CPStructure
            sTableName = "TaskWorkDefaults"
            sSQL = "UPDATE " & sTableName & " "

            If oHashTable.Count > 0 Then
                Dim oHashTableEnumerator As IDictionaryEnumerator = oHashTable.GetEnumerator
                Dim oValue As Object
                While oHashTableEnumerator.MoveNext
                    oValue = oHashTableEnumerator.Current
                    oCPStructure = CType(oValue.value, CPStructure)

                    ' SET is emitted once, before the first column.
                    If iParamCount = 0 Then
                        sSQL = sSQL + " SET " & oCPStructure.CPColumnName & "=? "
                    Else
                        sSQL = sSQL + oCPStructure.CPColumnName + "=? "
                    End If

                    ' A comma follows every column but the last. With two entries this gives
                    ' "UPDATE TaskWorkDefaults  SET WorkLocationID=? ,WorkCodeID=?  WHERE TaskId=
                    ' ?".
                    If (iParamCount < oHashTable.Count - 1) Then
                        sSQL = sSQL & ","
                    End If

                    Select Case oCPStructure.CPDataType
                        Case DbType.String
                            oParameters.Add(New CPDBParameter("@" & oCPStructure.CPColumnName, oCPStructure.CPDataType, GetCPValue(oCPStructure.CPColumnName, oCPStructure.CPValue)))
                        Case Else
                            oParameters.Add(New CPDBParameter("@" & oCPStructure.CPColumnName, oCPStructure.CPDataType, oCPStructure.CPValue))
                    End Select

                    iParamCount += 1
                End While

                ' The WHERE placeholder comes last, so the TaskId parameter is added after all
                ' column parameters.
                sSQL += " WHERE TaskId= ?"
                oParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                oDbAccess.ExecuteWithTran(sSQL, oParameters, CommandType.Text, 0)
            End If

        Catch oException As Exception
            Throw New Exception("Albezo.Task.UpdateTaskWorkDefaults -> " & oException.Message)

        Finally
            If Not oParameters Is Nothing Then
                oParameters.Clear()
                oParameters = Nothing
            End If
        End Try
        UpdateTaskWorkDefaults = 1
    End Function
#End Region

#Region "Protected Function"
    ''' <summary>
    ''' Runs a stored procedure and hands the filled DataSet back through the ByRef argument. It
    ''' always returns 1, and errors are rethrown.
    ''' </summary>
    Private Function ExecuteSPToDataset(ByVal sStoredProcedure As String, ByVal oParameters As ArrayList, ByRef oDataSet As DataSet, Optional ByVal sTableName As String = "") As Long

        ' Replaced in both branches below before use.
        Dim oDbAccess As New DBAccess

        Try
            If msConnectionString.Length > 1 Then
                oDbAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDbAccess = New DBAccess
            End If

            ' AddWithKey also loads primary key information into the returned tables.
            oDataSet = oDbAccess.ExecuteDataSet(sStoredProcedure, oParameters, CommandType.StoredProcedure, MissingSchemaAction.AddWithKey, miCommandTimeout)

            ' Only the last table is renamed. With three result tables, index 2 gets sTableName.
            If sTableName <> "" Then
                'The last table contains the output result.
                oDataSet.Tables(oDataSet.Tables.Count - 1).TableName = sTableName
            End If
        Catch oException As Exception
            Throw New Exception("ExecuteSPToDataset -> " & oException.Message)

        Finally
            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
                oDbAccess = Nothing
            End If
        End Try

        ExecuteSPToDataset = 1

    End Function


    ''' <summary>
    ''' Copies one reader row into oWorklocation by column position. All values are upper-cased, and
    ''' a DBNull column becomes an empty string.
    ''' </summary>
    Private Function AssignLocWorkDefault(ByVal oReader As IDataReader, ByRef oWorklocation As Worklocations, ByVal sAction As String) As Long
        Try
            With oWorklocation
                Select Case LCase(sAction)
                    Case "create"
                        .WorkLocationGroupID = oReader.GetValue(0).ToString.ToUpper
                        .WorkLocationID = oReader.GetValue(1).ToString.ToUpper
                        .WorkCodeCategoryID = oReader.GetValue(2).ToString.ToUpper
                        .WorkCodeID = oReader.GetValue(3).ToString.ToUpper
                    Case "edit"
                        ' Column 4 is the 'Loc'/'Cat' tag from the edit UNION; anything other than
                        ' "loc" is treated as a category row.
                        If oReader.GetString(4).ToLower = "loc" Then
                            .WorkLocationGroupID = oReader.GetValue(0).ToString.ToUpper
                            .WorkLocationID = oReader.GetValue(1).ToString.ToUpper
                            .WorkLocationGroupName = oReader.GetValue(2).ToString.ToUpper
                            .WorkLocationName = oReader.GetValue(3).ToString.ToUpper
                        Else
                            .WorkCodeCategoryID = oReader.GetValue(0).ToString.ToUpper
                            .WorkCodeID = oReader.GetValue(1).ToString.ToUpper
                            .WorkCodeCategoryName = oReader.GetValue(2).ToString.ToUpper
                            .WorkCodeName = oReader.GetValue(3).ToString.ToUpper
                        End If
                End Select
            End With
        Catch oException As Exception
            Throw New Exception("Albezo.Task.AssignLocWorkDefault -> " & oException.Message)
        End Try

        AssignLocWorkDefault = 1

    End Function

#End Region

End Class

End Namespace
