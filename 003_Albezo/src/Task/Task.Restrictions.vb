' Exposes the data layer of a task's open-task restrictions, meaning the roles, global workgroups
' and workgroups saved against a task in OpenTaskRoles, OpenTaskGlobalWorkgroups and
' OpenTaskWorkgroups. It also reads the task flags and server settings that go with them. The
' three Create...Nodes queries each return one level of selectable items, and each row carries a
' Checked column that says whether the task already holds it. GetAllOpenTaskRestrictionIds reads
' the saved set back as rows tagged UDR, GWG or WGR. SaveOpenTaskRestriction takes changes keyed
' by those same codes and applies them in one transaction. Every method wraps any failure in a new
' Exception whose message is prefixed with a method name.
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.MessageLogging
Imports System.Web
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Exceptions
Imports System.Data
Imports Albezo.CommonServices.Extensions
Imports Albezo.BusinessServices
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization
Imports System.Configuration
Imports Albezo.CommonServices.WebConfigSettings
Imports System.Linq
Imports Albezo.Extensions

Namespace Task

    Partial Public Class Task

        ''' <summary>
        ''' Returns the top-level workgroups of one global workgroup, which are the non-deleted rows
        ''' with no parent, sorted by name. A malformed or Nothing id fails inside the Try and is
        ''' rethrown with this method's prefix.
        ''' </summary>
        Public Function CreateWorkgroupNodesByGlobalworkgroupId(ByVal sGlobalWorkGroupId As String, ByVal sTaskId As String) As DataSet
            Dim arlParameters As ArrayList = Nothing
            Dim sSQL As String = String.Empty
            Dim dsData As New DataSet
            Try
                ' The left join against the task's saved workgroups gives Checked = 1 only when an
                ' OpenTaskWorkgroups row exists for this task and workgroup. For example, a
                ' workgroup saved for the task comes back as 1 and an unsaved sibling as 0.
                sSQL = "SELECT DISTINCT w.workgroupid, w.name as name, " & _
                                        " CASE WHEN SelectedWGR.WorkgroupId IS NULL THEN 0 ELSE 1 END AS Checked " & _
                                        " FROM workgroup w LEFT OUTER JOIN " & _
                                        " (SELECT WorkgroupId FROM OpenTaskWorkgroups " & _
                                        " WHERE TaskId = ? ) SelectedWGR ON w.workgroupid = SelectedWGR.workgroupid " & _
                                        " WHERE w.deleted = 0 AND w.globalworkgroupid = ? " & _
                                        " AND parent is null ORDER BY name"

                ' The parameters are added in the order of the ? placeholders, so the task id
                ' comes first because it sits in the sub-select before the global workgroup
                ' filter.
                arlParameters = New ArrayList
                arlParameters.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New Guid(sTaskId.ToUpper), ParameterDirection.Input))
                arlParameters.Add(New CPDBParameter("@GlobalWorkGroupId", DbType.Guid, New Guid(sGlobalWorkGroupId.ToUpper), ParameterDirection.Input))
                ' The result fills dsData, and an empty table is returned when no workgroup
                ' matches.
                Me.ExecuteToDataset(sSQL, arlParameters, dsData, "")
            Catch ex As Exception
                Throw New Exception("Albezo.Task.CreateWorkgroupNodesByGlobalworkgroupId -> " + ex.Message)
            Finally
                If arlParameters IsNot Nothing Then
                    arlParameters.Clear()
                    arlParameters = Nothing
                End If
            End Try
            Return dsData
        End Function

        ''' <summary>
        ''' Returns the direct children of one workgroup, meaning rows whose parent equals
        ''' sParentId, with the same Checked marking as the top-level query. Calling it once per
        ''' expanded node yields the tree one level at a time.
        ''' </summary>
        Public Function CreateWorkgroupNodesByWorkgroupId(ByVal sParentId As String, ByVal sTaskId As String) As DataSet
            Dim arlParameters As ArrayList = Nothing
            Dim sSQL As String = String.Empty
            Dim dsData As New DataSet
            Try
                ' Unlike the top-level query, this one has no global workgroup filter, because the
                ' parent id alone selects the level.
                sSQL = "SELECT DISTINCT w.workgroupid, w.name as name, " & _
                        "CASE WHEN SelectedWGR.WorkgroupId IS NULL THEN 0 ELSE 1 END AS Checked " & _
                        " FROM workgroup w LEFT OUTER JOIN " & _
                        " (SELECT WorkgroupId FROM OpenTaskWorkgroups " & _
                        " WHERE TaskId = ? ) SelectedWGR ON w.workgroupid = SelectedWGR.WorkgroupId " & _
                        " WHERE w.deleted = 0 AND w.parent =? " & _
                        " ORDER BY name "

                arlParameters = New ArrayList()
                arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper), ParameterDirection.Input))
                arlParameters.Add(New CPDBParameter("@ParentId", DbType.Guid, New Guid(sParentId.ToUpper), ParameterDirection.Input))
                Me.ExecuteToDataset(sSQL, arlParameters, dsData, "")
            Catch ex As Exception
                Throw New Exception("Albezo.Task.CreateWorkgroupNodesByWorkgroupId -> " + ex.Message)
            Finally
                If arlParameters IsNot Nothing Then
                    arlParameters.Clear()
                    arlParameters = Nothing
                End If
            End Try
            Return dsData
        End Function

        ''' <summary>
        ''' Returns every non-deleted global workgroup that has at least one non-deleted workgroup,
        ''' with Checked set from OpenTaskGlobalWorkgroups for this task.
        ''' </summary>
        Public Function CreateGlobalWorkgroupNodes(ByVal sTaskId As String) As DataSet
            Dim arlParameters As ArrayList = Nothing
            Dim sSQL As String = String.Empty
            Dim dsData As New DataSet
            Try

                ' The inner join to workgroup repeats a global workgroup once per live workgroup,
                ' and DISTINCT collapses those rows. For example, a global workgroup with three
                ' workgroups gives one row, while one with no live workgroups gives none.
                sSQL = "SELECT distinct g.globalworkgroupid, g.name as name," & _
                            "CASE WHEN SelectedGWGP.GlobalWorkgroupId IS NULL THEN 0 ELSE 1 END AS Checked " & _
                            " FROM globalworkgroup g " & _
                            " JOIN workgroup w ON w.GlobalWorkgroupId = g.GlobalWorkgroupId And w.deleted = 0 " & _
                            " LEFT OUTER JOIN (SELECT GlobalWorkgroupId FROM OpenTaskGlobalWorkgroups O " & _
                            " WHERE  TaskId = ?) " & _
                            " SelectedGWGP ON g.globalworkgroupid = SelectedGWGP.globalworkgroupid " & _
                            " WHERE g.deleted = 0 ORDER BY name "
                arlParameters = New ArrayList()

                arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper), ParameterDirection.Input))
                Me.ExecuteToDataset(sSQL, arlParameters, dsData, "")
            Catch ex As Exception
                Throw New Exception("Albezo.Task.CreateGlobalWorkgroupNodes -> " + ex.Message)
            Finally
                If arlParameters IsNot Nothing Then
                    arlParameters.Clear()
                    arlParameters = Nothing
                End If
            End Try
            Return dsData
        End Function

        ''' <summary>
        ''' Returns all roles with Checked marking those saved for the task in OpenTaskRoles. This
        ''' query applies no deleted filter.
        ''' </summary>
        Public Function CreateUserDefinedRoleNodes(ByVal sTaskId As String) As DataSet
            Dim arlParameters As ArrayList = Nothing
            Dim sSQL As String = String.Empty
            Dim dsData As New DataSet
            Try

                ' A NULL role name is replaced by a single space, so the Name column is never
                ' NULL, and those rows sort where a space sorts.
                sSQL = "SELECT R.RoleId, ISNULL(R.Name, ' ') AS Name, " & _
                    "CASE WHEN SelectedRoles.RoleId IS NULL THEN 0 ELSE 1 END AS Checked " & _
                    " FROM Role R LEFT OUTER JOIN " & _
                    " (SELECT RoleId  FROM OpenTaskRoles WHERE " & _
                    " TaskId = ?) " & _
                    " SelectedRoles ON R.RoleId= SelectedRoles.RoleId ORDER BY Name"
                arlParameters = New ArrayList()

                arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper), ParameterDirection.Input))
                Me.ExecuteToDataset(sSQL, arlParameters, dsData, "")
            Catch ex As Exception
                Throw New Exception("Albezo.Task.CreateUserDefinedRoleNodes -> " + ex.Message)
            Finally
                If arlParameters IsNot Nothing Then
                    arlParameters.Clear()
                    arlParameters = Nothing
                End If
            End Try
            Return dsData
        End Function

        ''' <summary>
        ''' Reads the task's RestrictOpenTasks and IncludeChildWorkgroups columns as one row, or
        ''' returns an empty table when the task id does not exist.
        ''' </summary>
        Public Function GetTaskRestrictFlags(ByVal sTaskId As String) As DataSet
            Dim arlParameters As ArrayList = Nothing
            Dim sSQL As String = String.Empty
            Dim dsData As New DataSet
            Try
                ' WITH (NOLOCK) reads without taking shared locks, so the flags may reflect data
                ' that another transaction has not yet committed.
                sSQL = "SELECT RestrictOpenTasks, IncludeChildWorkgroups FROM Tasks " & _
                            " WITH (NOLOCK) WHERE TaskId = ? "

                arlParameters = New ArrayList
                arlParameters.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New Guid(sTaskId.ToUpper), ParameterDirection.Input))
                Me.ExecuteToDataset(sSQL, arlParameters, dsData, "")
            Catch ex As Exception
                Throw New Exception("Albezo.Task.GetTaskRestrictFlags -> " + ex.Message)
            Finally
                If arlParameters IsNot Nothing Then
                    arlParameters.Clear()
                    arlParameters = Nothing
                End If
            End Try
            Return dsData
        End Function

        ''' <summary>
        ''' Returns the whole saved restriction set of a task as AccessId and Type pairs. The Type
        ''' codes UDR, GWG and WGR are the same ones SaveOpenTaskRestriction switches on.
        ''' </summary>
        Public Function GetAllOpenTaskRestrictionIds(ByVal sTaskId As String) As DataSet
            Dim arlParameters As ArrayList = Nothing
            Dim sSQL As String = String.Empty
            Dim dsData As New DataSet
            Try
                ' UNION removes duplicate pairs across the three tables. ORDER BY Type sorts the
                ' rows alphabetically, so GWG rows come first, then UDR, then WGR.
                sSQL = "SELECT RoleId AccessId, 'UDR' Type FROM OpenTaskRoles " & _
                            " WITH (NOLOCK) WHERE TaskId = ? " & _
                            " UNION SELECT GlobalWorkgroupId AccessId, 'GWG' Type FROM OpenTaskGlobalWorkgroups " & _
                            " WITH (NOLOCK) WHERE TaskId = ? " & _
                            " UNION SELECT WorkgroupId AccessId, 'WGR' Type FROM OpenTaskWorkgroups " & _
                            " WITH (NOLOCK) WHERE TaskId = ? " & _
                            " ORDER BY Type"

                arlParameters = New ArrayList
                ' The same task id is bound three times because each ? is positional and the
                ' statement has one placeholder per UNION branch.
                arlParameters.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New Guid(sTaskId.ToUpper), ParameterDirection.Input))
                arlParameters.Add(New CPDBParameter("@TaskId1", System.Data.DbType.Guid, New Guid(sTaskId.ToUpper), ParameterDirection.Input))
                arlParameters.Add(New CPDBParameter("@TaskId2", System.Data.DbType.Guid, New Guid(sTaskId.ToUpper), ParameterDirection.Input))

                Me.ExecuteToDataset(sSQL, arlParameters, dsData, "")
            Catch ex As Exception
                Throw New Exception("Albezo.Task.GetAllOpenTaskRestrictionIds -> " + ex.Message)
            Finally
                If arlParameters IsNot Nothing Then
                    arlParameters.Clear()
                    arlParameters = Nothing
                End If
            End Try
            Return dsData
        End Function

        ''' <summary>
        ''' Applies a batch of restriction changes for a task in one transaction and returns 1 on
        ''' success. It returns 0 without touching the database when either id fails
        ''' CPUtilities.ValidateGuidList. Only the hashtable values are used. Each value must expose
        ''' id, type and action members, which are read late-bound by name.
        ''' </summary>
        Public Function SaveOpenTaskRestriction(ByVal sTaskId As String, ByVal sResourceId As String, ByRef htList As Hashtable) As Int64
            Dim oDBAccess As DBAccess = Nothing
            Dim arlParameters As ArrayList = Nothing
            Dim sSQL As String = String.Empty
            Dim i As Int64 = 0
            Dim hEnum As System.Collections.IDictionaryEnumerator
            Dim sKeyId As String
            Dim oNode As OpenTaskAccessNode = New OpenTaskAccessNode
            ' Both ids are checked before any connection is opened. The early return gives 0,
            ' which is the only non-exception path that does not return 1.
            If Not (CPUtilities.ValidateGuidList(sTaskId) = True And CPUtilities.ValidateGuidList(sResourceId) = True) Then
                Return i
            End If
            Try
                ' A connection string longer than one character selects the instance connection
                ' and provider. Otherwise DBAccess is built with its parameterless constructor.
                If Me.msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
                Else
                    oDBAccess = New DBAccess()
                End If
                ' Enumerating the hashtable gives no defined order, so the statements run in
                ' whatever order the table yields its entries. They still share one transaction.
                hEnum = htList.GetEnumerator()
                While hEnum.MoveNext()
                    oNode = New OpenTaskAccessNode()

                    ' Each value is copied into a fresh OpenTaskAccessNode, and its id becomes the
                    ' key of the role or workgroup row being inserted or deleted.
                    oNode.id = hEnum.Value.id
                    oNode.type = hEnum.Value.type
                    oNode.action = hEnum.Value.action
                    sKeyId = oNode.id

                    ' An action of 1 inserts and 2 deletes. Any other action, or any type other
                    ' than UDR, GWG or WGR, leaves sSQL empty so that entry is skipped rather than
                    ' failing the batch.
                    Select Case oNode.action
                        Case 1
                            ' INSERT
                            Select Case oNode.type
                                Case "UDR"
                                    sSQL = "INSERT INTO OpenTaskRoles(RoleId,TaskId,CreatedOn,CreatedBy)" & _
                                            " VALUES(?,?,GetDate(),?) "

                                    arlParameters = New ArrayList
                                    arlParameters.Add(New CPDBParameter("@RoleId", DbType.Guid, New Guid(sKeyId.ToUpper)))
                                    arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                                    arlParameters.Add(New CPDBParameter("@CreatedBy", DbType.Guid, New Guid(sResourceId.ToUpper)))
                                Case "GWG"
                                    sSQL = "INSERT INTO OpenTaskGlobalWorkgroups(GlobalWorkgroupId,TaskId,CreatedOn,CreatedBy) " & _
                                            "VALUES(?,?,GetDate(),?)"

                                    arlParameters = New ArrayList
                                    arlParameters.Add(New CPDBParameter("@GlobalWorkgroupId", DbType.Guid, New Guid(sKeyId.ToUpper)))
                                    arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                                    arlParameters.Add(New CPDBParameter("@CreatedBy", DbType.Guid, New Guid(sResourceId.ToUpper)))
                                Case "WGR"
                                    ' The workgroup insert copies GlobalWorkgroupId from the
                                    ' Workgroup row itself, which is why the workgroup id is bound
                                    ' twice: once as a selected value and once in the WHERE. If no
                                    ' such workgroup exists, INSERT...SELECT adds no row and
                                    ' raises no error.
                                    sSQL = "INSERT INTO OpenTaskWorkgroups(GlobalWorkgroupId,WorkgroupId,TaskId,CreatedOn,CreatedBy) " & _
                                            " Select GlobalWorkgroupId,?,?,GetDate(),? from Workgroup " & _
                                            " where WorkgroupId=? "

                                    arlParameters = New ArrayList
                                    arlParameters.Add(New CPDBParameter("@WorkgroupId", DbType.Guid, New Guid(sKeyId.ToUpper)))
                                    arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                                    arlParameters.Add(New CPDBParameter("@CreatedBy", DbType.Guid, New Guid(sResourceId.ToUpper)))
                                    arlParameters.Add(New CPDBParameter("@WorkgroupId1", DbType.Guid, New Guid(sKeyId.ToUpper)))
                                Case Else
                                    ' sSQL must be reset for every unmatched case, because it
                                    ' would otherwise keep the previous iteration's statement and
                                    ' run it again with stale parameters.
                                    sSQL = ""
                            End Select
                        Case 2
                            ' DELETE
                            Select Case oNode.type
                                Case "UDR"

                                    sSQL = "Delete OpenTaskRoles where RoleId=? and TaskId=?"

                                    arlParameters = New ArrayList
                                    arlParameters.Add(New CPDBParameter("@RoleId", DbType.Guid, New Guid(sKeyId.ToUpper)))
                                    arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                                Case "GWG"
                                    sSQL = "Delete OpenTaskGlobalWorkgroups where GlobalWorkgroupId=? and TaskId=?"

                                    arlParameters = New ArrayList
                                    arlParameters.Add(New CPDBParameter("@GlobalWorkgroupId", DbType.Guid, New Guid(sKeyId.ToUpper)))
                                    arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                                Case "WGR"
                                    sSQL = "Delete OpenTaskWorkgroups where WorkgroupId=? and TaskId=?"

                                    arlParameters = New ArrayList
                                    arlParameters.Add(New CPDBParameter("@WorkgroupId", DbType.Guid, New Guid(sKeyId.ToUpper)))
                                    arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                                Case Else
                                    sSQL = ""
                            End Select
                        Case Else
                            sSQL = ""
                    End Select

                    ' Only non-empty statements run. Each one joins the transaction opened by
                    ' ExecuteWithTran and runs with the instance command timeout.
                    If sSQL.Length > 0 Then
                        oDBAccess.ExecuteWithTran(sSQL, arlParameters, CommandType.Text, Me.miCommandTimeout)
                    End If
                End While
                ' The commit happens once, after every entry has been processed, so a failure on
                ' any entry leaves none of the batch applied.
                oDBAccess.CommitTran()
                i = 1
            Catch ex As Exception
                Try
                    ' Rollback is attempted on the same DBAccess. Any error it raises is
                    ' discarded, so the exception rethrown below carries the original failure's
                    ' message.
                    oDBAccess.RollbackTran()
                Catch ex1 As Exception
                End Try
                ' Only the message of the original exception is kept. Its type and stack are not
                ' carried into the new Exception.
                Throw New Exception("Albezo.Task.SaveOpenTaskRestriction -> " + ex.Message)
            Finally
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return i
        End Function

        ''' <summary>
        ''' Writes the two restriction flags of a task on a DBAccess supplied by the caller. It runs
        ''' inside the caller's transaction and never commits or rolls back, so the caller owns the
        ''' outcome.
        ''' </summary>
        Private Function UpdateOpenTaskRestrictionFields(ByVal sTaskId As String, ByVal bRestrictOpenTasks As Boolean, ByVal bIncludeChildWorkgroups As Boolean, ByRef oDbAccess As DBAccess) As Int64
            Dim arlParameters As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty

            ' An id that fails validation returns 1, the same value as a completed update, so the
            ' caller cannot tell the two apart from the result.
            If Not (CPUtilities.ValidateGuidList(sTaskId) = True) Then
                Return 1
            End If
            Try
                sSQL = "UPDATE TASKS SET RestrictOpenTasks=?, IncludeChildWorkgroups=? " & _
                        " WHERE TaskId=?"

                arlParameters.Add(New CPDBParameter("@RestrictOpenTasks", DbType.Boolean, bRestrictOpenTasks))
                arlParameters.Add(New CPDBParameter("@IncludeChildWorkgroups", DbType.Boolean, bIncludeChildWorkgroups))
                arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                ' The timeout argument here is 0 rather than the instance command timeout used
                ' elsewhere.
                oDbAccess.ExecuteWithTran(sSQL, arlParameters, CommandType.Text, 0)
            Catch ex As Exception
                Throw New Exception("Albezo.Task.UpdateOpenTaskRestrictionFields -> " + ex.Message)
            Finally
                If arlParameters IsNot Nothing Then
                    arlParameters.Clear()
                    arlParameters = Nothing
                End If
            End Try
            ' After a completed update the result is always 1. Any failure surfaces as an
            ' exception instead.
            Return 1
        End Function

        ''' <summary>
        ''' Calls the LockAssignmentRestriction stored procedure in its own transaction to lock or
        ''' unlock a task's restrictions, passing the lock state through unchanged. It returns 1
        ''' whether the task id was invalid or the call committed.
        ''' </summary>
        Public Function LockUnlockTaskRestrictions(ByVal sTaskId As String, ByVal sResourceId As String, ByVal bLockRestriction As Boolean) As Int64
            Dim oDBAccess As DBAccess = Nothing
            Dim arlParameters As ArrayList = New ArrayList

            If Not (CPUtilities.ValidateGuidList(sTaskId) = True) Then
                Return 1
            End If
            Try
                If Me.msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
                Else
                    oDBAccess = New DBAccess()
                End If
                ' @ResourceId is always sent as DBNull. The caller's id travels only as @UserId,
                ' and it is not validated first, so a malformed value throws during parsing inside
                ' the Try.
                arlParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, DBNull.Value))
                arlParameters.Add(New CPDBParameter("@UserId", DbType.Guid, New Guid(sResourceId.ToUpper)))
                arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                arlParameters.Add(New CPDBParameter("@LockRestriction", DbType.Boolean, bLockRestriction))
                ' The procedure is named directly and called with CommandType.StoredProcedure,
                ' then committed at once. The rollback path below handles any failure.
                oDBAccess.ExecuteWithTran("LockAssignmentRestriction", arlParameters, CommandType.StoredProcedure, Me.miCommandTimeout)
                oDBAccess.CommitTran()
            Catch ex As Exception
                Try
                    oDBAccess.RollbackTran()
                Catch ex1 As Exception
                End Try
                Throw New Exception("Albezo.Task.LockUnlockTaskRestrictions -> " + ex.Message)
            Finally
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return 1
        End Function

        Public Function RemoveTaskRestrictions(ByVal sTaskId As String, ByVal sResourceId As String, Optional ByVal bNoUpdateTask As Boolean = False) As Int64
            Dim oDBAccess As DBAccess = Nothing
            Dim arlParameters As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty

            If Not (CPUtilities.ValidateGuidList(sTaskId) = True) Then
                Return 1
            End If
            Try
                If Me.msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
                Else
                    oDBAccess = New DBAccess()
                End If
                arlParameters.Add(New CPDBParameter("@UserId", DbType.Guid, New Guid(sResourceId.ToUpper)))
                arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                ' bNoUpdateTask is passed through untouched. What it changes depends on the stored
                ' procedure, not on this method.
                arlParameters.Add(New CPDBParameter("@NoUpdateTask", DbType.Boolean, bNoUpdateTask))

                oDBAccess.ExecuteWithTran("RemoveTaskRestriction", arlParameters, CommandType.StoredProcedure, Me.miCommandTimeout)
                oDBAccess.CommitTran()
            Catch ex As Exception
                Try
                    oDBAccess.RollbackTran()
                Catch ex1 As Exception
                End Try
                Throw New Exception("Albezo.Task.RemoveTaskRestrictions -> " + ex.Message)
            Finally
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return 1
        End Function

        ''' <summary>
        ''' Runs the GetParentOrAffectedTasks stored procedure for a resource and task and returns
        ''' its result sets. Both ids must parse as Guids or the call fails inside the Try.
        ''' </summary>
        Public Function GetAllParentOrAffectedTasks(ByVal sResourceId As String, ByVal sTaskId As String, ByVal bTreeType As Boolean) As DataSet
            Dim arlParameters As ArrayList = Nothing
            Dim dsData As New DataSet
            Try
                arlParameters = New ArrayList()
                arlParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId.ToUpper), ParameterDirection.Input))
                arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper), ParameterDirection.Input))
                ' bTreeType reaches the procedure as @GetType, so this one flag picks between the
                ' parent and affected listings without changing anything on this side.
                arlParameters.Add(New CPDBParameter("@GetType", DbType.Boolean, bTreeType, ParameterDirection.Input))
                Me.ExecuteSPToDataset("GetParentOrAffectedTasks", arlParameters, dsData, "")
            Catch ex As Exception
                ' The prefix in this message is GetAllAffectedTasks rather than the method name,
                ' so a search of the logs has to use that text.
                Throw New Exception("Albezo.Task.GetAllAffectedTasks -> " + ex.Message)
            Finally
                If arlParameters IsNot Nothing Then
                    arlParameters.Clear()
                    arlParameters = Nothing
                End If
            End Try
            Return dsData
        End Function

        ''' <summary>
        ''' Asks the database function F_CheckTaskIsDependent about one task and converts its single
        ''' scalar to Boolean. It returns False for an invalid id or when no row comes back.
        ''' </summary>
        Public Function IsTaskDependent(ByVal sTaskId As String) As Boolean
            Dim oDBAccess As DBAccess = Nothing
            Dim arlParameters As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim oReader As IDataReader = Nothing
            Dim blnReturn As Boolean = False

            If Not (CPUtilities.ValidateGuidList(sTaskId) = True) Then
                Return blnReturn
            End If
            Try
                If Me.msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
                Else
                    oDBAccess = New DBAccess()
                End If

                ' The SQL text is chosen from the Provider app setting rather than from
                ' msProvider. SqlClient gets a bare SELECT, and OleDB gets the same call with FROM
                ' DUAL appended.
                If (System.Configuration.ConfigurationManager.AppSettings("Provider") = "SqlClient") Then
                    sSQL = "SELECT [dbo].[F_CheckTaskIsDependent](?)"
                ElseIf (System.Configuration.ConfigurationManager.AppSettings("Provider") = "OleDB") Then
                    sSQL = "SELECT [dbo].[F_CheckTaskIsDependent](?) FROM DUAL"
                End If

                ' The id is not upper-cased here as it is elsewhere, which makes no difference
                ' because Guid parsing ignores case.
                arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId)))
                ' CommandBehavior.CloseConnection ties the connection to the reader, so closing
                ' the reader in Finally also closes the connection before ReleaseObjects runs.
                oReader = oDBAccess.ExecuteReader(sSQL, arlParameters, CommandType.Text, CommandBehavior.CloseConnection, Me.miCommandTimeout)
                ' Only the first column of the first row is read. A NULL value there would make
                ' Convert.ToBoolean throw, and that exception is wrapped by the Catch.
                If oReader.Read Then
                    blnReturn = Convert.ToBoolean(oReader.GetValue(0))
                End If
            Catch ex As Exception
                Throw New Exception("Albezo.Task.IsTaskDependent -> " + ex.Message)
            Finally

                If oReader IsNot Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                    oReader = Nothing
                End If

                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return blnReturn
        End Function

        ''' <summary>
        ''' Reads the EnableResourceLeveling setting from ServerSettings and returns it as Boolean,
        ''' or False when the table has no rows.
        ''' </summary>
        Public Function IsSysResLevelingEnable() As Boolean
            Dim oDBAccess As DBAccess = Nothing
            Dim sSQL As String = String.Empty
            Dim oReader As IDataReader = Nothing
            Dim blnReturn As Boolean = False

            Try
                If Me.msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
                Else
                    oDBAccess = New DBAccess()
                End If

                sSQL = "SELECT EnableResourceLeveling FROM ServerSettings"

                ' No parameters are passed and there is no WHERE clause, so the value comes from
                ' whichever row the database returns first.
                oReader = oDBAccess.ExecuteReader(sSQL, Nothing, CommandType.Text, CommandBehavior.CloseConnection, Me.miCommandTimeout)
                ' A DBNull in the column makes Convert.ToBoolean throw InvalidCastException, which
                ' surfaces wrapped with this method's prefix rather than as False.
                If oReader.Read Then
                    blnReturn = Convert.ToBoolean(oReader.GetValue(0))
                End If
            Catch ex As Exception
                Throw New Exception("Albezo.Task.IsSysResLevelingEnable -> " + ex.Message)
            Finally

                If oReader IsNot Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                    oReader = Nothing
                End If

                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return blnReturn
        End Function

        ''' <summary>
        ''' Returns True when any task reported by FT_GetTaskDependencyIds for this task, other than
        ''' the task itself, has a RecordLock row of type TSK. It returns False for an invalid id.
        ''' </summary>
        Public Function HasEditingPredecessor(ByVal sTaskId As String) As Boolean
            Dim oDBAccess As DBAccess = Nothing
            Dim arlParameters As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim oReader As IDataReader = Nothing
            Dim blnReturn As Boolean = False

            If Not (CPUtilities.ValidateGuidList(sTaskId) = True) Then
                Return blnReturn
            End If
            Try
                If Me.msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
                Else
                    oDBAccess = New DBAccess()
                End If

                ' SELECT TOP 1 1 only tests for existence. The second ? excludes the task itself,
                ' so its own lock does not count as an editing predecessor.
                sSQL = " SELECT TOP 1 1 FROM dbo.FT_GetTaskDependencyIds(?, 1) ft " &
                       " INNER JOIN RecordLock r ON r.RecordId=ft.TaskId and RecordType='TSK' " &
                       " where TaskId <> ? "

                ' The id is bound twice, once for the function argument and once for the
                ' exclusion, to match the two positional placeholders.
                arlParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId)))
                arlParameters.Add(New CPDBParameter("@TaskId1", DbType.Guid, New Guid(sTaskId)))
                oReader = oDBAccess.ExecuteReader(sSQL, arlParameters, CommandType.Text, CommandBehavior.CloseConnection, Me.miCommandTimeout)
                ' Any returned row means True. The column value is never read.
                If oReader.Read Then
                    blnReturn = True
                End If
            Catch ex As Exception
                ' This message carries the IsTaskDependent prefix, so failures from this method
                ' appear in the logs under that name.
                Throw New Exception("Albezo.Task.IsTaskDependent -> " + ex.Message)
            Finally

                If oReader IsNot Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                    oReader = Nothing
                End If

                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return blnReturn
        End Function

    End Class
End Namespace
