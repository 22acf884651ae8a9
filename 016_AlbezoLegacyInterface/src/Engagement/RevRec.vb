' Reads revenue recognition settings, optionally together with one billing office's
' RecognizeRevenue flag. GetRevenueConfiguration normalises the office id from several input
' types, then builds a query whose extra column, table and filter appear only when that id is
' non-empty.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Runtime.InteropServices

Namespace Engagement
<Guid("26098073-9235-4cb4-89dc-a8293b4512f5"), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), ProgId("CPEngagement.RevRec")> _
Public Class RevRec
    Inherits DBConnectedObject
	Private Const msOBJECT_NAME As String = "Albezo.Engagement.RevRec"

	Public Function GetRevenueConfiguration(ByVal oDBConnection As Object, Optional ByVal oBillingOfficeId As Object = "") As Recordset
		Const ksPROC_NAME As String  = msOBJECT_NAME & ".GetRevenueConfiguration"

		Dim sProcedure As String
		Dim sBillingOfficeId As String
		Dim avParameters(0) As Object

		On Error GoTo VBFixesErrorHandler

		'Support Strings, ADODB.Fields, and StringLists
		If TypeName(oBillingOfficeId) = "IStringList" Then
			' A string list supplies its Item and an ADODB Field its Value; anything else is
			' converted to a string by the assignment.
			sBillingOfficeId = oBillingOfficeId.Item
		ElseIf TypeName(oBillingOfficeId) = "Field" Then 
			sBillingOfficeId = oBillingOfficeId.Value
		Else
			sBillingOfficeId = oBillingOfficeId
		End If

		sProcedure = "SELECT RC.Engagement_PL, RC.AssignGL, RT.DR_RevRec_GLA_Seg_1, " & "RT.CR_RevRec_GLA_Seg_1"
		If Len(sBillingOfficeId) > 0 Then sProcedure = sProcedure & ", BO.RecognizeRevenue"
		' The tables are joined by commas with no join condition, so each configuration row pairs
		' with each RevenueTypeGLA row of type 'T', and with the office row when one is given.
		sProcedure = sProcedure & " FROM RevenueConfiguration RC, RevenueTypeGLA RT"
		If Len(sBillingOfficeId) > 0 Then sProcedure = sProcedure & ", BillingOffice BO"
		sProcedure = sProcedure & " WHERE RT.RevenueType='T'"
		' With an office id, the single "?" is bound to it as a GUID. Without one, the query takes
		' no parameters and MainExecute is called without a parameter array.
		If Len(sBillingOfficeId) > 0 Then
			sProcedure = sProcedure & " AND BO.BillingOfficeId = ?"
			avParameters(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sBillingOfficeId}
			GetRevenueConfiguration = MainExecute(oDBConnection, msConnectionString, True, sProcedure, New Object() {avParameters})
		Else
			GetRevenueConfiguration = MainExecute(oDBConnection, msConnectionString, True, sProcedure)
		End If

		Exit Function

VBFixesErrorHandler: 
		Call RaiseErrorToEventLog(True)
	End Function
End Class
End Namespace
