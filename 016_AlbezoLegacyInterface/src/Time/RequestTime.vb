' Exposes request-time records to COM clients: it adds a booked time row, deletes one, and updates
' one, with optional audit history. Each public method turns a variable-length list of name/value
' parameter arrays into a fixed, position-indexed parameter array and passes it to a stored
' procedure through COMUtils. Update wraps all of its database calls in a TransactionHelper that
' is committed at the end or aborted on error. When auditing is requested, Update loads the
' localized strings into TimeShared.mdicStrings before it calls UpdateTimeHistory, which reads
' them. The strings must be loaded first because UpdateTimeHistory does not load them itself.
Imports System.Runtime.InteropServices

Namespace Time
''' <summary>
''' The fixed Guid and ProgId identify this class to COM clients, and the AutoDual class interface
''' exposes its public methods to both early-bound and late-bound callers.
''' </summary>
<ComVisible(True)> _
<Guid("933dfe9c-00f9-456d-8393-65eb8ce83373")> _
<ProgId("CPTime.RequestTime")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class RequestTime
    Inherits Executor

    Private Const msOBJECT_NAME As String = "Albezo.Time.RequestTime"

    'Add new RequestTime information when booking time on behalf of a resource.
    'Uses stored proc COM_AddRequestTime
    'Parameters:  ByVal oDBConnection
    '             ByVal sRequestId        - Unique Id for Request that new request time is related to
    '             ByVal sResourceId       - Resource the hours are being booked for
    '             ByVal sCreatedBy        - Resource making changes
    '             ByVal avParameters      - Array of Column/Value pairs.
    Public Function Add(ByVal oDBConnection As Object, ByVal sRequestId As String, ByVal sResourceId As String, ByVal sCreatedBy As String, ByVal ParamArray avParameters As Object()) As String

        ' Empty is the default result, so every early exit and the error path return an empty
        ' string; only a completed insert returns the new id.
        Add = String.Empty

        On Error GoTo ErrorHandler

        ' All three ids are required; with any of them empty nothing is written and no unique id
        ' is used.
        If Len(sRequestId) = 0 Or Len(sResourceId) = 0 Or Len(sCreatedBy) = 0 Then
            Return String.Empty
        End If

        Dim iCount As Int16, iLoop As Int16, iLast As Int16
        Dim oPassedParameters As Object, sTimeId As String = String.Empty, aParameters As Object()

        ' ParamArray bounds run from 0, so UBound is -1 when the caller passes no column/value
        ' pairs; that case is rejected below.
        iCount = LBound(avParameters)
        iLast = UBound(avParameters)

        ' Each converted entry is read later as a five-slot array matching the literal arrays
        ' built here: name at index 0, then type, direction, size, and the value at index 4.
        oPassedParameters = COMUtils.ASPParmTOADOParm(avParameters)

        If iLast = -1 Then
            Return String.Empty
        End If

        sTimeId = COMUtils.GetUniqueId()
        ' A nonzero length counts as True. An empty id skips the insert and runs on into the
        ' handler label below, so Add then returns an empty string.
        If Len(sTimeId) Then
            'Resize array for the base parameters.
            ReDim aParameters(17)
            ' Slots 0 to 3 always hold the ids. Slots 4 to 17 are filled by name in the loop
            ' below, and this array's order is the order handed to the stored procedure.
            aParameters(0) = New Object() {"RequestId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sRequestId}
            aParameters(1) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
            aParameters(2) = New Object() {"BookedByResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy} '/* PROMAPP-9034 */
            aParameters(3) = New Object() {"RequestTimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}

            For iLoop = iCount To iLast
                ' UCase makes name matching case-insensitive. Names not listed are dropped without
                ' error, and a repeated name overwrites the slot it filled earlier.
                Select Case (UCase(oPassedParameters(iLoop)(0)))

                    Case "DESCRIPTION"
                        ' Description is appended as a nineteenth entry only when its value is
                        ' non-empty; otherwise the array keeps 18 entries and no Description
                        ' parameter is sent.
                        If Len(oPassedParameters(iLoop)(4)) > 0 Then
                            ReDim Preserve aParameters(18)
                            aParameters(18) = oPassedParameters(iLoop)
                        End If

                    Case "STARTTIME"

                        aParameters(4) = oPassedParameters(iLoop)

                    Case "REGULARHOURS"

                        aParameters(5) = oPassedParameters(iLoop)
                    Case "OVERTIMEHOURS"

                        aParameters(6) = oPassedParameters(iLoop)
                    Case "TIMECODE1"

                        aParameters(7) = oPassedParameters(iLoop)
                    Case "TIMECODE2"

                        aParameters(8) = oPassedParameters(iLoop)
                    Case "TIMECODE3"

                        aParameters(9) = oPassedParameters(iLoop)

                    Case "ADJUSTMENTTIMEPARENT"

                        aParameters(10) = oPassedParameters(iLoop)

                    Case "ADJUSTMENTSTATUS"

                        aParameters(11) = oPassedParameters(iLoop)

                    Case "ADJUSTMENTTIMESTATUS"

                        aParameters(12) = oPassedParameters(iLoop)

                    Case "TIMEZONE"

                        aParameters(13) = oPassedParameters(iLoop)
                    Case "WORKLOCATIONGROUPID"

                        aParameters(14) = oPassedParameters(iLoop)
                    Case "WORKLOCATIONID"

                        aParameters(15) = oPassedParameters(iLoop)
                    Case "WORKCODECATEGORYID"

                        aParameters(16) = oPassedParameters(iLoop)
                    Case "WORKCODEID"

                        aParameters(17) = oPassedParameters(iLoop)

                End Select

            Next

            'Add Transaction Time details
            COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "COM_AddRequestTime", aParameters)

            ' The generated id is returned so the caller can refer to the new row later, for
            ' example in Delete or Update.
            Add = sTimeId
            Exit Function
        End If
        'Ran out of unique numbers - we cannot add Time.

ErrorHandler:
        'Clean up (if required) and raise the error back to the client.
        COMUtils.RaiseErrorToEventLog(True)
        Exit Function

    End Function

    'Delete request details for a given TimeId…does not cancel the owning request.
    'Uses stored proc DeleteRequestTimeByTimeId
    'Parameters:    ByVal oDBConnection
    '               ByVal sTimeId - Unique Id for Time / Request Time
    '               ByVal sUpdatedBy - Resource making changes

    Public Function Delete(ByRef oDBConnection As Object, ByVal sTimeId As String, ByVal sUpdatedBy As String) As Integer

        ' Success also returns 0, as does an empty argument; only the error path can set another
        ' value, namely whatever RaiseErrorToEventLog returns.
        Delete = 0 'Set return value of function to default of zero

        On Error GoTo ErrorHandler

        Dim aParameters(0)

        ' sUpdatedBy is only checked for presence here; it is not passed to the stored procedure.
        If Len(sTimeId) = 0 Or Len(sUpdatedBy) = 0 Then
            Return 0
        End If

        aParameters(0) = New Object() {"RequestTimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}
        COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "DeleteRequestTimeByTimeId", aParameters)

        Exit Function
ErrorHandler:
        'Clean up (if required) and raise the error back to the client.
        Delete = COMUtils.RaiseErrorToEventLog(True)
        Exit Function

    End Function

    'Update Time information
    'Uses stored proc COM_UpdateRequestTimeByTimeId
    'Parameters:    ByVal DBConnection
    '               ByVal sTimeId - Unique Id for Time
    '               ByVal sUpdatedBy - Resource making changes
    '               ByVal avParameters - Array of Column/Value pairs.
    Public Function Update(ByVal oDBConnection As Object, ByVal sTimeId As String, ByVal sUpdatedBy As String, ByVal iAudit As Object, ByVal sComment As String, ByVal LanguageId As Object, ByVal LanguageCode As Object, ByVal ParamArray avParameters As Object()) As Integer
        ' The helper is built from the caller's connection and then assigned over the parameter.
        ' Every later call in this method, including UpdateTimeHistory, therefore receives the
        ' helper and not the raw connection. The caller's own variable is unchanged because the
        ' parameter is ByVal.
        Dim oLocalTrans As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oLocalTrans

        Update = 0 'Set return value of function to default of zero

        On Error GoTo ErrorHandler

        Dim rs As ADODB.Recordset, rsResource As ADODB.Recordset

        Dim iCount As Int16, iLoop As Int16, iLast As Int16
        Dim iParmCount As Integer = 0
        Dim sTemp As String = String.Empty, sQuery As String = String.Empty
        Dim dtParms As Object() = Nothing
        ' In dtParams, rows 0 to 8 are regular hours, overtime hours, description, location group
        ' id, location id, code category id, code id, adjusted regular hours and adjusted overtime
        ' hours. Column 0 holds the stored value, column 1 the new value, column 2 the stored
        ' display name and column 3 the new display name.
        Dim oParameters As Object, aParameters As Object, dtParams(9, 3)
        Dim sResourceName As String = String.Empty

        If Len(sTimeId) = 0 Or Len(sUpdatedBy) = 0 Then
            Return 0
        End If

        iCount = LBound(avParameters)
        iLast = UBound(avParameters)

        oParameters = COMUtils.ASPParmTOADOParm(avParameters)

        ' An empty ParamArray returns 0 before any transaction work or audit is done.
        If iLast <= -1 Then
            Return 0
        End If

        iParmCount = 0
        ' Unlike Add, slot 0 is TimeId, slot 1 is UpdatedBy and Description goes in slot 17. The
        ' stored procedure receives this fixed 18-slot order.
        ReDim aParameters(17)

        For iLoop = iCount To iLast
            Select Case (UCase(avParameters(iLoop)(0)))
                Case "DESCRIPTION"

                    aParameters(17) = oParameters(iLoop)
                    ' Each known field is also copied into column 1 of dtParams so the audit step
                    ' can compare it with the stored value. CSng turns "7.5" into 7.5, and a
                    ' non-numeric hours value raises an error that sends control to the handler,
                    ' which aborts the transaction.
                    dtParams(2, 1) = Trim(oParameters(iLoop)(4))
                Case "REGULARHOURS"

                    aParameters(2) = oParameters(iLoop)
                    dtParams(0, 1) = CSng(oParameters(iLoop)(4))

                Case "OVERTIMEHOURS"

                    aParameters(3) = oParameters(iLoop)
                    dtParams(1, 1) = CSng(oParameters(iLoop)(4))

                Case "STARTTIME"

                    aParameters(4) = oParameters(iLoop)
                Case "TIMECODE1"

                    aParameters(5) = oParameters(iLoop)
                Case "TIMECODE2"

                    aParameters(6) = oParameters(iLoop)
                Case "TIMECODE3"

                    aParameters(7) = oParameters(iLoop)
                Case "ADJUSTEDREGULARHOURS"

                    aParameters(8) = oParameters(iLoop)
                    dtParams(7, 1) = CSng(oParameters(iLoop)(4))

                Case "ADJUSTEDOVERTIMEHOURS"

                    aParameters(9) = oParameters(iLoop)
                    dtParams(8, 1) = CSng(oParameters(iLoop)(4))

                Case "ADJUSTMENTSTATUS"

                    aParameters(10) = oParameters(iLoop)
                Case "ADJUSTMENTTIMESTATUS"

                    aParameters(11) = oParameters(iLoop)
                Case "TIMEZONE"

                    aParameters(12) = oParameters(iLoop)
                Case "WORKLOCATIONGROUPID"

                    aParameters(13) = oParameters(iLoop)
                    dtParams(3, 1) = oParameters(iLoop)(4)
                Case "WORKLOCATIONID"

                    aParameters(14) = oParameters(iLoop)
                    dtParams(4, 1) = oParameters(iLoop)(4)
                Case "WORKCODECATEGORYID"

                    aParameters(15) = oParameters(iLoop)
                    dtParams(5, 1) = oParameters(iLoop)(4)
                Case "WORKCODEID"

                    aParameters(16) = oParameters(iLoop)
                    dtParams(6, 1) = oParameters(iLoop)(4)

                Case Else
                    'Resize array for query statement.
                    ReDim Preserve dtParms(iParmCount)
                    ' Column names not handled above are gathered here for a second, dynamic
                    ' UPDATE statement. dtParms keeps their values in the same order as the
                    ' placeholders appended to sQuery.
                    dtParms(iParmCount) = oParameters(iLoop)
                    ' The name is wrapped in brackets and any closing bracket is doubled. For
                    ' example, Foo]Bar becomes "[Foo]]Bar] = ?, ", so the name stays a single
                    ' identifier.
                    sQuery = sQuery & "[" & Replace(CStr(oParameters(iLoop)(0)), "]", "]]") & "] = ?, "
                    iParmCount = iParmCount + 1
            End Select
        Next

        ' Audit history is written only when iAudit is 1 and a comment is given; otherwise the
        ' update goes ahead with no history row.
        If iAudit = 1 And Len(sComment) <> 0 Then

            Dim oGetString As New GetString()
            Dim sResourcePls As String, aParam As Object

            ReDim aParam(0)
            If Not oGetString Is Nothing Then
                ' The string table is stored in shared TimeShared state because UpdateTimeHistory
                ' and GetChanges look up these keys; it must be filled before they run.
                TimeShared.mdicStrings = oGetString.GetStrings(LanguageId, LanguageCode, _
                                                    New Object() {"94212", "94214", "94215", "93427", "93428", "93429", "93430", "64368", "64369", "65135", "97192", "97193", "98897"})

            End If
            'Get the resourcename
            rsResource = New ADODB.Recordset
            ' This looks up the display name of the resource making the change. A missing or
            ' deleted resource leaves the name empty instead of failing.
            sResourcePls = "Select Name, AlternateName FROM Resources  WITH (NOLOCK) where ResourceId = ? AND Deleted = 0x0"

            aParam(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
            oLocalTrans.StartTransactionIfNotStarted()
            rsResource = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sResourcePls, aParam)

            If Not rsResource.EOF Then
                sResourceName = CStr(rsResource.Fields("Name").Value)
            Else
                sResourceName = ""
            End If
            rsResource.Close()
            rsResource = Nothing

            'Get details of original request time to support comparison and change for audit records.
            'WI323255 - Getting the original values to check whether it is updated or not.
            sResourcePls = "SELECT RT.RegularHours, RT.OverTimeHours, " & _
                "isnull(RT.Description, ''), RT.WorkLocationGroupId, RT.WorkLocationId, " & _
                "RT.WorkCodeCategoryID, RT.WorkCodeId, WLG.Name AS WLGName, WL.Name AS WLName, " & _
                "WCC.Name AS WCCName, WC.Name AS WCName, R1.Name AS CreatedName, " & _
                "RT.CreatedOn, RT.AdjustedRegularHours, RT.AdjustedOvertimeHours  " & _
                "FROM  RequestTime RT  WITH (NOLOCK) " & _
                "LEFT OUTER JOIN Resources R2  WITH (NOLOCK) ON RT.UpdatedBy = R2.ResourceId " & _
                "JOIN WorkLocations WL  WITH (NOLOCK) ON RT.WorkLocationId = WL.WorkLocationId " & _
                "JOIN WorkLocationGroups WLG  WITH (NOLOCK) ON RT.WorkLocationGroupId = WLG.WorkLocationGroupId " & _
                "JOIN WorkCodeCategories WCC  WITH (NOLOCK) ON RT.WorkCodeCategoryID = WCC.WorkCodeCategoryID " & _
                "JOIN WorkCodes WC  WITH (NOLOCK) ON RT.WorkCodeId = WC.WorkCodeId " & _
                "JOIN Resources R1  WITH (NOLOCK) ON RT.CreatedBy  = R1.ResourceId " & _
                "WHERE RT.RequestTimeId = ?"

            ' The original-row query uses inner joins to the location, group, category, code and
            ' creator tables. A time row whose referenced rows are missing returns no record, so
            ' no history is written for it.
            aParam(0) = New Object() {"RequestTimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}
            oLocalTrans.StartTransactionIfNotStarted()
            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sResourcePls, aParam)

            If Not rs Is Nothing Then
                If Not rs.EOF Then


                    ' The ordinal positions follow the SELECT list. Fields 7 to 10 are the display
                    ' names, 11 is the creator name and 12 is the creation date.
                    dtParams(0, 0) = CSng(rs.Fields(0).Value)
                    dtParams(1, 0) = CSng(rs.Fields(1).Value)
                    dtParams(2, 0) = Trim(rs.Fields(2).Value)
                    dtParams(3, 0) = rs.Fields(3).Value
                    dtParams(4, 0) = rs.Fields(4).Value
                    dtParams(5, 0) = rs.Fields(5).Value
                    dtParams(6, 0) = rs.Fields(6).Value
                    dtParams(7, 0) = CSng(rs.Fields(13).Value)  'Adjusted Regular Hours
                    dtParams(8, 0) = CSng(rs.Fields(14).Value)  'Adjusted Overtime hours

                    'Adding the display columns for History Tracking
                    dtParams(3, 2) = rs.Fields(7).Value
                    dtParams(4, 2) = rs.Fields(8).Value
                    dtParams(5, 2) = rs.Fields(9).Value
                    dtParams(6, 2) = rs.Fields(10).Value
                    'Assigning the previous values
                    If dtParams(3, 0) <> dtParams(3, 1) Or _
                        dtParams(4, 0) <> dtParams(4, 1) Or _
                        dtParams(5, 0) <> dtParams(5, 1) Or _
                        dtParams(6, 0) <> dtParams(6, 1) Then
                        'GETTING Previous Display values for History Tracking

                        ReDim aParam(1)
                        ' New display names are fetched only when one of the four ids changed. The
                        ' group and category names are derived from the new location id and code
                        ' id through the joins, not from the group and category ids that were
                        ' passed in. If no row matches, column 3 stays empty.
                        Dim rs1 As ADODB.Recordset
                        rs1 = New ADODB.Recordset
                        sResourcePls = "SELECT wlg.Name, " & _
                            "wl.Name, " & _
                            "wcc.Name, " & _
                            "wc.Name " & _
                            "FROM WorkLocationGroups wlg WITH (NOLOCK) , " & _
                            "WorkLocations wl WITH (NOLOCK) , " & _
                            "WorkCodeCategories wcc WITH (NOLOCK) , " & _
                            "WorkCodes wc  WITH (NOLOCK) " & _
                            "WHERE wl.Worklocationid=? " & _
                            "AND wlg.WorkLocationGroupid = wl.WorkLocationGroupid " & _
                            "AND wc.Workcodeid=? " & _
                            "AND wcc.WorkCodeCategoryid=wc.WorkCodeCategoryid"

                        aParam(0) = New Object() {"Worklocationid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, dtParams(4, 1)}
                        aParam(1) = New Object() {"Workcodeid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, dtParams(6, 1)}
                        oLocalTrans.StartTransactionIfNotStarted()
                        rs1 = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sResourcePls, aParam)
                        If Not rs1.EOF Then
                            dtParams(3, 3) = rs1.Fields(0).Value
                            dtParams(4, 3) = rs1.Fields(1).Value
                            dtParams(5, 3) = rs1.Fields(2).Value
                            dtParams(6, 3) = rs1.Fields(3).Value
                        End If
                        rs1.Close()
                    End If

                    'Get the Changes Per Field
                    sTemp = TimeShared.GetChanges(dtParams)
                    ' GetChanges builds the change text from dtParams. An empty result means
                    ' nothing tracked changed, and no history row is added.
                    oLocalTrans.StartTransactionIfNotStarted()
                    If Len(sTemp) Then
                        'Store changes into history.
                        'Update History
                        UpdateTimeHistory(oDBConnection, sTimeId, sUpdatedBy, sComment, sTemp, CStr(rs.Fields(11).Value), CDate(rs.Fields(12).Value), sResourceName, Now())

                    End If
                End If
            End If
            ' The original-row recordset is closed only inside the audit branch, because it is
            ' opened only there.
            rs.Close()
            rs = Nothing
        End If

        ' Only the two id slots are set here. Any field not named by the caller is left as Nothing
        ' in its slot when the stored procedure runs.
        aParameters(0) = New Object() {"TimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}
        aParameters(1) = New Object() {"UpdatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
        'Update Time details
        oLocalTrans.StartTransactionIfNotStarted()
        COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "COM_UpdateRequestTimeByTimeId", aParameters)
        ' The dynamic statement runs only when unrecognized column names were collected, and it
        ' runs after the stored procedure inside the same transaction.
        If iParmCount Then
            sQuery = "UPDATE RequestTime SET " & sQuery & _
                "UpdatedBy = ?, UpdatedOn = GetDate() " & _
                "WHERE RequestTimeId = ?"
            aParameters = dtParms
            ' With two extra columns, dtParms has indexes 0 and 1, so iLast is 1. After the
            ' resize, index 2 holds UpdatedBy and index 3 holds TimeId, which matches the last two
            ' placeholders of the UPDATE text.
            iLast = UBound(aParameters)
            'Resize array for the base parameters.  We add two because we also
            'add UpdatedById and TimeId
            ReDim Preserve aParameters(iLast + 2)
            aParameters(iLast + 1) = New Object() {"UpdatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
            aParameters(iLast + 2) = New Object() {"TimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}
            oLocalTrans.StartTransactionIfNotStarted()
            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sQuery, aParameters)
        End If
        ' Reaching this point means every step succeeded, so the transaction opened by any
        ' StartTransactionIfNotStarted call above is completed here.
        oLocalTrans.CompleteTransactionIfActive()
        Exit Function
ErrorHandler:
        ' Either recordset may be open when an error occurs partway through the audit step. Both
        ' are closed before the transaction is aborted.
        If Not rs Is Nothing Then
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.Close()
            End If
            rs = Nothing
        End If
        'CP666333
        If Not rsResource Is Nothing Then
            If rsResource.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsResource.Close()
            End If
            rsResource = Nothing
        End If
        ' Aborting here rolls back the stored-procedure update, the dynamic update and any audit
        ' rows written through the helper.
        oLocalTrans.AbortTransactionIfActive()
        'Clean up (if required) and raise the error back to the client.
        Update = COMUtils.RaiseErrorToEventLog(True)
        Exit Function

    End Function

    ' *** Update (insert) the audit history for the specified request time ***
    '     Input:   Time Id
    '              Resource Id of resource making changes
    '              Comment
    '              History of changes made
    '              Name of resource who created the time
    '              Date the resource created the time
    '              Name of resource making the changes
    '              Date of the update
    Private Sub UpdateTimeHistory(ByRef oDBConnection As Object, ByVal sTimeId As String, ByVal sResourceId As String, ByVal sComment As String, ByVal sHistory As String, ByVal sCName As String, _
                                  ByVal dtCreatedOn As Date, ByVal sUName As String, ByVal dtUpdateon As Object)

        ' aTrace, aDetails and dtAudit hold at most two audit entries: an optional creation entry
        ' at index 0 and the change entry after it.
        Dim sSQL As String = String.Empty
        Dim aParams As Object, rsF As ADODB.Recordset
        Dim sAuditId As String = String.Empty
        Dim aTrace(1), aDetails(1), dtAudit(1)
        Dim iLoop As Int16

        On Error GoTo ErrorHandler
        iLoop = 0

        ' Existing audit rows are read only to find out whether this time row has any history yet.
        sSQL = "SELECT * FROM TimeAudit  WITH (NOLOCK) WHERE TimeId = ?"

        ReDim aParams(0)
        aParams(0) = New Object() {"TimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}
        rsF = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, aParams)

        ' With no prior history, a creation entry naming the creator and creation date is queued
        ' first, so the history begins with the original booking.
        If rsF.BOF And rsF.EOF Then
            aTrace(iLoop) = TimeShared.mdicStrings.Item("94214") & " " & sCName & vbLf & TimeShared.mdicStrings.Item("94215") & " " & dtCreatedOn & vbLf
            aDetails(iLoop) = TimeShared.mdicStrings.Item("97192")
            dtAudit(iLoop) = Now
            iLoop = iLoop + 1
        End If

        rsF.Close()

        ' The change entry holds the updater's name and the change text from GetChanges, with the
        ' user's comment as its details.
        aTrace(iLoop) = TimeShared.mdicStrings.Item("94212") & " " & sUName & vbLf & sHistory
        aDetails(iLoop) = sComment
        ' The change entry is stamped one second after the current time, which keeps it distinct
        ' from a creation entry stamped Now and orders it after that entry.
        dtAudit(iLoop) = DateAdd(DateInterval.Second, 1, Now)


        ' The loop's upper bound is evaluated once, before iLoop is reset to 0. With no prior
        ' history iLoop is 1, giving two inserts; otherwise it is 0, giving one insert.
        For iLoop = 0 To iLoop
            ReDim aParams(5)
            ' Each inserted audit row gets its own freshly generated id.
            sAuditId = COMUtils.GetUniqueId()
            sSQL = "INSERT INTO TimeAudit(TimeAuditId, TimeId, Trace, Details, CreatedOn, CreatedBy) " & _
                "VALUES(?, ?, ?, ?, ?, ?)"

            aParams(0) = New Object() {"AuditId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sAuditId}
            aParams(1) = New Object() {"TimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}
            ' The text parameters are sized at their length plus one.
            aParams(2) = New Object() {"Trace", ADODB.DataTypeEnum.adLongVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Len(aTrace(iLoop)) + 1, aTrace(iLoop)}
            aParams(3) = New Object() {"Details", ADODB.DataTypeEnum.adLongVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Len(aDetails(iLoop)) + 1, aDetails(iLoop)}
            aParams(4) = New Object() {"CreatedOn", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, CDate(dtAudit(iLoop))}
            aParams(5) = New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sResourceId}

            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, aParams)
        Next iLoop
        rsF = Nothing
        Exit Sub

ErrorHandler:

        'PROMAPP-37429 Update Fails - Adjusts TimeAudit History Switches Text During Edit
        'Error in the CP_RequestTime_Update procedure
        'Close any open recordsets
        'CP666333
        If Not rsF Is Nothing Then
            ' Closing only an open recordset avoids raising a second error from inside the
            ' handler.
            If rsF.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsF.Close()
            End If
            rsF = Nothing
        End If

        'Clean up (if required) and raise the error back to the client.
        Call COMUtils.RaiseErrorToEventLog(True)
        rsF = Nothing

    End Sub
End Class
End Namespace
