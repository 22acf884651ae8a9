' Fetches the preferred resources of one resource as an ADODB recordset through a stored
' procedure, for COM clients. The semicolon-separated type string becomes three boolean flags.
' These sit beside the resource GUID and an optional feature code in a parameter array, which the
' inherited MainExecuteSP runs with the inherited connection string.
Option Explicit On

Imports CPUtils = Albezo.LegacyInterface.Utility
Imports ADODB
Imports ADODB.DataTypeEnum
Imports ADODB.ParameterDirectionEnum

Namespace Utility
	''' <summary>
	''' COM clients bind by this ProgId and Guid, so changing either breaks existing registrations.
	''' </summary>
	<	System.Runtime.InteropServices.ProgId("CPUtility.PreferredResource"), _
		System.Runtime.InteropServices.Guid("7d6d6212-55b9-4af4-b7f1-ec299c7115a7"), _
		System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
		System.Runtime.InteropServices.ComVisible(True)> _
	Public Class PreferredResource
		Inherits Executor


        Private Const msOBJECT_NAME As String = "Albezo.Utility.PreferredResource"

        Private Const SP_PREFERRED_RES_BY_RES_ID As String = "PreferredResourceByResId"
        Private Const SP_PREFERRED_RES_BY_WKGP_ID As String = "PreferredResourceByWkgpId"
        Private Const SP_PREFERRED_RES_BY_GWKGP_ID As String = "PreferredResourceByGWkgpId"

		Public Function GetPreferredResources( _
			ByRef oDBConnection As Object, _
			ByVal sResourceId As String, _
			ByVal sResourceType As String, Optional ByVal sFeatureCode As String = "" _
		) As ADODB.Recordset


			On Error GoTo ErrorHandler

			' An empty resource id returns Nothing without touching the database.
			If Len(sResourceId) = 0 Then
				GetPreferredResources = Nothing
				Exit Function
			End If

			Dim arrParams(4) As Object
			Dim bEnterprise As Boolean
			Dim bNonLic As Boolean
			Dim bMyCp As Boolean
			Dim iIdx As Int16
			
			Dim vResourceTypeList() As String

			' The type string holds semicolon-separated codes, each trimmed. E, N and M set the
			' enterprise, non-licence and MyAlbezo flags, and blank or unknown entries are
			' skipped, so "E; M" sets the first and third.
			vResourceTypeList = Split(sResourceType, ";")

			For iIdx = 0 To UBound(vResourceTypeList)

				' Len serves as the test here, so empty pieces such as the middle of "E;;N" are
				' skipped.
				If Len(vResourceTypeList(iIdx)) Then

					Select Case Trim(vResourceTypeList(iIdx))

						Case "E"
							bEnterprise = True
						Case "N"
							bNonLic = True
						Case "M"
							bMyCp = True

					End Select

				End If

			Next

			' Only a wholly empty string turns on all three flags; a string such as " ; " that
			' yields no codes leaves all three False.
			If Len(sResourceType) = 0 Then

				bEnterprise = True
				bNonLic = True
				bMyCp = True

			End If

			' Each entry holds name, ADO type, direction, size and value, and the flags are sent
			' as 1 or 0.
			arrParams(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
			If bEnterprise Then
				arrParams(1) = New Object() {"EnterpriseLicense", adBoolean, adParamInput, Nothing, 1}
			Else
				arrParams(1) = New Object() {"EnterpriseLicense", adBoolean, adParamInput, Nothing, 0}
			End If
			If bNonLic Then
				arrParams(2) = New Object() {"NonLicense", adBoolean, adParamInput, Nothing, 1}
			Else
				arrParams(2) = New Object() {"NonLicense", adBoolean, adParamInput, Nothing, 0}
			End If
			If bMyCp Then
				arrParams(3) = New Object() {"MyAlbezo", adBoolean, adParamInput, Nothing, 1}
			Else
				arrParams(3) = New Object() {"MyAlbezo", adBoolean, adParamInput, Nothing, 0}
			End If
			' The size follows the text length, so the default empty code is sent with size 0.
			arrParams(4) = New Object() {"FeatureCode", adVarChar, adParamInput, Len(sFeatureCode), sFeatureCode}

			' The five entries are wrapped in one more array for MainExecuteSP, and its recordset
			' becomes the result.
			GetPreferredResources = MainExecuteSP(oDBConnection, msConnectionString, True, SP_PREFERRED_RES_BY_RES_ID, New Object() {arrParams})


			Exit Function

' A failure anywhere above lands here and is passed to the inherited RaiseErrorToEventLog.
ErrorHandler:

			RaiseErrorToEventLog(True)

		End Function
	End Class
End Namespace
