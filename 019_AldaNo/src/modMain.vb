' Runs one batch pass against the database: it opens the shared ADO connection, checks for a
' registration key, and then applies pending manager changes, then workgroup history member
' changes, then time and expense updates, in that order. Connection settings come from an
' encrypted app setting first, with the command line or a local default as fallback. The passes
' share module-level state (gConnection, gLicense, gName, bSecurityTracking) rather than passing
' it between them. Each pass reads a recordset of pending rows and handles them one at a time, and
' errors are written to the event log rather than raised.
Imports System.Configuration
Imports ADODB
Imports Albezo.CommonServices

Module modMain
    ''' <summary>
    ''' Seed passed to Crypto.GenerateKey before the SQLSettings value is decrypted, so the setting
    ''' can only be read with this same seed.
    ''' </summary>
    Private Const CPSEED As String = "{B4059754-D32C-11D2-9AE7-006008A4D883}"

    ''' <summary>
    ''' Entry point. Every pass depends on gConnection, so nothing else runs when the connection
    ''' fails. When no registration key is found, the connection stays open but none of the three
    ''' passes runs.
    ''' </summary>
    Public Sub Main()

        If ConnectToServer() = False Then
            RaiseErrorToEventLog("AldaNo", "Could Not Connect to Server", EventLogEntryType.Error)
        Else
            ' SQL2VBString turns the stored key into a string, and its length is then checked, so
            ' an empty key counts as missing.
            GregKey = SQL2VBString(GetRegistrationKey())
            If Len(GregKey) = 0 Then
                RaiseErrorToEventLog("AldaNo", "No Registration Key found", EventLogEntryType.Error)
            Else
                ' The flag is stored globally before the passes run, so that code called from them
                ' can read it.
                bSecurityTracking = GetSecurityTracking()

                GetManagerChanges()
                GetWorGroupHistoryMember()

                ' Runs last and only picks up history rows already flagged Updated = 1, so it
                ' follows the member history pass.
                UpdateTimeExpense()
            End If
        End If

        'Ending
        gConnection = Nothing

    End Sub

    ''' <summary>
    ''' Returns True only when a non-blank SQLSettings value was decrypted and the connection
    ''' opened. A blank or missing setting falls through with the function's default value of False.
    ''' Any exception is logged and also returns False, which makes ConnectToServer fall back to the
    ''' command line.
    ''' </summary>
    Public Function ConnectUsingAppSettings() As Boolean
        Try
            Dim s = ConfigurationManager.AppSettings("SQLSettings")

            If Not String.IsNullOrWhiteSpace(s) Then
                Using oCrypto As New Crypto()
                    ' The key must be generated from the seed before Decrypt is called, and the
                    ' Using block disposes the crypto object once the string is plain.
                    oCrypto.GenerateKey(CPSEED)
                    s = oCrypto.Decrypt(s)
                    ' Adds the OLE DB provider when the decrypted string does not name one. For
                    ' example, "Data Source=srv;Initial Catalog=db" becomes
                    ' "Provider=SQLOLEDB;Data Source=srv;Initial Catalog=db".
                    If s.ToLower().IndexOf("provider=", StringComparison.OrdinalIgnoreCase) < 0 Then
                        s = "Provider=SQLOLEDB;" & s
                    End If
                End Using

                ' Client-side cursors are used here, as in the fallback path, so recordsets
                ' returned through this connection are built on the client.
                gConnection = New Connection
                With gConnection
                    .ConnectionString = s
                    .CursorLocation = CursorLocationEnum.adUseClient
                    .Open()
                End With

                Return True
            End If
        Catch ex As Exception
            ' Err is filled from the caught exception, so the logged source and description match
            ' ex.
            RaiseErrorToEventLog(Err.Source, Err.Description, EventLogEntryType.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True when a connection is open, from app settings or the command line, and False
    ''' otherwise. The command line is read only when the app-settings route returns False.
    ''' </summary>
    Function ConnectToServer() As Boolean

        Dim sConnect As String = vbNullString
        Dim sArray As Object
        Dim sServer As String
        Dim sDatabase As String
        Dim bConnect As Boolean
        On Error GoTo ErrorHandler

        'Load up connection parameters
        If ConnectUsingAppSettings() = False Then

            ' The command line is comma-separated and element 0 is never read. For example, "x,
            ' SRV1 , Payroll" gives server "SRV1" and database "Payroll" once trimmed.
            sArray = Split(Interaction.Command(), ",")

            ' No arguments (a blank command line splits to one element) means (Local) and
            ' Albezo, with Windows authentication.
            If UBound(sArray) > 0 Then
                sServer = Trim(CType(sArray(1), String))
                If UBound(sArray) > 1 Then
                    sDatabase = Trim(CType(sArray(2), String))
                    sConnect = "Provider=SQLOLEDB;app=ALBEZO;server=" & sServer & ";Trusted_Connection=Yes;Database=" & sDatabase
                    bConnect = True
                Else
                    ' Exactly two elements (a server but no database) leave the function with its
                    ' default False, and no connection is attempted.
                    Exit Function
                End If
            Else
                sServer = "(Local)"
                sDatabase = "Albezo"
                sConnect = "Provider=SQLOLEDB;app=ALBEZO;server=" & sServer & ";Trusted_Connection=Yes;Database=" & sDatabase
                bConnect = True
            End If

            'Make main connection
            If bConnect Then
                gConnection = New Connection
                With gConnection
                    .ConnectionString = sConnect
                    .CursorLocation = CursorLocationEnum.adUseClient
                    .Open()
                End With
            Else
                Exit Function
            End If
            ' Reached only after Open succeeds. A failed Open jumps to ErrorHandler instead.
            Return True
        Else
            ' The app-settings route already opened gConnection.
            Return True
        End If

        Exit Function

' Any runtime error in the fallback path, including a failed Open, is logged here and the function
' returns False.
ErrorHandler:
        RaiseErrorToEventLog(Err.Source, Err.Description, EventLogEntryType.Error)
        ConnectToServer = False

    End Function

    ''' <summary>
    ''' For each activated or transferred history row whose time and expense update is still
    ''' pending, calls UpdateWorkgrouponTimeExpense in effective-date order. The return value is not
    ''' checked.
    ''' </summary>
    Private Sub UpdateTimeExpense()
        Dim x As Integer
        Dim sSQL As String
        Dim rsResources As Recordset
        Dim sHistoryId As String

        On Error GoTo ErrorHandler

        sSQL = "Select HistoryId from  WorkgroupHistoryMember where UpdatedTimeExpense=0 and Updated = 1 and WorkgroupHistoryMemberType in ('trf','act') order by EffectiveDate"
        rsResources = MainExecute(gConnection, "", False, sSQL)
        Do While rsResources.EOF = False
            sHistoryId = rsResources.Fields("HistoryId").Value
            ' An error on any row jumps to ErrorHandler and ends the sub, so the rows after it
            ' wait for a later run.
            x = UpdateWorkgrouponTimeExpense(sHistoryId)
            rsResources.MoveNext()
        Loop

        Exit Sub
