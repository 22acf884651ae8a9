' Decides whether a task is an automatic task by comparing it with its project's fiscal periods,
' and writes task rows and their engagement-product links. GetAutoTask finds the project's fiscal
' office, then calls IsAutoTask, which gets the fiscal-period range from the private GetFPDates
' and tests the task's planned assignment dates against it. Add and Update build parameterized SQL
' from the class's oHashTable of CPStructure entries and run it on a DBAccess the caller supplies;
' both then call UpdateEngagementProducts to align TaskEngagementProduct with EngagementProducts.
' The read methods open and release their own DBAccess instead. Each Long-returning method returns
' 1 on every path that does not throw, and each error is rethrown as a new Exception carrying only
' the method name and the original message.
Option Explicit On

Imports System.Data
Imports System.Text
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.Base
Imports Albezo.CommonServices.EX
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Enumerations

Namespace Task
    Partial Public Class Task


        ''' <summary>
        ''' Sets oTask.AutoTask, and when a fiscal office exists also FPBillingOfficeId, FPStartDate
        ''' and FPEndDate, by writing through the ByRef task object; the return value is always 1,
        ''' so callers read the outcome from oTask.
        ''' </summary>
        Private Function GetAutoTask(ByRef oTask As Task) As Long
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrayList As New ArrayList
            Dim sSql As String = String.Empty
            Dim dataReader As IDataReader = Nothing
            Dim sProjectId As String
            Dim bAutoEntryTask As Boolean
            Dim FPStartDate As String = String.Empty
            Dim FPEndDate As String = String.Empty
            Dim HasFiscalOffice As Boolean = False

            ' A project id that fails validation returns 1 straight away and leaves oTask
            ' untouched, which callers cannot tell apart from success.
            sProjectId = oTask.ProjectId.ToString.ToUpper()
            If Not CPUtilities.ValidateGuidList(sProjectId) Then
                Return 1
            End If

            Try
                ' A connection string of more than one character is used explicitly; otherwise
                ' DBAccess falls back to its parameterless constructor.
                If msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDBAccess = New DBAccess()
                End If

                'Step Zero - Does the project have a fiscal office
                sSql = "SELECT FPBillingOfficeId FROM ProjectFiscalOffice  WITH (NOLOCK) WHERE ProjectId = ?"
                oArrayList.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId.ToUpper())))

                dataReader = oDBAccess.ExecuteReader(sSql, oArrayList, CommandType.Text, CommandBehavior.CloseConnection, 0)

                ' No ProjectFiscalOffice row, or a row with a null office id, marks the task
                ' automatic and skips the fiscal-period check; FPBillingOfficeId keeps its earlier
                ' value in that case.
                If dataReader.Read() Then
                    If Not dataReader.IsDBNull(0) Then
                        oTask.FPBillingOfficeId = dataReader.GetValue(0).ToString.ToUpper()
                        HasFiscalOffice = True
                    Else
                        oTask.AutoTask = True
                    End If
                Else
                    oTask.AutoTask = True
                End If

                ' Closing here also closes the connection (CommandBehavior.CloseConnection) before
                ' IsAutoTask opens its own connections.
                dataReader.Close()

                ' Only a project with a fiscal office reaches the fiscal-period comparison.
                If HasFiscalOffice Then
                    'Does the project have an FP
                    bAutoEntryTask = IsAutoTask(sProjectId, oTask.TaskId, oTask.FPBillingOfficeId, FPStartDate, FPEndDate)

                    ' IsAutoTask fills FPStartDate and FPEndDate through its ByRef parameters, as
                    ' short date strings, while it computes the flag.
                    oTask.AutoTask = bAutoEntryTask

                    'Get a default start/end date if none specified
                    If FPStartDate <> "" Then
                        ' Only non-empty dates are copied, so when the office has no fiscal
                        ' periods the task keeps whatever FP dates it already held.
                        oTask.FPStartDate = FPStartDate
                    End If

                    If FPEndDate <> "" Then
                        oTask.FPEndDate = FPEndDate
                    End If
                End If

            Catch ex As Exception
                ' Only the message survives the wrap; the original exception type and stack trace
                ' are not kept.
                Throw New Exception("Albezo.Task.GetAutoTask -> " & ex.Message)

            Finally
                If dataReader IsNot Nothing Then
                    dataReader.Close()
                    dataReader.Dispose()
                    dataReader = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try

            Return 1
        End Function

        ''' <summary>
        ''' Returns True when the task's planned assignments fall wholly outside the project's
        ''' fiscal-period range, or when the task has no such assignments. FPStartDate and FPEndDate
        ''' are outputs that receive the range as culture-formatted short date strings.
        ''' </summary>
        Private Function IsAutoTask(sProjectId As String, sTaskId As String, FPBillingOfficeId As String, ByRef FPStartDate As String, ByRef FPEndDate As String) As Boolean

            Dim oDBAccess As DBAccess = Nothing
            Dim oArrayList As New ArrayList
            Dim sSql As String = String.Empty
            Dim dataReader As IDataReader = Nothing
            Dim HasFP As Boolean
            Dim TaskPlannedStart As String = String.Empty
            Dim TaskPlannedFinish As String = String.Empty

            ' The function-name variable is the result; any path that sets nothing returns False.
            IsAutoTask = False

            ' An invalid project id returns False without touching the ByRef dates.
            If Not CPUtilities.ValidateGuidList(sProjectId) Then
                Return IsAutoTask
            End If

            Try
                If msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDBAccess = New DBAccess()
                End If

                'FP exist?
                If GetFPDates(sProjectId, FPStartDate, FPEndDate, True) <> 0 Then
                    ' The private GetFPDates returns 1 on every path that does not throw, so HasFP
                    ' is set whenever the lookup completes, even when no periods were found and
                    ' both dates stay empty.
                    HasFP = True
                End If

                If HasFP Then
                    'Query for all the planned effort records for the current task not assigned to a resource 
                    sSql = "SELECT TOP 1 MIN(TA.PlannedStart), MAX(TA.PlannedFinish)" _
                    & " FROM  TaskAssignment TA  WITH (NOLOCK)" _
                    & " WHERE TA.TaskId = ? " _
                    & " AND TA.LoadingMethod in (0,3) " _
                    & " GROUP BY TA.TaskId"

                    ' The task id is converted to a Guid here, so a malformed sTaskId throws and
                    ' is rewrapped by the Catch below.
                    oArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper())))
                    ' Only assignments with LoadingMethod 0 or 3 are aggregated, giving the
                    ' earliest planned start and the latest planned finish for the task.
                    dataReader = oDBAccess.ExecuteReader(sSql, oArrayList, CommandType.Text, CommandBehavior.CloseConnection, 0)

                    ' Because the query groups by TaskId, a task with no matching assignments
                    ' returns no row at all, which is treated as automatic.
                    If dataReader.Read() Then
                        If Not dataReader.IsDBNull(0) Then
                            ' The values are kept as strings and turned back into dates with CDate
                            ' below, so the round trip depends on the current culture.
                            TaskPlannedStart = dataReader.GetValue(0).ToString()
                        End If
                        If Not dataReader.IsDBNull(1) Then
                            TaskPlannedFinish = dataReader.GetValue(1).ToString()
                        End If

                        ' DateDiff by day gives the second date minus the first; if the FP end is
                        ' day D and the earliest start is D+1, the result is 1 and the task lies
                        ' after the range.
                        If TaskPlannedStart <> "" And FPEndDate <> "" Then
                            'If the min date is after the FP End Date its outside the FP
                            If DateDiff(DateInterval.Day, CDate(FPEndDate), CDate(TaskPlannedStart)) > 0 Then
                                IsAutoTask = True
                            End If
                        End If

                        ' If the FP start is day D and the latest finish is D-1, DateDiff gives -1
                        ' and the task lies before the range; a task overlapping the range on any
                        ' day leaves the result False.
                        If TaskPlannedFinish <> "" And FPStartDate <> "" Then
                            'If the max date is before the FP Start Date its outside the FP
                            If DateDiff(DateInterval.Day, CDate(FPStartDate), CDate(TaskPlannedFinish)) < 0 Then
                                IsAutoTask = True
                            End If
                        End If
                    Else
                        'no record so must not have any planned efforts yet 
                        IsAutoTask = True
                    End If
                End If

            Catch ex As Exception
                ' Exceptions from GetFPDates arrive here already wrapped, so the message gains a
                ' second prefix.
                Throw New Exception("Albezo.Task.IsAutoTask -> " & ex.Message)
            Finally
                If dataReader IsNot Nothing Then
                    dataReader.Close()
                    dataReader.Dispose()
                    dataReader = Nothing
                End If

                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return IsAutoTask
        End Function

        ''' <summary>
        ''' Public overload that also returns the start of the fiscal period that contains the
        ''' current date. Outputs are only written when the matching column is non-null, so callers
        ''' should preset them.
        ''' </summary>
        Public Function GetFPDates(ProjectId As String, ByRef FPStartDate As String, ByRef FPEndDate As String, ByRef CurFPStartDate As String) As Long
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrayList As New ArrayList
            Dim sSql As String = String.Empty
            Dim dataReader As IDataReader = Nothing


            ' An invalid id returns 1 with all three outputs unchanged.
            If Not CPUtilities.ValidateGuidList(ProjectId) Then
                Return 1
            End If

            Try
                If msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDBAccess = New DBAccess()
                End If

                ' The range spans every non-deleted fiscal period of every non-deleted fiscal year
                ' of the project's non-deleted billing office. Aggregates without GROUP BY always
                ' yield exactly one row, with NULLs when nothing matches.
                sSql = "SELECT DISTINCT Min(FP.StartDate) AS StartDate, Max(FP.EndDate) AS EndDate" _
                & ",  (SELECT dbo.[F_GetCurFPStartDate](?, getdate())) CurFPStartDate " _
                & " From ProjectFiscalOffice PFO " _
                & " WITH (NOLOCK) " _
                & " INNER JOIN BillingOffice BO " _
                & " WITH (NOLOCK) " _
                & "ON PFO.FPBillingOfficeId = BO.BillingOfficeId AND BO.Deleted = 0 " _
                & " INNER JOIN FiscalYear FY " _
                & " WITH (NOLOCK) " _
                & "ON BO.BillingOfficeID = FY.BillingOfficeID AND FY.Deleted = 0 " _
                & " INNER JOIN FiscalPeriod FP " _
                & " WITH (NOLOCK) " _
                & "ON FY.FiscalYearId = FP.FiscalYearId AND FP.Deleted = 0 " _
                & " WHERE PFO.ProjectId = ? "

                ' Parameters bind by position, not by name: the first goes to the
                ' F_GetCurFPStartDate argument in the select list and the second to the WHERE
                ' clause, so this order must match the placeholders.
                oArrayList.Add(New CPDBParameter("@ProjectId1", DbType.Guid, New Guid(ProjectId.ToUpper())))
                oArrayList.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(ProjectId.ToUpper())))

                dataReader = oDBAccess.ExecuteReader(sSql, oArrayList, CommandType.Text, CommandBehavior.CloseConnection, 0)

                If dataReader.Read() Then
                    If Not dataReader.IsDBNull(0) Then
                        ' GetValue returns Object, so ToShortDateString is late-bound and needs a
                        ' DateTime at run time; the text follows the current culture's short date
                        ' format.
                        FPStartDate = dataReader.GetValue(0).ToShortDateString()
                    End If
                    If Not dataReader.IsDBNull(1) Then
                        FPEndDate = dataReader.GetValue(1).ToShortDateString()
                    End If
                    If Not dataReader.IsDBNull(2) Then
                        ' The current-period start comes from the database function evaluated with
                        ' the server's getdate().
                        CurFPStartDate = dataReader.GetValue(2).ToShortDateString()
                    End If
                End If
            Catch ex As Exception
                Throw New Exception("Albezo.Task.GetFPDates -> " & ex.Message)
            Finally
                If dataReader IsNot Nothing Then
                    dataReader.Close()
                    dataReader.Dispose()
                    dataReader = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return 1
        End Function

        ''' <summary>
        ''' Private overload chosen when the fourth argument is a Boolean, as IsAutoTask passes
        ''' True; privateCall only tells the two overloads apart and is not read.
        ''' </summary>
        Private Function GetFPDates(ProjectId As String, ByRef FPStartDate As String, ByRef FPEndDate As String, privateCall As Boolean) As Long
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrayList As New ArrayList
            Dim sSql As String = String.Empty
            Dim dataReader As IDataReader = Nothing


            If Not CPUtilities.ValidateGuidList(ProjectId) Then
                Return 1
            End If

            Try
                If msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDBAccess = New DBAccess()
                End If

                ' Same period range as the public overload but without the current-period column,
                ' so a single positional parameter is needed.
                sSql = "SELECT DISTINCT Min(FP.StartDate) AS StartDate, Max(FP.EndDate) AS EndDate " _
                & " From ProjectFiscalOffice PFO " _
                & " WITH (NOLOCK) " _
                & " INNER JOIN BillingOffice BO " _
                & " WITH (NOLOCK) " _
                & "ON PFO.FPBillingOfficeId = BO.BillingOfficeId AND BO.Deleted = 0 " _
                & " INNER JOIN FiscalYear FY " _
                & " WITH (NOLOCK) " _
                & "ON BO.BillingOfficeID = FY.BillingOfficeID AND FY.Deleted = 0 " _
                & " INNER JOIN FiscalPeriod FP " _
                & " WITH (NOLOCK) " _
                & "ON FY.FiscalYearId = FP.FiscalYearId AND FP.Deleted = 0 " _
                & " WHERE PFO.ProjectId = ? "

                oArrayList.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(ProjectId.ToUpper())))
                dataReader = oDBAccess.ExecuteReader(sSql, oArrayList, CommandType.Text, CommandBehavior.CloseConnection, 0)

                ' With the single aggregate row, a project with no fiscal periods gives two NULLs
                ' and leaves both ByRef dates as passed in.
                If dataReader.Read() Then
                    If Not dataReader.IsDBNull(0) Then
                        FPStartDate = dataReader.GetValue(0).ToShortDateString()
                    End If

                    If Not dataReader.IsDBNull(1) Then
                        FPEndDate = dataReader.GetValue(1).ToShortDateString()
                    End If
                End If
            Catch ex As Exception
                Throw New Exception("Albezo.Task.GetFPDates -> " & ex.Message)
            Finally
                If dataReader IsNot Nothing Then
                    dataReader.Close()
                    dataReader.Dispose()
                    dataReader = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try

            Return 1
        End Function

        ''' <summary>
        ''' Reads the project's four time-entry restriction flags into the ByRef outputs. The first
        ''' two columns are aliased so their names match the output parameters.
        ''' </summary>
        Public Function GetTimeEntryRestriction(projectId As Guid, ByRef restrictTimePlannedDates As Boolean, ByRef restrictTimePlannedEfforts As Boolean, ByRef restrictTaskAssignmentPlannedDates As Boolean, ByRef RestrictTaskAssignmentPlannedEfforts As Boolean) As Long
            Dim oArrayList As New ArrayList
            ' An invalid id returns 1 and leaves all four flags as the caller set them.
            If Not CPUtilities.ValidateGuidList(projectId.ToString()) Then
                Return 1
            End If

            Try
                ' Unlike the other readers, this one always uses the parameterless DBAccess and
                ' ignores msConnectionString; the Using blocks dispose the connection and reader.
                Using oDBAccess As New DBAccess()
                    Dim sSql As String = "SELECT  RestrictTaskPlannedDates AS RestrictTimePlannedDates, RestrictTaskPlannedEfforts AS RestrictTimePlannedEfforts, " _
                     & " RestrictTaskAssignmentPlannedDates, RestrictTaskAssignmentPlannedEfforts " _
                     & " FROM Project P " _
                     & " WITH (NOLOCK) " _
                     & " WHERE P.ProjectId = ? "

                    oArrayList.Add(New CPDBParameter("@ProjectId", DbType.Guid, projectId))
                    Using dataReader As IDataReader = oDBAccess.ExecuteReader(sSql, oArrayList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                        ' A missing project row leaves the outputs untouched, while a NULL column
                        ' yields False.
                        If dataReader.Read() Then
                            restrictTimePlannedDates = If(Not dataReader.IsDBNull(0), Convert.ToBoolean(dataReader.GetValue(0)), False)
                            restrictTimePlannedEfforts = If(Not dataReader.IsDBNull(1), Convert.ToBoolean(dataReader.GetValue(1)), False)
                            restrictTaskAssignmentPlannedDates = If(Not dataReader.IsDBNull(2), Convert.ToBoolean(dataReader.GetValue(2)), False)
                            RestrictTaskAssignmentPlannedEfforts = If(Not dataReader.IsDBNull(3), Convert.ToBoolean(dataReader.GetValue(3)), False)
                        End If
                    End Using
                End Using
            Catch ex As Exception
                Throw New Exception("Albezo.Task.GetTimeEntryRestriction -> " & ex.Message)
            Finally
                oArrayList.Clear()
            End Try
            Return 1
        End Function

        ''' <summary>
        ''' Inserts a Tasks row from the entries in oHashTable and then updates the WBS tables and
        ''' engagement products, all on the caller's DBAccess, which this method never releases.
        ''' </summary>
        Private Function Add(sTaskId As String, ByRef oDbAccess As DBAccess) As Long

            Dim oArrayList As New ArrayList
            Dim sSql As String = String.Empty
            Dim sValueClause As String = String.Empty
            Dim sbInsertClause As New StringBuilder

            Try
                ' An empty hashtable inserts nothing and skips the WBS and engagement-product
                ' updates, still returning 1.
                If oHashTable.Count > 0 Then
                    ' oCPStructure is a class-level field, so this loop overwrites whatever it
                    ' held before.
                    oCPStructure = New Task.CPStructure

                    sbInsertClause.Append("INSERT INTO Tasks (")
                    sValueClause = " VALUES ( "

                    Dim oObj As Object
                    Dim ienum As IDictionaryEnumerator = oHashTable.GetEnumerator()

                    ' Column names, placeholders and parameters are appended in the same pass, so
                    ' they stay aligned in whatever order the hashtable enumerates.
                    While (ienum.MoveNext())
                        oObj = ienum.Current
                        oCPStructure = CType(oObj.value, CPStructure)

                        'Check for null value and ignore the column
                        If Not IfIgnore(oCPStructure.CPColumnName) Then
                            ' Columns that IfIgnore rejects get neither a column name nor a
                            ' placeholder nor a parameter.
                            sbInsertClause.Append(oCPStructure.CPColumnName & ", ")
                            sValueClause += " ?, "
                            ' String values go through GetCPValue before binding.
                            If oCPStructure.CPDataType = DbType.String Then
                                oArrayList.Add(New CPDBParameter("@" & oCPStructure.CPColumnName, oCPStructure.CPDataType, GetCPValue(oCPStructure.CPColumnName, oCPStructure.CPValue)))
                            Else
                                ' A non-string PPActivityCompletionDate is bound as DateTime when
                                ' it parses as a date, and as DBNull otherwise.
                                If (oCPStructure.CPColumnName.ToUpper() = "PPACTIVITYCOMPLETIONDATE") Then
                                    If (IsDate(oCPStructure.CPValue) AndAlso oCPStructure.CPValue <> Nothing) Then
                                        oArrayList.Add(New CPDBParameter("@" & oCPStructure.CPColumnName, DbType.DateTime, CType(oCPStructure.CPValue, Date)))
                                    Else
                                        oArrayList.Add(New CPDBParameter("@" & oCPStructure.CPColumnName, DbType.DateTime, DBNull.Value))
                                    End If
                                Else
                                    oArrayList.Add(New CPDBParameter("@" & oCPStructure.CPColumnName, oCPStructure.CPDataType, oCPStructure.CPValue))
                                End If

                            End If
                        End If
                    End While
                    ' With entries Name and Duration this gives "INSERT INTO Tasks (Name,
                    ' Duration,  CreatedOn, UpdatedOn, TaskId)  VALUES (  ?,  ?, GetDate(),
                    ' GetDate(),?)"; each column's trailing comma is absorbed by the fixed tail.
                    sbInsertClause.Append(" CreatedOn, UpdatedOn, TaskId) ")
                    sValueClause += "GetDate(), GetDate(),?)"

                    sSql = sbInsertClause.ToString()
                    sSql += sValueClause

                    'This should replace the Fillparameter function for all business services
                    oArrayList.Add(New CPDBParameter("@PTaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))

                    ' The task id parameter was added last, matching the final placeholder; a
                    ' malformed sTaskId throws at the Guid conversion before anything executes.
                    oDbAccess.ExecuteWithTran(sSql, oArrayList, CommandType.Text, 0)
                    sbInsertClause = Nothing
                    oObj = Nothing

                    'Update the WBS tables.
                    InsertWBS(sTaskId, oDbAccess)
                    ' InsertWBS runs first, then the engagement products are linked with CreatedBy
                    ' as their creator.
                    UpdateEngagementProducts(sTaskId.ToUpper(), oDbAccess, Me.CreatedBy)

                End If
            Catch ex As Exception
                Throw New Exception("Albezo.Task.Add -> " & ex.Message)
            Finally
                If oArrayList IsNot Nothing Then
                    oArrayList.Clear()
                    oArrayList = Nothing
                End If
            End Try

            ' The statement is built only from the hashtable; sTaskId is never validated here.
            Return 1
        End Function

        ''' <summary>
        '''  Updates the task
        ''' </summary>
        ''' <param name="sTaskId"> Task Id</param>
        ''' <param name="oDbAccess">Database connection instance.</param>
        Private Function Update(sTaskId As String, ByRef oDbAccess As DBAccess) As Long

            ' Builds an UPDATE from every oHashTable entry, with no IfIgnore filtering unlike Add,
            ' runs it on the caller's DBAccess and then resyncs engagement products with
            ' UpdatedBy.
            Dim oArrayList As New ArrayList
            Dim sSql As String = String.Empty
            Dim sWhere As String = String.Empty
            Dim i As Short
            ' An invalid task id returns 1 without running any statement.
            If CPUtilities.ValidateGuidList(sTaskId) = False Then
                Return 1
            End If

            Try

                ' An empty hashtable updates nothing, including UpdatedOn and the engagement
                ' products.
                If oHashTable.Count > 0 Then
                    oCPStructure = New Task.CPStructure
                    ' UPDLOCK holds update locks on the matched rows for the life of the caller's
                    ' transaction.
                    sSql = "UPDATE Tasks WITH (UPDLOCK) "

                    Dim oObj As Object
                    Dim ienum As IDictionaryEnumerator = oHashTable.GetEnumerator()

                    While (ienum.MoveNext())
                        oObj = ienum.Current
                        oCPStructure = CType(oObj.value, CPStructure)
                        ' The counter i marks the first entry, which receives the SET keyword.
                        If i = 0 Then
                            sSql = sSql & " SET " & oCPStructure.Cpcolumnname & "=? "
                        Else
                            sSql = sSql & oCPStructure.Cpcolumnname & "=? "
                        End If

                        ' Commas go between entries only; with entries A and B the text becomes
                        ' "UPDATE Tasks WITH (UPDLOCK)  SET A=? ,B=?  ,UpdatedOn=GetDate() WHERE
                        ' TaskId= ?".
                        If (i < oHashTable.Count - 1) Then
                            sSql = sSql & ","
                        End If
                        If oCPStructure.CPDataType = DbType.String Then
                            ' BaselineStart and BaselineFinish typed as strings are bound as
                            ' DateTime when they parse as dates, and otherwise pass through
                            ' GetCPValue like any other string.
                            If (oCPStructure.CPColumnName.ToUpper() = "BASELINESTART" Or oCPStructure.CPColumnName.ToUpper() = "BASELINEFINISH") Then
                                If IsDate(oCPStructure.CPValue) Then
                                    oArrayList.Add(New CPDBParameter("@" & oCPStructure.CPColumnName, DbType.DateTime, CType(oCPStructure.CPValue, Date)))
                                Else
                                    oArrayList.Add(New CPDBParameter("@" & oCPStructure.Cpcolumnname, oCPStructure.Cpdatatype, GetCPValue(oCPStructure.Cpcolumnname, oCPStructure.CPValue)))
                                End If
                            Else
                                oArrayList.Add(New CPDBParameter("@" & oCPStructure.Cpcolumnname, oCPStructure.Cpdatatype, GetCPValue(oCPStructure.Cpcolumnname, oCPStructure.CPValue)))
                            End If
                        Else
                            ' Same completion-date handling as in Add: a parsable date is bound as
                            ' DateTime, anything else as DBNull.
                            If (oCPStructure.CPColumnName.ToUpper() = "PPACTIVITYCOMPLETIONDATE") Then
                                If (IsDate(oCPStructure.CPValue) AndAlso oCPStructure.CPValue <> Nothing) Then
                                    oArrayList.Add(New CPDBParameter("@" & oCPStructure.CPColumnName, DbType.DateTime, CType(oCPStructure.CPValue, Date)))
                                Else
                                    oArrayList.Add(New CPDBParameter("@" & oCPStructure.CPColumnName, DbType.DateTime, DBNull.Value))
                                End If
                            Else
                                oArrayList.Add(New CPDBParameter("@" & oCPStructure.Cpcolumnname, oCPStructure.Cpdatatype, oCPStructure.CPValue))
                            End If

                        End If
                        ' i is a Short, which limits how many entries the counter can track.
                        i += CType(1, Int16)
                    End While
                    sSql &= " ,UpdatedOn=GetDate() WHERE TaskId= ?"
                    ' The task id is bound as a string here, not as a Guid as in Add, and it fills
                    ' the last placeholder of the WHERE clause.
                    oArrayList.Add(New CPDBParameter("@PTaskId", DbType.String, sTaskId))

                    oDbAccess.ExecuteWithTran(sSql, oArrayList, CommandType.Text, 0)
                    ' Runs after the UPDATE on the same DBAccess; the WBS tables are not touched
                    ' on update.
                    UpdateEngagementProducts(sTaskId, oDbAccess, Me.UpdatedBy)
                End If
            Catch ex As Exception
                Throw New Exception("Albezo.Task.Update -> " & ex.Message)
            Finally
                If oArrayList IsNot Nothing Then
                    oArrayList.Clear()
                    oArrayList = Nothing
                End If
            End Try

            Return 1
        End Function

