' Exposes a COM-visible support desk component. It packs the caller's arguments into parameter
' arrays and runs a stored procedure to load a request summary. Any error goes to an event-log
' helper instead of being returned.
Imports Albezo.LegacyInterface.Utils

Namespace SupportDesk


''' <summary>
''' The dual class interface and ProgId let COM clients create the class and call it with early or
''' late binding.
''' </summary>
<System.Runtime.InteropServices.ClassInterface( _
System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.Guid("5015eb6a-24fb-4a2d-82bb-0d275a3041a3"), _
System.Runtime.InteropServices.ProgId("CPSupportDesk.SupportDesk")> _
Public Class SupportDesk

    Inherits Executor

    Private Const msOBJECT_NAME As String = "Albezo.SupportDesk.SupportDesk"

    Public Function GetRequestSummary(ByVal ResourceId As Object, ByVal HelpDeskId As Object, _
            ByVal Manage As Object, ByVal View As Object, ByVal iPeriod As Short) As Object

        Dim params(4) As Object
        On Error GoTo RaiseError

        ' Each entry holds the name, ADO data type, direction, an unset fourth slot and the value.
        params(0) = New Object() {"resourceid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
        params(1) = New Object() {"helpdeskid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, HelpDeskId}
        params(2) = New Object() {"Manage", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, Nothing, Manage}
        params(3) = New Object() {"view", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, Nothing, View}
        ' The Short period is sent as an ADO integer.
        params(4) = New Object() {"period", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, iPeriod}

        Return COMUtils.MainExecuteSP(msConnectionString, msConnectionString, True, "LoadRequestSummary", params)

' After logging, Exit Function returns Nothing unless the helper itself raises.
RaiseError:
        COMUtils.RaiseErrorToEventLog(True)
        Exit Function
    End Function

End Class

End Namespace
