' Helper routines that turn column values into values ready for the database, run stored
' procedures or SQL text into DataSets, and ask the database whether a task has subprojects and
' which dependency types it has. Each database method builds a DBAccess from msConnectionString
' and msProvider when the connection string is longer than one character, and otherwise uses the
' default DBAccess. Each one also passes miCommandTimeout, so those class fields must be set
' before any call. Column data is carried as CPStructure entries keyed by column name in a
' Hashtable that SetTaskProperty fills. Failures are rethrown as new exceptions whose message
' begins with the method name.
Imports System.Text
Imports Albezo.CommonServices.DataAccess


Namespace Task
Partial Public Class Task


    ''' <summary>
    ''' Matches the column name in any letter case via LCase. An empty string for the four listed
    ''' columns becomes DBNull.Value, so the column is stored as NULL. An empty phase becomes the
    ''' NULLID constant instead, and any other value passes through unchanged. Example:
    ''' ("BillingRole", "") gives DBNull.Value and ("Phase", "") gives NULLID.
    ''' </summary>
    Public Function GetCPValue(ByVal sColumnName As String, ByVal cpValue As Object) As Object
        Select Case LCase(sColumnName)

            Case "fixedfeeid", "updatedby", "billingrole", "functionid"
                ' Equals against String.Empty matches only an empty String, so a DBNull or a
                ' non-string value falls to the Else branch and is returned as it is.
                If cpValue.Equals(String.Empty) Then
                    Return DBNull.Value
                Else
                    Return cpValue
                End If

            Case "phase"

                If cpValue.Equals(String.Empty) Then
                    Return NULLID.ToString
                Else
                    Return cpValue
                End If

            Case Else
                Return cpValue
        End Select
    End Function

    ''' <summary>
    ''' Returns True for wbsorder, wbs and taskid in any letter case. Any other name leaves the
    ''' Select without a Return, so the function yields the Boolean default, False.
    ''' </summary>
    Public Function IfIgnore(ByVal sColumnName As String) As Boolean
        Select Case LCase(sColumnName)
            Case "wbsorder", "wbs", "taskid"
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Hands the filled DataSet back through the ByRef argument, and the Long result is 1 whenever
    ''' no exception is thrown. AddWithKey makes the fill also load primary-key schema. When a table
    ''' name is given, only the last result table is renamed; for example, with three result sets
    ''' only Tables(2) gets the name.
    ''' </summary>
    Private Function ExecuteSPToDataset(ByVal sStoredProcedure As String, ByVal oParameters As ArrayList, ByRef oDataSet As DataSet, Optional ByVal sTableName As String = "") As Long
        Dim oDBAccess As DBAccess = Nothing

        Try
            'Create an instance of DBAccess
            If msConnectionString.Length > 1 Then
                ' A connection string of one character or less counts as unset, so the
                ' parameterless DBAccess constructor is used.
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If

            oDataSet = oDBAccess.ExecuteDataSet(sStoredProcedure, oParameters, CommandType.StoredProcedure, MissingSchemaAction.AddWithKey, miCommandTimeout)
            If sTableName <> "" Then
                oDataSet.Tables(oDataSet.Tables.Count - 1).TableName = sTableName
            End If

        Catch ex As Exception
            Throw New Exception("ExecuteSPToDataset -> " & ex.Message)
        Finally
            ' Runs on success and on failure, so ReleaseObjects is called even when the fill
            ' throws.
            If oDBAccess IsNot Nothing Then
                'Release objects
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try

        Return 1
    End Function


    ''' <summary>
    ''' Works the same way as ExecuteSPToDataset, but sends strSql as CommandType.Text instead of
    ''' naming a stored procedure.
    ''' </summary>
    Private Function ExecuteToDataset(ByVal strSql As String, ByVal oParameters As ArrayList, ByRef oDataSet As DataSet, Optional ByVal sTableName As String = "") As Long
        Dim oDBAccess As DBAccess = Nothing

        Try
            'Create an instance of DBAccess
            If msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If

            oDataSet = oDBAccess.ExecuteDataSet(strSql, oParameters, CommandType.Text, MissingSchemaAction.AddWithKey, miCommandTimeout)
            If sTableName <> "" Then
                oDataSet.Tables(oDataSet.Tables.Count - 1).TableName = sTableName
            End If

        Catch ex As Exception
            Throw New Exception("ExecuteToDataset -> " & ex.Message)
        Finally
            If oDBAccess IsNot Nothing Then
                'Release objects
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try

        Return 1
    End Function


    ''' <summary>
    ''' Checks if selected task has any children
    ''' </summary>
    ''' <param name="sTaskId"></param>
    ''' <returns>
    ''' Return Boolean value
    '''   true if task has at least one child
    '''   false if task has no children
    ''' </returns>
    ''' <remarks></remarks>
    Public Function HasSubProject(sTaskId As String) As Boolean
        Dim oDBAccess As DBAccess = Nothing
        Dim oParams As New ArrayList
        Dim oReader As IDataReader = Nothing
        Dim sSqlStmt As String = String.Empty
        Dim bHasChildren As Boolean = False

        ' TOP 1 stops at the first matching SubProject row, because only existence matters. NOLOCK
        ' reads without waiting on locks, so the answer can include uncommitted rows.
        Try
            'create SQL statement
            sSqlStmt = "SELECT TOP 1 SubProjectId FROM SubProject " & _
                       " WITH (NOLOCK) " & _
                       " WHERE TaskId = ? "
            'Create new instance of DBAccess with connectionString and provider
            If msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If
            ' New Guid throws on a malformed id, and the Catch below rewraps that error like any
            ' query failure.
            oParams.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sTaskId)))

            'execute query
            oReader = oDBAccess.ExecuteReader(sSqlStmt, oParams, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

            'if sql query returned at least 1 record -> task has subtasks
            If oReader.Read Then
                bHasChildren = True
            End If

        Catch ex As Exception
            Throw New Exception("Albezo.Task.HasSubProject -> " & ex.Message)
        Finally
            ' The reader was opened with CloseConnection, so closing it here also closes its
            ' connection before DBAccess releases its objects.
            If oReader IsNot Nothing Then
                If Not oReader.IsClosed Then
                    oReader.Close()
                End If
                oReader.Dispose()
                oReader = Nothing
            End If
            If oDBAccess IsNot Nothing Then
                'Release objects
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try

        Return bHasChildren

    End Function

    ''' <summary>
    ''' Returns the task's dependency types as one comma-separated string, counting only
    ''' dependencies whose MoveAffectedTaskDate flag is 0x1. It returns an empty string when there
    ''' are none.
    ''' </summary>
    Public Function GetTaskDependencyTypes(TaskId As String) As String
        Dim oParams As New ArrayList
        Dim sDebugString As String = String.Empty
        Dim dependencyTypes As String = String.Empty
        Dim sbsql As StringBuilder = New StringBuilder(300)
        Try


            With sbsql
                .Append(" SELECT t.TaskId, DependencyType ")
                .Append(" FROM Tasks t  WITH (NOLOCK) ")
                .Append(" CROSS APPLY ")
                ' FOR XML PATH('') joins the ',' + DependencyType values into one string. For
                ' example, rows FS and SS give ",FS,SS", and SUBSTRING from position 2 strips the
                ' leading comma to leave "FS,SS", capped at 1000 characters.
                .Append(" (SELECT    t.TaskId, SUBSTRING( ( ")
                .Append(" SELECT ','+pt.DependencyType  AS [text()] ")
                .Append(" FROM ProjectTaskDependencies pt WITH (NOLOCK)  WHERE t.TaskId=pt.TaskId AND pt.MoveAffectedTaskDate=0x1 ")
                .Append(" ORDER BY t.TaskId FOR XML PATH ('') ")
                .Append(" ), 2, 1000) [DependencyType] ")
                ' Rows whose joined value is NULL or empty are filtered out, so a task without
                ' qualifying dependencies produces no row at all.
                .Append(" ) tt WHERE ISNULL(tt.DependencyType,'') <>'' AND t.TaskId=?")

            End With

            ' The Using blocks dispose the reader and the DBAccess on every path, in place of the
            ' explicit Finally cleanup used in HasSubProject.
            Using oDBAccess As DBAccess = If(msConnectionString.Length > 1, New DBAccess(msConnectionString, msProvider), New DBAccess())


                oParams.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(TaskId)))
                'Execute Query
                Using oReader As IDataReader = oDBAccess.ExecuteReader(sbsql.ToString(), oParams, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                    If oReader.Read Then
                        ' Ordinal 1 is DependencyType, because ordinal 0 is the TaskId column.
                        dependencyTypes = oReader.GetString(1)
                    End If

                End Using

            End Using



        Catch ex As Exception
            Throw New Exception("Albezo.Task.GetTaskDependencyTypes -> " & ex.Message)
        Finally
            ' The parameter list is cleared whether the query succeeds or throws.
            oParams.Clear()
        End Try

        Return dependencyTypes
    End Function

End Class

#Region "Supporting DataStructures"

    Partial Public Class Task
        ''' <summary>
        ''' Plain value holder with no logic. Its Object-typed date fields can hold Nothing or
        ''' DBNull.Value, which the Date-typed fields cannot.
        ''' </summary>
        Public Structure CPProjectStructure
            Dim S_P_CustomerId As String
            Dim S_P_EngagementId As String
            Dim S_P_ProjectName As String
            Dim S_P_AlternateName As String
            Dim S_P_ProjectType As String
            Dim S_P_ProjectBillable As Boolean
            Dim S_P_PlannedStart As Date
            Dim S_P_PlannedFinish As Date
            Dim S_E_Billable As Boolean
            Dim S_E_BillingType As String
            Dim S_E_DefaultBillingRole As String
            Dim S_E_BillingOfficeId As String
            Dim S_E_ForceFixedfeeSelection As Boolean
            Dim S_E_AllowProjectOveride As Boolean
            Dim S_PFO_FPBillingOfficeId As String
            Dim S_FP_StartDate As Object
            Dim S_FP_EndDate As Object
            Dim S_T_AutoTask As Boolean
            Dim S_P_InlcudePlannedInRollup As Boolean
            Dim S_FP_CurFPStartDate As Object
            Dim S_P_RestrictTimePlannedDates As Boolean
            Dim S_P_RestrictTimePlannedEfforts As Boolean
            Dim S_P_RestrictTaskAssignmentPlannedDates As Boolean
            Dim S_P_RestrictTaskAssignmentPlannedEfforts As Boolean
            Dim S_P_ServiceSchedulerEnabled As Boolean
        End Structure

        ''' <summary>
        ''' Triple of column name, DbType and value, with the same shape as the module's
        ''' CPStructure. It is a distinct type, so a value of one cannot be assigned to the other.
        ''' </summary>
        Public Structure CPStructure
            Dim CPColumnName As String
            Dim CPDataType As DbType
            Dim CPValue As Object
        End Structure

        Private Structure OpenTaskAccessNode
            Dim id As String              'ID of type node (C, T or P)
            Dim type As String
            'What type of node (C, T or P)
            Dim action As Integer
            'What access type is being given (1400, 1410 or 1420)
        End Structure

    End Class

    ''' <summary>
    ''' As a Friend module, its members are reachable without qualification throughout the
    ''' namespace, which is how the class's GetCPValue reaches NULLID.
    ''' </summary>
    Friend Module Utility


        Public Const NULLID As String = "{00000000-0000-0000-0000-000000000000}"

        '
        '----SetTaskProperty - Builds a structure of Column Name, Data Type and Value.
        '
        ' Input  - object, currently used to deteremine syste of input data before adding to hashtable
        ' Output - hashtable of structures (CPStructure)
        Public Sub SetTaskProperty(ByRef oHashTable As Hashtable, ByVal ColumnName As String, ByVal DataType As DbType, ByVal Value As Object)
            ' The first value stored for a column wins, and later calls with the same key are
            ' ignored. Hashtable keys compare case-sensitively by default, so "Phase" and "phase"
            ' would be kept as separate entries.
            Dim oStructure As New CPStructure
            If Not oHashTable.ContainsKey(ColumnName) Then
                oStructure.CPColumnName = ColumnName
                oStructure.CPDataType = DataType
                oStructure.CPValue = Value
                oHashTable.Add(ColumnName, oStructure)
            End If
        End Sub

        ''' <summary>
        ''' Returns the column ordinal, or -1 when the column does not exist or its value in the
        ''' current row is DBNull. Reading the value needs a current row, so a call made before Read
        ''' throws inside the Try and also yields -1.
        ''' </summary>
        Public Function GetColumnPosition(ByRef oReader As IDataReader, ByVal sColumnName As String) As Short
            Dim nOrdinal As Short
            Try
                nOrdinal = oReader.GetOrdinal(sColumnName)
                If IsDBNull(oReader(nOrdinal)) Then nOrdinal = -1
            Catch ex As Exception
                '/// Set the ordinal to negative if the column doesn't exist
                nOrdinal = -1
            End Try
            Return nOrdinal
        End Function

        ''' <summary>
        ''' Applies the same per-column mapping as the class method of the same name.
        ''' </summary>
        Public Function GetCPValue(ByVal sColumnName As String, ByVal cpValue As Object) As Object
            Select Case LCase(sColumnName)

                Case "fixedfeeid", "updatedby", "billingrole", "functionid"
                    If cpValue.Equals(String.Empty) Then
                        Return DBNull.Value
                    Else
                        Return cpValue
                    End If

                Case "phase"

                    If cpValue.Equals(String.Empty) Then
                        Return NULLID.ToString
                    Else
                        Return cpValue
                    End If

                Case Else
                    Return cpValue
            End Select
        End Function
        ''' <summary>
        ''' Applies the same rule as the class's IfIgnore, so any name other than the three listed
        ''' returns False.
        ''' </summary>
        Public Function IfIgnore(ByVal sColumnName As String) As Boolean
            Select Case LCase(sColumnName)
                Case "wbsorder", "wbs", "taskid"
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' Holds the first eighteen fields of the class's CPProjectStructure, under the same names,
        ''' as a separate type.
        ''' </summary>
        Public Structure CPProjectStructure
            Dim S_P_CustomerId As String
            Dim S_P_EngagementId As String
            Dim S_P_ProjectName As String
            Dim S_P_AlternateName As String
            Dim S_P_ProjectType As String
            Dim S_P_ProjectBillable As Boolean
            Dim S_P_PlannedStart As Date
            Dim S_P_PlannedFinish As Date
            Dim S_E_Billable As Boolean
            Dim S_E_BillingType As String
            Dim S_E_DefaultBillingRole As String
            Dim S_E_BillingOfficeId As String
            Dim S_E_ForceFixedfeeSelection As Boolean
            Dim S_E_AllowProjectOveride As Boolean
            Dim S_PFO_FPBillingOfficeId As String
            Dim S_FP_StartDate As Object
            Dim S_FP_EndDate As Object
            Dim S_T_AutoTask As Boolean
        End Structure

        ''' <summary>
        ''' The element type that SetTaskProperty stores in the Hashtable, because inside this
        ''' module the unqualified name resolves here.
        ''' </summary>
        Public Structure CPStructure
            Dim CPColumnName As String
            Dim CPDataType As DbType
            Dim CPValue As Object
        End Structure

    End Module

#End Region

End Namespace
