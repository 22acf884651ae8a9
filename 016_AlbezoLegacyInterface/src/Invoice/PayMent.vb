' Records and reads invoice payments in the PaymentInfo table. AddPayment looks up the invoice's
' customer, engagement and billing office through Invoice.GetInvoice, inserts a row built from
' caller column/value pairs plus six fixed values, and returns the id from GetUniqueId. GetPayment
' lists an invoice's non-deleted payments with an effective conversion rate. GetPaymentTotal sums
' those converted amounts into one Double and reports status through ErrorVal. All three bind ids
' as positional GUID parameters through MainExecute and log failures through RaiseErrorToEventLog.
Imports ADODB
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices

Namespace Invoice

    <ClassInterface(ClassInterfaceType.AutoDual)>
    <ComVisible(True)>
    <Guid("53C2F818-10BC-49DB-9CA4-9D45BA048F2F")>
    <ProgId("ObraVan.Payment")>
    Public Class PayMent
        Inherits DBConnectedObject
        Private Const msOBJECT_NAME As String = "Albezo.Invoice.Payment"

        ''' <summary>
        ''' Brackets a column name and doubles any "]" inside it; AddPayment and GetPayment both
        ''' route caller-supplied names through it.
        ''' </summary>
        Private Function QuoteColumnName(ByVal vColumnName As Object) As String
            Return "[" & CStr(vColumnName).Replace("]", "]]") & "]"
        End Function

        ''' <summary>
        ''' Each extra argument is indexed as an array whose element 0 is used as the column name.
        ''' The whole ParamArray is also handed to ASPParmTOADOParm to produce the bound values. A
        ''' blank invoice id or creator returns "" without touching the database.
        ''' </summary>
        Public Function AddPayment(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByVal sCreatedBy As String, ByVal ParamArray avParameters() As Object) As String

            On Error GoTo ErrHandler
            Dim sSQL As String = String.Empty
            Dim avADOParameters As Object
            Dim iIndex As Short
            Dim sValueList As String = String.Empty
            Dim lCount As Short
            Dim sPaymentInfoId As String = String.Empty
            Dim sCustomer As String = String.Empty
            Dim sEngagementId As String = String.Empty
            Dim lBillingoffice As String = String.Empty
            If Len(Trim(sInvoiceId)) = 0 Or Len(Trim(sCreatedBy)) = 0 Then
                Return ""
            End If

            Dim Inv As Invoice = New Invoice()
            Dim rs As Recordset = New Recordset()
            'get the customer id, engagementId and BillingOffice of the invoice
            rs = Inv.GetInvoice(oDBConnection, sInvoiceId, "CustomerId", "EngagementId", "BillingOfficeId")

            ' If the invoice is not found, the three ids stay empty strings and are still bound as
            ' the P1 to P3 GUID parameters below.
            If Not rs.EOF Then
                sCustomer = rs.Fields("CustomerId").Value
                sEngagementId = rs.Fields("EngagementId").Value
                lBillingoffice = rs.Fields("BillingOfficeId").Value
            End If
            ' The recordset is closed and cleared before the insert is built, so the error
            ' handler's Is Nothing check skips it later.
            rs.Close()
            rs = Nothing
            sSQL = "("
            sValueList = "("
            ' Each caller pair adds one quoted column and one ?. With pairs for "Amount" and
            ' "PaymentDate", the lists become "([Amount], [PaymentDate], " and "(?, ?, ".
            If UBound(avParameters) > -1 Then
                For iIndex = LBound(avParameters) To UBound(avParameters)
                    lCount = lCount + 1
                    sSQL = sSQL & QuoteColumnName(avParameters(iIndex)(0)) & ", "
                    sValueList = sValueList & "?, "
                Next iIndex
            End If
            ' The six fixed columns follow the caller's columns in this order and take the six ?
            ' added next. CreatedOn uses the server's GetDate() and has no parameter.
            sSQL = sSQL & "CustomerId, EngagementId, BillingOfficeid,InvoiceId, PaymentInfoId, CreatedBy, CreatedOn)"
            sValueList = sValueList & "?, ?, ?, ?, ?, ?, GetDate())"
            sSQL = "INSERT INTO PaymentInfo " & sSQL & " VALUES " & sValueList

            ' The id is generated before the insert so the same value is stored in PaymentInfoId
            ' and returned to the caller.
            sPaymentInfoId = GetUniqueId()
            avADOParameters = ASPParmTOADOParm(avParameters)
            ' The fixed values go after the converted caller values, in the same order as the
            ' fixed columns. If the conversion of two pairs yields slots 0 and 1, UBound is 1 and
            ' P1 to P6 land in slots 2 to 7, matching the eight placeholders.
            iIndex = UBound(avADOParameters)
            ReDim Preserve avADOParameters(iIndex + 6)
            avADOParameters(iIndex + 1) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sCustomer} 'customer id
            avADOParameters(iIndex + 2) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId} 'engagementId
            avADOParameters(iIndex + 3) = New Object() {"P3", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, lBillingoffice} 'billing office
            avADOParameters(iIndex + 4) = New Object() {"P4", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId} 'invoice id
            avADOParameters(iIndex + 5) = New Object() {"P5", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sPaymentInfoId}
            avADOParameters(iIndex + 6) = New Object() {"P6", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy}

            ' The result of MainExecute is discarded; the new id is returned only if this call
            ' completes without raising.
            MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)
            Return sPaymentInfoId
ErrHandler_Exit:
            Exit Function
' The return value is never assigned on this path, so after logging the caller gets Nothing
' instead of a payment id.
ErrHandler:
            If rs Is Nothing = False Then
                If rs.State = ObjectStateEnum.adStateOpen Then
                    rs.Close()
                End If
                rs = Nothing
            End If
            RaiseErrorToEventLog(True)
            Resume ErrHandler_Exit
        End Function
        ''' <summary>
        ''' Returns Nothing for a blank invoice id. Requested columns are prefixed with the PI alias
        ''' because the query joins three tables, and no columns means PI.*.
        ''' </summary>
        Public Function GetPayment(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
            On Error GoTo ErrHandler
            Dim sSQL As String = String.Empty
            Dim avADOParameters(0) As Object
            If Len(Trim(sInvoiceId)) = 0 Then
                Return Nothing
            End If
            If UBound(avColumnNames) > -1 Then
                Dim iIndex As Short
                For iIndex = LBound(avColumnNames) To UBound(avColumnNames) - 1
                    sSQL = sSQL & "PI." & QuoteColumnName(avColumnNames(iIndex)) & ", "
                Next
                sSQL = sSQL & "PI." & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
            End If

            If Len(sSQL) = 0 Then
                sSQL = "PI.*"
            End If
            ' The leading Rate column is 1 when invoice and payment currencies match. Otherwise it
            ' is the ExchangeRates row linked through PaymentExchangeRate, or 0 when no rate row
            ' matches. Deleted payments are excluded, and rows come back ordered by PaymentDate.
            sSQL = "SELECT Case when I.InvoiceCurrency = PI.PaymentCurrency then 1 else isNull(ER.Rate,0) end as Rate, " & sSQL & " FROM PaymentInfo PI WITH (NOLOCK) join Invoice i  WITH (NOLOCK) on pi.invoiceid = i.invoiceid left outer join ExchangeRates ER WITH (NOLOCK) on PI.PaymentExchangeRate = ER.ExchangeRateId where PI.InvoiceId = ? And PI.Deleted=0 order by PI.PaymentDate"
            avADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
            GetPayment = MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)
ErrHandler_Exit:
            Exit Function
ErrHandler:
            RaiseErrorToEventLog(True)
            Resume ErrHandler_Exit
        End Function

        ''' <summary>
        ''' ErrorVal reports the outcome: 0 success (including an invoice with no payments), 1 blank
        ''' invoice id, 2 MainExecute returned Nothing, -1 an error was raised. The return value
        ''' starts at 0 and changes only when a row is read.
        ''' </summary>
        Public Function GetPaymentTotal(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByRef ErrorVal As Integer) As Double
            On Error GoTo ErrHandler
            Dim avADOParameters(0) As Object
            Dim rs As Recordset = Nothing
            Dim sSQL As String = String.Empty
            GetPaymentTotal = 0
            ErrorVal = 0
            If Len(Trim(sInvoiceId)) = 0 Then
                ErrorVal = 1
                Return GetPaymentTotal
            End If
            ' Each payment is multiplied by the same effective rate as in GetPayment and rounded
            ' to 2 places before summing. For example, 100.00 in the invoice currency plus 50.00
            ' at rate 0.8 gives 100.00 + 40.00 = 140.00. With no payments, isNull turns the empty
            ' sum into 0.
            sSQL = "SELECT isNull(cast(sum(round(Case when I.InvoiceCurrency = PI.PaymentCurrency then 1 else isNull(ER.Rate,0) end * PI.PaymentAmount,2)) as Numeric (19,2)),0) as Total FROM PaymentInfo PI WITH (NOLOCK) JOIN Invoice i  WITH (NOLOCK) on PI.Invoiceid = I.Invoiceid Left Outer Join ExchangeRates ER WITH (NOLOCK) on PI.PaymentExchangeRate = ER.ExchangeRateId where PI.InvoiceId = ? And PI.Deleted=0"
            avADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
            rs = MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)
            If rs IsNot Nothing Then
                If rs.EOF = False Then
                    GetPaymentTotal = rs.Fields("total").Value
                End If
            Else
                ErrorVal = 2
            End If
ErrHandler_Exit:
            ' This exit also runs on the success path to close the recordset; after the error
            ' handler rs is already Nothing, so it is skipped.
            If rs IsNot Nothing Then
                rs.Close()
            End If
            rs = Nothing
            Exit Function
ErrHandler:
            If rs Is Nothing = False Then
                If rs.State = ObjectStateEnum.adStateOpen Then
                    rs.Close()
                End If
                rs = Nothing
            End If
            ErrorVal = -1
            RaiseErrorToEventLog(True)
            Resume ErrHandler_Exit
        End Function

    End Class
End Namespace
