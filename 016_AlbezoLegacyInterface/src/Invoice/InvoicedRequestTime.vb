' Two read-only lookups returning ADODB recordsets. GetInvoicedRequestTime reads
' InvoicedRequestTime rows for an invoice, optionally narrowed to one request-time id.
' GetRequestTime reads the RequestTime table by request id. Both build an optional bracket-quoted
' column list with QuoteColumnName, bind ids as positional GUID parameters, run through
' MainExecute, and log errors through RaiseErrorToEventLog.
Imports ADODB
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices

Namespace Invoice

    <ClassInterface(ClassInterfaceType.AutoDual)>
    <ComVisible(True)>
    <Guid("ed6d78ee-f79a-4cea-9152-682eee2c53ca")>
    <ProgId("ObraVan.InvoicedRequestTime")>
    Public Class InvoicedRequestTime
        Inherits DBConnectedObject


        Private Const msOBJECT_NAME As String = "Albezo.Invoice.InvoicedRequestTime"

        ''' <summary>
        ''' Quotes a column name in brackets, doubling any "]" inside it, e.g. "a]b" gives "[a]]b]".
        ''' </summary>
        Private Function QuoteColumnName(ByVal vColumnName As Object) As String
            Return "[" & CStr(vColumnName).Replace("]", "]]") & "]"
        End Function

        ''' <summary>
        ''' Returns Nothing for a blank invoice id. Otherwise it always filters on InvoiceId and
        ''' adds a RequestTimeId filter only when that id is non-blank.
        ''' </summary>
        Public Function GetInvoicedRequestTime(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByVal sRequestTimeId As String, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
            On Error GoTo ErrHandler
            Dim sSQL As String = String.Empty
            Dim avADOParameters(0) As Object
            If Len(Trim(sInvoiceId)) = 0 Then
                Return Nothing
            End If
            ' Joins the names as "[X], [Y]"; when no names are given UBound is -1 and the SELECT *
            ' text below is used.
            If UBound(avColumnNames) > -1 Then
                Dim iIndex As Short
                For iIndex = LBound(avColumnNames) To UBound(avColumnNames) - 1
                    sSQL = sSQL & QuoteColumnName(avColumnNames(iIndex)) & ", "
                Next
                sSQL = sSQL & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
            End If

            If Len(sSQL) Then
                sSQL = "SELECT " & sSQL & " FROM InvoicedRequestTime WHERE InvoiceId =?"
            Else
                sSQL = "SELECT * FROM InvoicedRequestTime WHERE InvoiceId = ?"
            End If
            avADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}

            ' The extra filter is appended after "InvoiceId =?", so the invoice id stays parameter
            ' 0 and the request-time id becomes parameter 1. ReDim Preserve grows the array
            ' without losing P1.
            If Len(Trim(sRequestTimeId)) > 0 Then
                sSQL = sSQL & " and RequestTimeId =?"
                ReDim Preserve avADOParameters(1)
                avADOParameters(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sRequestTimeId}
            End If

            GetInvoicedRequestTime = MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)
ErrHandler_Exit:
            Exit Function
ErrHandler:
            RaiseErrorToEventLog(True)
            Resume ErrHandler_Exit
        End Function

        ''' <summary>
        ''' Reads from RequestTime, not InvoicedRequestTime, and has no invoice filter: every row
        ''' for the request id comes back. It returns Nothing when the request id is blank.
        ''' </summary>
        Public Function GetRequestTime(ByVal oDBConnection As Object, ByVal sRequestId As String, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
            On Error GoTo ErrHandler
            Dim sSQL As String = String.Empty
            Dim avADOParameters(0) As Object
            If Len(Trim(sRequestId)) = 0 Then
                Return Nothing
            End If
            ' Same list building as above: ("Hours") gives "[Hours]", and no names gives SELECT *.
            If UBound(avColumnNames) > -1 Then
                Dim iIndex As Short
                For iIndex = LBound(avColumnNames) To UBound(avColumnNames) - 1
                    sSQL = sSQL & QuoteColumnName(avColumnNames(iIndex)) & ", "
                Next
                sSQL = sSQL & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
            End If
            If Len(sSQL) Then
                sSQL = "SELECT " & sSQL & " FROM RequestTime WHERE  RequestId=?"
            Else
                sSQL = "SELECT * FROM RequestTime WHERE  RequestId =?"

            End If
            avADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sRequestId}

            GetRequestTime = MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)
ErrHandler_Exit:
            Exit Function
ErrHandler:
            RaiseErrorToEventLog(True)
            Resume ErrHandler_Exit
        End Function

    End Class
End Namespace
