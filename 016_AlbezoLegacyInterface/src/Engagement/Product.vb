' Inserts one EngagementProduct row for an existing engagement and returns the generated product
' id. AddProduct turns caller column/value pairs into bracketed columns and "?" placeholders. It
' then appends four fixed columns, adding their parameters in the same order after the converted
' caller values.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Runtime.InteropServices

Namespace Engagement
<Guid("253fd16b-a65a-43ea-8fc8-c073d24b7198"), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), ProgId("CPEngagement.Product")> _
Public Class Product
    Inherits DBConnectedObject
	Private Const msOBJECT_NAME As String = "Albezo.Engagement.Product"

	''' <summary>
	''' Returns Nothing, without writing anything, when any of the three ids is empty or no caller
	''' columns are given.
	''' </summary>
	Public Function AddProduct(ByVal oDBConnection As Object, ByVal sCustomerId As String, ByVal sEngagementId As String, ByVal sCreatedBy As String, ByVal ParamArray avParameters() As Object) As String
		Const ksPROC_NAME As String  = msOBJECT_NAME & ".AddProduct"
		
		Dim sProcedure As String
		Dim avADOParameters As Object
		Dim sNewProductId As String
		Dim iParam As Short
		Dim sParams As String
		Dim sValues As String
		
		sParams = vbNullString
		sValues = vbNullString
		sNewProductId = vbNullString
		On Error GoTo VBFixesErrorHandler
		
		'Purpose:      Adds a new Product to an existing Engagement.
		'Assumptions:  All required fields were provided in the ASP page
		'Revisions:		AC-1333
		
		'Check to see that we have all needed data
		If Len(sCustomerId) = 0 Or Len(sEngagementId) = 0 Or Len(sCreatedBy) = 0 Then Exit Function
		
		'NOTE: Conditional fields are dealt with in the BLC code so
		'the values that have no been set should not set here.
		If UBound(avParameters) > - 1 Then
			sParams = "("
			sValues = "("
			
			For iParam = LBound(avParameters) To UBound(avParameters)
				sParams = sParams & QuoteColumnName(avParameters(iParam)(0)) & ", "
				sValues = sValues & "?, "
			Next iParam
			
			' These four "?" map, in order, to CustomerId, EngagementId, the new
			' EngagementProductId and CreatedBy below; CreatedOn comes from GetDate() on the
			' server.
			sParams = sParams & "CustomerId, " & "EngagementId, " & "EngagementProductId, " & "CreatedBy, " & "CreatedOn)"
			sValues = sValues & "?, ?, ?, ?, GetDate())"
			
			sProcedure = "INSERT INTO EngagementProduct " & sParams & " VALUES " & sValues
		End If
		
		If Len(sProcedure) = 0 Then Exit Function
		
		sNewProductId = GetUniqueId()
		
		avADOParameters = ASPParmTOADOParm(New Object() {avParameters})
		
		' The array grows by four past its last converted index. If that index is 1, the fixed
		' values fill 2 to 5, matching the third through sixth placeholders.
		iParam = UBound(avADOParameters)
		
		ReDim Preserve avADOParameters(iParam + 4)
		
		avADOParameters(iParam + 1) = New Object() {"CustomerId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCustomerId}
		avADOParameters(iParam + 2) = New Object() {"EngagementId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
		avADOParameters(iParam + 3) = New Object() {"EngagementProductId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sNewProductId}
		avADOParameters(iParam + 4) = New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy}
		
		Call MainExecute(oDBConnection, msConnectionString, True, sProcedure, New Object() {avADOParameters})

		AddProduct = sNewProductId
		
		Exit Function
		
VBFixesErrorHandler: 
		Call RaiseErrorToEventLog(True)
	End Function

	''' <summary>
	''' Brackets a column name, doubling any "]" so it cannot end the quoted name early.
	''' </summary>
	Private Function QuoteColumnName(ByVal vName As Object) As String
		Return "[" & Replace(CStr(vName), "]", "]]") & "]"
	End Function
End Class
End Namespace
