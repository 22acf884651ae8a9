' Reports on a resource's tasks by calling stored procedures through COMUtils on the
' msConnectionString connection. GetLateTasks sends the resource id and an Exists output flag to
' the GetLateTasks procedure and returns a value from what the call hands back. TaskStatus reads
' the first row from GetUnstatusedTasks and returns 1 when that task's status is due, else 0. Each
' parameter is a five-item array of name, ADO type, direction, size and value. Failures are
' written to the event log, and the method returns DBNull or 0 instead.
Imports System
Imports System.Data.OleDb
Imports ADODB

Namespace HomePage

    <System.Runtime.InteropServices.ProgId("CPHomePage.Time")> _
    <System.Runtime.InteropServices.GuidAttribute("3b00e461-5987-4dff-a5ce-3f1907e042e3")> _
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.ComVisible(True)> _
    Public Class Time
        Inherits Albezo.LegacyInterface.Executor
        Const msOBJECT_NAME As String = "Albezo.HomePage.Time"

        Public Function GetLateTasks(ByVal ResourceId) As Object
            Const sPROCEDURE_NAME As String = msOBJECT_NAME & ".GetLateTasks"

            On Error GoTo ERROR_FOUND

            Dim bExists As Boolean
            Dim avPipedParams(1) As Object

            avPipedParams(0) = New Object() {"ResourceID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
            ' bExists is boxed into the array by value, so the variable itself keeps its initial
            ' False whatever the procedure returns.
            avPipedParams(1) = New Object() {"Exists", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamOutput, Nothing, bExists}

            Dim avaReturnValues As Object = Nothing
            COMUtils.MainExecuteSPParams(msConnectionString, msConnectionString, True, "GetLateTasks", avaReturnValues, New Object() {avPipedParams})
            ' The result is the second item of the first entry the call fills into
            ' avaReturnValues, not bExists.
            GetLateTasks = avaReturnValues(0)(1)

            Exit Function

ERROR_FOUND:
            GetLateTasks = DBNull.Value
            COMUtils.RaiseErrorToEventLog(True)
            Exit Function
        End Function

        Public Function TaskStatus(ByVal ResourceId) As Object
            Const sPROCEDURE_NAME As String = msOBJECT_NAME & ".TaskStatus"

            On Error GoTo ERROR_FOUND

            Dim avPipedParams(0) As Object

            avPipedParams(0) = New Object() {"ResourceID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, ResourceId}

            Dim rsTaskStatuses As Recordset
            rsTaskStatuses = COMUtils.MainExecuteSP(msConnectionString, msConnectionString, True, "GetUnstatusedTasks", New Object() {avPipedParams})

            If Not rsTaskStatuses.EOF Then
                Dim iDaysLate As Integer
                ' StatusFrequency is counted in weeks. A frequency of 2 gives 14 days, so a task
                ' last statused on the 1st of a month becomes due from the 15th onward.
                iDaysLate = 7 * rsTaskStatuses.Fields("StatusFrequency").Value

                'Check if first status
                If IsDBNull(rsTaskStatuses.Fields("StatusDate").Value) Then
                    ' With no StatusDate yet, the interval runs from FirstStatus. The task counts
                    ' as due only if it is also not flagged Statused.
                    If rsTaskStatuses.Fields("Statused").Value = False And DateAdd(DateInterval.Day, iDaysLate, rsTaskStatuses.Fields("FirstStatus").Value) <= Now() Then
                        TaskStatus = 1
                    Else
                        TaskStatus = 0
                    End If

                Else
                    ' Otherwise the interval runs from the last StatusDate. The comparison is
                    ' inclusive, so reaching the exact moment counts as due.
                    If DateAdd(DateInterval.Day, iDaysLate, rsTaskStatuses.Fields("StatusDate").Value) <= Now() Then
                        TaskStatus = 1
                    Else
                        TaskStatus = 0
                    End If
                End If
            Else
                ' No row means nothing is waiting for a status, which is reported the same as not
                ' due.
                TaskStatus = 0
            End If

            rsTaskStatuses.Close()
            rsTaskStatuses.ActiveConnection = Nothing
            rsTaskStatuses = Nothing

            Exit Function

ERROR_FOUND:
            ' The recordset may still be Nothing, or already closed, depending on where the
            ' failure happened, so both are checked before closing.
            If Not rsTaskStatuses Is Nothing Then
                If (rsTaskStatuses.State = ADODB.ObjectStateEnum.adStateOpen) Then rsTaskStatuses.Close()
                rsTaskStatuses = Nothing
            End If
            TaskStatus = 0
            COMUtils.RaiseErrorToEventLog(True)
            Exit Function
        End Function
    End Class
End Namespace
