' Answers yes/no and lookup questions about tasks, projects, assignments, record locks and
' task-assignment metadata, and takes or releases task record locks, all through parameterized SQL
' run by DBAccess. Every method follows the same shape. It may validate the id first, then builds
' a DBAccess from the class's msConnectionString and msProvider, or from the default constructor
' when that string is shorter than two characters. It runs one or two commands with positional ?
' parameters, reads at most the first row, and closes the reader and releases DBAccess in Finally.
' Readers are opened with CommandBehavior.CloseConnection, so closing a reader also closes its
' connection. Any failure is rethrown as a new Exception whose message is prefixed with the class
' and method name.
Imports System
Imports System.Collections
Imports System.Data
Imports System.Web.HttpContext
Imports System.Text
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.AuditAccess

Imports Albezo.Core.Base
Imports Albezo.Core.Core
Imports Albezo.Core.Messaging
Imports Albezo.CommonServices.DBTypes
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Extensions

#Region " Task "

Namespace Task
Partial Public Class Task

#Region "DataMembers"

#End Region

#Region "Properties"

#End Region


#Region " Methods "


#Region "EXISTS Operations"


    ''' <summary>
    ''' Reads the project's work-default row. When AllLocations is false and sTaskWorkid1 is not
    ''' empty, it runs a second reader on the same DBAccess and sets the ByRef flags from that
    ''' result. A row whose second column is null sets only bProWorkRemove2 to True, and no row sets
    ''' both to True. The flags are only ever set to True and never cleared, so callers must
    ''' initialise them. The return value is 1 on every path that does not throw, including an
    ''' invalid project id, so it carries no outcome.
    ''' </summary>
    Public Function CheckProLocRemove(ByVal sProjectId As String, _
        ByVal sTaskWorkid1 As String, _
        ByVal sTaskWorkid2 As String, _
        ByVal bLocOrCode As Boolean, _
        ByRef bProWorkRemove1 As Object, _
        ByRef bProWorkRemove2 As Object) As Long

        ' Stays False when ProjectWorkDefaults has no row for the project, which lets the second
        ' step run.
        Dim bAllLocations As Boolean
        Dim bAllWorkCodes As Boolean
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As ArrayList = Nothing
        Dim sSQL As String = String.Empty
        Dim oData As IDataReader = Nothing
        ' An id rejected by CPUtilities.ValidateGuidList returns before any database work, leaving
        ' both ByRef flags untouched.
        If Not CPUtilities.ValidateGuidList(sProjectId) Then
            Return 1
        End If
        Try
            ' A connection string of length 0 or 1 falls back to the parameterless DBAccess
            ' constructor; every method here uses the same rule.
            If msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If

            sSQL = "SELECT AllLocations, AllWorkCodes FROM ProjectWorkDefaults  WITH (NOLOCK) " & _
                " WHERE ProjectId =?"
            alParameters = New ArrayList
            ' Upper-casing does not change the parsed value because Guid parsing ignores case; a
            ' malformed id makes New Guid throw FormatException, which the Catch below wraps.
            alParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId.ToUpper)))
            oData = oDBAccess.ExecuteReader(sSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            If oData.Read Then
                bAllLocations = oData.GetBoolean(0)
                bAllWorkCodes = oData.GetBoolean(1)
            End If

            If (Not bAllLocations And sTaskWorkid1 <> "") Then
                ' The first reader, and with CloseConnection its connection, is closed and the
                ' DBAccess objects are released before the same oDBAccess runs another command.
                If (oData IsNot Nothing) Then
                    If (Not oData.IsClosed) Then
                        oData.Close()
                    End If
                    oData.Dispose()
                    oData = Nothing
                End If
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                End If
                alParameters = New ArrayList
                ' All three ids are parsed here, so sTaskWorkid2 must also be well-formed Guid
                ' text whenever this branch runs; a blank value makes New Guid throw.
                alParameters.Add(New CPDBParameter("@TaskWorkid1", DbType.Guid, New Guid(sTaskWorkid1.ToUpper)))
                alParameters.Add(New CPDBParameter("@TaskWorkid2", DbType.Guid, New Guid(sTaskWorkid2.ToUpper)))
                alParameters.Add(New CPDBParameter("@Proid", DbType.Guid, New Guid(sProjectId.ToUpper)))
                alParameters.Add(New CPDBParameter("@LocOrCode", DbType.Boolean, bLocOrCode))
                oData = oDBAccess.ExecuteReader(sSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                ' Example: a row whose column 1 is DBNull sets only bProWorkRemove2; a row with a
                ' value there changes nothing; no row at all sets both flags.
                If oData.Read Then
                    If oData.IsDBNull(1) Then
                        bProWorkRemove2 = True
                    End If
                Else
                    bProWorkRemove1 = True
                    bProWorkRemove2 = True
                End If
            End If
        Catch exp As Exception
            ' The original exception is not attached as InnerException, so only its message
            ' reaches the caller; the other methods wrap errors the same way.
            Throw New Exception(String.Concat("Albezo.Task.CheckProLocRemove -> ", exp.Message))
        Finally
            ' Runs on success and on failure; the IsClosed check covers a reader that has already
            ' been closed.
            If oData IsNot Nothing Then
                If Not oData.IsClosed Then
                    oData.Close()
                End If
                oData.Dispose()
                oData = Nothing
            End If
            If Not (oDBAccess Is Nothing) Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
            If (alParameters IsNot Nothing) Then
                alParameters.Clear()
                alParameters = Nothing
            End If
        End Try
        Return 1
    End Function


    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' Checks if a summary Task
    ''' </summary>
    ''' <param name="sProjectId">String</param>
    ''' <param name="sWBS">String</param>
    ''' <returns>Boolean</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Function CheckSummaryTask(ByVal sProjectId As String, ByVal sWBS As String) As Boolean
        ' Reports the task at sWBS as a summary when at least one non-deleted task in the same
        ' project sits below it in the WBS. An invalid project id, or no child row, gives False.
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim sSQL As String = String.Empty
        Dim oData As IDataReader = Nothing
        Dim bResult As Boolean = False
        If Not CPUtilities.ValidateGuidList(sProjectId) Then
            Return bResult
        End If
        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If

            sSQL = "SELECT TaskId FROM Tasks " & _
                        " WITH (NOLOCK)" & _
                        " WHERE ProjectId = ? AND DELETED = 0 " & _
                        " AND WBS LIKE ? " & _
                        "ORDER BY WBSOrder "
            sWBS = sWBS & "." & "%"
            ' Parameters are added in the same order as the ? placeholders in sSQL, because such
            ' placeholders bind by position.
            alParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId.ToUpper)))
            alParameters.Add(New CPDBParameter("@WBS", DbType.String, sWBS))
            oData = oDBAccess.ExecuteReader(sSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            If oData.Read Then
                bResult = True
            End If
        Catch exp As Exception
            Throw New Exception(String.Concat("Albezo.Task.CheckSummaryTask -> ", exp.Message))
        Finally
            If oData IsNot Nothing Then
                If Not oData.IsClosed Then
                    oData.Close()
                End If
                oData.Dispose()
                oData = Nothing
            End If
            If Not (oDBAccess Is Nothing) Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
            If (alParameters IsNot Nothing) Then
                alParameters.Clear()
                alParameters = Nothing
            End If
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Returns True when any non-deleted descendant of the sWBS task in the project has Completed
    ''' other than 1. It uses the same "&lt;sWBS&gt;.%" pattern as CheckSummaryTask, and TOP 1 1
    ''' stops at the first match because only existence matters. An invalid project id or a task
    ''' with no descendants gives False.
    ''' </summary>
    Public Function HasNotCompletedSubTask(ByVal sProjectId As String, ByVal sWBS As String) As Boolean
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim sSQL As String = String.Empty
        Dim oData As IDataReader = Nothing
        Dim bResult As Boolean = False
        If Not CPUtilities.ValidateGuidList(sProjectId) Then
            Return bResult
        End If
        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If

            sSQL = "SELECT TOP 1 1 FROM Tasks " & _
                        " WITH (NOLOCK)" & _
                        " WHERE ProjectId = ? AND DELETED = 0 " & _
                        " AND WBS LIKE ? and Completed<>0x1"
            sWBS = sWBS & "." & "%"
            alParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId.ToUpper)))
            alParameters.Add(New CPDBParameter("@WBS", DbType.String, sWBS))
            oData = oDBAccess.ExecuteReader(sSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            If oData.Read Then
                bResult = True
            End If
        Catch exp As Exception
            Throw New Exception(String.Concat("Albezo.Task.HasNotCompletedSubTask -> ", exp.Message))
        Finally
            If oData IsNot Nothing Then
                If Not oData.IsClosed Then
                    oData.Close()
                End If
                oData.Dispose()
                oData = Nothing
            End If
            If Not (oDBAccess Is Nothing) Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
            If (alParameters IsNot Nothing) Then
                alParameters.Clear()
                alParameters = Nothing
            End If
        End Try
        Return bResult
    End Function


    ''' <summary>
    ''' Returns True when the task has at least one non-deleted assignment with Locked = 1; an
    ''' invalid task id returns False without a query. Only the Locked value tested differs from
    ''' HasUnLockedAssignments, so one task can make both return True.
    ''' </summary>
    Public Function HasLockedAssignments(ByVal sTaskId As String) As Boolean
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim sSQL As String = String.Empty
        Dim oData As IDataReader = Nothing
        Dim bResult As Boolean = False
        If Not CPUtilities.ValidateGuidList(sTaskId) Then
            Return bResult
        End If
        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If
            sSQL = "SELECT TOP 1 1 FROM TaskAssignment WITH (NOLOCK)" & _
            " WHERE TaskId = ?" & _
            " AND Locked = 1" & _
            " AND Deleted = 0"
            alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
            oData = oDBAccess.ExecuteReader(sSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            If oData.Read Then
                bResult = True
            End If
        Catch exp As Exception
            Throw New Exception(String.Concat("Albezo.Task.bHasLockedAssignments -> ", exp.Message))
        Finally
            If oData IsNot Nothing Then
                If Not oData.IsClosed Then
                    oData.Close()
                End If
                oData.Dispose()
                oData = Nothing
            End If
            If Not (oDBAccess Is Nothing) Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
            If (alParameters IsNot Nothing) Then
                alParameters.Clear()
                alParameters = Nothing
            End If
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Counterpart of HasLockedAssignments that tests Locked = 0; a task with no live assignments
    ''' makes both return False.
    ''' </summary>
    Public Function HasUnLockedAssignments(ByVal sTaskId As String) As Boolean
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim sSQL As String = String.Empty
        Dim oData As IDataReader = Nothing
        Dim bResult As Boolean = False
        If Not CPUtilities.ValidateGuidList(sTaskId) Then
            Return bResult
        End If
        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If
            sSQL = "SELECT TOP 1 1 FROM TaskAssignment WITH (NOLOCK)" & _
            " WHERE TaskId = ?" & _
            " AND Locked = 0" & _
            " AND Deleted = 0"
            alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
            oData = oDBAccess.ExecuteReader(sSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            If oData.Read Then
                bResult = True
            End If
        Catch exp As Exception
            Throw New Exception(String.Concat("Albezo.Task.bHasLockedAssignments -> ", exp.Message))
        Finally
            If oData IsNot Nothing Then
                If Not oData.IsClosed Then
                    oData.Close()
                End If
                oData.Dispose()
                oData = Nothing
            End If
            If Not (oDBAccess Is Nothing) Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
            If (alParameters IsNot Nothing) Then
                alParameters.Clear()
                alParameters = Nothing
            End If
        End Try
        Return bResult
    End Function


    ''' <summary>
    ''' Reads ProjectStatus for the project. This query has no Deleted filter, so a deleted project
    ''' is still judged by its status.
    ''' </summary>
    Public Function IsProjectComplete(ByVal sProjectId As String) As Boolean
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim sSQL As String = String.Empty
        Dim oData As IDataReader = Nothing
        Dim bResult As Boolean = False
        If Not CPUtilities.ValidateGuidList(sProjectId) Then
            Return bResult
        End If
        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If
            sSQL = "SELECT ProjectStatus FROM Project WITH (NOLOCK)" & _
            " WHERE ProjectId = ?"
            alParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId.ToUpper)))
            oData = oDBAccess.ExecuteReader(sSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            If oData.Read Then
                ' Example: a status of "c " is trimmed and upper-cased to "C" and gives True. Any
                ' other status, a null status (whose ToString is empty) or a missing project gives
                ' False.
                If Trim(oData.GetValue(0).ToString.ToUpper) = "C" Then
                    bResult = True
                End If
            End If
        Catch exp As Exception
            Throw New Exception(String.Concat("Albezo.Task.bIsProjectComplete -> ", exp.Message))
        Finally
            If oData IsNot Nothing Then
                If Not oData.IsClosed Then
                    oData.Close()
                End If
                oData.Dispose()
                oData = Nothing
            End If
            If Not (oDBAccess Is Nothing) Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
            If (alParameters IsNot Nothing) Then
                alParameters.Clear()
                alParameters = Nothing
            End If
        End Try
        Return bResult
    End Function


    ''' <summary>
    ''' Takes or releases an edit lock in RecordLock for sRecordId on behalf of sResourceId. An
    ''' iType of 0, 1 or 5 checks for a conflicting lock, and 0 and 1 also request one through the
    ''' LockRecord stored procedure; any other iType releases the lock. In the lock branch, True
    ''' comes with the reported holder's id and name in sLcokedBy and sLockedByName. In the release
    ''' branch, True is returned whenever the statements do not throw. sRecordName is used only as
    ''' LockRecord's description.
    ''' </summary>
    Public Function LockUnlockRecord(ByVal iType As Short, _
        ByVal sType As String, _
        ByVal sRecordId As String, _
        ByVal sResourceId As String, _
        ByRef sLockedByName As String, _
        ByRef sLcokedBy As String, _
        Optional ByVal sRecordName As String = "") As Boolean


        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As ArrayList = Nothing
        Dim sSQL As String = String.Empty
        Dim oData As IDataReader = Nothing
        Dim bResult As Boolean = False
        Dim bNoLock As Boolean = False
        ' An invalid record id returns False without touching the ByRef outputs. sResourceId is
        ' not validated here, so a malformed value surfaces as the wrapped New Guid exception.
        If Not CPUtilities.ValidateGuidList(sRecordId) Then
            Return bResult
        End If
        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If
            If (iType = 0 Or iType = 1 Or iType = 5) Then
                ' A lock conflicts when another resource created it, or when this resource created
                ' it with LockedFrom PAW, RMV or PPW. A TSK or null LockedFrom from this resource
                ' is not reported. UPPER(RecordType) is compared with sType as passed, so sType
                ' must already be upper case to match. The resource id is bound twice because each
                ' ? takes its own parameter.
                sSQL = " SELECT RL.CreatedBy, R.Name FROM RecordLock RL  WITH (NOLOCK) " & _
                    "JOIN Resources R  WITH (NOLOCK) ON RL.CreatedBy = R.Resourceid " & _
                    " WHERE UPPER(RecordType)= ? AND RL.RecordId = ? AND (RL.CreatedBy != ? OR (RL.CreatedBy=? AND ISNULL(LockedFrom,'') IN ('PAW', 'RMV', 'PPW')))"
                alParameters = New ArrayList
                alParameters.Add(New CPDBParameter("@Type", DbType.String, sType))
                alParameters.Add(New CPDBParameter("@RecordId", DbType.Guid, New Guid(sRecordId.ToUpper)))
                alParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId.ToUpper)))
                alParameters.Add(New CPDBParameter("@ResourceId1", DbType.Guid, New Guid(sResourceId.ToUpper)))
                oData = oDBAccess.ExecuteReader(sSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                ' Only the first matching row is used, and the holder id is upper-cased like the
                ' other ids returned in this class.
                If oData.Read Then
                    bResult = True
                    sLcokedBy = oData.GetValue(0).ToString.ToUpper
                    sLockedByName = oData.GetString(1)
                Else
                    bNoLock = True
                End If

                ' iType 5 only reports an existing conflict and never creates a lock; 0 and 1 go
                ' on to request one when nothing conflicts.
                If (bNoLock And (iType <> 5)) Then
                    ' The check reader and its connection are closed and DBAccess is released
                    ' before the stored procedure runs on the same object.
                    If (oData IsNot Nothing) Then
                        If (Not oData.IsClosed) Then
                            oData.Close()
                        End If
                        oData.Dispose()
                        oData = Nothing
                    End If
                    If Not (oDBAccess Is Nothing) Then
                        oDBAccess.ReleaseObjects()
                    End If
                    alParameters = New ArrayList
                    alParameters.Add(New CPDBParameter("@RecordType", DbType.String, sType))
                    alParameters.Add(New CPDBParameter("@RecordID", DbType.Guid, New Guid(sRecordId.ToUpper)))
                    alParameters.Add(New CPDBParameter("@Description", DbType.String, sRecordName))
                    alParameters.Add(New CPDBParameter("@CreatedBy", DbType.Guid, New Guid(sResourceId.ToUpper)))
                    ' "TSK" tags the lock with the origin that the release branch later matches
                    ' on.
                    alParameters.Add(New CPDBParameter("@LockedFrom", DbType.String, "TSK"))
                    oData = oDBAccess.ExecuteReader("LockRecord", alParameters, CommandType.StoredProcedure, CommandBehavior.CloseConnection, miCommandTimeout)
                    ' AndAlso keeps GetString from running when the procedure returns no row. A
                    ' returned name of "nobody", in any letter case, means no holder is reported
                    ' and the result stays False.
                    If oData.Read AndAlso (LCase(oData.GetString(1)) <> "nobody") Then
                        bResult = True
                        sLcokedBy = oData.GetValue(0).ToString.ToUpper
                        sLockedByName = oData.GetString(1)
                    End If
                End If
            Else

                ' Release, step one, deletes this resource's TSK lock on the record. It does so
                ' unless some ASG lock exists on a non-deleted assignment whose TaskId equals
                ' sRecordId, which is bound a second time as @TaskId for that subquery.
                sSQL = "DELETE RecordLock WHERE UPPER(RecordType)= ? AND RecordId = ? AND CreatedBy = ? AND ISNULL(LockedFrom,'')=? " & _
                    " AND NOT EXISTS(SELECT TOP 1 1 FROM RecordLock rl WITH (NOLOCK)" & _
                    " INNER JOIN TaskAssignment ta WITH (NOLOCK) ON  ta.TaskAssignmentId=rl.RecordId and ta.Deleted=0x0 " & _
                    " WHERE UPPER(RecordType)=? and ta.TaskId=?)"
                alParameters = New ArrayList
                alParameters.Add(New CPDBParameter("@Type", DbType.String, sType))
                alParameters.Add(New CPDBParameter("@RecordId", DbType.Guid, New Guid(sRecordId.ToUpper)))
                alParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId.ToUpper)))
                alParameters.Add(New CPDBParameter("@LockedFrom", DbType.String, "TSK"))
                alParameters.Add(New CPDBParameter("@Type1", DbType.String, "ASG"))
                alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sRecordId.ToUpper)))
                oDBAccess.ExecuteNonQuery(sSQL, alParameters, CommandType.Text, miCommandTimeout)


                If (Not (oDBAccess Is Nothing)) Then
                    oDBAccess.ReleaseObjects()
                End If
                ' Step two covers the case the delete skipped: when such an ASG lock exists, the
                ' TSK lock stays but its LockedFrom is cleared to NULL. The conditions are NOT
                ' EXISTS and EXISTS of the same subquery, so for a given set of ASG locks only one
                ' statement affects the row.
                sSQL = "UPDATE RecordLock SET LockedFrom=NULL WHERE UPPER(RecordType)= ? AND RecordId = ? AND CreatedBy = ? AND ISNULL(LockedFrom,'')=? " & _
                    " AND EXISTS(SELECT TOP 1 1 FROM RecordLock rl WITH (NOLOCK)" & _
                    " INNER JOIN TaskAssignment ta WITH (NOLOCK) ON  ta.TaskAssignmentId=rl.RecordId and ta.Deleted=0x0 " & _
                    " WHERE UPPER(RecordType)=? and ta.TaskId=?)"
                alParameters = New ArrayList
                alParameters.Add(New CPDBParameter("@Type", DbType.String, sType))
                alParameters.Add(New CPDBParameter("@RecordId", DbType.Guid, New Guid(sRecordId.ToUpper)))
                alParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId.ToUpper)))
                alParameters.Add(New CPDBParameter("@LockedFrom", DbType.String, "TSK"))
                alParameters.Add(New CPDBParameter("@Type1", DbType.String, "ASG"))
                alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sRecordId.ToUpper)))
                oDBAccess.ExecuteNonQuery(sSQL, alParameters, CommandType.Text, miCommandTimeout)
                ' Set even when neither statement matched a row, for example when this resource
                ' held no TSK lock on the record.
                bResult = True
            End If
        Catch exp As Exception
            Throw New Exception(String.Concat("Albezo.Task.LockUnlockRecord -> ", exp.Message))
        Finally
            If oData IsNot Nothing Then
                If Not oData.IsClosed Then
                    oData.Close()
                End If
                oData.Dispose()
                oData = Nothing
            End If
            If Not (oDBAccess Is Nothing) Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
            If (alParameters IsNot Nothing) Then
                alParameters.Clear()
                alParameters = Nothing
            End If
        End Try
        Return bResult
    End Function


#End Region

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the Default Metadata mandatory option
    ''' </summary>
    ''' <returns>long</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Function GetDefAssignMetadataMandatory(ByRef bAllowLocMandatory As Boolean, ByRef bAllowCodeMandatory As Boolean) As Long
        ' Reads the effective mandatory setting of the two task-assignment override fields from
        ' CPMetadata. A SystemMandatory of '0' defers to Mandatory; any other SystemMandatory
        ' value wins. A row equal to T_AllowTALocOverride sets bAllowLocMandatory, and any other
        ' row, which the IN list limits to AllowTAWorkCodeOverride, sets bAllowCodeMandatory. A
        ' missing row leaves its flag unchanged, and the function returns 1 whenever it does not
        ' throw.
        Dim oDBAccess As DBAccess = Nothing
        Dim sSQL As String = String.Empty
        Dim oData As IDataReader = Nothing


        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If

            sSQL = " SELECT Field, CASE SystemMandatory WHEN '0' THEN Mandatory ELSE SystemMandatory " & _
                " END Mandatory FROM CPMetadata  WITH (NOLOCK) where Entity='TaskAssignment' and field in " & _
                "('AllowTALocOverride','AllowTAWorkCodeOverride') Order By Field"

            ' Nothing is passed for parameters because this query has no placeholders.
            oData = oDBAccess.ExecuteReader(sSQL, Nothing, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

            Do While oData.Read
                If oData.GetString(0) = T_AllowTALocOverride Then
                    bAllowLocMandatory = CType(oData.GetString(1), Boolean)
                Else
                    ' CType from String to Boolean accepts "True"/"False" and numeric text, so "1"
                    ' gives True and "0" gives False; other text throws and is wrapped below.
                    bAllowCodeMandatory = CType(oData.GetString(1), Boolean)
                End If
            Loop


        Catch exp As Exception
            Throw New Exception(String.Concat("Albezo.Task.GetDefAssignMetadataMandatory -> ", exp.Message))
        Finally
            If oData IsNot Nothing Then
                If Not oData.IsClosed Then
                    oData.Close()
                End If
                oData.Dispose()
                oData = Nothing
            End If
            If Not (oDBAccess Is Nothing) Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return 1
    End Function


    ''' <summary>
    ''' Looks up the resource's non-historical workgroup membership and returns GlobalWorkgroupId
    ''' and WorkgroupId as upper-case text through the ByRef arguments. An empty sResourceId returns
    ''' 1 at once. With no matching row the outputs keep the caller's values, and when several rows
    ''' match only the first one read is used. The return is 1 whenever no exception is thrown.
    ''' </summary>
    Private Function GetWGIds(ByVal sResourceId As String, ByRef sGlobalworkgroupId As String, ByRef sWorkgroupId As String) As Long
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim sSQL As String = String.Empty
        Dim oData As IDataReader = Nothing

        If Len(sResourceId) = 0 Then
            Return 1
        End If

        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If

            sSQL = "SELECT GlobalWorkgroupId, WorkgroupId FROM workgroupmember " & _
                    " WITH (NOLOCK)" & _
                    " WHERE ResourceId = ? AND Historical = 0"
            alParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId.ToUpper)))
            oData = oDBAccess.ExecuteReader(sSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)

            If oData.Read Then
                sGlobalworkgroupId = oData.GetValue(0).ToString.ToUpper
                sWorkgroupId = oData.GetValue(1).ToString.ToUpper
            End If

        Catch exp As Exception
            Throw New Exception(String.Concat("Albezo.Task.GetWGIds -> ", exp.Message))
        Finally
            If oData IsNot Nothing Then
                oData.Close()
                oData.Dispose()
                oData = Nothing
            End If
            If Not (oDBAccess Is Nothing) Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Returns the task's statusnotrequired flag through ExecuteScalar. When there is no
    ''' non-deleted task row and the scalar comes back as Nothing, it returns False. The task id is
    ''' not validated first, so a malformed id fails in New Guid and surfaces as the wrapped
    ''' exception. No reader is opened, so Finally only releases the DBAccess.
    ''' </summary>
    Public Function GetTaskStatusNotRequired(ByVal taskId As String) As Boolean

        Dim oDBAccess As DBAccess = Nothing
        Dim lstParms As New ArrayList()
        Dim strSql As String = String.Empty
        Dim objStatusNotRequired As Object
        Dim isSNR As Boolean = False

        Try

            ' Create the DB Access object

            If msConnectionString.Length > 1 Then

                oDBAccess = New DBAccess(msConnectionString, msProvider)

            Else

                oDBAccess = New DBAccess

            End If

            ' Create the query 

            strSql = "SELECT statusnotrequired FROM tasks WITH (NOLOCK) WHERE taskId = ? AND Deleted = 0"

            ' Add the parameters 

            lstParms.Add(New CPDBParameter("@taskId", DbType.Guid, New Guid(taskId.ToUpper())))

            ' Execute the query

            objStatusNotRequired = oDBAccess.ExecuteScalar(strSql, lstParms, _
                                    CommandType.Text, 0)

            ' Grab the data

            If Not (objStatusNotRequired Is Nothing) Then

                ' Converts the returned column value, for example a bit value of 1, to True.
                isSNR = CType(objStatusNotRequired, Boolean)

            End If


        Catch exp As Exception

            Throw New Exception(String.Concat("Albezo.Task.GetProjectStatusNotRequired -> ", exp.Message))

        Finally

            If Not (oDBAccess Is Nothing) Then

                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing

            End If

        End Try

        Return isSNR

    End Function


    ''' <summary>
    ''' Decides from ProjectType alone: the result is True only when the upper-cased type equals
    ''' "SN", compared without trimming. An invalid id returns False early. strProjectType starts as
    ''' "SR", so a missing or deleted project also yields False.
    ''' </summary>
    Public Function GetProjectStatusNotRequired(ByVal projectId As String) As Boolean

        Dim oDBAccess As DBAccess = Nothing
        Dim dataReader As IDataReader = Nothing
        Dim lstParms As New ArrayList()
        Dim strSql As String = String.Empty
        Dim strProjectType As String = "SR"

        If Not CPUtilities.ValidateGuidList(projectId) Then
            Return False
        End If
        Try

            ' Create the DB Access object

            If msConnectionString.Length > 1 Then

                oDBAccess = New DBAccess(msConnectionString, msProvider)

            Else

                oDBAccess = New DBAccess

            End If

            ' Create the query 

            strSql = "SELECT ProjectType FROM Project WITH (NOLOCK) WHERE ProjectId = ? AND Deleted = 0"

            ' Add the parameters 

            lstParms.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(projectId.ToUpper())))

            ' Execute the reader

            dataReader = oDBAccess.ExecuteReader(strSql, lstParms, _
                                    CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

            ' Grab the data

            If dataReader.Read Then

                ' Example: "sn" becomes "SN" and gives True; "SR" or any other code gives False.
                strProjectType = dataReader.GetValue(0).ToString.ToUpper

            End If


        Catch exp As Exception

            Throw New Exception(String.Concat("Albezo.Task.GetProjectStatusNotRequired -> ", exp.Message))

        Finally

            If Not (dataReader Is Nothing) Then

                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
                dataReader.Dispose()
                dataReader = Nothing

            End If

            If Not (oDBAccess Is Nothing) Then

                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing

            End If

        End Try

        Return (strProjectType = "SN")

    End Function

    ''' <summary>
    ''' Maps a non-deleted task to its project and returns the ProjectId as upper-cased Guid text.
    ''' An invalid task id, or no live task row, returns an empty string, which callers can test for
    ''' instead of catching an error.
    ''' </summary>
    Public Function GetProjectId(ByVal sTaskId As String) As String
        Dim oDBAccess As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim sSQL As String = String.Empty
        Dim oData As IDataReader = Nothing
        Dim sResult As String = String.Empty

        If Not CPUtilities.ValidateGuidList(sTaskId) Then
            Return sResult
        End If
        Try
            If msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If
            sSQL = "SELECT ProjectId FROM Tasks " _
            & " WITH (NOLOCK)" _
            & " WHERE TaskId = ? AND Deleted = 0"
            alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
            oData = oDBAccess.ExecuteReader(sSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            If oData.Read Then
                sResult = oData.GetValue(0).ToString.ToUpper
            End If
        Catch exp As Exception
            Throw New Exception(String.Concat("Albezo.Task.GetProjectId -> ", exp.Message))
        Finally
            If oData IsNot Nothing Then
                If Not oData.IsClosed Then
                    oData.Close()
                End If
                oData.Dispose()
                oData = Nothing
            End If
            If (oDBAccess IsNot Nothing) Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try

        Return sResult
    End Function

#End Region

End Class
End Namespace

#End Region
