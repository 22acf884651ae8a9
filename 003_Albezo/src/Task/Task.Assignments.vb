' Data-access methods for the partial Task class that read and change task assignments and related
' engagement, project and resource data. Every method follows the same path: it checks its id
' arguments and returns a default value early if they fail, opens a DBAccess, adds CPDBParameter
' objects in the same order as the ? placeholders or stored procedure arguments, and runs one or
' more statements. The methods share only the class's connection string, provider, command timeout
' and UpdatedBy members, so no call order is required between them. Any failure is rethrown as a
' new Exception whose message starts with "Albezo.Task.<method> ->", and the DBAccess is released
' in Finally either way.
Imports System
Imports System.Data
Imports Albezo.BusinessServices
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.DataAccess
Namespace Task

Partial Public Class Task

#Region "Variables"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns the DefaultBillingRole of a non-deleted engagement, upper-cased. It returns an empty
    ''' string when the id fails validation or no row matches. A NULL column also gives an empty
    ''' string, because DBNull.ToString returns String.Empty.
    ''' </summary>
    Public Function GetDefaultBillingRole(ByVal sEngagementId As String) As String
        Dim oDBAccess As DBAccess = Nothing

        Dim alParameters As New ArrayList
        Dim sSql As String = String.Empty
        Dim oReader As IDataReader = Nothing
        Dim sDefaultBillRole As String = String.Empty

        ' to test is sEngagementId is empty... might throw exception if not test?
        If Not CPUtilities.ValidateGuidList(sEngagementId) Then Return sDefaultBillRole

        Try
            ' Uses the class's own connection string and provider only when the string is longer
            ' than one character. For a zero- or one-character string, the parameterless DBAccess
            ' constructor is used. Every method in this class repeats this choice.
            If msConnectionString.Length > 1 Then
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess()
            End If

            sSql = "SELECT DefaultBillingRole FROM Engagement  WITH (NOLOCK) WHERE Deleted = 0 AND EngagementId = ? "
            ' The Guid constructor accepts either letter case, so ToUpper does not change the
            ' value. A malformed id throws FormatException, which the Catch below wraps.
            alParameters.Add(New CPDBParameter("@EngagementId", DbType.Guid, New System.Guid(sEngagementId.ToUpper)))

            ' With CommandBehavior.CloseConnection, closing the reader also closes its connection,
            ' which is why Finally closes the reader before releasing oDBAccess.
            oReader = oDBAccess.ExecuteReader(sSql, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

            ' Only the first row is read. If there is no row, sDefaultBillRole stays empty.
            If oReader.Read() Then
                sDefaultBillRole = oReader.GetValue(0).ToString.ToUpper
            End If

        Catch ex As Exception
            Throw New Exception("Albezo.Task.GetDefaultBillingRole -> " & ex.Message)
        Finally
            ' The IsClosed check prevents a second Close on a reader that is already closed, and
            ' Dispose then runs in either case.
            If Not oReader Is Nothing Then
                If Not oReader.IsClosed Then
                    oReader.Close()
                End If
                oReader.Dispose()
                oReader = Nothing
            End If
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return sDefaultBillRole
    End Function

    ' Task Workbench Enhancement - 20140410
    Public Function CompleteTask(ByVal sProjectId As String, ByVal sTaskId As String, ByVal sResId As String, ByVal sUpdatedBy As String, ByVal iManualComplete As Integer, Optional ByVal bResetForecastDates As Boolean = False) As Long
        ' Completes a task through the CompleteTasks stored procedure. It returns 1 both when the
        ' input fails validation and when it succeeds, so callers learn of a failure only through
        ' the exception.
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim sSQL As String = String.Empty
        Dim sSQLUpdatePercentComp As String = String.Empty
        ' Task, project and updater ids are required. Because Or (not OrElse) is used, all three
        ' checks run even when the first one fails.
        If (Not CPUtilities.ValidateGuidList(sTaskId)) Or (Not CPUtilities.ValidateGuidList(sProjectId)) Or (Not CPUtilities.ValidateGuidList(sUpdatedBy)) Then Return 1
        ' The resource id is optional and is validated only when it is given. For example, sResId
        ' = "" passes here and is sent as DBNull below.
        If sResId <> "" Then
            If Not CPUtilities.ValidateGuidList(sResId) Then Return 1
        End If

        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess()
            End If

            ' Update TaskAssignment
            alParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New System.Guid(sProjectId.ToUpper)))
            alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New System.Guid(sTaskId.ToUpper)))
            If sResId <> "" Then
                alParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New System.Guid(sResId.ToUpper)))
            Else
                ' The parameter is always added, with DBNull when there is no resource, so the
                ' procedure receives @ResourceId on every call.
                alParameters.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, DBNull.Value)) ' Required for SQL.
            End If
            alParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, New System.Guid(sUpdatedBy.ToUpper)))
            alParameters.Add(New CPDBParameter("@ManualComplete", DbType.Int32, iManualComplete))
            ' @ResetForecastDates is sent only when iManualComplete is -2. For any other value,
            ' five parameters are sent and bResetForecastDates is ignored.
            If iManualComplete = -2 Then
                alParameters.Add(New CPDBParameter("@ResetForecastDates", DbType.Boolean, bResetForecastDates))
            End If
            oDBAccess.ExecuteNonQuery("CompleteTasks", alParameters, CommandType.StoredProcedure, miCommandTimeout)
        Catch ex As Exception
            Throw New Exception("Albezo.Task.CompleteTask -> " & ex.Message)
        Finally
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return 1
    End Function

    ' Task Workbench Enhancement - 20140422
    Public Function OverrideTaskAssignments(ByVal sTaskId As String, Optional ByVal bDefFunction As Boolean = False, Optional ByVal bDefAllowTALoc As Boolean = False, Optional ByVal bDefAllowTACode As Boolean = False) As Long
        ' Copies task-level settings down to the task's assignments, with one UPDATE for each flag
        ' that is True. The three flags are independent, so any combination, including none, is
        ' valid. It always returns 1 unless an exception is thrown.
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As ArrayList = Nothing
        Dim sSql As String = String.Empty
        Dim sSQLUpdatePercentComp As String = String.Empty
        If (Not CPUtilities.ValidateGuidList(sTaskId)) Then Return 1

        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess()
            End If

            ' Override Function query.
            If bDefFunction = True Then
                ' Wrapping both sides in isnull with NULLID makes two NULL FunctionIds compare as
                ' equal, while NULL against a set value compares as different. Only assignments
                ' whose FunctionId actually differs from the task's get the new value and a new
                ' UpdatedOn and UpdatedBy.
                sSql = "Update TaskAssignment SET Functionid=t.Functionid,UpdatedOn=GetDate(),UpdatedBy=?  " & _
                  " FROM Tasks t  WITH (NOLOCK), TaskAssignment ta  WITH (NOLOCK) " & _
                  " WHERE t.Taskid=ta.Taskid AND ta.Deleted=0 AND ta.Taskid= ? AND isnull(ta.Functionid,'" & NULLID & "')<>isnull(t.Functionid,'" & NULLID & "') "
                ' Each statement gets its own parameter list because the parameter sets differ:
                ' this one needs UpdatedBy and TaskId, and the next two need only TaskId.
                alParameters = New ArrayList
                ' UpdatedBy here is the class member, not a method argument. It must hold a valid
                ' Guid string, or the Guid constructor throws and the error is wrapped below.
                alParameters.Add(New CPDBParameter("@UpdatedBy", System.Data.DbType.Guid, New System.Guid(UpdatedBy.ToUpper)))
                alParameters.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New System.Guid(sTaskId.ToUpper)))
                oDBAccess.ExecuteNonQuery(sSql, alParameters, System.Data.CommandType.Text, miCommandTimeout)
                alParameters.Clear()
            End If

            ' Override AllowTALocOverride query. 
            If bDefAllowTALoc = True Then
                ' Updates the work-defaults rows joined through TaskAssignmentId. A plain <>
                ' comparison is used, so a row where either side is NULL is not matched in SQL.
                sSql = "Update TaskAssignmentWorkDefaults SET AllowTALocOverride=t.AllowTALocOverride " & _
                  " FROM TaskAssignmentWorkDefaults taw  WITH (NOLOCK), TaskAssignment ta  WITH (NOLOCK), Tasks t  WITH (NOLOCK) " & _
                  " WHERE ta.TaskAssignmentid = taw.TaskAssignmentid and t.TaskId=ta.TaskId AND ta.Taskid= ?  AND taw.AllowTALocOverride<>t.AllowTALocOverride "
                alParameters = New ArrayList
                alParameters.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New System.Guid(sTaskId.ToUpper)))
                oDBAccess.ExecuteNonQuery(sSql, alParameters, System.Data.CommandType.Text, miCommandTimeout)
                alParameters.Clear()
            End If

            ' Override AllowTACode query. 
            If bDefAllowTACode = True Then
                sSql = "Update TaskAssignmentWorkDefaults SET  AllowTAWorkCodeOverride=t.AllowTAWorkCodeOverride " & _
                " FROM TaskAssignmentWorkDefaults taw, TaskAssignment ta, Tasks t " & _
                " WHERE ta.TaskAssignmentid = taw.TaskAssignmentid and t.TaskId=ta.TaskId AND ta.Taskid= ?  AND taw.AllowTAWorkCodeOverride<>t.AllowTAWorkCodeOverride "
                alParameters = New ArrayList
                alParameters.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New System.Guid(sTaskId.ToUpper)))
                oDBAccess.ExecuteNonQuery(sSql, alParameters, System.Data.CommandType.Text, miCommandTimeout)
                alParameters.Clear()
            End If

        Catch ex As Exception
            Throw New Exception("Albezo.Task.OverrideTaskAssignments -> " & ex.Message)
        Finally
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return 1
    End Function

    ' Task Workbench Enhancement - 20140422
    Public Function LockUnlockTaskAssigns(ByVal sTaskId As String, ByVal sLockUnlock As String) As Long
        ' Sets Locked on all non-deleted assignments of the task. It returns 1 whatever happens,
        ' unless an exception is thrown.
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim sSql As String = String.Empty
        Dim sSQLUpdatePercentComp As String = String.Empty
        If (Not CPUtilities.ValidateGuidList(sTaskId)) Then Return 1

        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess()
            End If

            ' Lock Assignments query.
            If sLockUnlock = "1" Then
                ' A value of "1" locks and "2" unlocks, and both record the current UpdatedBy
                ' member and time.
                sSql = "Update TaskAssignment SET Locked=1,UpdatedOn=GetDate(),UpdatedBy=?  " & _
                  " FROM TaskAssignment WHERE Deleted=0 AND Taskid= ? "
            ElseIf sLockUnlock = "2" Then
                sSql = "Update TaskAssignment SET Locked=0,UpdatedOn=GetDate(),UpdatedBy=?  " & _
                  " FROM TaskAssignment WHERE Deleted=0 AND Taskid= ? "
            End If
            ' Any value of sLockUnlock other than "1" or "2" leaves sSql empty, so nothing runs
            ' and the method still returns 1.
            If sSql <> String.Empty Then
                alParameters.Add(New CPDBParameter("@UpdatedBy", System.Data.DbType.Guid, New System.Guid(UpdatedBy.ToUpper)))
                alParameters.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New System.Guid(sTaskId.ToUpper)))
                oDBAccess.ExecuteNonQuery(sSql, alParameters, System.Data.CommandType.Text, miCommandTimeout)
            End If

        Catch ex As Exception
            Throw New Exception("Albezo.Task.LockUnlockTaskAssigns -> " & ex.Message)
        Finally
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return 1
    End Function

    ' Resource Management Enhancement - 20140502
    ' Task Workbench Enhancement - 20140608 - new name in revision (for consistency with ColumnsDisplay procedure).
    Public Function DisplayUDF(ByVal sResourceId As String) As Boolean       ' CR11630: changing return type from Integer to Boolean
        ' Asks the CheckUDFDisplay stored procedure whether user-defined fields for the "Task"
        ' entity should be shown for this resource. A nonzero return value gives True.
        Dim iReturnVal As Long
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim hshOutputFromSP As Hashtable = Nothing
        If Not CPUtilities.ValidateGuidList(sResourceId) Then Return False  ' CR11630: exit function if User ResourceId is invalid guid
        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess()
            End If
            'Changing CheckUDFDisplay to return 1 if at least one UDF for Task was found
            alParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New System.Guid(sResourceId)))
            alParameters.Add(New CPDBParameter("@Entity", DbType.String, "Task"))
            ' The value 0 is only a placeholder for a ReturnValue parameter. The procedure's
            ' result comes back in the hashtable under the key "@ReturnVal".
            alParameters.Add(New CPDBParameter("@ReturnVal", DbType.Int16, 0, ParameterDirection.ReturnValue))
            hshOutputFromSP = oDBAccess.ExecuteSPWithOutputValue("CheckUDFDisplay", alParameters, CommandType.StoredProcedure, miCommandTimeout)
            ' If no hashtable is returned, iReturnVal keeps its default of 0 and the method
            ' returns False.
            If Not hshOutputFromSP Is Nothing Then
                iReturnVal = CInt(hshOutputFromSP("@ReturnVal"))
            End If
        Catch ex As Exception
            Throw New Exception("Albezo.Task.DisplayUDF -> " & ex.Message)
        Finally
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        If iReturnVal = 0 Then      ' CR11630: if return value is 0 return false indicating there is no UDF to display for tasks
            Return False
        Else
            Return True
        End If
    End Function

    ' Resource Management Enhancement - 20140502
    Public Function IsProjectLocked(ByVal sProjectId As String, ByVal sResourceId As String) As String
        ' Returns the name of the resource that created a project-level RecordLock on this
        ' project, excluding the caller's own lock. An empty result means there is no lock or only
        ' the caller's own lock.
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim sSql As String = String.Empty
        Dim oReader As IDataReader = Nothing
        Dim sLockerOfProject As String = String.Empty
        ' sProjectId is only checked for being non-empty. A value that is not a Guid fails in the
        ' Guid constructor inside Try and surfaces as a wrapped exception.
        If Len(sProjectId) = 0 Or (Not CPUtilities.ValidateGuidList(sResourceId)) Then Return ""  ' CR11630: exit function if ProjectId or User ResourceId is invalid guid
        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess()
            End If
            'Checking if Project is locked
            sSql = "SELECT R.Name FROM RecordLock RL  WITH (NOLOCK) JOIN Resources R  WITH (NOLOCK) ON RL.CreatedBy = R.Resourceid WHERE UPPER(RecordType)= 'PRJ' AND RL.RecordId = ? AND R.Resourceid<>?"
            alParameters.Add(New CPDBParameter("@RecordId", DbType.Guid, New System.Guid(sProjectId.ToUpper)))
            alParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New System.Guid(sResourceId.ToUpper)))
            oReader = oDBAccess.ExecuteReader(sSql, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            If oReader.Read() Then
                sLockerOfProject = oReader.GetString(0)
            Else
                sLockerOfProject = ""
            End If

        Catch ex As Exception
            Throw New Exception("Albezo.Task.IsProjectLocked -> " & ex.Message)
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return sLockerOfProject
    End Function

    ' Resource Management Enhancement - 20140502
    Public Function IsTaskSavable(ByVal sResourceId As String, ByVal sProjectId As String, Optional ByVal sTaskId As String = "", Optional ByVal bLevel As Boolean = False) As String
        ' Runs the IsTaskSavable stored procedure and returns its scalar result as a string. Only
        ' emptiness of the resource and project ids is checked before the call, so a malformed id
        ' throws inside Try.
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim sReturnVal As String = String.Empty
        If sResourceId = "" Or sProjectId = "" Then Return sReturnVal
        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess()
            End If
            'Checking if Task can be saved
            alParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New System.Guid(sResourceId)))
            alParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New System.Guid(sProjectId)))
            ' An empty task id is sent as DBNull, so the procedure is called without a specific
            ' task.
            If sTaskId = "" Then
                alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, DBNull.Value))
            Else
                alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New System.Guid(sTaskId)))
            End If
            alParameters.Add(New CPDBParameter("@Level", DbType.Boolean, bLevel))
            sReturnVal = CStr(oDBAccess.ExecuteScalar("IsTaskSavable", alParameters, CommandType.StoredProcedure, miCommandTimeout))


        Catch ex As Exception
            Throw New Exception("Albezo.Task.IsTaskSavable -> " & ex.Message)
        Finally
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return sReturnVal
    End Function

    ' Resource Management Enhancement - 10070701
    Public Function GetNumberOfWorkingDays(ByVal sResourceId As String, ByVal dtPlannedStart As Date, ByVal dtPlannedFinish As Date) As Integer
        ' Counts working days between the two dates for a resource through the GetNumberOfWorkDay
        ' stored procedure, with weekends excluded. It returns 0 for an invalid resource id or
        ' when no output is returned.
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim hshOutputFromSP As Hashtable = Nothing
        Dim iNumOfWorkingDays As Integer
        If Not CPUtilities.ValidateGuidList(sResourceId) Then Return 0
        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess()
            End If
            'Getting number of Working days for Task
            alParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New System.Guid(sResourceId)))
            alParameters.Add(New CPDBParameter("@DStart", DbType.DateTime, dtPlannedStart))
            alParameters.Add(New CPDBParameter("@DEnd", DbType.DateTime, dtPlannedFinish))
            alParameters.Add(New CPDBParameter("@bIncludeWeekends", DbType.Boolean, False))
            alParameters.Add(New CPDBParameter("@NumOfWorkDay", DbType.Int64, 0, ParameterDirection.Output))
            hshOutputFromSP = oDBAccess.ExecuteSPWithOutputValue("GetNumberOfWorkDay", alParameters, CommandType.StoredProcedure, miCommandTimeout)
            If Not hshOutputFromSP Is Nothing Then
                ' The Int64 output is converted to Integer. A value beyond the Integer range
                ' throws OverflowException, which the Catch wraps. For example, an output of 5
                ' returns 5.
                iNumOfWorkingDays = CInt(CLng(hshOutputFromSP("@NumOfWorkDay")))
            End If
        Catch ex As Exception
            Throw New Exception("Albezo.Task.GetNumberOfWorkingDays -> " & ex.Message)
        Finally
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return iNumOfWorkingDays
    End Function

    ' Resource Management Enhancement - 10070701
    Public Function AllowTaskDatesChange(ByVal sResourceId As String, ByVal sProjectId As String, ByVal sTaskId As String, ByVal dtPlannedStart As Date, ByVal dtPlannedFinish As Date) As Integer
        ' Runs the CheckTaskChanges stored procedure to decide whether moving the task to the new
        ' planned dates may be saved, and returns its @AllowToSave output. It returns 0 without
        ' any database call for invalid ids.
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim hshOutputFromSP As Hashtable = Nothing
        Dim iAllowToSave As Integer = 0
        ' Not binds more tightly than Or in VB, so this returns when either id fails validation.
        If Not CPUtilities.ValidateGuidList(sResourceId) Or Not CPUtilities.ValidateGuidList(sTaskId) Then Return iAllowToSave
        ' When the task id, as returned by GetCPGuid, equals NULLID, the method returns 0 and
        ' makes no database call.
        If DBAccess.GetCPGuid(sTaskId) = NULLID Then Return iAllowToSave    ' we are adding new task - do nothing

        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess()
            End If
            'Getting is task is allowed to save (CheckTaskChanges SP)
            alParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New System.Guid(sProjectId)))
            alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New System.Guid(sTaskId)))
            alParameters.Add(New CPDBParameter("@NewPlannedStart", DbType.DateTime, dtPlannedStart))
            alParameters.Add(New CPDBParameter("@NewPlannedFinish", DbType.DateTime, dtPlannedFinish))
            ' The integer 1 is passed as the Boolean @OnlySuccessors argument, that is, True.
            alParameters.Add(New CPDBParameter("@OnlySuccessors", DbType.Boolean, 1))
            alParameters.Add(New CPDBParameter("@AllowToSave", DbType.Int16, 0, ParameterDirection.Output))
            hshOutputFromSP = oDBAccess.ExecuteSPWithOutputValue("CheckTaskChanges", alParameters, CommandType.StoredProcedure, miCommandTimeout)
            If Not hshOutputFromSP Is Nothing Then
                iAllowToSave = CInt(hshOutputFromSP("@AllowToSave"))
            End If
        Catch ex As Exception
            Throw New Exception("Albezo.Task.AllowTaskDatesChange -> " & ex.Message)
        Finally
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return iAllowToSave
    End Function

    ' Resource Management Enhancement - 20140227
    ' Resource Management Enhancement - 20140403 Added 'Only except with PlannedDays greater than 0'
    ' Resource Management Enhancement - 20140701 NO SAVE
    Public Function GetAssignmentsCount(ByVal sTaskId As String, ByRef nNumberOfAssign As Integer, ByRef nNumberOfProvedAssign As Integer, ByRef nSumOfProvedHours As Double, ByVal sResourceId As String) As Long
        ' Fills three ByRef results from two queries: all non-deleted assignments of the task,
        ' then those with a real resource together with the sum of their planned amounts. The
        ' return value is always 1. An empty task id returns 1 at once and leaves the ByRef
        ' arguments unchanged.
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As ArrayList = Nothing
        Dim sSql As String = String.Empty
        Dim oReader As IDataReader = Nothing
        ' CPM-8465 (SA-439 - Autobot)
        Dim sUnitType As String = String.Empty
        ' CPM-8465 - End
        If Len(sTaskId) = 0 Then Return 1

        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess()
            End If

            ' CPM-8465 (SA-439 - Autobot)
            '**** Get Current User Unit Type Working Days / Full Time Equivalent / Working Hours
            sUnitType = Albezo.BusinessServices.[Shared].PlanningInDays.UserUnitType(New Guid(sResourceId), "PRJ")
            ' CPM-8465 - End

            ' Task Workbench Enhancement - 20140227
            ' Get all Assignments.
            sSql = "SELECT count(1) AssignCount FROM Taskassignment  WITH (NOLOCK) " & _
             " WHERE TaskID = ? AND Deleted = 0 group by TaskID "
            alParameters = New ArrayList
            alParameters.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New System.Guid(sTaskId.ToUpper)))
            oReader = oDBAccess.ExecuteReader(sSql, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

            If oReader.Read() Then
                ' Resource Management Enhancement - start ---
                nNumberOfAssign = oReader.GetInt32(0)
            Else
                nNumberOfAssign = 0
            End If
            ' Resource Management Enhancement - end ---

            If Not oReader Is Nothing Then
                If Not oReader.IsClosed Then
                    oReader.Close()
                End If
                oReader.Dispose()
            End If
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
            End If

            '-- Get Number of Assignments and sum of proved Hours
            ' CPM-8465 (SA-439 - Autobot)
            Select Case sUnitType
                ' Choosing the column: "D" sums PlannedDays, "F" sums PlannedFTE, and any other
                ' value, including empty, sums PlannedHours. All three queries use the alias
                ' SumPlannedHours, so index 1 is read the same way below.
                Case "D"
                    sSql = "SELECT count(1) AssignCount,sum(isnull(PlannedDays,0)) SumPlannedHours FROM Taskassignment  WITH (NOLOCK) " &
                            " WHERE TaskID = ? AND Deleted = 0 and ResourceId<>'" & NULLID & "' group by TaskID "
                Case "F"
                    sSql = "SELECT count(1) AssignCount,sum(isnull(PlannedFTE,0)) SumPlannedHours FROM Taskassignment  WITH (NOLOCK) " &
                            " WHERE TaskID = ? AND Deleted = 0 and ResourceId<>'" & NULLID & "' group by TaskID "
                Case Else
                    sSql = "SELECT count(1) AssignCount,sum(isnull(PlannedHours,0)) SumPlannedHours FROM Taskassignment  WITH (NOLOCK) " &
                            " WHERE TaskID = ? AND Deleted = 0 and ResourceId<>'" & NULLID & "' group by TaskID "
            End Select
            ' CPM-8465 - End

            alParameters = New ArrayList
            alParameters.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New System.Guid(sTaskId.ToUpper)))
            oReader = oDBAccess.ExecuteReader(sSql, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            If oReader.Read() Then
                nNumberOfProvedAssign = oReader.GetInt32(0)
                ' The sum is read as Decimal and widened to Double for the ByRef argument.
                nSumOfProvedHours = oReader.GetDecimal(1)
            Else
                nNumberOfProvedAssign = 0
                nSumOfProvedHours = 0
            End If

        Catch ex As Exception
            Throw New Exception("Albezo.Task.GetAssignmentsCount -> " & ex.Message)
        Finally
            If Not oReader Is Nothing Then
                If Not oReader.IsClosed Then
                    oReader.Close()
                End If
                oReader.Dispose()
                oReader = Nothing
            End If
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return 1
    End Function

    '(CR11630) start
    'populating DB layer workbench grid
    Public Function PopulateFuncBillRoleList(ByVal sBillingOfficeId As String) As DataSet

        ' Returns a DataSet that pairs each non-deleted function with its non-deleted billing role
        ' for one billing office, sorted by function name. The query runs through the class's
        ' ExecuteToDataset helper rather than a local DBAccess.
        Dim alParameters As ArrayList = Nothing
        Dim sSqlSelect As String = String.Empty
        Dim dsFuncBillRoleList As New DataSet

        Try


            sSqlSelect = "Select isnull(f.FunctionId,''), " &
                "f.Name, " &
                "isnull(b.BillingRoleId,'') " &
                "from FunctionDescription f  WITH (NOLOCK), " &
                " BillingRole b  WITH (NOLOCK) " &
                "where  f.Functionid=b.Functionid " &
                "and f.Deleted=0 " &
                " and b.BillingOfficeId=? " &
                " and b.Deleted=0 order by f.Name "

            alParameters = New ArrayList
            ' The billing office id is not validated first. An empty or malformed value throws
            ' FormatException here, which the Catch wraps.
            alParameters.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, New System.Guid(sBillingOfficeId.ToUpper), ParameterDirection.Input))
            ExecuteToDataset(sSqlSelect, alParameters, dsFuncBillRoleList, "")
        Catch ex As Exception
            Throw New Exception("Albezo.Task.PopulateFuncBillRoleList -> " & ex.Message)
        Finally
            ' The parameter list is cleared in Finally whether or not the query succeeded.
            If Not alParameters Is Nothing Then
                alParameters.Clear()
                alParameters = Nothing
            End If
        End Try
        Return dsFuncBillRoleList

    End Function

    ''' <summary>
    ''' Returns the integer from the scalar function F_CheckSumTaskAssignee for a resource and task,
    ''' with 0 as its third argument. It returns 0 when either id fails validation or no row is
    ''' read.
    ''' </summary>
    Public Function GetSumTaskAssignee(sResourceId As String, sTaskId As String) As Integer
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim iReturnVal As Integer = 0
        Dim sSql As String = String.Empty
        Dim oReader As IDataReader = Nothing
        If Not CPUtilities.ValidateGuidList(sResourceId) Or Not CPUtilities.ValidateGuidList(sTaskId) Then Return iReturnVal

        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess()
            End If

            ' The SQL text depends on the "Provider" application setting, not the msProvider
            ' field. For "OleDB", FROM DUAL is appended to the scalar select, while for
            ' "SqlClient" a plain SELECT is used.
            If System.Configuration.ConfigurationManager.AppSettings("Provider") = "SqlClient" Then
                sSql = "SELECT [dbo].[F_CheckSumTaskAssignee](?,?,0)"
            ElseIf System.Configuration.ConfigurationManager.AppSettings("Provider") = "OleDB" Then
                sSql = "SELECT [dbo].[F_CheckSumTaskAssignee](?,?,0) FROM DUAL"
            End If

            alParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId.ToUpper)))
            alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))

            oReader = oDBAccess.ExecuteReader(sSql, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            If oReader.Read() Then
                ' GetInt32 expects the function result to be an integer, and only the first row is
                ' read.
                iReturnVal = oReader.GetInt32(0)
            End If

        Catch ex As Exception
            Throw New Exception("Albezo.Task.GetSumTaskAssignee -> " & ex.Message)
        Finally
            If Not oReader Is Nothing Then
                If Not oReader.IsClosed Then
                    oReader.Close()
                End If
                oReader.Dispose()
                oReader = Nothing
            End If
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return iReturnVal
    End Function

#End Region

End Class
End Namespace
