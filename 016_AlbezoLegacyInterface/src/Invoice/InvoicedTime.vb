' Reads InvoicedTime rows for one invoice, optionally narrowed to a single time entry, as an ADODB
' recordset. GetInvoicedTime quotes any requested column names, chooses one of four SQL texts by
' whether a time id is given, and binds one or two positional GUID parameters before calling
' MainExecute. Failures are logged through RaiseErrorToEventLog.
Imports ADODB
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices

Namespace Invoice

    <ClassInterface(ClassInterfaceType.AutoDual)>
    <ComVisible(True)>
    <Guid("71dda0f1-1f62-4fbb-9a14-148cf603fa3b")>
    <ProgId("ObraVan.InvoicedTime")>
    Public Class InvoicedTime
        Inherits DBConnectedObject


        Private Const msOBJECT_NAME As String = "Albezo.Invoice.InvoicedTime"

        ''' <summary>
        ''' Brackets a column name and doubles embedded "]" so it cannot close the identifier early.
        ''' </summary>
        Private Function QuoteColumnName(ByVal vColumnName As Object) As String
            Return "[" & CStr(vColumnName).Replace("]", "]]") & "]"
        End Function

        Public Function GetInvoicedTime(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByVal sTimeId As String, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
            On Error GoTo ErrHandler
            Dim sSQL As String = String.Empty
            Dim avADOParameters(0) As Object
            If Len(Trim(sInvoiceId)) = 0 Then
                Return Nothing
            End If
            ' ("Hours", "Rate") becomes "[Hours], [Rate]"; an empty list leaves sSQL blank and
            ' selects every column.
            If UBound(avColumnNames) > -1 Then
                Dim iIndex As Short
                For iIndex = LBound(avColumnNames) To UBound(avColumnNames) - 1
                    sSQL = sSQL & QuoteColumnName(avColumnNames(iIndex)) & ", "
                Next
                sSQL = sSQL & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
            End If
            ' P1 is filled before branching, because InvoiceId is the first ? in all four SQL
            ' texts.
            avADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
            ' A blank time id keeps a single parameter and no TimeId filter.
            If Len(Trim(sTimeId)) = 0 Then
                If Len(sSQL) Then
                    sSQL = "Select " & sSQL & " from InvoicedTime Where InvoiceId=?"
                Else
                    sSQL = "Select * from InvoicedTime Where InvoiceId=?"
                End If
            Else
                If Len(sSQL) Then
                    sSQL = "SELECT " & sSQL & " FROM InvoicedTime WHERE InvoiceId =? and TimeId =?"
                Else
                    sSQL = "SELECT * FROM InvoicedTime WHERE InvoiceId = ? and TimeId =?"
                End If
                ' Preserve keeps the invoice id already in slot 0 while the array grows to two
                ' slots for the TimeId placeholder.
                ReDim Preserve avADOParameters(1)
                avADOParameters(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sTimeId}
            End If

            GetInvoicedTime = MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)
ErrHandler_Exit:
            Exit Function
ErrHandler:
            RaiseErrorToEventLog(True)
            Resume ErrHandler_Exit
        End Function

    End Class
End Namespace
