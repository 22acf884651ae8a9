' Books, removes and edits standard task time records for COM callers by packing name/value
' parameters into positional ADO parameter arrays and handing them to COMUtils helpers that run
' stored procedures or SQL. Add and Update map recognised parameter names to fixed slots that the
' stored procedures expect. Update also builds a dynamic UPDATE for any other names and runs both
' statements under one TransactionHelper so they commit or abort together. Errors in every method
' end in COMUtils.RaiseErrorToEventLog.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports ADODB

Namespace Time

''' <summary>
''' AutoDual with the ProgId lets COM clients create the class by name and call its public methods
''' through either early or late binding.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual),
    Guid("f24e4cfc-404c-4367-b930-5a208eb445de"),
    ProgId("CPTime.StandardTaskTime"),
    ComVisible(True)> Public Class StandardTaskTime
    Inherits Executor
    Private Const msOBJECT_NAME = "Albezo.Time.StandardTaskTime"


    ''' <summary>
    ''' Returns the new TimeId, or an empty string when an id argument is empty, no parameters are
    ''' passed or an error occurs; names not listed below are ignored.
    ''' </summary>
    Public Function Add(ByVal oDBConnection As Object, ByVal sTaskId As String, ByVal sResourceId As String, ByVal sCreatedBy As String, ParamArray avParameters() As Object) As String
        Dim sTimeId As String = String.Empty
        Dim lvColumns As Object
        Dim iLcv, iStart, iEnd As Short
        ' Slots 0 to 3 hold the fixed ids and slots 4 to 10 hold the named values, matching the
        ' stored procedure's parameter order.
        Dim vParameters(10) As Object

        Add = String.Empty
        On Error GoTo Add_Error
        If Len(sTaskId) = 0 Or Len(sResourceId) = 0 Or Len(sCreatedBy) = 0 Then
            Return String.Empty ' No task/resource no time to book...
        End If
        'Convert parameters
        iStart = LBound(avParameters)
        iEnd = UBound(avParameters)
        ' The converted array stays index-aligned with avParameters, and element 4 of each entry
        ' is the value, as in the fixed entries built below.
        lvColumns = COMUtils.ASPParmTOADOParm(New Object() {avParameters})
        ' A call with no parameters gives a ParamArray upper bound of -1, so nothing is booked.
        If iEnd > -1 Then
            For iLcv = iStart To iEnd
                Select Case UCase(avParameters(iLcv)(0))
                    Case "DESCRIPTION"
                        If Len(lvColumns(iLcv)(4)) > 0 Then
                            ' Description is appended as a twelfth slot only when its value is
                            ' non-empty, so an empty description is never sent.
                            ReDim Preserve vParameters(11)
                            vParameters(11) = lvColumns(iLcv)
                        End If
                    Case "DATEBOOKED" : vParameters(4) = lvColumns(iLcv)
                    Case "REGULARHOURS" : vParameters(5) = lvColumns(iLcv)
                    Case "OVERTIMEHOURS" : vParameters(6) = lvColumns(iLcv)
                    Case "STARTTIME" : vParameters(7) = lvColumns(iLcv)
                    Case "ADJUSTMENTTIMEPARENT" : vParameters(8) = lvColumns(iLcv)
                    Case "ADJUSTMENTSTATUS" : vParameters(9) = lvColumns(iLcv)
                    Case "ADJUSTMENTTIMESTATUS" : vParameters(10) = lvColumns(iLcv)
                End Select
            Next
        Else
            Return String.Empty 'Error in param array
        End If

        'Get Unique Record Id
        sTimeId = COMUtils.GetUniqueId()
        ' An empty id is treated as an error and jumps to the handler, which leaves the empty
        ' return value set earlier.
        If Len(sTimeId) = 0 Then GoTo Add_Error

        'Set the needed parameters in the command object
        vParameters(0) = New Object() {"TaskId", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Nothing, sTaskId}
        vParameters(1) = New Object() {"ResourceId", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        vParameters(2) = New Object() {"BookedByResourceId", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy}
        vParameters(3) = New Object() {"TimeId", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Nothing, sTimeId}

        'Execute command
        Call COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "COM_AddStandardTaskTime", New Object() {vParameters})

        Return sTimeId

' Reached only through errors, because the success path returns above; the handler's result is
' discarded, so Add returns an empty string.
Add_Error:
        'Raise an error
        Call COMUtils.RaiseErrorToEventLog(True)
    End Function

    ''' <summary>
    ''' sUpdatedBy is required but only the TimeId is passed to the procedure; an early exit or
    ''' success returns 0.
    ''' </summary>
    Public Function Delete(ByRef oDBConnection As Object, ByVal sTimeId As String, ByVal sUpdatedBy As String) As Integer
        Dim vParameters(0) As Object

        On Error GoTo Delete_Error
        If Len(sTimeId) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function 'No Time record ID

        'Setup parameters to call time booking record delete
        vParameters(0) = New Object() {"TimeId", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Nothing, sTimeId}

        'Execute command
        Call COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "DeleteStandardTimeByTimeId", New Object() {vParameters})

        Exit Function
Delete_Error:
        'Pass the error info to the ASP for display
        Return COMUtils.RaiseErrorToEventLog(True)
    End Function

    Public Function Update(ByVal oDBConnection As Object, ByVal sTimeId As String, ByVal sUpdatedBy As String, ParamArray avParameters() As Object) As Integer
        Const COLUMNCOUNT = 10
        Dim iLcv, iStart, iEnd, iCount As Short
        Dim lvColumns As Object
        Dim vParameters(COLUMNCOUNT) As Object
        Dim oDBTranHelper As New TransactionHelper(oDBConnection, msConnectionString)
        Dim lvFieldParms() As Object 'Field parameters
        Dim vNormalParms As Object 'Dynamic parameter array
        Dim sUpdateColumns As String

        ' Both statements below receive the helper in place of the raw connection so they share
        ' its transaction.
        oDBConnection = oDBTranHelper
        sUpdateColumns = String.Empty
        On Error GoTo ExitError
        If Len(sTimeId) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function 'Have to have these to execute
        'Convert parameters
        iStart = LBound(avParameters)
        iEnd = UBound(avParameters)
        lvColumns = COMUtils.ASPParmTOADOParm(New Object() {avParameters})
        'Loop through all parameters
        If iEnd > -1 Then
            ReDim lvFieldParms(iEnd)
            For iLcv = iStart To iEnd
                Select Case UCase(avParameters(iLcv)(0))
                    Case "DESCRIPTION" : vParameters(10) = lvColumns(iLcv)
                    Case "DATEBOOKED" : vParameters(2) = lvColumns(iLcv)
                    Case "REGULARHOURS" : vParameters(3) = lvColumns(iLcv)
                    Case "OVERTIMEHOURS" : vParameters(4) = lvColumns(iLcv)
                    Case "ADJUSTEDREGULARHOURS" : vParameters(6) = lvColumns(iLcv)
                    Case "ADJUSTEDOVERTIMEHOURS" : vParameters(7) = lvColumns(iLcv)
                    Case "ADJUSTMENTSTATUS" : vParameters(8) = lvColumns(iLcv)
                    Case "NEGATIVETIMESTATUS" : vParameters(9) = lvColumns(iLcv)
                    Case "STARTTIME" : vParameters(5) = lvColumns(iLcv)
                    Case Else
                        ' Unrecognised names are concatenated into SQL text, so each must be a
                        ' plain identifier; otherwise error 5 goes to the abort path.
                        If Not Regex.IsMatch(CStr(lvColumns(iLcv)(0)), "^[A-Za-z_][A-Za-z0-9_]*$") Then Err.Raise(5)
                        ' The unrecognised parameters are packed into the lower slots, and iCount
                        ' counts them.
                        lvFieldParms(iCount) = avParameters(iLcv)
                        ' Two extra names, Notes and Rate, give "Notes = ?, Rate = ?, ".
                        sUpdateColumns = sUpdateColumns & lvColumns(iLcv)(0) & " = ?, "
                        iCount += 1
                End Select
            Next
        Else
            Return 0 '0 Parameters not allowed for update
        End If

        'Setup parameters to call time booking record update
        vParameters(0) = New Object() {"TimeId", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Nothing, sTimeId}
        vParameters(1) = New Object() {"UpdatedBy", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}

        'Execute command
        oDBTranHelper.StartTransactionIfNotStarted() 'Start a transaction
        Call COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "COM_UpdateStandardTimeByTimeId", New Object() {vParameters})

        ' With no extra columns, only the stored procedure runs before commit.
        If iCount = 0 Then GoTo PostUpdate

        'OK now update the dyanamic values the customer wants
        sUpdateColumns = "UPDATE StandardTaskTime SET " & sUpdateColumns & "UpdatedBy = ?, UpdatedOn = GetDate() WHERE TimeId = ?"
        ' Trims the unused slots; five parameters with two extras leave indices 0 to 1.
        ReDim Preserve lvFieldParms(iCount - 1)
        vNormalParms = COMUtils.ASPParmTOADOParm(New Object() {lvFieldParms})
        'Set the needed parameters in the command object
        iLcv = UBound(vNormalParms)
        ' Adds two slots for the trailing UpdatedBy and TimeId placeholders, in that order.
        ReDim Preserve vNormalParms(iLcv + 2)
        vNormalParms(iLcv + 1) = New Object() {"UpdatedBy", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
        vNormalParms(iLcv + 2) = New Object() {"TimeId", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Nothing, sTimeId}

        oDBTranHelper.StartTransactionIfNotStarted() 'Start a transaction
        Call COMUtils.MainExecute(oDBConnection, msConnectionString, True, sUpdateColumns, New Object() {vNormalParms})

PostUpdate:
        ' Commits the stored procedure and the dynamic update together.
        oDBTranHelper.CompleteTransactionIfActive() 'Commit if there is an open transaction
        Exit Function
ExitError:
        ' Rolls back both statements if either fails or a column name is rejected.
        oDBTranHelper.AbortTransactionIfActive() 'Cancel transaction if we have one running

        'Pass the error info to the ASP for display
        Return COMUtils.RaiseErrorToEventLog(True)
    End Function

End Class

End Namespace
