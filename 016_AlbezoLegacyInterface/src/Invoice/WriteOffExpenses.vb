' Reads write-off expense rows for a single expense, or for every expense of an invoice, and
' returns them as an ADO recordset from one parameterized SELECT. The caller may name the columns
' wanted; each is bracket-quoted and joined into the select list, otherwise every column is read.
' An expense id wins over an invoice id when both are given, and the chosen id is bound as the
' single GUID parameter.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ADODB

Namespace Invoice
<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("beafcb71-d320-40b1-890d-0c53cf1e2666"), ProgId("ObraVan.WriteOffEXpenses")> Public Class WriteOffExpenses
	Inherits DBConnectedObject
	
	Const msOBJECT_NAME As String = "Albezo.Invoice.WriteOffExpenses"
	
	Public Function GetWriteOffExpenses(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByVal sExpenseId As String, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
		
		On Error GoTo ErrHandler
		
		Dim sColumns As String = String.Empty
		Dim oParams(0) As Object

		' With both ids blank, the function leaves without querying and returns Nothing.
		If Len(Trim(sInvoiceId)) = 0 And Len(Trim(sExpenseId)) = 0 Then
			Exit Function
		End If
		
		If UBound(avColumnNames) > - 1 Then
			For lIndex As Short = LBound(avColumnNames) To UBound(avColumnNames) - 1
				sColumns = sColumns & QuoteColumnName(avColumnNames(lIndex)) & ", "
			Next 
			' The last name is added outside the loop so the list carries no trailing comma;
			' ("Id", "Amount") gives "[Id], [Amount]".
			sColumns = sColumns & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
		End If
		
		If Len(sColumns) = 0 Then
			sColumns = "*"
		End If

		If Len(Trim(sExpenseId)) > 0 Then
			sColumns = "SELECT " & sColumns & " FROM WriteOffExpenses WHERE  ExpenseId= ?"
		Else
			sColumns = "SELECT " & sColumns & " FROM WriteOffExpenses WHERE  InvoiceId= ?"

		End If
'Return Expenses
		If Len(Trim(sExpenseId)) > 0 Then
			oParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sExpenseId}
		Else
			oParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
		End If
		GetWriteOffExpenses = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sColumns, New Object() {oParams})

ExitHandler: 
		Exit Function
ErrHandler: 
		COMUtils.RaiseErrorToEventLog(True)
		GetWriteOffExpenses = Nothing
		Resume ExitHandler
	End Function
	
	Private Function QuoteColumnName(ByVal vColumnName As Object) As String
		Return "[" & Replace(Trim(CStr(vColumnName)), "]", "]]") & "]"
	End Function
End Class
End Namespace