ErrorHandler:
        RaiseErrorToEventLog(Err.Source, Err.Description, EventLogEntryType.Error)
    End Sub

    ''' <summary>
    ''' Applies due workgroup history member events (act, trf, del, uns) one row at a time. Each row
    ''' runs in its own transaction on gConnection and is either committed as a whole or rolled
    ''' back, and every failure path jumps to RollbackRecord so the loop moves on to the next row.
    ''' </summary>
    Private Sub GetWorGroupHistoryMember()

        Dim sGlobalId, sWorkgroupId, sResourceId, sHistoryId As String
        Dim iRetVal, iLicense As Integer
        Dim sWMType, sResourceType As String
        Dim dEffDate, dCreatedOn As DateTime
        Dim rsMember As Recordset
        Dim sCreator As String
        Dim sSQL As String
        Dim sRUId As String
        Dim bLogStarted As Boolean
        Dim vSearchArgs(0) As Object

        On Error GoTo LogFailure

        ' A single braced GUID is generated per run and passed to every RemoveUserLicenses call
        ' made in this pass.
        sRUId = "{" + System.Guid.NewGuid.ToString + "}"

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        gLicense = New CPLicenses

        ' Selects history members not yet updated whose effective date, after dbo.F_DropTime, is
        ' not later than the parameter. Rows whose resource is marked deleted are excluded, and
        ' rows are processed oldest effective date first.
        sSQL = "Select wm.*, r.ResourceType, r.License, r.Name " & _
        "from WorkgroupHistoryMember wm, Resources r " & _
        "where wm.Updated=0 " & _
        " and dbo.F_DropTime(EffectiveDate) <= ? " & _
        " and r.Resourceid= wm.Resourceid and r.deleted=Cast(0 as bit) " & _
        "order by EffectiveDate "

        ' Each parameter is given as a five-element array of name, ADO type, direction, size and
        ' value, and the value here is the current time.
        vSearchArgs(0) = New Object() {"effdate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 0, Now}
        rsMember = MainExecute(gConnection, "", False, sSQL, New Object() {vSearchArgs})

        Do While rsMember.EOF = False

            ' Reset for every row, so a transaction flag or result left over from the previous row
            ' cannot leak into this one.
            bLogStarted = False
            iRetVal = 0

            sGlobalId = rsMember.Fields("Globalworkgroupid").Value
            sWorkgroupId = rsMember.Fields("Workgroupid").Value
            sResourceId = rsMember.Fields("Resourceid").Value
            sHistoryId = rsMember.Fields("Historyid").Value

            sWMType = SQL2VBString(rsMember.Fields("WorkgroupHistoryMemberType").Value)
            dEffDate = IIf(Not IsDBNull(rsMember.Fields("EffectiveDate").Value), rsMember.Fields("EffectiveDate").Value, 0)
            dCreatedOn = IIf(Not IsDBNull(rsMember.Fields("Createdon").Value), rsMember.Fields("Createdon").Value, 0)
            sCreator = SQL2VBString(rsMember.Fields("Createdby").Value)
            sResourceType = SQL2VBString(rsMember.Fields("ResourceType").Value)
            iLicense = IIf(IsDBNull(rsMember.Fields("License").Value), 0, rsMember.Fields("License").Value)
            gName = rsMember.Fields("Name").Value

            ' Check HistoryId and EffDate to see if it's current or in the future
            iRetVal = CheckEffectiveDates(sHistoryId, sResourceId, dEffDate, LCase(sWMType), "w")
            ' A result of -1 from CheckEffectiveDates skips the row entirely: no transaction is
            ' opened and the row stays pending.
            If iRetVal <> -1 Then
                bLogStarted = True
                ' Every database change for this row, from here until CommitTrans, is undone
                ' together if any step fails.
                gConnection.BeginTrans()
                Select Case sWMType

                    Case "act"

                        ' Insert base user license if not already there ( no audit in function )
                        If sResourceType <> "N" Then


                            ' When the base user license is already at its maximum, the
                            ' transaction is rolled back first. That way the log entry (code
                            ' 96490) is written outside it and is not undone.
                            If gLicense.MaxUsage("BUL") Then
                                If bLogStarted Then
                                    gConnection.RollbackTrans()
                                    bLogStarted = False
                                    CreateLogEntry(sResourceId, gName & ";BUL", 96490, sCreator)
                                End If
                                ' Forcing -1 sends the row to RollbackRecord below, where nothing
                                ' more is rolled back because the flag was already cleared.
                                iRetVal = -1
                            Else
                                iRetVal = InsertBaseUserLicense(sResourceId)
                            End If
                        End If

                        ' For resource type "N" the license step is skipped, so iRetVal is still
                        ' the CheckEffectiveDates result here.
                        If iRetVal <> -1 Then
                            ' Remove the termination date
                            iRetVal = InsertTerminationDate(sResourceId, DBNull.Value)
                            If iRetVal = -1 Then GoTo RollbackRecord
                            ' Activation is current, set the member as current ( audit is done in function )
                            iRetVal = UpdateWorkgroupMember(sGlobalId, sWorkgroupId, sResourceId, 0, dEffDate, sCreator, sHistoryId, False)

                            If iRetVal <> -1 Then

                                ' Any non-zero result rolls back, whereas the steps before this
                                ' one only roll back on -1.
                                iRetVal = CheckUserLicenses(sResourceId, iLicense, sCreator)

                                If iRetVal <> 0 Then
                                    GoTo RollbackRecord
                                End If

                                If sResourceType <> "N" Then
                                    ' Update the res type and signature of mgr and removes password and email if resource was converted to notice user
                                    iRetVal = UpdateResourceSignature(sResourceId, 1)
                                    If iRetVal <> 0 Then
                                        GoTo RollbackRecord
                                    End If
                                End If
                            Else
                                GoTo RollbackRecord
                            End If

                        Else

                            GoTo RollbackRecord

                        End If

                    ' A transfer only updates the member row. Any non-zero result discards it.
                    Case "trf"

                        ' Change the active one only (audit is done in function)

                        iRetVal = UpdateWorkgroupMember(sGlobalId, sWorkgroupId, sResourceId, 0, dEffDate, sCreator, sHistoryId, False)

                        If iRetVal <> 0 Then
                            GoTo RollbackRecord
                        End If


                    ' The CheckWorkgroupMember result is overwritten in both branches below before
                    ' it is read.
                    Case "del", "uns"

                        ' See If a workgroup member is associated
                        iRetVal = CheckWorkgroupMember(sGlobalId, sWorkgroupId, sResourceId)

                        ' When either id equals the zero GUID, only the member row is updated
                        ' (plus password and email removal for "uns"), and ValidateManager is not
                        ' consulted.
                        If sGlobalId = "{00000000-0000-0000-0000-000000000000}" Or sWorkgroupId = "{00000000-0000-0000-0000-000000000000}" Then

                            If sWMType = "uns" Then
                                ' If so, set to inactive and remove his email and password if unassigning
                                iRetVal = UpdateWorkgroupMember(sGlobalId, sWorkgroupId, sResourceId, 0, dEffDate, sCreator, sHistoryId, False)
                                If iRetVal <> 0 Then GoTo RollbackRecord
                                iRetVal = RemovePasswordAndEmail(sResourceId)
                            Else
                                iRetVal = UpdateWorkgroupMember(sGlobalId, sWorkgroupId, sResourceId, 0, dEffDate, sCreator, sHistoryId, True) 'Update Audit is true
                            End If
                            If iRetVal <> 0 Then
                                GoTo RollbackRecord
                            End If
                        Else
                            ' Else check to see if they are a manager
                            iRetVal = ValidateManager(sResourceId)

                            ' Zero or negative results roll back. A result of 1 continues with the
                            ' removal, and any other positive value is logged below.
                            If iRetVal > 0 Then

                                If iRetVal = 1 Then

                                    ' Remove the user licenses
                                    iRetVal = RemoveUserLicenses(sResourceId, iLicense, sRUId, sWMType)

                                    ' The removal order matters: licenses, then the termination
                                    ' date and approvers (for "uns" only), then the member row,
                                    ' then user access, then the resource signature. Each step
                                    ' rolls back the whole row on failure.
                                    If iRetVal <> -1 Then

                                        ' Insert/update the termination date
                                        If sWMType = "uns" Then
                                            iRetVal = InsertTerminationDate(sResourceId, dEffDate)
                                            If iRetVal = -1 Then GoTo RollbackRecord
                                            iRetVal = RemoveApprovers(sResourceId) 'Remove approvers for unassign
                                            If iRetVal = -1 Then GoTo RollbackRecord

                                            ' Change the active one of (audit is done in function)
                                            iRetVal = UpdateWorkgroupMember(sGlobalId, sWorkgroupId, sResourceId, 1, dEffDate, sCreator, sHistoryId, False)
                                            If iRetVal = -1 Then GoTo RollbackRecord
                                            ' Remove the password and email on unassign event
                                            iRetVal = RemovePasswordAndEmail(sResourceId)
                                        Else
                                            ' A "del" event passes True as the last argument, the
                                            ' audit flag noted above, while "uns" passes False.
                                            iRetVal = UpdateWorkgroupMember(sGlobalId, sWorkgroupId, sResourceId, 1, dEffDate, sCreator, sHistoryId, True)
                                        End If
                                        ' For "uns" this checks the RemovePasswordAndEmail result,
                                        ' and for "del" it checks the UpdateWorkgroupMember
                                        ' result.
                                        If iRetVal <> -1 Then
                                            ' Deactivate the resource as a user
                                            iRetVal = DeleteUserAccess(sResourceId)

                                            If iRetVal <> -1 Then
                                                ' If the resource is not a notice user, revert back to notice user or user
                                                If sResourceType <> "N" Then
                                                    ' Update the res type and signature of mgr and removes password and email if resource was converted to notice user
                                                    iRetVal = UpdateResourceSignature(sResourceId, 0)
                                                    If iRetVal <> 0 Then
                                                        GoTo RollbackRecord
                                                    End If
                                                End If
                                            Else
                                                GoTo RollbackRecord
                                            End If

                                        Else
                                            GoTo RollbackRecord
                                        End If

                                    Else
                                        GoTo RollbackRecord
                                    End If
                                Else
                                    ' The validation code itself is stored as the log entry's
                                    ' code. For example, a result of 2 is logged with code 2 after
                                    ' the transaction is discarded.
                                    If bLogStarted Then
                                        gConnection.RollbackTrans()
                                        bLogStarted = False
                                    End If
                                    CreateLogEntry(sResourceId, gName, iRetVal, sCreator)
                                End If
                            Else
                                GoTo RollbackRecord
                            End If
                        End If

                End Select
                ' The flag is cleared after committing so that the RollbackRecord label, which the
                ' success path falls into, does nothing.
                If bLogStarted Then
                    gConnection.CommitTrans()
                    bLogStarted = False
                End If
            End If

' Shared exit for every row, whether it succeeded or failed. It rolls back only when a transaction
' is still open.
RollbackRecord:
            If bLogStarted Then
                gConnection.RollbackTrans()
                bLogStarted = False
            End If

            rsMember.MoveNext()

        Loop

        Exit Sub

' An unexpected error rolls back the current row and ends the whole pass, so the remaining rows
' stay pending.
LogFailure:
        If bLogStarted Then
            gConnection.RollbackTrans()
            bLogStarted = False
        End If
        RaiseErrorToEventLog(Err.Source, Err.Description, EventLogEntryType.Error)

    End Sub

    ''' <summary>
    ''' Applies due manager changes (report-to, approvers, job title, primary function) in
    ''' effective-date order. No transaction is used. A row is skipped when either of its approvers
    ''' fails CheckApprover, and one log entry is written per failing approver.
    ''' </summary>
    Private Sub GetManagerChanges()

        Dim sResourceId, sReportToId, sTimeApproverId As String
        Dim sExpenseApproverId As String
        Dim sJobTitle As String
        Dim dEffDate, dCreatedOn As DateTime
        Dim iRetVal As Integer
        Dim rsManager As Recordset
        Dim sCreator As String
        Dim sSQL As String
        Dim sHistoryId As String
        Dim bRollBack As Boolean
        Dim sExpApprover As String
        Dim sState As String
        Dim vSearchArgs(0) As Object

        On Error GoTo ErrorHandler

        ' The LEFT joins return approver names as empty strings when the approver id matches no
        ' resource, so the log entries always get a string name.
        sSQL = "Select m.*, ISNULL(r.Name,'') TimeApprover, ISNULL(r1.Name,'') ExpApprover from ManagerChanges m " & _
               "LEFT OUTER JOIN  Resources r on   m.TimeApproverId=r.ResourceId " & _
               "LEFT OUTER JOIN  Resources r1 on  m.ExpenseApproverId=r1.ResourceId " & _
               "where dbo.F_DropTime(EffectiveDate) <= ? and Updated =0 " & _
               "order by EffectiveDate "
        vSearchArgs(0) = New Object() {"effdate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 0, Now}

        rsManager = MainExecute(gConnection, "", False, sSQL, New Object() {vSearchArgs})

        Do While rsManager.EOF = False
            ' Reset per row, so one row's rejected approver does not block the next row.
            bRollBack = False
            sResourceId = rsManager.Fields("ResourceId").Value
            sReportToId = rsManager.Fields("ReportToId").Value

            sTimeApproverId = rsManager.Fields("TimeApproverId").Value
            sExpenseApproverId = rsManager.Fields("ExpenseApproverId").Value
            ' Appending vbNullString turns a null job title into an empty string.
            sJobTitle = rsManager.Fields("JobTitle").Value & vbNullString
            dEffDate = IIf(Not IsDBNull(rsManager.Fields("EffectiveDate").Value), rsManager.Fields("EffectiveDate").Value, 0)
            dCreatedOn = IIf(Not IsDBNull(rsManager.Fields("CreatedOn").Value), rsManager.Fields("CreatedOn").Value, 0)
            sCreator = rsManager.Fields("CreatedBy").Value
            sState = rsManager.Fields("PrimaryFunctionId").Value
            sHistoryId = rsManager.Fields("Historyid").Value
            ' The time approver's name goes into the shared gName because it is the name logged
            ' with code 94033 below.
            gName = rsManager.Fields("TimeApprover").Value & vbNullString
            sExpApprover = rsManager.Fields("ExpApprover").Value & vbNullString
            ' The "nul" type and "m" kind select the manager-change form of the effective-date
            ' check, and -1 leaves the row pending.
            iRetVal = CheckEffectiveDates(sHistoryId, sResourceId, dEffDate, "nul", "m")
            If iRetVal <> -1 Then

                ' The zero GUID is turned into an empty string, so the approver checks below treat
                ' it as "no approver" and UpdateManagerChanges receives an empty id.
                sReportToId = Replace(sReportToId, "{00000000-0000-0000-0000-000000000000}", vbNullString)
                sTimeApproverId = Replace(sTimeApproverId, "{00000000-0000-0000-0000-000000000000}", vbNullString)
                sExpenseApproverId = Replace(sExpenseApproverId, "{00000000-0000-0000-0000-000000000000}", vbNullString)

                ' Empty ids and the all-ones GUID literal are not passed to CheckApprover.
                If sTimeApproverId <> vbNullString And sTimeApproverId <> "{11111111-1111-1111-1111-111111111111}" Then

                    iRetVal = CheckApprover(sTimeApproverId, "TA")
                    If iRetVal <> 0 Then
                        ' Terminated Approver
                        bRollBack = True
                        CreateLogEntry(sResourceId, gName, 94033, sCreator)
                    End If
                End If

                ' Checked even when the time approver already failed, so both problems can be
                ' logged for the same row.
                If sExpenseApproverId <> vbNullString And sExpenseApproverId <> "{11111111-1111-1111-1111-111111111111}" Then
                    iRetVal = CheckApprover(sExpenseApproverId, "EA")
                    If iRetVal <> 0 Then
                        ' Terminated Approver
                        bRollBack = True
                        CreateLogEntry(sResourceId, sExpApprover, 94034, sCreator)
                    End If
                End If

                ' The result of UpdateManagerChanges is not checked, and a rejected row is left
                ' for a later run.
                If Not bRollBack Then
                    iRetVal = UpdateManagerChanges(sHistoryId, sResourceId, sReportToId, sTimeApproverId, sExpenseApproverId, sJobTitle, dEffDate, sCreator, sState)
                End If

            End If
            rsManager.MoveNext()

        Loop

        Exit Sub

ErrorHandler:
        RaiseErrorToEventLog(Err.Source, Err.Description, EventLogEntryType.Error)

    End Sub

    ''' <summary>
    ''' Sets or clears Resources.TerminationDate for one resource. A DBNull value clears it, and
    ''' anything else is converted with CDate. It returns 0 on success (the default) and -1 after
    ''' logging an error, which callers inside a transaction treat as a reason to roll back.
    ''' </summary>
    Public Function InsertTerminationDate(ByVal sResourceId As String, ByRef sEffDate As Object) As Integer
        Dim sSQL As String
        Dim rsTerms As Recordset
        Dim vSearchArgs(1) As Object
        On Error GoTo ErrorHandler

        ' Should have a function to update Term date (record with fields no audit)
        sSQL = "UPDATE Resources SET TerminationDate = ? Where ResourceId= ?"
        If IsDBNull(sEffDate) Then
            vSearchArgs(0) = New Object() {"p0", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 0, DBNull.Value}
        Else
            vSearchArgs(0) = New Object() {"p0", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 0, CDate(sEffDate)}
        End If
        ' The order of parameters must match the placeholders: the date first, then the resource
        ' id.
        vSearchArgs(1) = New Object() {"p1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sResourceId}

        rsTerms = MainExecute(gConnection, "", False, sSQL, New Object() {vSearchArgs})

NormalExit:

        rsTerms = Nothing

        Exit Function

ErrorHandler:

        RaiseErrorToEventLog(Err.Source, Err.Description, EventLogEntryType.Error)
        InsertTerminationDate = -1

    End Function

    ''' <summary>
    ''' Runs the UnassignResource_RemoveApprovers stored procedure for one resource. It returns 0 on
    ''' success and -1 after logging any error, and the "uns" path rolls back on -1.
    ''' </summary>
    Public Function RemoveApprovers(ByVal sResourceId As String) As Integer
        Dim p1(0) As Object
        On Error GoTo ErrorHandler
        p1(0) = New Object() {"r1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sResourceId}
        ' The empty With block only forces the stored procedure call; its returned fields are not
        ' read.
        With MainExecuteSP(gConnection, "", False, "UnassignResource_RemoveApprovers", New Object() {p1}).Fields
        End With
        RemoveApprovers = 0


NormalExit:

        Exit Function

ErrorHandler:

        RaiseErrorToEventLog(Err.Source, Err.Description, EventLogEntryType.Error)
        RemoveApprovers = -1

    End Function


End Module
