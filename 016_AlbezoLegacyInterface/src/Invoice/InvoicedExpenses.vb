' Reads rows of the InvoicedExpenses table for one invoice as an ADODB recordset for COM callers,
' optionally narrowed to a single expense. GetInvoicedExpenses rejects a blank invoice id, turns
' any requested column names into a bracket-quoted select list through QuoteColumnName, then picks
' one of four SQL texts. The ids are bound as positional GUID parameters, and the SQL and
' parameters go to MainExecute from the base class. Errors go to RaiseErrorToEventLog, and the
' function then exits with whatever result was already set.
Imports ADODB
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices

Namespace Invoice

    <ClassInterface(ClassInterfaceType.AutoDual)>
    <ComVisible(True)>
    <Guid("874DDFC3-48E0-466d-A364-BCD82524A251")>
    <ProgId("ObraVan.InvoicedExpenses")>
    Public Class InvoicedExpenses
        Inherits DBConnectedObject

        Private Const msOBJECT_NAME As String = "Albezo.Invoice.InvoicedExpenses"

        ''' <summary>
        ''' Wraps a name in square brackets and doubles any closing bracket inside it, so "Net]Amt"
        ''' becomes "[Net]]Amt]" and cannot end the identifier early.
        ''' </summary>
        Private Function QuoteColumnName(ByVal vColumnName As Object) As String
            Return "[" & CStr(vColumnName).Replace("]", "]]") & "]"
        End Function


        Public Function GetInvoicedExpenses(ByVal oDBConnection As Object, ByVal sExpenseId As String, ByVal sInvoiceId As String, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
            On Error GoTo ErrHandler
            Dim sSQL As String = String.Empty
            Dim oADOParameters As Object
            If Len(Trim(sInvoiceId)) = 0 Then
                Return Nothing
            End If
            ' An empty ParamArray has UBound -1, which leaves sSQL empty so the query falls back
            ' to SELECT *. For ("Amount", "Rate") the loop adds "[Amount], " and the last name is
            ' appended without a comma, giving "[Amount], [Rate]".
            If UBound(avColumnNames) > -1 Then
                Dim iIndex As Short
                For iIndex = LBound(avColumnNames) To UBound(avColumnNames) - 1
                    sSQL = sSQL & QuoteColumnName(avColumnNames(iIndex)) & ", "
                Next
                sSQL = sSQL & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
            End If

            ' Len returns an Integer and any non-zero length counts as True, so a non-blank
            ' expense id adds the ExpenseId filter.
            If Len(Trim(sExpenseId)) Then
                If Len(sSQL) Then
                    sSQL = "SELECT " & sSQL & " FROM InvoicedExpenses WHERE " & _
                        " ExpenseId=? and InvoiceId = ?"
                Else
                    sSQL = "SELECT * FROM InvoicedExpenses WHERE ExpenseId=? and InvoiceId = ?"
                End If
            Else
                If Len(sSQL) Then
                    sSQL = "Select " & sSQL & " From InvoicedExpenses Where InvoiceId=?"
                Else
                    sSQL = "Select * From InvoicedExpenses Where InvoiceId=?"
                End If
            End If


            ' ADO binds ? placeholders by position, so the expense id must come before the invoice
            ' id here, matching the order in the WHERE clause above.
            If Len(Trim(sExpenseId)) Then
                ReDim oADOParameters(1)
                oADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sExpenseId}
                oADOParameters(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
            Else
                ReDim oADOParameters(0)
                oADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
            End If

            GetInvoicedExpenses = MainExecute(oDBConnection, msConnectionString, True, sSQL, oADOParameters)
ErrHandler_Exit:
            Exit Function
ErrHandler:
            RaiseErrorToEventLog(True)
            Resume ErrHandler_Exit
        End Function


    End Class
End Namespace
