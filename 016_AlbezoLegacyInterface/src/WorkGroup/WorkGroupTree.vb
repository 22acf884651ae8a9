' Returns ADODB recordsets of workgroups for a resource through a COM-visible class that takes the
' caller's database connection. One method builds a SELECT over the table-valued function
' FT_GetAccessibleWorkGroups, with an ORDER BY picked by a numeric code. The other calls the
' PopulateWorkGroups stored procedure with four named input parameters. Both hand the connection
' and msConnectionString to the execute helpers and send any error to RaiseErrorToEventLog.
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports Microsoft.VisualBasic
Imports System.Xml
Imports ADODB
Imports System.Runtime.InteropServices
Imports Albezo.Server.Infrastructure
Imports Albezo.Server.Common

Namespace WorkGroup

''' <summary>
''' AutoDual and the fixed Guid give COM clients a stable dual interface, created by the ProgId
''' shown.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), Guid("cff7faff-5530-4348-a3b0-ae5edd75c5fa"), ProgId("CPWorkGroup.WorkGroupTree"), ComVisible(True)> _
Public Class WorkGroupTree
    Inherits DBConnectedObject

    Const msOBJECT_NAME As String = "Albezo.CPWorkGroup.WorkGroupTree"

    Public xmlDoc As Object

    Public Sub New()
        xmlDoc = New XmlDocument
    End Sub


    '**************************************************************************************
    '* Name: GetAccesibleWorkGroups
    '*
    '* Purpose: Get a list of all workgroups which are accessible to the given resourceid.
    '*
    '* Inputs: DBConnection object, resourceid and include children flag
    '*
    '* Outputs: Recordset
    '*
    '**************************************************************************************
    Public Function GetAccesibleWorkGroups(ByVal oDBConnection As Object, ByVal sResourceId As String, ByVal IncludeChildren As Boolean, ByVal OrderBy As Short, ByVal ReturnAllWorkgroups As Boolean, ByVal OptionalGlobalWorkgroupid As String) As ADODB.Recordset
        Dim sSQL As String = String.Empty
        Dim vParams(4) As Object
        Dim OrderByClause = String.Empty

        On Error GoTo ErrHandler

        ' With no global workgroup id, the function's fifth argument is SQL null and rows sort by
        ' global group first; otherwise the id is quoted and the sort stays inside that group.
        If IsDBNull(OptionalGlobalWorkgroupid) Or OptionalGlobalWorkgroupid = "" Then
            ' Any OrderBy outside 0–2 leaves OrderByClause empty, so SQL Server applies no sort;
            ' OrderBy is also passed as the function's third argument.
            If OrderBy = 0 Then
                OrderByClause = " ORDER BY Globalworkgroupname, Workgroupname"
            ElseIf OrderBy = 1 Then
                OrderByClause = " ORDER BY OBS, Globalworkgroupname, Workgroupname"
            ElseIf OrderBy = 2 Then
                OrderByClause = " ORDER BY Globalworkgroupid, Workgroupid"
            End If

            ' IIf turns the flags into 1 or 0: IncludeChildren True, OrderBy 2 and
            ' ReturnAllWorkgroups False give "…', 1,2,0,null) ORDER BY Globalworkgroupid,
            ' Workgroupid".
            sSQL = "select * from dbo.FT_GetAccessibleWorkGroups('" & VB2SQLString(sResourceId) & "', " & IIf(IncludeChildren, 1, 0) & "," & OrderBy & "," & IIf(ReturnAllWorkgroups, 1, 0) & ",null)" & OrderByClause
        Else
            If OrderBy = 0 Then
                OrderByClause = " ORDER BY Workgroupname"
            ElseIf OrderBy = 1 Then
                ' Inside one global group, code 1 sorts on ModifiedWorkgroupName rather than
                ' Workgroupname.
                OrderByClause = " ORDER BY OBS, ModifiedWorkgroupName"
            ElseIf OrderBy = 2 Then
                OrderByClause = " ORDER BY Workgroupid"
            End If

            sSQL = "select * from dbo.FT_GetAccessibleWorkGroups('" & VB2SQLString(sResourceId) & "', " & IIf(IncludeChildren, 1, 0) & "," & OrderBy & "," & IIf(ReturnAllWorkgroups, 1, 0) & ",'" & VB2SQLString(OptionalGlobalWorkgroupid) & "')" & OrderByClause
        End If

        GetAccesibleWorkGroups = MainExecute(oDBConnection, msConnectionString, True, sSQL)

        Exit Function
' If RaiseErrorToEventLog returns, the function yields Nothing, since the result was never
' assigned.
ErrHandler:
        RaiseErrorToEventLog(True)
    End Function

    Public Function PopulateWorkGroups(oDBConnection As Object, sResourceId As String, sGroupId As String, bFirstLevelWG As Boolean, bIncludeChildren As Boolean) As ADODB.Recordset
        Dim vParams(3) As Object

        On Error GoTo ErrHandler

        ' Each parameter array holds name, ADO type, direction, an empty slot and the value;
        ' string values still pass through VB2SQLString.
        vParams(0) = New Object() {"ResourceId", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sResourceId)}
        vParams(1) = New Object() {"GroupId", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sGroupId)}
        vParams(2) = New Object() {"FirstLevelWG", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, Nothing, bFirstLevelWG}
        vParams(3) = New Object() {"IncludeChildren", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, Nothing, bIncludeChildren}

        ' The four parameter arrays are wrapped in one more object array before the call.
        PopulateWorkGroups = MainExecuteSP(oDBConnection, msConnectionString, True, "PopulateWorkGroups", New Object() {vParams})

        Exit Function
ErrHandler:
        RaiseErrorToEventLog(True)
    End Function
End Class

End Namespace
