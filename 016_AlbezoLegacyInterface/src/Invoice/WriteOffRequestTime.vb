' Returns, as an ADO recordset, the request-time write-off rows of one invoice whose regular or
' overtime written-off amount is nonzero. Named columns become a bracket-quoted select list,
' otherwise all columns are read.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ADODB

Namespace Invoice
<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("2fc29907-1926-46b3-afb9-ec6034e99d6f"), ProgId("ObraVan.WriteOffRequestTime")> Public Class WriteOffRequestTime
	Inherits DBConnectedObject
	
	Const msOBJECT_NAME As String = "Albezo.Invoice.WriteOffRequestTime"
	
	Public Function GetWriteOffRequestTime(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
		
		Dim avParams(0) As Object
		Dim lIndex As Short
		Dim sColumns As String = String.Empty
		
		On Error GoTo ErrHandler
		
		' A blank or all-space invoice id ends the call at once with a Nothing result.
		If Len(Trim(sInvoiceId)) = 0 Then
			Exit Function
		End If
		
		' An empty ParamArray has an upper bound of -1, so the list stays empty and the query
		' below falls back to SELECT *.
		If UBound(avColumnNames) > - 1 Then
			For lIndex = LBound(avColumnNames) To UBound(avColumnNames) - 1
				sColumns = sColumns & QuoteColumnName(avColumnNames(lIndex)) & ", "
			Next 
			sColumns = sColumns & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
		End If
		
		If Len(sColumns) <> 0 Then
			sColumns = "SELECT " & sColumns & " From WriteOffRequestTime Where (AmountWrittenOff<>0 or OvertimeAmountWrittenOff<>0) And invoiceId=?"
		Else
			sColumns = "SELECT * From WriteOffRequestTime Where (AmountWrittenOff<>0 or OvertimeAmountWrittenOff<>0) And InvoiceId=?"
		End If
		
		'Return request time
		avParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
		GetWriteOffRequestTime = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sColumns, New Object() {avParams})
		
ExitHandler: 
		Exit Function
ErrHandler: 
		' The event log gets the error only when Err.Number is nonzero; the caller then receives
		' Nothing.
		If Err.Number Then
			COMUtils.RaiseErrorToEventLog(True)
		End If
		GetWriteOffRequestTime = Nothing
		Resume ExitHandler
	End Function
	
	Private Function QuoteColumnName(ByVal vColumnName As Object) As String
		Return "[" & Replace(Trim(CStr(vColumnName)), "]", "]]") & "]"
	End Function
End Class
End Namespace
