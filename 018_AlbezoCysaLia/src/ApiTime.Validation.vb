' Validates an ApiTime record before it is saved, and supplies the time-entry lookups that
' validation uses. ValidateMe is the entry point: it checks the resource and task ids, sets
' _bFedAudit through IsFedAudit so the description and comment rules can apply, enforces the
' update-only rules, and checks the billing office unless the PPP feature is on. It then hands off
' to ValidateWorkLocAndCode. That method loads defaults through GetWorkDefaults into the mbAllowTA
' and msDef fields, fills or replaces the work location and work code ids, and checks each one
' through TimesheetCommand. GetApprovableTimesXml separately builds an XML list of time ids and
' filters it through ValidateCutoffDate. Every method clones mCPEx, records errors on the clone
' and copies them back into mCPEx in its Finally block, so mCPEx gathers the findings of the whole
' chain.
Imports System.Text
Imports System.Xml.Linq
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient

Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessBase.BusinessConstants
Imports Albezo.Base.BusinessBase.LookupTables
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.CPSettings
Imports Albezo.BusinessServices
Imports Albezo.BusinessServices.Timesheet

Partial Public Class ApiTime
    Inherits APIEntityBase
    Implements ITimeBase

#Region "Properties"
#End Region

#Region "Validate"

    ''' <summary>
    ''' Runs the checks in a fixed order and collects every finding in mCPEx rather than stopping at
    ''' the first one. The Boolean result depends only on El, which holds the code of the last check
    ''' that assigned it. Checks that only call SetError with InvalidParam record an error in mCPEx
    ''' but leave El at zero. objOriginal is read only in the update branch, to compare dates.
    ''' </summary>
    Private Function ValidateMe(ByVal objOriginal As ApiTime) As Boolean
        ' Working copy of the shared exception object. Errors land here first and are merged into
        ' mCPEx in the Finally block, so callers read the results from mCPEx.
        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame)
        Dim El As Integer = 0
        Dim sBillingOfficeId As String = String.Empty

        Try
            ' Resource
            If Len(Resource.Id) = 0 Then
                ' A missing resource id sets El, so ValidateMe returns False, in addition to
                ' recording the error.
                El = ErrorTypes.InvalidResId
                ex.SetError(El, "", True, "")
            Else
                ' A present but malformed id is recorded as InvalidParam, with the field name as
                ' detail. El is left unchanged here.
                If Not COMUtility.IsValidId(Resource.Id, False) Then
                    ex.SetError(ErrorTypes.InvalidParam, " [Resource.Id]", True, "")
                End If
            End If

            ' Task
            If Len(Task.Id) = 0 Then
                El = ErrorTypes.InvalidTaskId
                ex.SetError(El, "", True, "")
            Else
                If Not COMUtility.IsValidId(Task.Id, False) Then
                    ex.SetError(ErrorTypes.InvalidParam, " [Task.Id]", True, "")
                End If
            End If

            '[Description] - required if it is a Fed <entity> request. 
            'Federal Audit code
            IsFedAudit()
            ' IsFedAudit must run just before this line because it sets _bFedAudit from the task.
            ' Trim makes a description of only spaces count as empty: "   " has trimmed length 0.
            If _bFedAudit AndAlso Trim(Description).Length = 0 Then
                El = ErrorTypes.FedAuditDescriptionRequired
                ex.SetError(El, "", False, "")
            End If

            ' Update Specific - Comments 
            If _Action = CPObjectAction.Update Then
                'Time.Date can not be changed on update
                If DateDiff(DateInterval.Day, objOriginal.TimeDate, TimeDate) <> 0 Then
                    ' DateDiff by Day compares calendar dates. Moving an entry from 09:00 to 17:00
                    ' on the same day gives 0 and passes, while any move to another day gives a
                    ' non-zero count and is rejected.
                    El = ErrorTypes.TimeForDiffDateUpdate
                    ex.SetError(El, "", True, "")
                End If
                'can only update unsubmitted time
                If Not TimesheetCommand.IsUnsubmittedTime(New Guid(TimeId)).OutputBoolean Then
                    ' TimeId is parsed as a Guid for this query. A TimeId that is not a Guid
                    ' string throws, and the Catch below handles it.
                    El = ErrorTypes.InvalidParentTimeStatus
                    ex.SetError(El, "", True, "")
                End If
                '[Comments] - required if it is a Fed <entity> record. Needed when [UpdateTime].
                If _bFedAudit AndAlso Trim(Comments).Length = 0 Then
                    ' Comments are required only when a record under _bFedAudit is updated, unlike
                    ' Description, which is checked for every action.
                    El = ErrorTypes.FedAuditCommentsRequired
                    ex.SetError(El, "", False, "")
                End If
            End If

            ' Setup Work Location and Work Code Defaults
            If Not CPFeatures.CheckFeature(mCPCon.AlbezoUserId, "PPP") Then
                ' When the PPP feature is not enabled for the user, the task must resolve to a
                ' billing office. The Guid from GetBillingOfficeIdByTask is turned back into a
                ' string so IsValidId can test it. An empty Task.Id makes New Guid throw here.
                sBillingOfficeId = TimesheetCommand.GetBillingOfficeIdByTask(New Guid(Me.Task.Id.ToString)).OutputGuid.ToString

                If Not COMUtility.IsValidId(sBillingOfficeId, False) Then
                    ex.SetError(ErrorTypes.InvalidParam, "[BillingOfficeId], please check task.", True, "")
                End If
            End If


            ' Work location and work code checks run last, after the resource and task ids have
            ' been checked. Their findings reach the caller through mCPEx.
            ValidateWorkLocAndCode()

        Catch objException As Exception
            ' An unexpected exception, such as New Guid on an empty or malformed id, is copied
            ' into the working exception object, and the remaining checks in the Try block are
            ' skipped.
            ValidateMe = False
            ex.CopyError(objException, True)
        Finally
            ' Runs whether or not an exception occurred. It merges this method's findings into
            ' mCPEx, writes the logs and disposes of the clone.
            mCPEx.CopyError(ex, False)
            mCPEx.WriteLogs(False)
            ex.Dispose()
        End Try

        If El <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Makes the four work ids (location group, location, code category, code) agree with the
    ''' defaults and permissions for the resource on the task, then checks each id through
    ''' TimesheetCommand.ValidateWorkLocAndCodeForTime. It can change the ids on the object: on
    ''' creation it fills or replaces them from the defaults, and after each check it swaps a value
    ''' for the default when overriding is not allowed.
    ''' </summary>
    Private Function ValidateWorkLocAndCode() As Boolean
        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame)
        ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, "Validate project", "[ValidateWorkLocAndCode]")

        Try

            ' Loads mbAllowTALocOverride, mbAllowTAWorkCodeOverride and the msDef ids, which every
            ' step below reads. A result of -1 means the lookup threw, and the fields keep
            ' whatever values they already held.
            Dim El As Short = GetWorkDefaults()
            If El <> 0 Then ex.SetError(El, "Error to get work defaults.", True, "")

            ' For Creation
            If mAction = CPObjectAction.Creation Then

                ' For Work Location When [AllowTALocOverride] is False
                ' Ignore the worklocationid and worklocationgroupid passed in [ResourceAssignment], use the Resource Manager defaults instead.
                If Not mbAllowTALocOverride Then
                    ' Without location override permission, any value the client sent is replaced,
                    ' even a valid one.
                    WorkLocationGroup.Id = msDefWorkLocationGroupId
                    WorkLocation.Id = msDefWorkLocationId
                Else
                    ' When [AllowTALocOverride] is True,
                    ' at Assignment default work location group should be used if nothing is passed in the WorkLocationGroup and WorkLocation of [ResourceAssignment].
                    If Me.WorkLocationGroup.Id = String.Empty Then
                        ' With permission, a client value is kept and only empty ids fall back to
                        ' the defaults. Group and location are filled independently, so a client
                        ' group can end up paired with the default location.
                        Me.WorkLocationGroup.Id = msDefWorkLocationGroupId
                    End If
                    If Me.WorkLocation.Id = String.Empty Then
                        Me.WorkLocation.Id = msDefWorkLocationId
                    End If
                End If

                ' For WorkCode When [AllowTAWorkCodeOverride] is False
                ' Ignore the workcategoryid and workcodeid passed in [ResourceAssignment], use the Resource Manager defaults instead. 
                If Not mbAllowTAWorkCodeOverride Then
                    ' Same rule as for locations, driven by mbAllowTAWorkCodeOverride instead.
                    WorkCodeCategory.Id = msDefWorkCodeCategoryId
                    WorkCode.Id = msDefWorkCodeId
                Else
                    ' When [AllowTAWorkCodeOverride] is True,
                    ' at Assignment default Work Code Category and Work Code should be used if nothing is passed in the WorkCodeCategoryand WorkCode id band of [ResourceAssignment].
                    If Me.WorkCodeCategory.Id = String.Empty Then
                        Me.WorkCodeCategory.Id = msDefWorkCodeCategoryId
                    End If
                    If Me.WorkCode.Id = String.Empty Then
                        Me.WorkCode.Id = msDefWorkCodeId
                    End If
                End If

            End If

            ' Work Location
            ' 1) Check [WorkLocationGroup] - required
            ' Did not input work location group
            If Len(WorkLocationGroup.Id) = 0 Then
                ' An empty id still reaches the Guid conversion below, where New Guid("") throws a
                ' FormatException. The Catch then records it, and the remaining checks are
                ' skipped.
                El = ErrorTypes.InvalidWorkLocGroupId
                ex.SetError(El, "", True, "")
            End If

            ' input work location group, check if allowed
            ' for create, values allowed in Resource Manager defaults if [AllowTALocOverride] is False
            ' for create or update, values allowed at Assignment defaults if [AllowTALocOverride] is True
            Dim iValidation As Integer = TimesheetCommand.ValidateWorkLocAndCodeForTime(New Guid(Resource.Id), New Guid(Me.Task.Id), "WLG", Guid.Empty, New Guid(WorkLocationGroup.Id), False).OutputNumeric
            ' ValidateWorkLocAndCodeForTime answers with a number. 0 means the id does not exist,
            ' 2 means it is not allowed, and any other value passes. The "WLG" check has no
            ' parent, so Guid.Empty is passed in the parent slot.
            If iValidation = 0 Then
                El = ErrorTypes.InvalidParam
                ex.SetError(El, " the worklocation group id is not exists." & "", True, "")
            ElseIf iValidation = 2 Then
                ' Not Allowed As <workLocationGroupId> value
                El = ErrorTypes.NotAllowedWorkLocGrpId
                ex.SetError(El, "", True, "")
            ElseIf Not mbAllowTALocOverride Then
                ' Ignore the worklocationid and worklocationgroupid passed in [ResourceAssignment],
                ' use the Resource Manager or project defaults instead.
                If COMUtility.CompareGuid(WorkLocationGroup.Id, msDefWorkLocationGroupId) = False Then
                    ' A valid but non-default group is replaced with the default, and only a
                    ' warning is raised. This replacement must happen before the location check
                    ' below, which passes the group id as the parent of the location.
                    WorkLocationGroup.Id = msDefWorkLocationGroupId
                    ex.SetWarnings(ErrorTypes.IgnoredInvalidWLGId, "")
                End If
            End If

            ' 2) Check worklocation -required
            ' Did not input work location
            If Len(WorkLocation.Id) = 0 Then
                El = ErrorTypes.InvalidWorkLoc
                ex.SetError(El, "", True, "")
            End If

            ' The location is checked with the group settled above as its parent, so any change
            ' made to the group affects this result.
            iValidation = TimesheetCommand.ValidateWorkLocAndCodeForTime(New Guid(Resource.Id), New Guid(Me.Task.Id), "WL", New Guid(WorkLocationGroup.Id), New Guid(WorkLocation.Id), False).OutputNumeric
            If iValidation = 0 Then
                El = ErrorTypes.InvalidParam
                ex.SetError(El, " worklocation id is not exists." & "", True, "")
            ElseIf iValidation = 2 Then
                ' Not Allowed As <workLocationId> value
                El = ErrorTypes.NotAllowedWorkLocId
                ex.SetError(El, "", True, "")
            ElseIf Not mbAllowTALocOverride Then
                ' Ignore the worklocationid and worklocationgroupid passed in [ResourceAssignment],
                ' use the Resource Manager or project defaults instead.
                If Not COMUtility.CompareGuid(WorkLocation.Id, msDefWorkLocationId) Then
                    ' Same replace-and-warn rule as for the group.
                    WorkLocation.Id = msDefWorkLocationId
                    ex.SetWarnings(ErrorTypes.IgnoredInvalidWLId, "")
                End If
            End If

            ' Work Code
            ' 1) Check WorkCodeCategory - required
            ' Did not input work code category
            If Len(WorkCodeCategory.Id) = 0 Then
                El = ErrorTypes.InvalidWorkCodeCatId
                ex.SetError(El, "", True, "")
            End If

            ' The code category checks mirror the location group checks, keyed by "WCC" and
            ' governed by mbAllowTAWorkCodeOverride.
            iValidation = TimesheetCommand.ValidateWorkLocAndCodeForTime(New Guid(Resource.Id), New Guid(Me.Task.Id), "WCC", Guid.Empty, New Guid(WorkCodeCategory.Id), False).OutputNumeric
            If iValidation = 0 Then
                El = ErrorTypes.InvalidParam
                ex.SetError(El, " workcodecategory id is not exists." & "", True, "")
            ElseIf iValidation = 2 Then
                ' Not Allowed As <workCodeCategoryId> value
                El = ErrorTypes.NotAllowedWCCId
                ex.SetError(El, "", True, "")
            ElseIf Not mbAllowTAWorkCodeOverride Then
                ' Ignore the workcategoryid and workcodeid passed in [ResourceAssignment],
                ' use the Resource Manager defaults instead.
                If Not COMUtility.CompareGuid(WorkCodeCategory.Id, msDefWorkCodeCategoryId) Then
                    WorkCodeCategory.Id = msDefWorkCodeCategoryId
                    ex.SetWarnings(ErrorTypes.IgnoredInvalidWorkCodeCatId, "")
                End If
            End If

            ' 2) Check WorkCode - required
            ' Did not input work code
            If Len(WorkCode.Id) = 0 Then
                El = ErrorTypes.InvalidWorkCodeId
                ex.SetError(El, "", True, "")
            End If

            ' The work code is checked with its category as parent, so the category must already
            ' be final before this call.
            iValidation = TimesheetCommand.ValidateWorkLocAndCodeForTime(New Guid(Resource.Id), New Guid(Me.Task.Id), "WC", New Guid(WorkCodeCategory.Id), New Guid(WorkCode.Id), False).OutputNumeric
            If iValidation = 0 Then
                El = ErrorTypes.InvalidParam
                ex.SetError(El, " workcode id is not exists." & "", True, "")
            ElseIf iValidation = 2 Then
                ' Not Allowed As <workCodeId> value
                El = ErrorTypes.NotAllowedWorkCodeId
                ex.SetError(El, "", True, "")
            ElseIf Not mbAllowTAWorkCodeOverride Then
                ' Ignore the workcategoryid and workcodeid passed in [ResourceAssignment],
                ' use the Resource Manager defaults instead.
                If Not COMUtility.CompareGuid(WorkCode.Id, msDefWorkCodeId) Then
                    WorkCode.Id = msDefWorkCodeId
                    ex.SetWarnings(ErrorTypes.IgnoredInvalidWorkCodeCatId, "")
                End If
            End If

        Catch objException As Exception
            ' An exception stops the checks at that point, including a FormatException from an
            ' empty or non-Guid id. Ids already replaced keep their new values.
            ValidateWorkLocAndCode = False
            ex.CopyError(objException, True)
        Finally
            ' Merges the findings into mCPEx. Logs are written only when this clone holds an
            ' error, unlike ValidateMe, which always writes them.
            mCPEx.CopyError(ex, False)
            If ex.HasError() Then
                ex.WriteLogs(False)
            End If
            ex = Nothing
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns 0 when the lookup runs without an exception, which is the default value of a Short
    ''' function result, and -1 when it throws. One SQL statement supplies the defaults. The first
    ''' SELECT reads assignment-level defaults for the resource on the task. The second reads
    ''' task-level defaults and, through NOT EXISTS, contributes only when the resource has no
    ''' undeleted assignment on the task, so assignment defaults take precedence.
    ''' </summary>
    Private Function GetWorkDefaults() As Short

        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame)
        ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, "Get work Defaults", "[GetWorkDefaults]")

        Dim paramArrayList As New ArrayList
        Dim listDefaultsApi As New ApiLookup
        Dim ds As New DataSet
        Dim strSQL As New StringBuilder(600)

        Try
            ' DISTINCT and UNION collapse duplicate rows, and the result is used only when exactly
            ' one row remains.
            strSQL.Append("SELECT DISTINCT Wlg.WorkLocationGroupId worklocationgroupid, " & vbCrLf)
            strSQL.Append("        wl.WorkLocationId worklocationid, " & vbCrLf)
            strSQL.Append("        Wcc.WorkCodeCategoryId workcodecategoryid, " & vbCrLf)
            strSQL.Append("        wc.WorkCodeId workcodeid, " & vbCrLf)
            strSQL.Append("        Tawd.AllowTALocOverride allowtalocoverride, " & vbCrLf)
            strSQL.Append("        Tawd.AllowTAWorkCodeOverride allowtaworkcodeoverride " & vbCrLf)
            strSQL.Append("FROM   TaskAssignment Ta WITH (NOLOCK) " & vbCrLf)
            strSQL.Append("INNER JOIN TaskAssignmentWorkDefaults Tawd WITH (NOLOCK) ON Ta.TaskAssignmentId = Tawd.TaskAssignmentID " & vbCrLf)
            ' The LEFT JOINs filtered on Deleted = 0x0 keep the row when a default points at a
            ' deleted lookup entry, returning NULL for that id instead of dropping the whole row.
            strSQL.Append("LEFT JOIN WorkLocationGroups Wlg WITH (NOLOCK) ON Wlg.WorkLocationGroupId = Tawd.WorkLocationGroupID AND wlg.Deleted = 0x0 " & vbCrLf)
            strSQL.Append("LEFT JOIN WorkLocations Wl WITH (NOLOCK) ON Wl.WorkLocationId = Tawd.WorkLocationID AND wl.Deleted = 0x0 " & vbCrLf)
            strSQL.Append("LEFT JOIN WorkCodeCategories Wcc WITH (NOLOCK) ON Wcc.WorkCodeCategoryId = Tawd.WorkCodeCategoryID AND wcc.Deleted = 0x0 " & vbCrLf)
            strSQL.Append("LEFT JOIN WorkCodes Wc WITH (NOLOCK) ON Wc.WorkCodeId = Tawd.WorkCodeID AND wc.Deleted = 0x0 " & vbCrLf)
            strSQL.Append("WHERE  Ta.ResourceId = @resourceid " & vbCrLf)
            strSQL.Append("AND ta.Deleted = 0x0 " & vbCrLf)
            strSQL.Append("AND Ta.TaskId = @taskid " & vbCrLf)

            strSQL.Append("UNION " & vbCrLf)

            strSQL.Append("SELECT wlg.WorkLocationGroupId worklocationgroupid, " & vbCrLf)
            strSQL.Append("       wl.WorkLocationId worklocationid, " & vbCrLf)
            strSQL.Append("       wcc.WorkCodeCategoryId workcodecategoryid, " & vbCrLf)
            strSQL.Append("       wc.WorkCodeId workcodeid, " & vbCrLf)
            strSQL.Append("       t.AllowTALocOverride allowtalocoverride, " & vbCrLf)
            strSQL.Append("       t.AllowTAWorkCodeOverride allowtaworkcodeoverride " & vbCrLf)
            strSQL.Append("FROM   Tasks t WITH (NOLOCK) " & vbCrLf)
            strSQL.Append("INNER JOIN TaskWorkDefaults tw WITH (NOLOCK) ON tw.TaskID = t.TaskId " & vbCrLf)
            strSQL.Append("LEFT JOIN WorkLocationGroups wlg WITH (NOLOCK) ON wlg.WorkLocationGroupId = tw.WorkLocationGroupID AND wlg.Deleted = 0x0 " & vbCrLf)
            strSQL.Append("LEFT JOIN WorkLocations wl WITH (NOLOCK) ON wl.WorkLocationId = tw.WorkLocationID  AND wl.Deleted = 0x0 " & vbCrLf)
            strSQL.Append("LEFT JOIN WorkCodeCategories wcc WITH (NOLOCK) ON wcc.WorkCodeCategoryId = tw.WorkCodeCategoryID AND wcc.Deleted = 0x0 " & vbCrLf)
            strSQL.Append("LEFT JOIN WorkCodes wc WITH (NOLOCK) ON wc.WorkCodeId = tw.WorkCodeID AND wc.Deleted = 0x0 " & vbCrLf)
            strSQL.Append("WHERE  t.Deleted = 0x0 " & vbCrLf)
            strSQL.Append("AND tw.TaskID = @TaskId " & vbCrLf)
            strSQL.Append("AND NOT EXISTS( " & vbCrLf)
            strSQL.Append("           SELECT 1 " & vbCrLf)
            strSQL.Append("           FROM" & vbTab & "TaskAssignment ta WITH (NOLOCK) " & vbCrLf)
            strSQL.Append("           WHERE" & vbTab & "ta.Deleted = 0x0 " & vbCrLf)
            strSQL.Append("           AND ta.ResourceId = @resourceid " & vbCrLf)
            strSQL.Append("           AND ta.TaskId =  @TaskId) " & vbCrLf)

            ' Each value is bound once and serves both halves of the UNION.
            paramArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(Task.Id, False)))
            paramArrayList.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(Resource.Id, False)))

            listDefaultsApi.CPConnection = mCPCon

            ds = listDefaultsApi.executeDataSet(strSQL.ToString, paramArrayList, CommandType.Text)

            ' With zero rows, or with more than one distinct combination, nothing is assigned and
            ' the fields keep their previous values.
            If (Not ds Is Nothing) AndAlso (ds.Tables.Count > 0) AndAlso (ds.Tables(0).Rows.Count = 1) Then
                ' The bit columns go straight into the Boolean fields through Visual Basic's
                ' implicit conversion.
                mbAllowTALocOverride = ds.Tables(0).Rows(0).Item("allowtalocoverride")
                mbAllowTAWorkCodeOverride = ds.Tables(0).Rows(0).Item("allowtaworkcodeoverride")
                ' A NULL from a LEFT JOIN arrives as DBNull, whose ToString is an empty string.
                ' ValidateWorkLocAndCode then reports that id as missing.
                msDefWorkLocationGroupId = ds.Tables(0).Rows(0).Item("worklocationgroupid").ToString()
                msDefWorkLocationId = ds.Tables(0).Rows(0).Item("worklocationid").ToString()
                msDefWorkCodeCategoryId = ds.Tables(0).Rows(0).Item("workcodecategoryid").ToString()
                msDefWorkCodeId = ds.Tables(0).Rows(0).Item("workcodeid").ToString()
            End If

            paramArrayList = Nothing
            listDefaultsApi = Nothing
            ds = Nothing

        Catch objException As Exception
            GetWorkDefaults = -1
            ex.CopyError(objException, True)
        Finally
            mCPEx.CopyError(ex, False)
            If ex.HasError() Then
                ex.WriteLogs(False)
            End If
            ex = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds an XML list of time records that have approver records of type 'T', filtered by
    ''' resource, task or both within an inclusive date range. The result is a times root holding
    ''' one time element per accepted row, with attributes id, level "1" and type "t". It returns an
    ''' empty string when the query reports an error, finds no rows, filters out every row or
    ''' throws, and the reason is left in mCPEx.
    ''' </summary>
    Private Function GetApprovableTimesXml(ByVal sResourceId As String, ByVal sTaskId As String, ByVal daStartDate As Date, ByVal daEndDate As Date, ByVal bPPP As Boolean) As String
        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame)
        ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, "Get work Defaults", "[GetWorkDefaults]")

        Dim sRes As String = String.Empty
        Dim paramArrayList As New ArrayList
        Dim listDefaultsApi As New ApiLookup
        Dim ds As New DataSet
        Dim strSQL As New StringBuilder(500)
        Dim sTimeId As String = String.Empty
        Dim sDbResourceId As String = String.Empty
        Dim daDbtimeDate As Date
        Dim xeeRoot As XElement = Nothing

        Try
            ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Objects, sResourceId, "sResourceId: ")
            ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Objects, sTaskId, "sTaskId: ")
            ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Objects, daStartDate, "daStartDate: ")
            ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Objects, daEndDate, "daEndDate: ")
            ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Objects, bPPP, "bPPP: ")

            ' The global context and connection are prepared before any database call.
            InitializeGlobalContext()
            validateConnection()

            ' The required-parameter error is raised only when neither id is valid, so one valid
            ' id is enough. Recording the error does not stop execution, and the query below still
            ' runs.
            If ((Not COMUtility.IsValidId(sResourceId, False)) And (Not COMUtility.IsValidId(sTaskId, False))) Then
                ex.SetError(ErrorTypes.RequiredParam, "ResourceId or TaskId is required.", True, "")
            End If
            ' The date parameters are bound for every branch. BETWEEN includes both ends, so a
            ' record dated daEndDate is returned.
            paramArrayList.Add(New CPDBParameter("@dtStart", DbType.Date, daStartDate))
            paramArrayList.Add(New CPDBParameter("@dtEnd", DbType.Date, daEndDate))

            ' Which id is empty decides the query shape: an empty task id filters by resource
            ' only, an empty resource id filters by task only, and otherwise both filters apply.
            ' For example, sResourceId set with sTaskId "" takes this first branch.
            If (sTaskId.Length = 0) Then

                strSQL.Append("SELECT tr.timeid TimeId, t.resourceid ResourceId, t.timedate TimeDate " & vbCrLf)
                strSQL.Append("FROM   timeapproverrecords tr WITH (NOLOCK) " & vbCrLf)
                strSQL.Append("       INNER JOIN TIME t WITH (NOLOCK) " & vbCrLf)
                strSQL.Append("         ON tr.timetype = 'T' " & vbCrLf)
                strSQL.Append("            AND t.timeid = tr.timeid " & vbCrLf)
                strSQL.Append("WHERE  t.resourceid = @ResourceId " & vbCrLf)
                strSQL.Append("       AND (t.timedate BETWEEN @dtStart AND @dtEnd)")
                paramArrayList.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(sResourceId, False)))

            ElseIf (sResourceId.Length = 0) Then

                strSQL.Append("SELECT tr.timeid TimeId, t.resourceid ResourceId, t.timedate TimeDate " & vbCrLf)
                strSQL.Append("FROM   timeapproverrecords tr WITH (NOLOCK) " & vbCrLf)
                strSQL.Append("       INNER JOIN TIME t WITH (NOLOCK) " & vbCrLf)
                strSQL.Append("         ON tr.timetype = 'T' " & vbCrLf)
                strSQL.Append("            AND t.timeid = tr.timeid " & vbCrLf)
                strSQL.Append("WHERE  t.taskid = @TaskId " & vbCrLf)
                strSQL.Append("       AND (t.timedate BETWEEN @dtStart AND @dtEnd)")
                paramArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(sTaskId, False)))
            Else

                strSQL.Append("SELECT tr.timeid TimeId, t.resourceid ResourceId, t.timedate TimeDate " & vbCrLf)
                strSQL.Append("FROM   timeapproverrecords tr WITH (NOLOCK) " & vbCrLf)
                strSQL.Append("       INNER JOIN TIME t WITH (NOLOCK) " & vbCrLf)
                strSQL.Append("         ON tr.timetype = 'T' " & vbCrLf)
                strSQL.Append("            AND t.timeid = tr.timeid " & vbCrLf)
                strSQL.Append("WHERE  t.resourceid = @ResourceId and t.taskid = @TaskId " & vbCrLf)
                strSQL.Append("       AND (t.timedate BETWEEN @dtStart AND @dtEnd)")
                paramArrayList.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(sResourceId, False)))
                paramArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(sTaskId, False)))
            End If

            listDefaultsApi.CPConnection = mCPCon
            ds = listDefaultsApi.executeDataSet(strSQL.ToString, paramArrayList, CommandType.Text)

            ' A database error reported by ApiLookup is copied over and the method returns at
            ' once. The Finally block still merges the error into mCPEx.
            If listDefaultsApi.CPException.HasError() Then
                ex.CopyError(listDefaultsApi.CPException, False)
                Return String.Empty
            End If

            If (Not ds Is Nothing) AndAlso (ds.Tables.Count > 0) AndAlso (ds.Tables(0).Rows.Count > 0) Then

                Dim xeTime As XElement
                Dim bIsValid As Boolean = True

                xeeRoot = XElement.Parse("<times/>")

                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    sDbResourceId = COMUtility.Guid2String(ds.Tables(0).Rows(i).Item("ResourceId"))
                    sTimeId = COMUtility.Guid2String(ds.Tables(0).Rows(i).Item("TimeId"))
                    daDbtimeDate = ds.Tables(0).Rows(i).Item("TimeDate")

                    ' Unless bPPP is set, each row goes to ValidateCutoffDate with its own
                    ' resource and date. A False result logs a warning, records CutoffDateReached
                    ' and leaves that row out, and the loop carries on with the next row.
                    If (Not bPPP) AndAlso (Not ValidateCutoffDate(sDbResourceId, sTimeId, daDbtimeDate)) Then
                        ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Warning, sTimeId, "RequTimeId within closed period: ")
                        ex.SetError(ErrorTypes.CutoffDateReached, "", False, "")
                        bIsValid = False
                    End If

                    If (bIsValid = True) Then
                        xeTime = New XElement("time")
                        'add id attr
                        xeTime.SetAttributeValue("id", sTimeId)
                        'add level attr
                        xeTime.SetAttributeValue("level", 1)
                        'add type attr
                        xeTime.SetAttributeValue("type", "t")
                        xeeRoot.Add(xeTime)
                    End If
                    ' Reset for the next row, so one rejected row does not exclude the rows after
                    ' it.
                    bIsValid = True
                Next
            Else
                ' No rows in range is reported as NoTimeFound and gives an empty result.
                ex.SetError(ErrorTypes.NoTimeFound, "", False, "")
                sRes = String.Empty
            End If

            ' A root with no children, which happens when every row was excluded, also gives an
            ' empty string.
            If Not xeeRoot Is Nothing AndAlso xeeRoot.HasElements Then
                sRes = xeeRoot.ToString()
            End If

        Catch objException As Exception
            sRes = String.Empty
            ex.CopyError(objException, True)
        Finally
            mCPEx.CopyError(ex, False)
            If ex.HasError() Then
                ex.WriteLogs(False)
            End If
            ex = Nothing
            paramArrayList = Nothing
            listDefaultsApi = Nothing
            ds = Nothing
        End Try
        GetApprovableTimesXml = sRes
    End Function

    ''' <summary>
    ''' Looks up the billing office of the time record's task, asks
    ''' TimesheetCommand.CheckCutoffDates for the cutoff state of that office, resource and date,
    ''' and returns the resulting flag. The reply is split on the delimiter "|1||" with empty pieces
    ''' removed. The flag is True only when the third remaining piece is exactly "1".
    ''' </summary>
    Private Function ValidateCutoffDate(ByVal sResId As String, ByVal sTimeId As String, ByVal dtTimeDate As Date) As Boolean
        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame)
        ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, "Validate project", "[ValidateWorkLocAndCode]")

        Dim sCutOffDatesArray As String = String.Empty
        Dim sBillingOfficeId As String = String.Empty
        Dim bIsPeriodClosed As Boolean = False

        Try
            ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Objects, sResId, "sResId: ")
            ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Objects, sTimeId, "sTimeId: ")
            ex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Objects, dtTimeDate, "dtTimeDate: ")

            'first: obtain billing office id from time parent task.
            sBillingOfficeId = TimesheetCommand.GetBillingOfficeId(New Guid(sTimeId)).OutputGuid.ToString

            'validate billing office id
            If Not COMUtility.IsValidId(sBillingOfficeId, False) Then
                ' A missing billing office is recorded as an error, but the cutoff call below
                ' still runs with that value.
                ex.SetError(ErrorTypes.RequiredParam, "[sBillingOfficeId]", True, "")
            End If

            'get cutoff dates
            Dim sCutOffDatesXml As String = TimesheetCommand.CheckCutoffDates(New Guid(sBillingOfficeId), COMUtility.String2Guid(sResId, False), "T", dtTimeDate).CutOffDatesArray
            ' Fewer than three pieces makes index 2 throw. The Catch records the error, and the
            ' method returns the flag's initial value of False.
            sCutOffDatesArray = sCutOffDatesXml.Split(New String() {"|1||"}, StringSplitOptions.RemoveEmptyEntries)(2).ToString()
            If (sCutOffDatesArray = "1") Then
                bIsPeriodClosed = True
            Else
                bIsPeriodClosed = False
            End If

        Catch objException As Exception
            ValidateCutoffDate = False
            ex.CopyError(objException, True)
        Finally
            mCPEx.CopyError(ex, False)
            If ex.HasError() Then
                ex.WriteLogs(False)
            End If
            ex = Nothing
        End Try

        Return (bIsPeriodClosed)
    End Function

    ''' <summary>
    ''' Sets _bFedAudit from TimesheetCommand.IsFedAudit for the current Task.Id. ValidateMe reads
    ''' the flag right after calling this, so it must run first. On any exception, such as a
    ''' non-Guid Task.Id, the flag is False, and the description and comments requirements are not
    ''' applied.
    ''' </summary>
    Private Sub IsFedAudit()
        Dim objException As ApiException = mCPEx.Clone

        objException.SetSource(New StackFrame)
        objException.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, "Check the federal audit status for time record", "[IsFedAudit]")

        Try
            validateConnection()

            _bFedAudit = Timesheet.TimesheetCommand.IsFedAudit(New Guid(Task.Id)).OutputBoolean

        Catch objObjException As Exception
            _bFedAudit = False
            objException.CopyError(objObjException, True)
        Finally
            mCPEx.CopyError(objException, False)
            ' Logs are written on every call, not only when an error was recorded.
            objException.WriteLogs(False)
            objException = Nothing
        End Try

    End Sub

#End Region

End Class
