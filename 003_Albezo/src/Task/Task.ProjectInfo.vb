' Database reads and writes for tasks, their projects and requests, added to the Task class. Each
' public method builds its own DBAccess, passes CPDBParameter objects in an ArrayList, runs SQL
' text or a stored procedure, and frees the access object or reader in Finally. Any failure is
' rethrown as a new Exception whose message starts with the method name. The private helpers work
' on a reader or DBAccess that the caller supplies, so the caller owns that connection.
' SetProjectArr caches project rows in a Hashtable, and AssignEngagementProducts appends products
' to the given task.
Imports System
Imports System.Data
Imports System.Text
Imports Albezo.Core
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.DataAccess.Profiler
Imports Albezo.CommonServices.Enumerations


Namespace Task
    Partial Public Class Task

#Region " Properties "

    ''' <summary>
    ''' Returns False without touching the database when sTaskId fails ValidateGuidList. Returns
    ''' True once the query runs, even if no task matches; in that case sProjName and sTaskName keep
    ''' the values the caller passed in.
    ''' </summary>
    Public Function GetTaskProjectName(ByVal sTaskId As String, ByRef sProjName As String, ByRef sTaskName As String) As Boolean

        Dim oDBA As DBAccess = Nothing
        Dim oParameters As System.Collections.ArrayList = New ArrayList()
        Dim sSql As String = String.Empty
        Dim oReader As IDataReader = Nothing
        Dim bReturn As Boolean = False
        If Not CPUtilities.ValidateGuidList(sTaskId) Then Return bReturn

        Try
            ' Construct the DBAccess Object
            If msConnectionString.Length > 1 Then
                oDBA = New DBAccess(msConnectionString, msProvider)
            Else
                oDBA = New DBAccess()
            End If

            ' The "?" placeholder is positional, so the single parameter below binds by order. The
            ' NOLOCK hint applies only to Tasks, not to Project.
            sSql = "SELECT p.Name projName,t.Name taskName FROM Tasks t  WITH (NOLOCK) INNER JOIN Project p ON t.ProjectId=p.ProjectId Where t.TaskId=?"


            oParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId)))


            ' CloseConnection ties the connection's lifetime to the reader, which is why Finally
            ' closes the reader before calling ReleaseObjects.
            oReader = oDBA.ExecuteReader(sSql, oParameters, CommandType.Text, CommandBehavior.CloseConnection, Me.miCommandTimeout)

            ' Only the first row is read; any further rows are ignored.
            If oReader.Read Then
                sProjName = oReader.GetValue(0)
                sTaskName = oReader.GetValue(1)
            End If

            bReturn = True
        Catch ex As Exception
            Throw New Exception("Albezo.Task.GetTaskProjectName -> " & ex.Message)
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If
            If Not oDBA Is Nothing Then
                oDBA.ReleaseObjects()
                oDBA = Nothing
            End If
        End Try

        Return bReturn


    End Function

 

    ''' <summary>
    ''' Returns 0 when any id fails validation or the procedure returns no row. Returns 1 when the
    ''' procedure's first column is true and 2 when it is false. The fixed "REM" type and a NULL
    ''' ProjectId are sent to UpdateTaskDependencies.
    ''' </summary>
    Public Function DeleteTaskDependency(ByVal sResourceId As String, ByVal sProcessId As String, ByVal sTaskId As String, ByVal sParentTaskId As String) As Integer
        Dim oParameters As New ArrayList()
        Dim intReturn As Integer = 0

        ' Or, unlike OrElse, evaluates all four validations, and a failure in any one returns 0.
        If Not CPUtilities.ValidateGuidList(sResourceId) Or Not CPUtilities.ValidateGuidList(sProcessId) Or Not CPUtilities.ValidateGuidList(sTaskId) Or Not CPUtilities.ValidateGuidList(sParentTaskId) Then Return intReturn


        Try
            ' Uses the default DBAccess constructor, ignoring msConnectionString, and the Using
            ' block disposes it.
            Using oDBA As New DBAccess
                With oParameters
                    .Add(New CPDBParameter("@RequestId", DbType.Guid, New Guid(sProcessId.ToUpper)))
                    .Add(New CPDBParameter("@Type", DbType.String, "REM"))
                    .Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId.ToUpper)))
                    .Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                    .Add(New CPDBParameter("@ParentTaskId", DbType.Guid, New Guid(sParentTaskId.ToUpper)))
                    .Add(New CPDBParameter("@ProjectId", DbType.Guid, DBNull.Value))
                End With
                ' SequentialAccess requires columns to be read in order, and only column 0 is
                ' read. The timeout is a fixed 600 rather than miCommandTimeout.
                Using sdr As IDataReader = oDBA.ExecuteReader("UpdateTaskDependencies", oParameters, CommandType.StoredProcedure, CommandBehavior.SequentialAccess, 600)
                    If sdr.Read Then
                        If sdr.GetBoolean(0) Then
                            intReturn = 1 ' Task updated in the Database
                        Else
                            intReturn = 2 ' Task updated caused a cycle
                        End If
                    End If
                End Using
            End Using
        Catch oEx As Exception
            intReturn = 0
            Throw New Exception("Albezo.Task.DeleteTaskDependency -> " & oEx.Message)
        Finally
            ' The parameter list is emptied whether the call succeeded or threw.
            oParameters.Clear()
        End Try

        Return intReturn
    End Function


    ''' <summary>
    ''' Returns True once the procedure finishes; the affected row count is not checked. sType is
    ''' passed through as given, and only sRequestId is validated.
    ''' </summary>
    Public Function CleanDailyAllocationData(ByVal sRequestId As String, ByVal sType As String) As Boolean

        Dim oDBA As DBAccess = Nothing
        Dim oParameters As System.Collections.ArrayList = New ArrayList()
        Dim bReturn As Boolean = False
        If Not CPUtilities.ValidateGuidList(sRequestId) Then Return bReturn

        Try
            ' Construct the DBAccess Object
            If msConnectionString.Length > 1 Then
                oDBA = New DBAccess(msConnectionString, msProvider)
            Else
                oDBA = New DBAccess()
            End If

            oParameters.Add(New CPDBParameter("@RequestId", DbType.Guid, New Guid(sRequestId)))
            oParameters.Add(New CPDBParameter("@Type", DbType.String, sType))

            oDBA.ExecuteNonQuery("CleanDailyAllocationData", oParameters, CommandType.StoredProcedure, Me.miCommandTimeout)

            bReturn = True
        Catch ex As Exception
            Throw New Exception("Albezo.Task.CleanDailyAllocationData -> " & ex.Message)
        Finally
            If Not oDBA Is Nothing Then
                oDBA.ReleaseObjects()
                oDBA = Nothing
            End If
        End Try

        Return bReturn


    End Function

    ''' <summary>
    ''' sRequestId is not validated here, so a malformed id makes New Guid throw, and the error is
    ''' wrapped below.
    ''' </summary>
    Public Function CheckAllowRequestChanges(ByVal sRequestId As String, ByVal sType As String, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal Cancel As Integer) As Boolean

        Dim oDBA As DBAccess = Nothing
        Dim oParameters As System.Collections.ArrayList = New ArrayList()
        Dim sSql As String = String.Empty

        Try
            ' Construct the DBAccess Object
            If msConnectionString.Length > 1 Then
                oDBA = New DBAccess(msConnectionString, msProvider)
            Else
                oDBA = New DBAccess()
            End If
            ' Calls a scalar function whose five positional arguments bind in the order the
            ' parameters are added: request, type, start, end, cancel.
            sSql = "select [dbo].[F_CheckRequestChanges] (?, ?, ?, ?, ? )"

            oParameters.Add(New CPDBParameter("@RequestId", DbType.Guid, New Guid(sRequestId.ToUpper)))
            oParameters.Add(New CPDBParameter("@Type", DbType.String, sType))
            oParameters.Add(New CPDBParameter("@SDate", DbType.DateTime, dStartDate))
            oParameters.Add(New CPDBParameter("@EDate", DbType.DateTime, dEndDate))
            oParameters.Add(New CPDBParameter("@Cancel", DbType.Int32, Cancel))

            Dim oResult As Object = oDBA.ExecuteScalar(sSql, oParameters, CommandType.Text, Me.miCommandTimeout)

            ' A Nothing result maps to False. Any other object goes through VB's implicit
            ' conversion to Boolean.
            If (Not oResult Is Nothing) Then

                Return oResult

            Else

                Return False

            End If

        Catch ex As Exception
            Throw New Exception("Albezo.Task.CheckAllowRequestChanges -> " & ex.Message)
        Finally
            ' This Finally block runs after either Return above, so the access object is released
            ' on every path.
            If Not oDBA Is Nothing Then
                oDBA.ReleaseObjects()
                oDBA = Nothing
            End If
        End Try


    End Function
 
