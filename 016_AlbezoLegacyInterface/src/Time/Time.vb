' Exposes time-entry database operations to COM clients: adding, deleting and updating time
' records, reading the three time-code lists and their captions, and working out where a
' resource's week starts. Add and Update take trailing name/value parameter arrays, converted by
' COMUtils.ASPParmTOADOParm, and route each recognised name to a fixed slot of the
' stored-procedure argument array. Update wraps the connection in a TransactionHelper, starts the
' transaction before each database call, and commits at the end or aborts in its error handler.
' When auditing is asked for, Update first loads localized strings into TimeShared.mdicStrings,
' which its private UpdateTimeHistory then reads while writing TimeAudit rows. Every public method
' sends runtime errors through an On Error label to COMUtils.RaiseErrorToEventLog.
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices


Namespace Time
''' <summary>
''' Registers the class for COM under a fixed GUID and ProgId; AutoDual gives clients a dual
''' interface, so they can bind early or late.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.Guid("a9e7b424-646c-4e2f-b581-eb3c8252ae96"), _
System.Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual), _
System.Runtime.InteropServices.ProgId("CPTime.Time")> _
Public Class Time
    Inherits Albezo.LegacyInterface.Executor


    Const msOBJECT_NAME As String = "Albezo.Time.Main"

    ''' <summary>
    ''' Inserts one time record through COM_AddTime and returns the new TimeId, or an empty string
    ''' when an id argument is empty or no trailing parameters are passed.
    ''' </summary>
    Public Function Add(ByVal oDBConnection As Object, ByVal sTaskId As String, ByVal sResourceId As String, ByVal sCreatedBy As String, ByVal ParamArray avParameters() As Object) As String
        Dim sSQL As String = String.Empty
        Dim sValues As String = String.Empty
        Dim asParms() As Object
        Dim vaParms As Object
        Dim iIndex As Short
        Dim iMinIndex As Short
        Dim iMaxIndex As Short
        Dim sTimeId As String = String.Empty

        ON ERROR GOTO RaiseError

        If Len(sTaskId) = 0 Or Len(sResourceId) = 0 Or Len(sCreatedBy) = 0 Then
            Add = ""
            Exit Function
        End If

        ' Taken before conversion; the loop below walks vaParms over this same index range, so the
        ' converted array must keep the caller's bounds.
        iMinIndex = LBound(avParameters, 1)
        iMaxIndex = UBound(avParameters, 1)
        vaParms = COMUtils.ASPParmTOADOParm(avParameters)
        ' Slots 0-3 are kept for the four fixed ids set after the loop, and 4-17 for the named
        ' optional values; unset slots stay Nothing.
        ReDim asParms(17)

        ' An empty ParamArray gives UBound -1, so a call with no named values returns an empty
        ' string and nothing is inserted.
        If iMaxIndex > -1 Then
            For iIndex = iMinIndex To iMaxIndex
                ' Element 0 of each converted parameter is its name and element 4 its value, the
                ' same layout as the arrays built below. Matching is case-insensitive, unknown
                ' names are dropped, and a repeated name keeps its last value.
                Select Case UCase(vaParms(iIndex)(0))
                    Case "DESCRIPTION"
                        ' The array grows to 19 slots only for a non-empty description, so an
                        ' empty description leaves the call with 18 arguments.
                        If Len(vaParms(iIndex)(4)) > 0 Then
                            ReDim Preserve asParms(18)
                            asParms(18) = vaParms(iIndex)
                        End If
                    Case "TIMEDATE"
                        asParms(4) = vaParms(iIndex)
                    Case "REGULARHOURS"
                        asParms(5) = vaParms(iIndex)
                    Case "OVERTIMEHOURS"
                        asParms(6) = vaParms(iIndex)
                    Case "STARTTIME"
                        asParms(7) = vaParms(iIndex)
                    Case "TIMECODE1"
                        asParms(8) = vaParms(iIndex)
                    Case "TIMECODE2"
                        asParms(9) = vaParms(iIndex)
                    Case "TIMECODE3"
                        asParms(10) = vaParms(iIndex)
                    Case "ADJUSTMENTTIMEPARENT"
                        asParms(11) = vaParms(iIndex)
                    Case "ADJUSTMENTSTATUS"
                        asParms(12) = vaParms(iIndex)
                    Case "ADJUSTMENTTIMESTATUS"
                        asParms(13) = vaParms(iIndex)
                    Case "WORKLOCATIONGROUPID"
                        asParms(14) = vaParms(iIndex)
                    Case "WORKLOCATIONID"
                        asParms(15) = vaParms(iIndex)
                    Case "WORKCODECATEGORYID"
                        asParms(16) = vaParms(iIndex)
                    Case "WORKCODEID"
                        asParms(17) = vaParms(iIndex)
                End Select
            Next
        Else
            Add = ""
            Exit Function
        End If


        ' The new record's key is made here, not by the database, so the same value can be both
        ' passed in and returned.
        sTimeId = COMUtils.GetUniqueId()
        If Len(sTimeId) Then
            ' The fixed ids are set only after the loop, so a caller parameter named TaskId or
            ' TimeId has no case above and cannot replace them.
            asParms(0) = New Object() {"TaskId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTaskId}
            asParms(1) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
            asParms(2) = New Object() {"BookedByResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy}
            asParms(3) = New Object() {"TimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}

            ' call stored procedure to insert a Time
            COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "COM_AddTime", asParms)

            Return sTimeId
        End If

' Errors end up here, and the function's return value is not set on this path.
RaiseError:
        COMUtils.RaiseErrorToEventLog(True)
    End Function

    ''' <summary>
    ''' Deletes a time record through DeleteTimeByTimeId. It returns 0 on success or when either id
    ''' is empty, and otherwise returns the value from RaiseErrorToEventLog.
    ''' </summary>
    Public Function Delete(ByRef oDBConnection As Object, ByVal sTimeId As String, ByVal sUpdatedBy As String) As Integer
        Dim asParms(1) As Object

        ON ERROR GOTO RaiseError

        If Len(sTimeId) = 0 Or Len(sUpdatedBy) = 0 Then
            Exit Function
        End If

        ' The updater's id goes to the procedure under the name BookedByResId, in the second
        ' position.
        asParms(0) = New Object() {"TimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}
        asParms(1) = New Object() {"BookedByResId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}

        ' call stored procedure to delete a time
        COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "DeleteTimeByTimeId", asParms)

        Exit Function

RaiseError:
        Delete = COMUtils.RaiseErrorToEventLog(True)

    End Function

    ''' <summary>
    ''' Updates a time record in one transaction. It calls COM_UpdateTimeByTimeId for the known
    ''' fields and builds a dynamic UPDATE for any other named columns. When oAudit is 1 and a
    ''' comment is given, it first writes history rows that describe the change.
    ''' </summary>
    Public Function Update(ByVal oDBConnection As Object, ByVal sTimeId As String, ByVal sUpdatedBy As String, ByVal oAudit As Object, ByVal sComment As String, ByVal LanguageId As Object, ByVal LanguageCode As Object, ByVal ParamArray avParameters() As Object) As Integer
        ' Every later database call gets the helper in place of the raw connection, so all reads
        ' and writes share one transaction that is committed or aborted at the end.
        Dim oTransactionHelper As TransactionHelper = New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransactionHelper
        Dim iAudit As Short = Convert.ToInt16(oAudit)
        Dim avUpdates As Object
        Dim porDBConn As Object
        Dim asParms() As Object
        Dim vaParms As Object
        Dim iIndex As Short
        Dim iMinIndex As Short
        Dim iMaxIndex As Short
        Dim sUpdate As String = String.Empty
        Dim sReturn As String = String.Empty
        Dim avParams() As Object = Nothing
        Dim iNumParms As Short
        ' Rows 0-8 each track one field: regular hours, overtime, description, the four
        ' location/code ids, then adjusted regular and overtime hours. Column 0 holds the stored
        ' value, 1 the new value, 2 the stored display name and 3 the new display name.
        Dim alChanges(9, 3) As Object
        Dim asNewValues As String = String.Empty
        Dim asCurrentValues As String = String.Empty
        Dim rsTime As ADODB.Recordset
        Dim rsTemp As ADODB.Recordset
        Dim oGetStrings As GetString
        Dim cnType As String


        ON ERROR GOTO RaiseError

        If Len(sTimeId) = 0 Or Len(sUpdatedBy) = 0 Then
            Exit Function
        End If

        iMinIndex = LBound(avParameters, 1)
        iMaxIndex = UBound(avParameters, 1)
        vaParms = COMUtils.ASPParmTOADOParm(avParameters)

        Call COMUtils.GetDatabaseType(msConnectionString)

        ' An update with no named parameters returns 0 without touching the database or starting a
        ' transaction.
        If iMaxIndex > -1 Then
            ' Slots 0 and 1 are filled after the loop with TimeId and UpdatedBy; slots 2-17
            ' receive the recognised fields in this fixed order.
            ReDim asParms(17)

            For iIndex = iMinIndex To iMaxIndex
                Select Case UCase(vaParms(iIndex)(0))
                    Case "DESCRIPTION"
                        asParms(17) = vaParms(iIndex)
                        alChanges(2, 1) = Trim(CStr(vaParms(iIndex)(4)))
                    Case "TIMEDATE"
                        asParms(2) = vaParms(iIndex)
                    Case "REGULARHOURS"
                        asParms(3) = vaParms(iIndex)
                        ' Hour values are converted to Single, so they compare numerically with
                        ' the stored hours read back below.
                        alChanges(0, 1) = CSng(vaParms(iIndex)(4))
                    Case "OVERTIMEHOURS"
                        asParms(4) = vaParms(iIndex)
                        alChanges(1, 1) = CSng(vaParms(iIndex)(4))
                    Case "ADJUSTEDREGULARHOURS"
                        asParms(9) = vaParms(iIndex)
                        alChanges(7, 1) = CSng(vaParms(iIndex)(4))
                    Case "ADJUSTEDOVERTIMEHOURS"
                        asParms(10) = vaParms(iIndex)
                        alChanges(8, 1) = CSng(vaParms(iIndex)(4))
                    Case "ADJUSTMENTSTATUS"
                        asParms(11) = vaParms(iIndex)
                    Case "ADJUSTMENTTIMESTATUS"
                        asParms(12) = vaParms(iIndex)
                    Case "STARTTIME"
                        asParms(5) = vaParms(iIndex)
                    Case "TIMECODE1"
                        asParms(6) = vaParms(iIndex)
                    Case "TIMECODE2"
                        asParms(7) = vaParms(iIndex)
                    Case "TIMECODE3"
                        asParms(8) = vaParms(iIndex)
                    Case "WORKLOCATIONGROUPID"
                        asParms(13) = vaParms(iIndex)
                        alChanges(3, 1) = vaParms(iIndex)(4)
                    Case "WORKLOCATIONID"
                        asParms(14) = vaParms(iIndex)
                        alChanges(4, 1) = vaParms(iIndex)(4)
                    Case "WORKCODECATEGORYID"
                        asParms(15) = vaParms(iIndex)
                        alChanges(5, 1) = vaParms(iIndex)(4)
                    Case "WORKCODEID"
                        asParms(16) = vaParms(iIndex)
                        alChanges(6, 1) = vaParms(iIndex)(4)
                    ' Any name without a case becomes a column in the dynamic UPDATE. Its value
                    ' goes in avParams in the same order as its "?" placeholder.
                    Case Else
                        ReDim Preserve avParams(iNumParms)

                        avParams(iNumParms) = vaParms(iIndex)
                        ' The column name is bracket-quoted, and any "]" in it is doubled, so a
                        ' name such as Foo]Bar becomes "[Foo]]Bar] = ?, ". The trailing comma is
                        ' closed off later by "UpdatedBy = ?".
                        sUpdate &= "[" & Replace(CStr(vaParms(iIndex)(0)), "]", "]]") & "] = ?, "
                        iNumParms += 1
                End Select
            Next
        Else
            Exit Function
        End If


        ' History is written only when auditing is switched on (1) and the comment is non-empty;
        ' otherwise the update runs without audit rows.
        If iAudit = 1 And Len(sComment) Then
            Dim asTmpParms(0) As Object
            rsTime = New ADODB.Recordset
            rsTemp = New ADODB.Recordset
            oGetStrings = New GetString()
            Dim rsResourceName As ADODB.Recordset
            Dim sName As String = String.Empty

            ' UpdateTimeHistory reads keys 94212, 94214, 94215 and 97192 from
            ' TimeShared.mdicStrings, so they must stay in the list.
            If Not oGetStrings Is Nothing Then
                TimeShared.mdicStrings = oGetStrings.GetStrings(LanguageId, LanguageCode, _
                    New String() {"94212", "94214", "94215", "93427", "93428", "93429", "93430", "64368", "64369", "65135", "97192", "97193", "98897"})
            End If

            ' Get NameOfResource from resourceId (UpdatedBy) from a time change request
            cnType = "Select Name, AlternateName FROM Resources  WITH (NOLOCK) where ResourceId = ? AND Deleted = 0"
            ' The updater's display name comes from Resources. A missing or deleted resource
            ' leaves it empty instead of raising an error.
            asTmpParms(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
            oTransactionHelper.StartTransactionIfNotStarted()
            rsResourceName = COMUtils.MainExecute(oDBConnection, msConnectionString, True, cnType, asTmpParms)
            If rsResourceName.EOF = False Then
                sName = rsResourceName.Fields("Name").Value
            Else
                sName = ""
            End If
            rsResourceName.Close()
            rsResourceName = Nothing

            ' Reads the stored field values and their display names, plus the creator's name and
            ' creation time. These give the old side of the comparison and the first history
            ' entry. The inner JOINs mean no row comes back unless all four location/code
            ' references resolve.
            cnType = "SELECT T.RegularHours, T.OverTimeHours, isnull(T.Description, ''), T.WorkLocationGroupId, T.WorkLocationId, T.WorkCodeCategoryID, T.WorkCodeId," & _
                                                     " WLG.Name AS WLGName, WL.Name AS WLName, WCC.Name AS WCCName, WC.Name AS WCName," & _
                                                     " R1.Name AS CreatedName, T.CreatedOn, T.AdjustedRegularHours, T.AdjustedOvertimeHours " & _
                                                     " FROM Time T  WITH (NOLOCK) LEFT OUTER JOIN Resources R2  WITH (NOLOCK) ON T.UpdatedBy = R2.ResourceId" & _
                                                     " JOIN WorkLocations WL  WITH (NOLOCK) ON T.WorkLocationId = WL.WorkLocationId" & _
                                                     " JOIN WorkLocationGroups WLG  WITH (NOLOCK) ON T.WorkLocationGroupId = WLG.WorkLocationGroupId" & _
                                                     " JOIN WorkCodeCategories WCC  WITH (NOLOCK) ON T.WorkCodeCategoryID = WCC.WorkCodeCategoryID" & _
                                                     " JOIN WorkCodes WC  WITH (NOLOCK) ON T.WorkCodeId = WC.WorkCodeId" & _
                                                     " JOIN Resources R1  WITH (NOLOCK) ON T.CreatedBy  = R1.ResourceId" & _
                                                     " WHERE T.TimeId = ?"
            asTmpParms(0) = New Object() {"TimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}

            oTransactionHelper.StartTransactionIfNotStarted()
            rsTime = COMUtils.MainExecute(oDBConnection, msConnectionString, True, cnType, asTmpParms)
            If Not rsTime Is Nothing Then
                If Not rsTime.EOF Then

                    ' Fields are read by position, so the order of this list must match the SELECT
                    ' column list above: 11 is CreatedName and 12 is CreatedOn.
                    alChanges(0, 0) = CSng(rsTime.Fields(0).Value)
                    alChanges(1, 0) = CSng(rsTime.Fields(1).Value)
                    alChanges(2, 0) = Trim(CStr(rsTime.Fields(2).Value))
                    alChanges(3, 0) = rsTime.Fields(3).Value 'worklocationgroupid desc
                    alChanges(4, 0) = rsTime.Fields(4).Value 'worklocationid desc
                    alChanges(5, 0) = rsTime.Fields(5).Value 'workcodecategoryid desc
                    alChanges(6, 0) = rsTime.Fields(6).Value 'workcodeid desc
                    alChanges(7, 0) = rsTime.Fields(13).Value   'Adjusted regular hours
                    alChanges(8, 0) = rsTime.Fields(14).Value   'Adjusted overtime hours

                    alChanges(3, 2) = rsTime.Fields(7).Value  '-worklocationgroupname desc
                    alChanges(4, 2) = rsTime.Fields(8).Value  '-worklocationname desc
                    alChanges(5, 2) = rsTime.Fields(9).Value  'workcodecategoryname desc
                    alChanges(6, 2) = rsTime.Fields(10).Value  'workcodename desc

                    ' New display names are looked up only when at least one of the four
                    ' location/code ids differs from its stored value.
                    If alChanges(3, 0) <> alChanges(3, 1) Or alChanges(4, 0) <> alChanges(4, 1) Or alChanges(5, 0) <> alChanges(5, 1) Or alChanges(6, 0) <> alChanges(6, 1) Then
                        Dim alTmpParms(1) As Object
                        Dim rsTimeLookup As New ADODB.Recordset

                        ' Only the new location id and work-code id are bound; the group and
                        ' category names are reached through the joins from those two rows.
                        cnType = "SELECT wlg.Name, wl.Name, wcc.Name, wc.Name FROM WorkLocationGroups wlg WITH (NOLOCK) , WorkLocations wl WITH (NOLOCK) , WorkCodeCategories wcc WITH (NOLOCK) , WorkCodes wc WITH (NOLOCK) " & _
                            " WHERE wl.Worklocationid=? AND wlg.WorkLocationGroupid = wl.WorkLocationGroupid AND wc.Workcodeid=? AND wcc.WorkCodeCategoryid=wc.WorkCodeCategoryid"

                        alTmpParms(0) = New Object() {"Worklocationid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, alChanges(4, 1)}
                        alTmpParms(1) = New Object() {"Workcodeid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, alChanges(6, 1)}

                        oTransactionHelper.StartTransactionIfNotStarted()
                        rsTimeLookup = COMUtils.MainExecute(oDBConnection, msConnectionString, True, cnType, alTmpParms)
                        If rsTimeLookup.EOF = False Then
                            alChanges(3, 3) = rsTimeLookup.Fields(0).Value
                            alChanges(4, 3) = rsTimeLookup.Fields(1).Value
                            alChanges(5, 3) = rsTimeLookup.Fields(2).Value
                            alChanges(6, 3) = rsTimeLookup.Fields(3).Value
                        End If
                        rsTimeLookup.Close()

                    End If
                    ' An empty change description means nothing tracked changed, and then no
                    ' history rows are written.
                    sReturn = TimeShared.GetChanges(alChanges)

                    oTransactionHelper.StartTransactionIfNotStarted()
                    If Len(sReturn) Then
                        ' The creator's name and time come from the stored record, so the first
                        ' audit entry written for a record reflects its original creation.
                        UpdateTimeHistory(oDBConnection, sTimeId, sUpdatedBy, sComment, sReturn, COMUtils.VB2SQLString(rsTime.Fields(11).Value), rsTime.Fields(12).Value, sName, Now)
                    End If

                End If

                rsTime.Close()
                rsTime = Nothing
            End If
        End If


        ' Set after the audit step, which leaves slots 0 and 1 unused until here.
        asParms(0) = New Object() {"TimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}
        asParms(1) = New Object() {"UpdatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}

        ' call stored procedure to update time
        oTransactionHelper.StartTransactionIfNotStarted()
        COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "COM_UpdateTimeByTimeId", asParms)

        ' Runs only when extra, unrecognised columns were given. For example, two extras give
        ' "UPDATE Time SET [A] = ?, [B] = ?, UpdatedBy = ?, UpdatedOn = GetDate() WHERE TimeId =
        ' ?".
        If iNumParms Then
            sUpdate = "UPDATE Time SET " & sUpdate & "UpdatedBy = ?, UpdatedOn = GetDate() WHERE TimeId = ?"

            avUpdates = avParams
            iMaxIndex = UBound(avUpdates, 1)
            ' Adds two slots after the extras. UpdatedBy then TimeId match the order of the last
            ' two placeholders in the statement.
            ReDim Preserve avUpdates(iMaxIndex + 2)
            avUpdates(iMaxIndex + 1) = New Object() {"UpdatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
            avUpdates(iMaxIndex + 2) = New Object() {"TimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}
            ' execute query
            oTransactionHelper.StartTransactionIfNotStarted()
            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sUpdate, avUpdates)
        End If

        oTransactionHelper.CompleteTransactionIfActive()
        Exit Function

' Closes any open recordsets and rolls back, so an error after COM_UpdateTimeByTimeId leaves none
' of this update or its audit rows committed.
RaiseError:
        If Not rsTime Is Nothing Then
            If rsTime.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsTime.Close()
            End If
            rsTime = Nothing
        End If

        If Not rsTemp Is Nothing Then
            If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsTemp.Close()
            End If
            rsTemp = Nothing
        End If
        oTransactionHelper.AbortTransactionIfActive()

        Update = COMUtils.RaiseErrorToEventLog(True)

    End Function

    ''' <summary>
    ''' Returns the detail rows for the TimeCode1 list of a workgroup, or Nothing when either
    ''' workgroup id is empty.
    ''' </summary>
    Public Function GetCode1(ByRef oDBConnection As Object, ByVal sGlobalWorkgroupId As String, ByVal sWorkgroupId As String) As ADODB.Recordset
        Dim asParms(2) As Object

        ON ERROR GOTO RaiseError

        If Len(sGlobalWorkgroupId) = 0 Or Len(sWorkgroupId) = 0 Then
            Return Nothing
        End If

        asParms(0) = New Object() {"globalworkgroupid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sGlobalWorkgroupId}
        asParms(1) = New Object() {"workgroupid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sWorkgroupId}
        ' The size argument is the literal's length plus one, here 10 for "TimeCode1".
        asParms(2) = New Object() {"codetype", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len("TimeCode1") + 1, "TimeCode1"}

        Return COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "FindCodeDetail", asParms)

RaiseError:
        COMUtils.RaiseErrorToEventLog(True)

    End Function

    ''' <summary>
    ''' Same as GetCode1, but FindCodeDetail is called with code type "TimeCode2".
    ''' </summary>
    Public Function GetCode2(ByRef oDBConnection As Object, ByVal sGlobalWorkgroupId As String, ByVal sWorkgroupId As String) As ADODB.Recordset
        Dim asParms(2) As Object

        ON ERROR GOTO RaiseError

        If Len(sGlobalWorkgroupId) = 0 Or Len(sWorkgroupId) = 0 Then
            Return Nothing
        End If

        asParms(0) = New Object() {"globalworkgroupid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sGlobalWorkgroupId}
        asParms(1) = New Object() {"workgroupid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sWorkgroupId}
        asParms(2) = New Object() {"codetype", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len("TimeCode2") + 1, "TimeCode2"}

        Return COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "FindCodeDetail", asParms)

RaiseError:
        COMUtils.RaiseErrorToEventLog(True)
    End Function

    ''' <summary>
    ''' Same as GetCode1, but FindCodeDetail is called with code type "TimeCode3".
    ''' </summary>
    Public Function GetCode3(ByRef oDBConnection As Object, ByVal sGlobalWorkgroupId As String, ByVal sWorkgroupId As String) As ADODB.Recordset
        Dim asParms(2) As Object

        ON ERROR GOTO RaiseError

        If Len(sGlobalWorkgroupId) = 0 Or Len(sWorkgroupId) = 0 Then
            Return Nothing
        End If

        asParms(0) = New Object() {"globalworkgroupid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sGlobalWorkgroupId}
        asParms(1) = New Object() {"workgroupid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sWorkgroupId}
        asParms(2) = New Object() {"codetype", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len("TimeCode3") + 1, "TimeCode3"}

        Return COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "FindCodeDetail", asParms)

RaiseError:
        COMUtils.RaiseErrorToEventLog(True)
    End Function

    ''' <summary>
    ''' Fills the ByRef captions and flags for the three time codes from TitleDefinition rows in the
    ''' given language. It returns 0 on success or an empty language, or the error handler's value
    ''' on failure. A code with no row leaves the caller's variables unchanged.
    ''' </summary>
    Public Function GetCodeDetails(ByRef oDBConnection As Object, ByVal sLanguage As String, ByRef sCode1Caption As Object, _
                    ByRef sCode2Caption As Object, ByRef sCode3Caption As Object, ByRef bCode1Mandatory As Object, _
                    ByRef bCode2Mandatory As Object, ByRef bCode3Mandatory As Object, _
                    ByRef bCode1Used As Object, ByRef bCode2Used As Object, ByRef bCode3Used As Object) As Integer

        Dim sSQL As String = String.Empty
        Dim avParms(2) As Object
        Dim rsTimeCodeInfo As ADODB.Recordset
        Dim bUnUsed As Boolean
        Dim bMandatory As Boolean
        Dim sItem As String = String.Empty
        Dim sCaption As String = String.Empty
        Dim sTitleDefinitionType As String = String.Empty

        ON ERROR GOTO RaiseError

        If Len(sLanguage) = 0 Then
            Exit Function
        End If

        sTitleDefinitionType = "TimeCode"
        Dim itdFlag As Boolean = False
        ' The property is compared case-insensitively, so "itd" or "ITD" both set the flag passed
        ' to F_GetCaption.
        If UCase(ApplicationSettings.GetApplicationProperty("CompanyProfile")) = "ITD" Then
            itdFlag = True
        End If

        sSQL = "SELECT DISTINCT TD.TitleDefinitionType, TD.Item, dbo.F_GetCaption(?,TD.TitleDefinitionType,TD.Item,?) AS Caption, T.Mandatory, T.UnUsed FROM TitleDefinitionDescription TD  WITH (NOLOCK), TitleDefinition T  WITH (NOLOCK) WHERE TD.Item = T.Item AND TD.TitleDefinitionType = T.TitleDefinitionType AND TD.TitleDefinitionType = ?"
        ' The parameters bind by position: Language and ITDFlag fill the two F_GetCaption
        ' placeholders, and TitleDefinitionType fills the WHERE placeholder.
        avParms(0) = New Object() {"Language", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sLanguage}
        avParms(1) = New Object() {"ITDFlag", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, Nothing, itdFlag}
        avParms(2) = New Object() {"TitleDefinitionType", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 30, sTitleDefinitionType}

        ' execute query
        rsTimeCodeInfo = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParms)
        Do While Not rsTimeCodeInfo.EOF
            ' Appending vbNullString turns a database Null into an empty string instead of failing
            ' the assignment.
            sItem = rsTimeCodeInfo.Fields("Item").Value & vbNullString
            sCaption = rsTimeCodeInfo.Fields("Caption").Value & vbNullString

            ' A non-numeric or Null flag counts as False, and any non-zero number counts as True.
            If IsNumeric(rsTimeCodeInfo.Fields("UnUsed").Value) Then
                If CShort(rsTimeCodeInfo.Fields("UnUsed").Value) Then
                    bUnUsed = True
                Else
                    bUnUsed = False
                End If
            Else
                bUnUsed = False
            End If

            If IsNumeric(rsTimeCodeInfo.Fields("Mandatory").Value) Then
                If CShort(rsTimeCodeInfo.Fields("Mandatory").Value) Then
                    bMandatory = True
                Else
                    bMandatory = False
                End If
            Else
                bMandatory = False
            End If

            Select Case sItem
                Case "TimeCode1"
                    sCode1Caption = sCaption
                    ' The bCodeNUsed outputs receive the UnUsed column's flag as read.
                    bCode1Used = bUnUsed
                    bCode1Mandatory = bMandatory
                Case "TimeCode2"
                    sCode2Caption = sCaption
                    bCode2Used = bUnUsed
                    bCode2Mandatory = bMandatory
                Case "TimeCode3"
                    sCode3Caption = sCaption
                    bCode3Used = bUnUsed
                    bCode3Mandatory = bMandatory
            End Select
            rsTimeCodeInfo.MoveNext()
        Loop

        If Not rsTimeCodeInfo Is Nothing Then
            If rsTimeCodeInfo.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsTimeCodeInfo.Close()
            End If
        End If
        rsTimeCodeInfo = Nothing
        Exit Function

RaiseError:
        GetCodeDetails = COMUtils.RaiseErrorToEventLog(True)
        If Not rsTimeCodeInfo Is Nothing Then
            If rsTimeCodeInfo.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsTimeCodeInfo.Close()
            End If
        End If
        rsTimeCodeInfo = Nothing

    End Function

    ''' <summary>
    ''' Returns the first day of the current pay week for a resource. If there is no resource, no
    ''' payroll row or no usable regular-hours date, it returns the Sunday of the current week.
    ''' </summary>
    Public Function FirstDayOfWeek(ByRef oDBConnection As Object, ByVal sResourceId As String) As Date
        Dim asParms(0) As Object
        Dim rsRes As ADODB.Recordset
        Dim dtRHD As Date
        Dim iWeeks As Integer

        ON ERROR GOTO RaiseError

        ' Weekday returns 1 for Sunday by default, so on a Wednesday (4) this goes back 3 days to
        ' Sunday. It is set before the id check so that every early exit returns it.
        FirstDayOfWeek = DateAdd(DateInterval.Day, -(Weekday(Today) - 1), Today)

        If Len(sResourceId) = 0 Then
            Exit Function
        End If

        asParms(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sResourceId}

        ' call stored procedure to determine the resource's pay period parameters (regular hours date and pay weeks)
        rsRes = COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "ResourcePayrollByResId", asParms)
        ' check to ensure that the sp returned data
        ' check that a date is present as the regular hours date for the resource
        If Not rsRes.EOF Then
            dtRHD = SQLUtility.SQLGetDateValuesByCol(rsRes, 0, "")
            ' A default Date converts to OA value 0, which counts as False here and selects the
            ' Sunday fallback.
            If dtRHD.ToOADate() Then
                If Weekday(dtRHD) = 1 Then  'check here that the Sunday is considered the first day of the week
                    ' This counts Sunday week boundaries crossed. With a Sunday date and today ten
                    ' days later, iWeeks is 1 and the result is that date plus 8 days, a Monday.
                    iWeeks = DateDiff(DateInterval.WeekOfYear, dtRHD, Today, Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                Else
                    ' When the reference date is not a Sunday, one week is taken off the boundary
                    ' count before the offset is applied.
                    iWeeks = DateDiff(DateInterval.WeekOfYear, dtRHD, Today, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) - 1
                End If
                FirstDayOfWeek = DateAdd(DateInterval.Day, iWeeks * 7 + 1, dtRHD)
            Else
                FirstDayOfWeek = DateAdd(DateInterval.Day, -(Weekday(Today) - 1), Today)
            End If
            If Not rsRes Is Nothing Then
                If rsRes.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rsRes.Close()
                End If
            End If
            rsRes = Nothing
            Exit Function
        End If
        If rsRes.State = ADODB.ObjectStateEnum.adStateOpen Then
            rsRes.Close()
        End If
        rsRes = Nothing
        Exit Function

RaiseError:
        COMUtils.RaiseErrorToEventLog(True)
        If Not rsRes Is Nothing Then
            If rsRes.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsRes.Close()
            End If
            rsRes = Nothing
        End If

    End Function

    ''' <summary>
    ''' Writes one or two TimeAudit rows for a change. If the record has no audit rows yet, it first
    ''' adds a creation entry built from the creator's name and date. It then always adds the change
    ''' entry, with the updater's name and the change description.
    ''' </summary>
    Private Sub UpdateTimeHistory(ByRef oDBConnection As Object, ByVal sTimeId As String, ByVal sResourceId As String, _
                                    ByVal sComment As String, ByVal sHistory As String, ByVal sCName As String, _
                                    ByVal dtCreatedOn As Date, ByVal sUName As String, ByVal dtUpdateon As Object)

        Dim sSQL As String = String.Empty
        Dim avParms As Object
        Dim rsHistory As ADODB.Recordset
        Dim sSrcTableAuditId As String = String.Empty
        Dim asTraces(1) As Object
        Dim asComments(1) As Object
        Dim adtUpdateOns(1) As Object
        Dim iCount As Short
        ON ERROR GOTO RaiseError

        iCount = 0 ' count the number of updateId's

        sSQL = "SELECT * FROM TimeAudit  WITH (NOLOCK) WHERE TimeId = ?"
        avParms = New Object() {}
        ReDim Preserve avParms(0)

        avParms(0) = New Object() {"TimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}

        ' execute query
        rsHistory = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParms)

        ' BOF and EOF both true means the query returned no rows, so this is the record's first
        ' audit.
        If rsHistory.BOF And rsHistory.EOF Then
            ' ...set the trace
            asTraces(iCount) = TimeShared.mdicStrings.Item("94214") & " " & sCName & Chr(10) & _
                               TimeShared.mdicStrings.Item("94215") & " " & dtCreatedOn & Chr(10)
            ' ...set the comment
            asComments(iCount) = TimeShared.mdicStrings.Item("97192")
            ' ...set the update_on
            adtUpdateOns(iCount) = Now
            ' After this iCount is 1, so the change entry goes in the second slot; the arrays have
            ' exactly two slots for the two possible entries.
            iCount = iCount + 1
        End If

        rsHistory.Close()

        ' ...set the trace
        asTraces(iCount) = TimeShared.mdicStrings.Item("94212") & " " & sUName & Chr(10) & _
                                    sHistory
        ' set the user's comment
        asComments(iCount) = sComment
        ' set update_on
        adtUpdateOns(iCount) = DateAdd(DateInterval.Second, 1, Now)


        ' The upper bound is evaluated once, before the loop, so iCount 0 gives one insert and
        ' iCount 1 gives two. The loop variable then reuses the counter as the index.
        For iCount = 0 To iCount
            ' A fresh six-slot argument array is built for each row, so no values carry over from
            ' the previous insert.
            avParms = New Object() {}
            ReDim Preserve avParms(5)

            ' create audit id
            sSrcTableAuditId = COMUtils.GetUniqueId()

            ' sql statement to add UpdateInfo
            sSQL = "INSERT INTO TimeAudit(TimeAuditId, TimeId, Trace, Details, CreatedOn, CreatedBy) VALUES(?, ?, ?, ?, ?, ?)"

            avParms(0) = New Object() {"AuditId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sSrcTableAuditId}
            avParms(1) = New Object() {"TimeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTimeId}
            ' Trace and Details are sized to their text length plus one; CreatedBy is the
            ' updater's id for both rows.
            avParms(2) = New Object() {"Trace", ADODB.DataTypeEnum.adLongVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Len(asTraces(iCount)) + 1, asTraces(iCount)}
            avParms(3) = New Object() {"Details", ADODB.DataTypeEnum.adLongVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Len(asComments(iCount)) + 1, asComments(iCount)}
            avParms(4) = New Object() {"CreatedOn", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, CDate(adtUpdateOns(iCount))}
            avParms(5) = New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sResourceId}

            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParms)
        Next

        rsHistory = Nothing

        Exit Sub
RaiseError:
        COMUtils.RaiseErrorToEventLog(True)

        If Not rsHistory Is Nothing Then
            If rsHistory.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsHistory.Close()
            End If
        End If

    End Sub


End Class
End Namespace
