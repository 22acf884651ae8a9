' Reads write-off product rows with a nonzero written-off amount and returns them as an ADO
' recordset. Rows are selected by invoice id or, when that is blank, by request id. Optional
' column names are bracket-quoted and joined into the select list; with none, every column is
' read. Errors are sent to the event log and yield Nothing.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ADODB

Namespace Invoice
<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("6e2282c0-2c6e-47ff-b293-b6f63e508010"), ProgId("ObraVan.WriteOffProduct")> Public Class WriteOffProduct
	Inherits DBConnectedObject
	
	Const msOBJECT_NAME As String = "Albezo.Invoice.WriteOffProduct"
	
	Public Function GetWriteOffProduct(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByVal sRequestId As String, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
		
		Dim sColumns As String = String.Empty
		Dim avParams(0) As Object
		
		On Error GoTo ErrHandler
		
		' Both ids blank means no query and a Nothing result.
		If Len(Trim(sInvoiceId)) = 0 And Len(Trim(sRequestId)) = 0 Then
			Exit Function
		End If
		
		If UBound(avColumnNames) > - 1 Then
			For lIndex As Short = LBound(avColumnNames) To UBound(avColumnNames) - 1
				sColumns = sColumns & QuoteColumnName(avColumnNames(lIndex)) & ", "
			Next 
			sColumns = sColumns & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
		End If
		
		If Len(Trim(sInvoiceId)) <> 0 Then
			If Len(sColumns) <> 0 Then
				sColumns = "SELECT " & sColumns & " From WriteOffProduct Where AmountWrittenOff<>0 And InvoiceId=?"
			Else
				sColumns = "SELECT * From WriteOffProduct Where AmountWrittenOff<>0 And InvoiceId=?"
			End If
			' The parameter array mirrors ADO CreateParameter order: name, type, direction, size
			' (left Nothing for a GUID), value.
			avParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
		Else
			If Len(sColumns) <> 0 Then
				sColumns = "SELECT " & sColumns & " From WriteOffProduct Where AmountWrittenOff<>0 And RequestId=? "
			Else
				sColumns = "SELECT * From WriteOffProduct Where AmountWrittenOff<>0 And RequestId=? "
			End If
			avParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sRequestId}
		End If
		GetWriteOffProduct = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sColumns, New Object() {avParams})
		
ExitHandler: 
		Exit Function
ErrHandler: 
		If Err.Number Then
			COMUtils.RaiseErrorToEventLog(True)
		End If
		GetWriteOffProduct = Nothing
		Resume ExitHandler
	End Function
	
	Private Function QuoteColumnName(ByVal vColumnName As Object) As String
		' Doubling any closing bracket keeps the name inside its brackets; " a]b " becomes
		' "[a]]b]".
		Return "[" & Replace(Trim(CStr(vColumnName)), "]", "]]") & "]"
	End Function
End Class
End Namespace