#Region "Engagement Products"

        ''' <summary>
        ''' Makes the TaskEngagementProduct rows for a task match the EngagementProducts list: rows
        ''' whose product is not listed are deleted, and listed products that are missing are
        ''' inserted. For example, existing rows A and B with list B and C delete A, skip B and
        ''' insert C.
        ''' </summary>
        Private Function UpdateEngagementProducts(sTaskId As String, ByRef oDbAccess As DBAccess, sCreatedBy As String) As Long

            Dim oArrayList As New ArrayList
            Dim sSql As New System.Text.StringBuilder
            ' An invalid task id returns 1 without changing any rows.
            If Not CPUtilities.ValidateGuidList(sTaskId) Then
                Return 1
            End If

            Try

                'Delete unused rows.
                sSql.Append("DELETE ")
                sSql.Append("FROM   TaskEngagementProduct ")
                sSql.Append("WHERE  TaskId = ? ")

                ' With an empty list there is no NOT IN clause, so every link for the task is
                ' deleted.
                If EngagementProducts.Count > 0 Then
                    sSql.Append(" AND EngagementProductId NOT IN ( ")

                    For index As Short = 0 To EngagementProducts.Count - 1
                        If index = 0 Then
                            sSql.Append(" ? ")
                        Else
                            sSql.Append(" ,?")
                        End If
                    Next
                    sSql.Append(" ) ")
                End If

                ' The task id must be the first parameter because its placeholder comes before the
                ' NOT IN list; the product ids follow in list order.
                oArrayList.Add(New CPDBParameter("@TaskId", DbType.String, sTaskId))

                For n As Short = 0 To EngagementProducts.Count - 1
                    oArrayList.Add(New CPDBParameter("@EngagementProductId" & n.ToString, DbType.Guid, EngagementProducts(n).EngagementProductId))
                Next

                ' The delete and each following insert are separate ExecuteWithTran calls on the
                ' caller's DBAccess.
                oDbAccess.ExecuteWithTran(sSql.ToString, oArrayList, CommandType.Text, 0)

                ' The parameter list and builder are reused for the inserts, so both must be
                ' emptied first.
                oArrayList.Clear()
                sSql.Clear()

                'Insert new rows.
                For index As Short = 0 To EngagementProducts.Count - 1

                    ' IF NOT EXISTS makes each insert skip pairs that already exist, so products
                    ' kept by the delete, or listed twice, are not inserted again.
                    sSql.Append("IF NOT EXISTS (SELECT 1 " & vbCrLf)
                    sSql.Append("               FROM   TaskEngagementProduct " & vbCrLf)
                    sSql.Append("               WHERE  TaskId = ?  " & vbCrLf)
                    sSql.Append("                      AND EngagementProductId = ? )" & vbCrLf)
                    sSql.Append("  BEGIN " & vbCrLf)
                    sSql.Append("    INSERT INTO TaskEngagementProduct " & vbCrLf)
                    sSql.Append("               (TaskId,  " & vbCrLf)
                    sSql.Append("                EngagementProductId,   " & vbCrLf)
                    sSql.Append("                CreatedOn, " & vbCrLf)
                    sSql.Append("                CreatedBy)  " & vbCrLf)
                    sSql.Append("    VALUES     (?,  " & vbCrLf)
                    sSql.Append("                ?,   " & vbCrLf)
                    sSql.Append("                GetDate(),  " & vbCrLf)
                    sSql.Append("                ?)  " & vbCrLf)
                    sSql.Append("  END  " & vbCrLf)

                    ' Five positional parameters fill the five placeholders in order: task and
                    ' product for the EXISTS check, then task, product and creator for the INSERT;
                    ' the names are only labels.
                    oArrayList.Add(New CPDBParameter("@TaskId1", DbType.String, sTaskId))
                    oArrayList.Add(New CPDBParameter("@EngagementProductId1", DbType.Guid, EngagementProducts(index).EngagementProductId))
                    oArrayList.Add(New CPDBParameter("@TaskId2", DbType.String, sTaskId))
                    oArrayList.Add(New CPDBParameter("@EngagementProductId2", DbType.Guid, EngagementProducts(index).EngagementProductId))
                    oArrayList.Add(New CPDBParameter("@CreatedBy", DbType.String, sCreatedBy))

                    oDbAccess.ExecuteWithTran(sSql.ToString, oArrayList, CommandType.Text, 0)
                    ' Clearing after each product keeps the next statement from carrying leftover
                    ' parameters or SQL.
                    oArrayList.Clear()
                    sSql.Clear()
                Next

            Catch ex As Exception
                Throw New Exception("Albezo.Task.UpdateEngagementProducts -> " & ex.Message)
            Finally
                If oArrayList IsNot Nothing Then
                    oArrayList.Clear()
                    oArrayList = Nothing
                End If
            End Try

            ' Exceptions are wrapped with this method's name, and the caller's own Catch in Add or
            ' Update wraps them again.
            Return 1
        End Function

#End Region

    End Class

End Namespace