#End Region

    
#Region " CommandLine "



    ''' <summary>
    ''' Reads the current row of a reader the caller has already advanced, using the fixed column
    ''' positions 0 to 24. Column 2, upper-cased, is the key. When the key is already present the
    ''' row is skipped, so the first row for each project wins. Always returns 1 unless it throws.
    ''' </summary>
    Private Function SetProjectArr(ByRef oReader As IDataReader, ByRef oHashTableForProj As Hashtable) As Long
        Dim oCPProject As CPProjectStructure
        Dim sKey As String
        Try
            oCPProject = New CPProjectStructure
            ' Upper-casing lets ids that differ only in letter case share one entry.
            sKey = (oReader.GetValue(2).ToString).ToUpper

            If Not (oHashTableForProj.ContainsKey(sKey)) Then

          
                ' GetValue(...).ToString turns a DBNull into an empty string, so these id columns
                ' tolerate NULL. The typed getters used for columns 3, 5 to 15, 18 and 20 to 24 do
                ' not.
                oCPProject.S_P_CustomerId = oReader.GetValue(0).ToString.ToUpper
                oCPProject.S_P_EngagementId = oReader.GetValue(1).ToString.ToUpper
                oCPProject.S_P_ProjectName = oReader.GetString(3)
              
                ' Columns 4, 16, 17 and 19 are the only ones checked for NULL before reading.
                If oReader.IsDBNull(4) Then
                    oCPProject.S_P_AlternateName = ""
                Else
                    oCPProject.S_P_AlternateName = oReader.GetString(4)
                End If

                oCPProject.S_P_ProjectType = oReader.GetString(5)
                oCPProject.S_P_ProjectBillable = oReader.GetBoolean(6)
                oCPProject.S_P_PlannedStart = oReader.GetDateTime(7)
                oCPProject.S_P_PlannedFinish = oReader.GetDateTime(8)      
                oCPProject.S_E_Billable = oReader.GetBoolean(9)
                oCPProject.S_E_BillingType = oReader.GetString(10)
                oCPProject.S_E_DefaultBillingRole = oReader.GetValue(11).ToString.ToUpper
                oCPProject.S_E_BillingOfficeId = oReader.GetValue(12).ToString.ToUpper
                oCPProject.S_E_ForceFixedfeeSelection = oReader.GetBoolean(13)
                oCPProject.S_E_AllowProjectOveride = oReader.GetBoolean(14)
                oCPProject.S_PFO_FPBillingOfficeId = oReader.GetValue(15).ToString.ToUpper

                If oReader.IsDBNull(16) Then
                    ' A NULL date becomes an empty string and a present one a DateTime, so this
                    ' field can hold either kind of value.
                    oCPProject.S_FP_StartDate = ""
                Else
                    oCPProject.S_FP_StartDate = oReader.GetDateTime(16)
                End If

                If oReader.IsDBNull(17) Then
                    oCPProject.S_FP_EndDate = ""
                Else
                    oCPProject.S_FP_EndDate = oReader.GetDateTime(17)
                End If

                ' Set to True for every project, whatever the row contains.
                oCPProject.S_T_AutoTask = True                      

                oCPProject.S_P_InlcudePlannedInRollup = oReader.GetBoolean(18)

                If oReader.IsDBNull(19) Then
                    oCPProject.S_FP_CurFPStartDate = ""
                Else
                    oCPProject.S_FP_CurFPStartDate = oReader.GetDateTime(19)
                End If

                oCPProject.S_P_RestrictTimePlannedDates = oReader.GetBoolean(20)

                oCPProject.S_P_RestrictTimePlannedEfforts = oReader.GetBoolean(21)

                oCPProject.S_P_RestrictTaskAssignmentPlannedDates = oReader.GetBoolean(22)

                oCPProject.S_P_RestrictTaskAssignmentPlannedEfforts = oReader.GetBoolean(23)

                oCPProject.S_P_ServiceSchedulerEnabled = oReader.GetBoolean(24)

                'insert into hashtable for each project            
                oHashTableForProj.Add(sKey, oCPProject)
            End If

        Catch ex As Exception
            Throw New Exception("Albezo.Task.SetProjectArr -> " & ex.Message)
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Reuses the caller's DBAccess and does not release it; only its own reader is closed.
    ''' Products are appended without clearing EngagementProducts first, so a second call for the
    ''' same task adds them again.
    ''' </summary>
    Private Function AssignEngagementProducts(ByRef oCPTask As Task, ByRef oDbAccess As DBAccess) As Long    
        Dim oParameters As ArrayList = New ArrayList()
        Dim oReader As IDataReader = Nothing
        Dim sSQL As New Text.StringBuilder()

        Try
            sSQL.Append("Select ep.EngagementProductId ")
            sSQL.Append("        ,p.ProductName + ")
            sSQL.Append("            CASE ")
            ' The display name is ProductName plus " - date" and/or " - comments" when present,
            ' and whitespace-only comments count as absent. For example, "Widget" with a date and
            ' the comment "rush" becomes "Widget - <date text> - rush".
            sSQL.Append("                WHEN ep.ProductDate IS NULL AND (ep.Comments IS NULL OR RTRIM(LTRIM(ep.Comments)) = '') THEN '' ")
            sSQL.Append("                WHEN ep.ProductDate IS NULL AND (ep.Comments IS NOT NULL AND RTRIM(LTRIM(ep.Comments)) <> '') THEN ' - ' + ep.Comments ")
            sSQL.Append("                WHEN ep.ProductDate IS NOT NULL AND (ep.Comments IS NULL OR RTRIM(LTRIM(ep.Comments)) = '') THEN ' - ' + CAST(ep.ProductDate AS VARCHAR(11)) ")
            sSQL.Append("                WHEN ep.ProductDate IS NOT NULL AND (ep.Comments IS NOT NULL AND RTRIM(LTRIM(ep.Comments)) <> '') THEN ' - ' + CAST(ep.ProductDate AS VARCHAR(11)) +  ' - ' + ep.Comments ")
            sSQL.Append("            END AS ProductName ")
            sSQL.Append("       ,ep.ProductDate ")
            ' For example, a cost of 12.345 and a quantity of 2 give 24.69.
            sSQL.Append("       ,ROUND(ep.NegotiatedCost * ep.Quantity, 2) AS ProductAmount ")
            sSQL.Append("FROM   TaskEngagementProduct tep WITH (NOLOCK) ")
            sSQL.Append("       INNER JOIN EngagementProduct ep WITH (NOLOCK) ")
            sSQL.Append("         ON tep.EngagementProductId = ep.EngagementProductId ")
            sSQL.Append("       INNER JOIN Product p WITH (NOLOCK) ")
            sSQL.Append("         ON ep.ProductId = p.ProductId ")
            sSQL.Append("WHERE  tep.TaskId = @TaskId ")
            ' Sorts on the computed display name, not on Product.ProductName alone.
            sSQL.Append("ORDER BY ProductName ")

            oParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(oCPTask.TaskId.ToUpper())))
            oReader = oDbAccess.ExecuteReader(sSQL.ToString(), oParameters, CommandType.Text, CommandBehavior.Default, miCommandTimeout)

            While oReader.Read()
                Dim oEngagementProduct As New EngagementProduct()
                ' Here columns are read by name, so the order of the SELECT list does not matter.
                oEngagementProduct.EngagementProductId = New Guid(oReader("EngagementProductId").ToString())
                oEngagementProduct.ProductName = oReader("ProductName").ToString()
                ' When ProductDate is NULL the property keeps its default value.
                If Not oReader("ProductDate") Is DBNull.Value Then
                    oEngagementProduct.ProductDate = Convert.ToDateTime(oReader("ProductDate"))
                End If
                oEngagementProduct.ProductAmount = Convert.ToDecimal(oReader("ProductAmount"))

                oCPTask.EngagementProducts.Add(oEngagementProduct)
            End While
        Catch ex As Exception
            Throw New Exception("Albezo.Task.AssignEngagementProducts -> " & ex.Message)
        Finally
            ' CommandBehavior.Default leaves the connection open after this close, for the caller
            ' to release.
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            oParameters.Clear()
        End Try
        Return 1
    End Function   

#End Region

#Region " ADO.Net "


#End Region
#Region "classes for the report data"

#End Region


    End Class

End Namespace
