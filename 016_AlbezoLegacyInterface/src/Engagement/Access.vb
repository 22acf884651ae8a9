' Looks up preferred resources for a resource, optionally narrowed to one engagement, by running
' the GetEngAccessPreferredResource stored procedure through COMUtils.MainExecuteSP and handing
' the resulting ADO recordset back to the COM caller; an empty resource id returns Nothing without
' touching the database.
Option Strict Off
Option Explicit On 

Imports ADODB

Namespace Engagement
	<System.Runtime.InteropServices.ProgId("CPEngagement.Access"), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("a930fb29-4637-4e9f-9b76-073864a665b7")> Public Class Access
		Inherits DBConnectedObject
		
        Private Const msOBJECT_NAME As String = "Albezo.Engagement.Access"

        Public Function GetPreferredResources(ByRef oDBConnection As Object, ByVal sResourceId As String, Optional ByVal sEngagementId As String = "") As ADODB.Recordset
            Const PROCEDURE_NAME As String = "GetPreferredResources"

            ' Two parameter descriptors, each an array ordered as name, ADO type, direction, size
            ' (left as Nothing here) and value, wrapped in one more Object array when passed on.
            Dim paraArray(1) As Object

            On Error GoTo ErrHandler

            'These have to be passed
            If Len(sResourceId) = 0 Then Exit Function

            paraArray(0) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
            If Len(sEngagementId) Then
                paraArray(1) = New Object() {"EngagementId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
            Else
                ' An empty engagement id is sent as DBNull, so the procedure receives SQL NULL
                ' rather than an empty string for a GUID parameter.
                paraArray(1) = New Object() {"EngagementId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, System.DBNull.Value}
            End If

            GetPreferredResources = COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "GetEngAccessPreferredResource", New Object() {paraArray})

            Exit Function
ErrHandler: 
            Call COMUtils.RaiseErrorToEventLog(True)
        End Function

    End Class
End Namespace
