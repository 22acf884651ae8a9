' Returns a resource's details as an ADODB recordset from the GetResourceInformation stored
' procedure. It passes the id as a GUID parameter through the inherited MainExecuteSP, for COM
' clients.
Imports CPUtils = Albezo.LegacyInterface.Utility
Imports ADODB
Imports ADODB.DataTypeEnum
Imports ADODB.ParameterDirectionEnum

Namespace Utility
	<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
	  System.Runtime.InteropServices.ComVisible(True), _
	  System.Runtime.InteropServices.Guid("e5c78ed2-ee95-419a-8bc6-c161356d284b"), _
	  System.Runtime.InteropServices.ProgId("CPUtility.Resource")> _
	Public Class Resource
		Inherits Executor


		Const msOBJECT_NAME As String = "Albezo.Utility.Resource"

		Public Function GetResourceInformation( _
		ByRef oDBConnection As Object, _
		ByVal sResourceId As String) As ADODB.Recordset

			On Error GoTo ErrorHandler

			' An empty id returns Nothing without calling the database.
			If Len(sResourceId) = 0 Then
				GetResourceInformation = Nothing
				Exit Function
			End If

			Dim arrParams(0) As Object

			arrParams(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}

			' The single parameter entry is wrapped in an outer array, the same shape
			' PreferredResource passes.
			GetResourceInformation = MainExecuteSP(oDBConnection, msConnectionString, True, "GetResourceInformation", New Object() {arrParams})

			Exit Function
ErrorHandler:
			RaiseErrorToEventLog(True)

		End Function
	End Class
End Namespace
