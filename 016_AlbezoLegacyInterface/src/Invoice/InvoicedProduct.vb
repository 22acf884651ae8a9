' Reads InvoicedProduct rows for one invoice, filtered by either an engagement id or a request id,
' and returns them as an ADODB recordset. GetInvoicedProduct needs the invoice id and at least one
' of the two filter ids. It builds a bracket-quoted column list, chooses the SQL text by which
' filter id is present, and fills a two-slot parameter array whose order matches the placeholders.
' The query then runs through MainExecute, and errors are logged through RaiseErrorToEventLog.
Imports ADODB
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices

Namespace Invoice

    <ClassInterface(ClassInterfaceType.AutoDual)>
    <ComVisible(True)>
    <Guid("7a1d118e-d8f8-4de2-937f-1362c1029a5a")>
    <ProgId("ObraVan.InvoicedProduct")>
    Public Class InvoicedProduct
        Inherits DBConnectedObject

        Private Const msOBJECT_NAME As String = "Albezo.Invoice.InvoicedProduct"

        ''' <summary>
        ''' Brackets the column name and escapes embedded "]" as "]]", so a caller-supplied name
        ''' stays a single identifier in the select list.
        ''' </summary>
        Private Function QuoteColumnName(ByVal vColumnName As Object) As String
            Return "[" & CStr(vColumnName).Replace("]", "]]") & "]"
        End Function


        Public Function GetInvoicedProduct(ByVal oDBConnection As Object, ByVal sEngagementId As String, ByVal sRequestId As String, ByVal sInvoiceId As String, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
            Dim sSQL As String = String.Empty
            Dim avADOParameters(1) As Object
            On Error GoTo ErrHandler
            ' Returns Nothing before any query when neither filter id is given, because every SQL
            ' text below needs one of them as its first placeholder.
            If Len(Trim(sEngagementId)) = 0 And Len(Trim(sRequestId)) = 0 Then
                Return Nothing
            End If
            If Len(Trim(sInvoiceId)) = 0 Then
                Return Nothing
            End If
            ' Builds "[A], [B], [C]" from ("A", "B", "C"); with no names sSQL stays empty and the
            ' SELECT * texts are used.
            If UBound(avColumnNames) > -1 Then
                Dim iIndex As Short
                For iIndex = LBound(avColumnNames) To UBound(avColumnNames) - 1
                    sSQL = sSQL & QuoteColumnName(avColumnNames(iIndex)) & ", "
                Next
                sSQL = sSQL & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
            End If
            ' The engagement id takes precedence, so when both ids are non-blank the request id is
            ' ignored.
            If Len(Trim(sEngagementId)) Then
                If Len(sSQL) Then
                    sSQL = "SELECT " & sSQL & " FROM InvoicedProduct WHERE EngagementId=? " & _
                            " and InvoiceId =?"
                Else
                    sSQL = "SELECT * FROM InvoicedProduct WHERE EngagementId=? " & _
                            " and InvoiceId =?"

                End If
                avADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
            Else
                If Len(sSQL) Then
                    sSQL = "SELECT " & sSQL & " FROM InvoicedProduct WHERE RequestId=?" & _
                            " and InvoiceId = ?"
                Else
                    sSQL = "SELECT * FROM InvoicedProduct WHERE RequestId=?" & _
                            " and InvoiceId = ?"

                End If
                avADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sRequestId}
            End If
            ' Slot 1 always holds the invoice id, because InvoiceId is the second ? in both SQL
            ' branches.
            avADOParameters(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
            GetInvoicedProduct = MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)
ErrHandler_Exit:
            Exit Function
ErrHandler:
            RaiseErrorToEventLog(True)
            Resume ErrHandler_Exit
        End Function

    End Class
End Namespace
