' Returns, as an ADO recordset, the time write-off rows of one invoice whose regular or overtime
' written-off amount is nonzero. It reads either the named columns, bracket-quoted, or all of
' them.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ADODB

Namespace Invoice
<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("c6a0c854-f31f-4513-b001-d475c9c11d52"), ProgId("ObraVan.WriteOffTime")> Public Class WriteOffTime
	Inherits DBConnectedObject
	
	Const msOBJECT_NAME As String = "Albezo.Invoice.WriteOffTime"
	
	Public Function GetWriteOffTime(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
		
		Dim avParams(0) As Object
		Dim lIndex As Short
		Dim sColumns As String = String.Empty
		
		On Error GoTo ErrHandler
		
		' Without an invoice id there is nothing to filter on, so the call returns Nothing without
		' touching the database.
		If Len(Trim(sInvoiceId)) = 0 Then
			Exit Function
		End If
		
		If UBound(avColumnNames) > - 1 Then
			' Every name but the last gets a trailing separator; three names A, B, C give "[A],
			' [B], " before C is appended.
			For lIndex = LBound(avColumnNames) To UBound(avColumnNames) - 1
				sColumns = sColumns & QuoteColumnName(avColumnNames(lIndex)) & ", "
			Next 
			sColumns = sColumns & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
		End If
		
		If Len(sColumns) <> 0 Then
			sColumns = "SELECT " & sColumns & " From WriteOffTime Where (AmountWrittenOff<>0 or OvertimeAmountWrittenOff<>0) And InvoiceId=?"
		Else
			sColumns = "SELECT * From WriteOffTime Where (AmountWrittenOff<>0 or OvertimeAmountWrittenOff<>0) And InvoiceId=?"
		End If
		
		'Return Time
		avParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
		GetWriteOffTime = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sColumns, New Object() {avParams})
		
ExitHandler: 
		Exit Function
ErrHandler: 
		If Err.Number Then
			COMUtils.RaiseErrorToEventLog(True)
		End If
		GetWriteOffTime = Nothing
		' Resume ExitHandler clears the error state and leaves through the normal exit.
		Resume ExitHandler
	End Function
	
	Private Function QuoteColumnName(ByVal vColumnName As Object) As String
		Return "[" & Replace(Trim(CStr(vColumnName)), "]", "]]") & "]"
	End Function
End Class
End Namespace
