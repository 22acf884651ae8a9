' Exposes invoice records to COM callers. The class loads one invoice with its totals and per-code
' taxes, lists invoices by status and batch state, and returns an invoice's invoiced lines,
' write-offs, additional items and payments as Hashtables keyed by row id; it also records new
' payments and marks invoices as batched. Each public method checks the connection and then its
' inputs, reads through the legacy line-item and payment objects or through parameterised SQL run
' by oUtility.Execute, and copies each row into an Api* object. Failures set a code on a clone of
' mCPEx, which every public method copies back and logs in its Finally block; exceptions from the
' body are caught and recorded the same way. After its insert, AddPaymentInfo calls
' CheckPaymentTotal to move the invoice status to PP or P.
Imports ADODB
Imports Albezo.CommonServices
Imports Albezo.LegacyInterface.Invoice
Imports Albezo.LegacyInterface.Utility
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

''' <summary>
''' COM callers bind to this class through an AutoDual class interface under the fixed GUID given
''' here. ClassId below holds the same GUID text, so the two must stay identical.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), Guid("6B2CB391-C291-4591-AAD6-F663802B250E")> _
Public Class ApiInvoice
    Inherits APIBase

    Friend Const ClassId As String = "6B2CB391-C291-4591-AAD6-F663802B250E"

    ''' <summary>
    ''' Header fields mirror Invoice columns and are filled by GetInvoiceByID on the object it
    ''' returns. initial resets these strings to empty and the dates to the Date default.
    ''' </summary>
    Private msInvoiceId As String
    Private msCustomerid As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msDescription As String
    Private msStatus As String
    Private mdaStatusChangeDate As Date
    Private msStatusChangeById As String
    Private mdaInvoiceDate As Date
    Private msInvoiceCurrency As String
    Private msInvoiceNumber As String
    Private msExchangeApplied As String
    Private msStatusChangeReason As String
    Private mbOldTax As Boolean
    ''' <summary>
    ''' The Decimal totals from here down to the product tax bases are copied from Invoice columns
    ''' by GetInvoiceByID and are not computed in this class. They start at zero on a new object
    ''' because initial does not touch them.
    ''' </summary>
    Private mdTimeTotal As Decimal
    Private mdWOTimeTotal As Decimal
    Private mdTimeTotalAdj As Decimal
    Private mdExpenseTotal As Decimal
    Private mdWoExpenseTotal As Decimal
    Private mdExpenseTotalAdj As Decimal
    Private mdTax1Total As Decimal
    Private mdTax1TotalAdj As Decimal
    Private mdTax2Total As Decimal
    Private mdTax2TotalAdj As Decimal
    Private mdInvoiceTotal As Decimal
    Private mdInvoiceTotalAdj As Decimal
    Private mdFixedFeeTotal As Decimal
    Private mdFixedFeeToApplyTax1Total As Decimal
    Private mdFixedFeeToApplyTax2Total As Decimal
    Private mdAdditionalItemsTotal As Decimal
    Private mdAdditionalItemsAdj As Decimal
    Private mdAdditionalItemsToApplyTax1Total As Decimal
    Private mdAdditionalItemsToApplyTax2Total As Decimal
    Private mdSupportTotal As Decimal
    Private mdWoSupportTotal As Decimal
    Private mdSupportTotalAdj As Decimal
    Private mdProductTotal As Decimal
    Private mdWOProductTotal As Decimal
    Private mdProductTotalAdj As Decimal
    Private mdProductToApplyTax1Total As Decimal
    Private mdProductToApplyTax2Total As Decimal
    ''' <summary>
    ''' Rebuilt from zero by each GetPaymentInfo call on this object. GetInvoiceByID does not fill
    ''' it.
    ''' </summary>
    Private mdInvoiceTotalPayment As Decimal
    Private mbDeleted As Boolean
    Private mbPaid As Boolean
    ''' <summary>
    ''' Parallel tax arrays: index i of each describes the i-th InvoiceTax row that GetInvoiceByID
    ''' read. They start as Nothing and grow through the indexed property setters. mvarTaxCount is
    ''' set separately and holds the row count.
    ''' </summary>
    Private mvTaxCodeIdArray() As String
    Private mvTaxCodeAmountArray() As Decimal
    Private mvTaxCodeRateArray() As Decimal
    Private mvTaxCodeNameArray() As String
    Private mvarTaxCount As Short
    Private mCreditNote As ApiCreditNote
    Private mVarTaxOnRecordDate As Boolean

    ''' <summary>
    ''' Legacy helper that runs each ad hoc SQL statement in this class against
    ''' mCPCon.ADOConnectionString. It is created in initial.
    ''' </summary>
    Private oUtility As Albezo.LegacyInterface.Utility.Main
    Private Const _NULLGUID As String = "00000000-0000-0000-0000-000000000000"

    ''' <summary>
    ''' Status selector for GetInvoices, where each member except cpInvOverPayment maps to a letter
    ''' code: Draft D, Pending_Approval PA, Pending_SecondLevel_Approval P2A, Approved A, Commited
    ''' C, Sent S, PartialPaid PP and Paid P. cpInvOverPayment has no letter, so passing it yields
    ''' the no-status warning and an empty DataSet.
    ''' </summary>
    Enum ObraVanStatus
        cpInvDraft = 0
        cpInvPending_Approval = 1
        cpInvPending_SecondLevel_Approval = 2
        cpInvApproved = 3
        cpInvCommited = 4
        cpInvSent = 5
        cpInvPartialPaid = 6
        cpInvPaid = 7
        cpInvOverPayment = -1000000
    End Enum

    ''' <summary>
    ''' Read from the invoice row by GetInvoiceByID. GetAdditionalItems passes it, together with
    ''' InvoiceDate, to AdditionalItems.GetAdditionalItems.
    ''' </summary>
    Public Property TaxOnRecordDate() As Boolean
        Get
            TaxOnRecordDate = mVarTaxOnRecordDate
        End Get
        Set(ByVal Value As Boolean)
            mVarTaxOnRecordDate = Value
        End Set
    End Property

    Public Property InvoiceId() As String
        Get
            InvoiceId = msInvoiceId
        End Get
        Set(ByVal Value As String)
            msInvoiceId = Value
        End Set
    End Property

    Public Property CustomerId() As String
        Get
            CustomerId = msCustomerid
        End Get
        Set(ByVal Value As String)
            msCustomerid = Value
        End Set
    End Property

    Public Property BillingOfficeId() As String
        Get
            BillingOfficeId = msBillingOfficeId
        End Get
        Set(ByVal Value As String)
            msBillingOfficeId = Value
        End Set
    End Property

    Public Property EngagementId() As String
        Get
            EngagementId = msEngagementId
        End Get
        Set(ByVal Value As String)
            msEngagementId = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, GetInvoiceByID skips reading the InvoiceTax rows, which leaves TaxCount at 0 and
    ''' the tax arrays empty.
    ''' </summary>
    Public Property OldTax() As Boolean
        Get
            OldTax = mbOldTax
        End Get
        Set(ByVal Value As Boolean)
            mbOldTax = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = msDescription
        End Get
        Set(ByVal Value As String)
            msDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds DisplayInvoiceID. GetInvoice finds invoices by this value, comparing against the
    ''' stored column after trimming its spaces.
    ''' </summary>
    Public Property InvoiceNumber() As String
        Get
            InvoiceNumber = msInvoiceNumber
        End Get
        Set(ByVal Value As String)
            msInvoiceNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' This holds the letter code stored in Invoice.Status, the same codes GetInvoices maps from
    ''' ObraVanStatus.
    ''' </summary>
    Public Property Status() As String
        Get
            Status = msStatus
        End Get
        Set(ByVal Value As String)
            msStatus = Value
        End Set
    End Property

    Public Property InvoiceDate() As Date
        Get
            InvoiceDate = mdaInvoiceDate
        End Get
        Set(ByVal Value As Date)
            mdaInvoiceDate = Value
        End Set
    End Property

    Public Property StatusChangeDate() As Date
        Get
            StatusChangeDate = mdaStatusChangeDate
        End Get
        Set(ByVal Value As Date)
            mdaStatusChangeDate = Value
        End Set
    End Property

    Public Property StatusChangeById() As String
        Get
            StatusChangeById = msStatusChangeById
        End Get
        Set(ByVal Value As String)
            msStatusChangeById = Value
        End Set
    End Property

    Public Property InvoiceCurrency() As String
        Get
            InvoiceCurrency = msInvoiceCurrency
        End Get
        Set(ByVal Value As String)
            msInvoiceCurrency = Value
        End Set
    End Property

    Public Property ExchangeApplied() As String
        Get
            ExchangeApplied = msExchangeApplied
        End Get
        Set(ByVal Value As String)
            msExchangeApplied = Value
        End Set
    End Property

    Public Property TimeTotal() As Decimal
        Get
            TimeTotal = mdTimeTotal
        End Get
        Set(ByVal Value As Decimal)
            mdTimeTotal = Value
        End Set
    End Property

    Public Property WOTimeTotal() As Decimal
        Get
            WOTimeTotal = mdWOTimeTotal
        End Get
        Set(ByVal Value As Decimal)
            mdWOTimeTotal = Value
        End Set
    End Property

    Public Property TimeTotalAdj() As Decimal
        Get
            TimeTotalAdj = mdTimeTotalAdj
        End Get
        Set(ByVal Value As Decimal)
            mdTimeTotalAdj = Value
        End Set
    End Property

    Public Property ExpenseTotal() As Decimal
        Get
            ExpenseTotal = mdExpenseTotal
        End Get
        Set(ByVal Value As Decimal)
            mdExpenseTotal = Value
        End Set
    End Property

    Public Property WOExpenseTotal() As Decimal
        Get
            WOExpenseTotal = mdWoExpenseTotal
        End Get
        Set(ByVal Value As Decimal)
            mdWoExpenseTotal = Value
        End Set
    End Property

    Public Property ExpenseTotalAdj() As Decimal
        Get
            ExpenseTotalAdj = mdExpenseTotalAdj
        End Get
        Set(ByVal Value As Decimal)
            mdExpenseTotalAdj = Value
        End Set
    End Property

    Public Property FixedFeeTotal() As Decimal
        Get
            FixedFeeTotal = mdFixedFeeTotal
        End Get
        Set(ByVal Value As Decimal)
            mdFixedFeeTotal = Value
        End Set
    End Property

    Public Property Tax1Total() As Decimal
        Get
            Tax1Total = mdTax1Total
        End Get
        Set(ByVal Value As Decimal)
            mdTax1Total = Value
        End Set
    End Property

    Public Property Tax1TotalAdj() As Decimal
        Get
            Tax1TotalAdj = mdTax1TotalAdj
        End Get
        Set(ByVal Value As Decimal)
            mdTax1TotalAdj = Value
        End Set
    End Property

    Public Property Tax2Total() As Decimal
        Get
            Tax2Total = mdTax2Total
        End Get
        Set(ByVal Value As Decimal)
            mdTax2Total = Value
        End Set
    End Property

    Public Property Tax2TotalAdj() As Decimal
        Get
            Tax2TotalAdj = mdTax2TotalAdj
        End Get
        Set(ByVal Value As Decimal)
            mdTax2TotalAdj = Value
        End Set
    End Property

    Public Property InvoiceTotal() As Decimal
        Get
            InvoiceTotal = mdInvoiceTotal
        End Get
        Set(ByVal Value As Decimal)
            mdInvoiceTotal = Value
        End Set
    End Property

    ''' <summary>
    ''' Output of GetPaymentInfo on this same object. It is zeroed and then summed there, with each
    ''' payment converted and rounded to two places.
    ''' </summary>
    Public Property InvoiceTotalPayments() As Decimal
        Get
            InvoiceTotalPayments = mdInvoiceTotalPayment
        End Get
        Set(ByVal Value As Decimal)
            mdInvoiceTotalPayment = Value
        End Set
    End Property

    Public Property InvoiceTotalAdj() As Decimal
        Get
            InvoiceTotalAdj = mdInvoiceTotalAdj
        End Get
        Set(ByVal Value As Decimal)
            mdInvoiceTotalAdj = Value
        End Set
    End Property

    ''' <summary>
    ''' Taken straight from the Paid column with CBool, separately from the Status letter.
    ''' </summary>
    Public Property Paid() As Boolean
        Get
            Paid = mbPaid
        End Get
        Set(ByVal Value As Boolean)
            mbPaid = Value
        End Set
    End Property

    Public Property StatusChangeReason() As String
        Get
            StatusChangeReason = msStatusChangeReason
        End Get
        Set(ByVal Value As String)
            msStatusChangeReason = Value
        End Set
    End Property

    Public Property FixedFeeToApplyTax1Total() As Decimal
        Get
            FixedFeeToApplyTax1Total = mdFixedFeeToApplyTax1Total
        End Get
        Set(ByVal Value As Decimal)
            mdFixedFeeToApplyTax1Total = Value
        End Set
    End Property

    Public Property FixedFeeToApplyTax2Total() As Decimal
        Get
            FixedFeeToApplyTax2Total = mdFixedFeeToApplyTax2Total
        End Get
        Set(ByVal Value As Decimal)
            mdFixedFeeToApplyTax2Total = Value
        End Set
    End Property

    Public Property AdditionalItemsTotal() As Decimal
        Get
            AdditionalItemsTotal = mdAdditionalItemsTotal
        End Get
        Set(ByVal Value As Decimal)
            mdAdditionalItemsTotal = Value
        End Set
    End Property

    Public Property AdditionalItemsAdj() As Decimal
        Get
            AdditionalItemsAdj = mdAdditionalItemsAdj
        End Get
        Set(ByVal Value As Decimal)
            mdAdditionalItemsAdj = Value
        End Set
    End Property

    Public Property AdditionalItemsToApplyTax1Total() As Decimal
        Get
            AdditionalItemsToApplyTax1Total = mdAdditionalItemsToApplyTax1Total
        End Get
        Set(ByVal Value As Decimal)
            mdAdditionalItemsToApplyTax1Total = Value
        End Set
    End Property

    Public Property AdditionalItemsToApplyTax2Total() As Decimal
        Get
            AdditionalItemsToApplyTax2Total = mdAdditionalItemsToApplyTax2Total
        End Get
        Set(ByVal Value As Decimal)
            mdAdditionalItemsToApplyTax2Total = Value
        End Set
    End Property

    Public Property SupportTotal() As Decimal
        Get
            SupportTotal = mdSupportTotal
        End Get
        Set(ByVal Value As Decimal)
            mdSupportTotal = Value
        End Set
    End Property

    Public Property WOSupportTotal() As Decimal
        Get
            WOSupportTotal = mdWoSupportTotal
        End Get
        Set(ByVal Value As Decimal)
            mdWoSupportTotal = Value
        End Set
    End Property

    Public Property SupportTotalAdj() As Decimal
        Get
            SupportTotalAdj = mdSupportTotalAdj
        End Get
        Set(ByVal Value As Decimal)
            mdSupportTotalAdj = Value
        End Set
    End Property

    Public Property ProductTotal() As Decimal
        Get
            ProductTotal = mdProductTotal
        End Get
        Set(ByVal Value As Decimal)
            mdProductTotal = Value
        End Set
    End Property

    Public Property WOProductTotal() As Decimal
        Get
            WOProductTotal = mdWOProductTotal
        End Get
        Set(ByVal Value As Decimal)
            mdWOProductTotal = Value
        End Set
    End Property

    Public Property ProductTotalAdj() As Decimal
        Get
            ProductTotalAdj = mdProductTotalAdj
        End Get
        Set(ByVal Value As Decimal)
            mdProductTotalAdj = Value
        End Set
    End Property

    Public Property ProductToApplyTax1Total() As Decimal
        Get
            ProductToApplyTax1Total = mdProductToApplyTax1Total
        End Get
        Set(ByVal Value As Decimal)
            mdProductToApplyTax1Total = Value
        End Set
    End Property

    Public Property ProductToApplyTax2Total() As Decimal
        Get
            ProductToApplyTax2Total = mdProductToApplyTax2Total
        End Get
        Set(ByVal Value As Decimal)
            mdProductToApplyTax2Total = Value
        End Set
    End Property

    Public Property Deleted() As Boolean
        Get
            Deleted = mbDeleted
        End Get
        Set(ByVal Value As Boolean)
            mbDeleted = Value
        End Set
    End Property

    ''' <summary>
    ''' Set by GetInvoiceByID to the InvoiceTax row count. It is not derived from the array lengths,
    ''' and the indexed getters below read the arrays directly, so an index up to TaxCount - 1 is
    ''' readable only after its setter has filled it.
    ''' </summary>
    Public Property TaxCount() As Short
        Get
            TaxCount = mvarTaxCount
        End Get
        Set(ByVal Value As Short)
            mvarTaxCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Default member, so invoice(i) returns the i-th tax code id. The getter reads the array as it
    ''' stands and throws when the array is still Nothing or i is past its end.
    ''' </summary>
    Default Public Property TaxCodeId(ByVal Index As Short) As String
        Get
            TaxCodeId = mvTaxCodeIdArray(Index)
        End Get
        Set(ByVal Value As String)
            ' The setter grows the array on demand. When Index exceeds the upper bound, ReDim
            ' Preserve extends it to Index + 1 slots and keeps the existing values. For example,
            ' after slots 0 and 1 are set, setting index 4 leaves slots 2 and 3 as Nothing.
            On Error GoTo L0
            If UBound(mvTaxCodeIdArray) < Index Then
                ReDim Preserve mvTaxCodeIdArray(Index)
            End If
            mvTaxCodeIdArray(Index) = Value
            Exit Property
' Unstructured error handler: on error 9 the array is re-dimmed to a single slot, then Resume Next
' continues with the statement after the one that raised the error.
L0:
            If Err.Number = 9 Then
                ReDim mvTaxCodeIdArray(0)
            End If
            Resume Next
        End Set
    End Property

    ''' <summary>
    ''' Same grow-on-write scheme as TaxCodeId, holding the TaxCode description that GetInvoiceByID
    ''' joins in.
    ''' </summary>
    Public Property TaxCodeName(ByVal Index As Short) As String
        Get
            TaxCodeName = mvTaxCodeNameArray(Index)
        End Get
        Set(ByVal Value As String)
            On Error GoTo L0
            If UBound(mvTaxCodeNameArray) < Index Then
                ReDim Preserve mvTaxCodeNameArray(Index)
            End If
            mvTaxCodeNameArray(Index) = Value
            Exit Property
L0:
            If Err.Number = 9 Then
                ReDim mvTaxCodeNameArray(0)
            End If
            Resume Next
        End Set
    End Property

    ''' <summary>
    ''' Same grow-on-write scheme, holding the InvoiceTax TaxAmount for each code.
    ''' </summary>
    Public Property TaxCodeAmount(ByVal Index As Short) As Decimal
        Get
            TaxCodeAmount = mvTaxCodeAmountArray(Index)
        End Get
        Set(ByVal Value As Decimal)
            On Error GoTo L0
            If UBound(mvTaxCodeAmountArray) < Index Then
                ReDim Preserve mvTaxCodeAmountArray(Index)
            End If
            mvTaxCodeAmountArray(Index) = Value
            Exit Property
L0:
            If Err.Number = 9 Then
                ReDim mvTaxCodeAmountArray(0)
            End If
            Resume Next
        End Set
    End Property

    ''' <summary>
    ''' Same grow-on-write scheme, holding the TaxRates Percentage joined to each InvoiceTax row.
    ''' </summary>
    Public Property TaxCodeRate(ByVal Index As Short) As Decimal
        Get
            TaxCodeRate = mvTaxCodeRateArray(Index)
        End Get
        Set(ByVal Value As Decimal)

            On Error GoTo L0
            If UBound(mvTaxCodeRateArray) < Index Then
                ReDim Preserve mvTaxCodeRateArray(Index)
            End If
            mvTaxCodeRateArray(Index) = Value
            Exit Property
L0:
            If Err.Number = 9 Then
                ReDim mvTaxCodeRateArray(0)
            End If
            Resume Next
        End Set
    End Property

    ''' <summary>
    ''' initial (overridden below) runs after the base constructor and gives each instance its own
    ''' connection, SQL helper and exception object. GetInvoiceByID then hands the object it returns
    ''' the caller's connection through CPConnection.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        initial()
    End Sub


    'this function checks to see if the invoice paymenttotal is still below InvoiceTotal
    'return 1 : paymenttotal < InvoiceTotal return 0 : paymenttotal >= InvoiceTotal
    Public Function CheckPaymentTotal(InvoiceId As String, dInvoiceTotal As Decimal) As Integer

        ' Asks the database whether the payments already recorded still fall short of
        ' dInvoiceTotal. The result is the Total column, 1 or 0. It stays at the Integer default 0
        ' when validation fails, the query returns nothing, or an exception is caught.
        ' AddPaymentInfo relies on this after inserting a payment to choose between the PP and P
        ' statuses.
        Dim strsql As String = ""
        Dim orsCompareInoviceTotal As Recordset

        ' Error frame shared by every public method here. The stack frame names this method as the
        ' source on mCPEx, and errors are set on a clone while the body runs. Finally copies the
        ' clone back and writes logs, whether the body succeeded, exited early or threw.
        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            ' The connection check comes first so that no SQL runs on a connection that fails
            ' validation.
            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                thisException.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Function
            End If

            ' -204 covers both an empty id and one that IsValidId rejects.
            If (Len(InvoiceId) = 0) OrElse (COMUtility.IsValidId(InvoiceId, False) = False) Then
                thisException.SetError(-204, "", True, "")
                Exit Function
            End If

            orsCompareInoviceTotal = New Recordset

            ' The invoice total is inlined as a literal formatted with InvariantCulture, so the
            ' decimal separator is always a dot (1234.5, never 1234,5 under a comma-decimal
            ' culture). Each non-deleted payment is multiplied by 1 when its currency equals the
            ' invoice currency, otherwise by ExchangeRates.Rate (0 when no rate row joins),
            ' rounded to two places, then summed; with no payments the sum is 0. Example: a total
            ' of 100.00 with payments of 40.00 in the same currency and 50.00 at rate 1.1 gives 40
            ' + 55 = 95, leaving 5 > 0, so Total is 1.
            strsql = "SELECT case when (" & dInvoiceTotal.ToString(System.Globalization.CultureInfo.InvariantCulture) & " - isNull(sum(round(Case when I.InvoiceCurrency = PI.PaymentCurrency then 1 else isNull(ER.Rate,0) end * PI.PaymentAmount,2)),0))>0 then 1 else 0 end as Total FROM PaymentInfo PI WITH (NOLOCK) JOIN Invoice i WITH (NOLOCK) on PI.Invoiceid = I.Invoiceid Left Outer Join ExchangeRates ER WITH (NOLOCK) on PI.PaymentExchangeRate = ER.ExchangeRateId where PI.InvoiceId = ? And PI.Deleted=0"
            ' The invoice id is bound as the single GUID parameter P1 for the ? in the WHERE
            ' clause.
            orsCompareInoviceTotal = oUtility.Execute(mCPCon.ADOConnectionString, strsql, "P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, InvoiceId)

            If Not (orsCompareInoviceTotal Is Nothing) Then
                If Not orsCompareInoviceTotal.EOF Then
                    ' Only the first row is read. An aggregate without GROUP BY returns exactly
                    ' one row.
                    CheckPaymentTotal = CShort(orsCompareInoviceTotal.Fields("Total").Value)
                End If
            End If

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Delegates the sum to the legacy PayMent object, which reports failures through iRetCode. A
    ''' nonzero code is mapped by TranslateError (1 to -204, 2 to -215) and recorded, and the
    ''' function still returns whatever PayMent returned. Early exits return the Decimal default 0.
    ''' </summary>
    Public Function GetPaymentTotal(ByVal InvoiceId As String) As Decimal
        Dim oPayMent As PayMent
        Dim iRetCode As Integer = 0

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()

        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                thisException.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Function
            End If

            'Validate ID
            If Len(InvoiceId) = 0 OrElse (COMUtility.IsValidId(InvoiceId, False) = False) Then
                thisException.SetError(-204, "", True, "")
                Exit Function
            End If

            oPayMent = New PayMent
            ' iRetCode is passed ByRef-style as the out channel. Zero means PayMent succeeded.
            GetPaymentTotal = oPayMent.GetPaymentTotal(mCPCon.ADOConnectionString, InvoiceId, iRetCode)

            If iRetCode <> 0 Then
                iRetCode = TranslateError("GetPaymentTotal", iRetCode)
                thisException.SetError(iRetCode, "", False, "")
            End If

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Lists non-deleted invoices in one status, ordered by DisplayInvoiceID, as a DataSet table
    ''' named NewTable. Batched chooses between invoices that have an APIBatches row of BatchType
    ''' 'Invoice' (written by MarkInvoiceAsBatched) and those that do not. CustomerId and
    ''' EngagementId narrow the list only when they pass IsValidId; an id that fails is left out of
    ''' the filter without an error. The DataSet is created up front, so any early exit returns it
    ''' empty.
    ''' </summary>
    Public Function GetInvoices(Batched As Boolean, Status As ObraVanStatus, Optional CustomerId As String = "", Optional EngagementId As String = "") As DataSet
        Dim orsTemp As Recordset
        Dim sStatus As String
        Dim sTestBatch As String
        Dim sLineCriteria As String
        GetInvoices = New DataSet

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                thisException.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Function
            End If

            ' Maps the enum to the letter codes stored in Invoice.Status. Anything unmapped, such
            ' as cpInvOverPayment or an undefined integer, leaves sStatus empty.
            Select Case Status
                Case ObraVanStatus.cpInvCommited
                    sStatus = "C"
                Case ObraVanStatus.cpInvSent
                    sStatus = "S"
                Case ObraVanStatus.cpInvPaid
                    sStatus = "P"
                Case ObraVanStatus.cpInvDraft
                    sStatus = "D"
                Case ObraVanStatus.cpInvPending_Approval
                    sStatus = "PA"
                Case ObraVanStatus.cpInvPending_SecondLevel_Approval
                    sStatus = "P2A"
                Case ObraVanStatus.cpInvApproved
                    sStatus = "A"
                Case ObraVanStatus.cpInvPartialPaid
                    sStatus = "PP"
                Case Else
                    sStatus = ""
            End Select

            ' A missing status is a warning rather than an error, and it returns the empty
            ' DataSet.
            If Len(sStatus) = 0 Then
                thisException.SetWarnings("No status specified.")
                Exit Function
            End If

            ' sTestBatch is spliced between I.Invoiceid and in. This gives "I.Invoiceid in (...)"
            ' for batched invoices and "I.Invoiceid not in (...)" for unbatched ones; the
            ' surrounding spaces keep the SQL tokens apart.
            If Batched Then
                sTestBatch = " "
            Else
                sTestBatch = " not "
            End If

            ' Each filter is appended as an extra AND clause after the batch subquery, and both
            ' may apply together.
            sLineCriteria = ""
            If CustomerId.Length > 0 AndAlso COMUtility.IsValidId(CustomerId, False) Then
                sLineCriteria = " and I.CustomerId = '" & CustomerId & "'"
            End If
            If EngagementId.Length > 0 AndAlso COMUtility.IsValidId(EngagementId, False) Then
                sLineCriteria = sLineCriteria & " and I.EngagementId = '" & EngagementId & "'"
            End If

            ' Status is the only bound parameter, sized to its own length (for example 3 for P2A).
            orsTemp = oUtility.Execute(mCPCon.ADOConnectionString, "Select I.Invoiceid, I.CustomerID, I.EngagementID, I.DisplayInvoiceID, I.Status from Invoice I WITH (NOLOCK) where I.Deleted = 0 and I.Status = ? and I.Invoiceid" & sTestBatch & "in (select ID from APIBatches WITH (NOLOCK) where BatchType = 'Invoice')" & sLineCriteria & " order by I.DisplayInvoiceID", New String() {"Status", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(sStatus), sStatus})
            If Not orsTemp Is Nothing Then
                ' Converted only when Execute returned a recordset. Otherwise the empty DataSet
                ' created at the top is returned.
                GetInvoices = COMUtility.Recordset2DataSet(orsTemp, "NewTable")
            End If

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Finds an invoice by its display number and loads it through GetInvoiceByID. The stored
    ''' DisplayInvoiceId is trimmed on both sides before the comparison but the argument is not, so
    ''' the caller must pass the number without padding. When several invoices share the number, the
    ''' first row's invoice is loaded and -11 is set afterwards; the caller then gets a populated
    ''' object together with that error.
    ''' </summary>
    Public Function GetInvoice(ByVal InvoiceNumber As String) As ApiInvoice
        Dim iRetCode As Integer
        Dim orsTemp As ADODB.Recordset
        Dim sId As String = 0
        Dim bMoreThanOne As Boolean

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        ' Assigned before Try, so every failure path returns a blank ApiInvoice rather than
        ' Nothing.
        GetInvoice = New ApiInvoice
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                iRetCode = CPERR_CONNECTION_NOT_VALID
                thisException.SetError(iRetCode, "", True, "")
                Exit Function
            End If

            'Validate ID
            If InvoiceNumber.Length = 0 Then
                iRetCode = -206
                thisException.SetError(iRetCode, "", True, "")
                Exit Function
            End If

            'First lookup the InvoiceNumber
            orsTemp = oUtility.Execute(mCPCon.ADOConnectionString, "Select InvoiceId from Invoice WITH (NOLOCK) where ltrim(rtrim(DisplayInvoiceId)) = ?", New String() {"DisplayInvoiceId", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, InvoiceNumber.Length, InvoiceNumber})
            If Not orsTemp Is Nothing Then
                If orsTemp.EOF Then
                    iRetCode = -207
                    thisException.SetError(iRetCode, "", True, "")
                    Exit Function
                Else
                    sId = CStr(orsTemp.Fields("InvoiceId").Value)
                    ' RecordCount decides whether the number is ambiguous. The id of the current
                    ' (first) row is kept either way.
                    If orsTemp.RecordCount > 1 Then
                        bMoreThanOne = True
                    End If
                End If
            Else
                iRetCode = -207
                thisException.SetError(iRetCode, "", True, "")
                Exit Function
            End If

            ' GetInvoiceByID runs its own error frame and copies its errors into mCPEx before this
            ' method's Finally copies thisException.
            GetInvoice = GetInvoiceByID(sId)

            ' iRetCode is still 0 here because each earlier failure exits. The duplicate error is
            ' set after loading so that the loaded data is still returned.
            If bMoreThanOne And iRetCode = 0 Then
                iRetCode = -11
                thisException.SetError(iRetCode, "", True, "")
            End If

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Loads one invoice row through the legacy Invoice object and copies every column into a new
    ''' ApiInvoice. Unless OldTax is set, it then reads the invoice's InvoiceTax rows into the
    ''' parallel tax arrays. It returns a new instance rather than filling Me, and gives that
    ''' instance this object's connection, so further calls on it run on the same connection. An
    ''' empty or rejected id sets -204 and a missing row sets -205; in both cases a blank ApiInvoice
    ''' is returned.
    ''' </summary>
    Public Function GetInvoiceByID(ByVal sInvoiceID As String) As ApiInvoice
        Dim orsTemp As ADODB.Recordset
        Dim orsTax As Recordset
        Dim oInvoice As New Invoice
        Dim lIndex As Short
        Dim iRetCode As Integer = 0

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        GetInvoiceByID = New ApiInvoice
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                iRetCode = CPERR_CONNECTION_NOT_VALID
                thisException.SetError(iRetCode, "", True, "")
                Exit Function
            End If

            'Validate ID
            If Len(sInvoiceID) = 0 OrElse (COMUtility.IsValidId(sInvoiceID, False) = False) Then
                iRetCode = -204
                thisException.SetError(iRetCode, "", True, "")
                Exit Function
            End If

            orsTemp = oInvoice.GetInvoice(mCPCon.ADOConnectionString, sInvoiceID)
            If Not orsTemp Is Nothing Then
                If orsTemp.EOF Then
                    iRetCode = -205
                    thisException.SetError(iRetCode, "", True, "")
                    Exit Function
                End If
            Else
                iRetCode = -205
                thisException.SetError(iRetCode, "", True, "")
                Exit Function
            End If

            ' A second fresh instance replaces the blank one created before Try. An exception
            ' inside the With block below therefore returns a partly filled object.
            GetInvoiceByID = New ApiInvoice
            With GetInvoiceByID
                ' Columns read with plain CStr, CDate or CBool are treated as non-null: a DB null
                ' in any of them throws and is recorded by the Catch. Nullable columns go through
                ' DBNull2Empty first.
                .CustomerId = CStr(orsTemp.Fields("CustomerId").Value)
                .EngagementId = CStr(orsTemp.Fields("EngagementId").Value)
                .BillingOfficeId = CStr(orsTemp.Fields("BillingOfficeId").Value)
                .InvoiceId = CStr(orsTemp.Fields("InvoiceId").Value)
                .InvoiceNumber = COMUtility.DBNull2Empty(orsTemp.Fields("DisplayInvoiceID").Value, DbType.String).ToString
                .Description = CStr(COMUtility.DBNull2Empty(orsTemp.Fields("Description").Value, DbType.String))
                .Status = CStr(orsTemp.Fields("Status").Value)
                .StatusChangeDate = CDate(COMUtility.DBNull2Empty(orsTemp.Fields("StatusChangeDate").Value, DbType.Date))
                .StatusChangeById = COMUtility.DBNull2Empty(orsTemp.Fields("StatusChangedBy").Value, DbType.Guid).ToString
                .InvoiceDate = CDate(orsTemp.Fields("InvoiceDate").Value)
                .InvoiceCurrency = CStr(orsTemp.Fields("InvoiceCurrency").Value)
                .ExchangeApplied = CStr(orsTemp.Fields("ExchangeApplied").Value)

                .TimeTotal = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("TimeTotal").Value, DbType.Decimal))
                .WOTimeTotal = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("WOTimeTotal").Value, DbType.Decimal))
                .TimeTotalAdj = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("TimeTotalAdj").Value, DbType.Decimal))
                .ExpenseTotal = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("ExpenseTotal").Value, DbType.Decimal))
                .WOExpenseTotal = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("WOExpenseTotal").Value, DbType.Decimal))
                .ExpenseTotalAdj = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("ExpenseTotalAdj").Value, DbType.Decimal))
                .FixedFeeTotal = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("FixedFeeTotal").Value, DbType.Decimal))
                .FixedFeeToApplyTax1Total = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("FixedFeeToApplyTax1Total").Value, DbType.Decimal))
                .FixedFeeToApplyTax2Total = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("FixedFeeToApplyTax2Total").Value, DbType.Decimal))
                .AdditionalItemsTotal = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("AdditionalItemsTotal").Value, DbType.Decimal))
                .AdditionalItemsAdj = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("AdditionalItemsAdj").Value, DbType.Decimal))
                ' Column names differ from property names here. AddItemsTotalApplyTax1Total and
                ' AddItemsTotalApplyTax2Total feed the AdditionalItemsToApply properties, and
                ' Tax1Adj, Tax2Adj and TotalAdj feed Tax1TotalAdj, Tax2TotalAdj and
                ' InvoiceTotalAdj.
                .AdditionalItemsToApplyTax1Total = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("AddItemsTotalApplyTax1Total").Value, DbType.Decimal))
                .AdditionalItemsToApplyTax2Total = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("AddItemsTotalApplyTax2Total").Value, DbType.Decimal))
                .Tax1Total = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("Tax1Total").Value, DbType.Decimal))
                .Tax1TotalAdj = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("Tax1Adj").Value, DbType.Decimal))
                .Tax2Total = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("Tax2Total").Value, DbType.Decimal))
                .Tax2TotalAdj = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("Tax2Adj").Value, DbType.Decimal))
                .InvoiceTotal = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("InvoiceTotal").Value, DbType.Decimal))
                .InvoiceTotalAdj = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("TotalAdj").Value, DbType.Decimal))
                .Paid = CBool(orsTemp.Fields("Paid").Value)
                .StatusChangeReason = COMUtility.DBNull2Empty(orsTemp.Fields("StatusChangeReason").Value, DbType.String).ToString
                .SupportTotal = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("SupportTotal").Value, DbType.Decimal))
                .WOSupportTotal = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("WOSupportTotal").Value, DbType.Decimal))
                .SupportTotalAdj = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("SupportTotalAdj").Value, DbType.Decimal))
                .ProductTotal = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("ProductTotal").Value, DbType.Decimal))
                .WOProductTotal = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("WOProductTotal").Value, DbType.Decimal))
                .ProductTotalAdj = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("ProductTotalAdj").Value, DbType.Decimal))
                .ProductToApplyTax1Total = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("ProductToApplyTax1Total").Value, DbType.Decimal))
                .ProductToApplyTax2Total = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("ProductToApplyTax2Total").Value, DbType.Decimal))
                .Deleted = CBool(orsTemp.Fields("Deleted").Value)
                .OldTax = CBool(COMUtility.DBNull2Empty(orsTemp.Fields("OldTax").Value, DbType.Boolean))
                ' TaxCount starts at 0 and stays there for OldTax invoices or when no tax rows
                ' exist.
                .TaxCount = 0
                .TaxOnRecordDate = CBool(orsTemp.Fields("TaxOnRecordDate").Value)

                If Not .OldTax Then
                    ' Joins each InvoiceTax row to its TaxCode description and TaxRates
                    ' percentage. The invoice id is bound from the loaded row's GUID value rather
                    ' than from the argument string.
                    orsTax = oUtility.Execute(mCPCon.ADOConnectionString, "Select tc.description, tr.Percentage, it.* from InvoiceTax it WITH (NOLOCK) join TaxCode tc WITH (NOLOCK) on it.TaxCodeId = tc.Code join TaxRates tr on tr.TaxRateId = it.TaxRateID where invoiceid = ?", "InvoiceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("InvoiceId").Value)

                    If Not orsTax Is Nothing Then
                        If Not orsTax.EOF Then
                            ' The count is taken from RecordCount before the loop. The loop then
                            ' fills indexes 0, 1, 2 and so on in recordset order, each setter
                            ' growing its array by one slot; for example, three rows give TaxCount
                            ' 3 and arrays with upper bound 2.
                            .TaxCount = CShort(orsTax.RecordCount)
                            lIndex = 0
                            While Not orsTax.EOF
                                .TaxCodeId(lIndex) = orsTax.Fields("TaxCodeId").Value.ToString
                                .TaxCodeAmount(lIndex) = CDec(orsTax.Fields("TaxAmount").Value)
                                .TaxCodeName(lIndex) = orsTax.Fields("Description").Value.ToString
                                .TaxCodeRate(lIndex) = CDec(orsTax.Fields("Percentage").Value)
                                ' CShort keeps the index in the Short type that the indexed
                                ' properties take.
                                lIndex = CShort(lIndex + 1)
                                orsTax.MoveNext()
                            End While
                        End If
                    End If
                End If

                ' The returned object gets this object's connection instead of the fresh one its
                ' own initial created.
                .CPConnection = mCPCon
            End With

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice's invoiced expense lines as ApiInvExpense objects keyed by
    ''' InvoicedExpenseId. Rows come from the legacy InvoicedExpenses reader, and a second query per
    ''' row fetches display names, the expense date and the expense type. No rows gives an empty
    ''' Hashtable with no error, and a Nothing recordset gives -205. A failed name query gives -220
    ''' and returns the entries built so far.
    ''' </summary>
    Public Function GetInvoicedExpenses(ByVal InvoiceId As String) As Hashtable
        Dim orsTemp As Recordset
        Dim orsTemp2 As Recordset
        GetInvoicedExpenses = New Hashtable
        Dim VInvExpenses As New ApiInvExpense

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                Dim iErr As Integer = CPERR_CONNECTION_NOT_VALID
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            'Validate ID
            If Len(InvoiceId) = 0 OrElse (COMUtility.IsValidId(InvoiceId, False) = False) Then
                Dim iErr As Integer = -204
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            Dim InvExpenses As New InvoicedExpenses
            orsTemp = InvExpenses.GetInvoicedExpenses(mCPCon.ADOConnectionString, "", InvoiceId)
            If Not orsTemp Is Nothing Then
                If orsTemp.EOF Then
                    GetInvoicedExpenses = New Hashtable
                    Exit Function
                End If
            Else
                Dim iErr As Integer = -205
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            GetInvoicedExpenses = New Hashtable
            While Not orsTemp.EOF
                VInvExpenses = New ApiInvExpense
                With VInvExpenses
                    ' These columns are read with plain CStr or CDec. A DB null in the id,
                    ' percentage or amount columns throws, ends the loop through the Catch, and
                    ' leaves the caller with the entries added so far.
                    .CustomerId = CStr(orsTemp.Fields("CustomerId").Value)
                    .EngagementId = CStr(orsTemp.Fields("EngagementId").Value)
                    .BillingOfficeId = CStr(orsTemp.Fields("BillingOfficeId").Value)
                    .InvoiceId = CStr(orsTemp.Fields("InvoiceId").Value)
                    .InvoicedExpenseId = CStr(orsTemp.Fields("InvoicedExpensesId").Value)
                    .ExpenseId = CStr(orsTemp.Fields("ExpenseId").Value)
                    .CreditNoteId = CStr(COMUtility.DBNull2Empty(orsTemp.Fields("CreditNoteId").Value, DbType.String))
                    .AppliedPercentage = CDec(orsTemp.Fields("AppliedPercentage").Value)
                    .RecoverableTaxAmount = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("amountofrecoverabletax").Value, DbType.Decimal))
                    .ExpenseAmount = CDec(orsTemp.Fields("ExpenseAmount").Value)
                    .CategoryId = orsTemp.Fields("CategoryId").Value.ToString
                    .ProjectId = orsTemp.Fields("ProjectId").Value.ToString
                    .ResourceId = orsTemp.Fields("ResourceId").Value.ToString
                    .WorkgroupId = orsTemp.Fields("WorkgroupId").Value.ToString
                    .GlobalWorkgroupId = orsTemp.Fields("GlobalWorkgroupId").Value.ToString

                    ' The name lookup joins the expense to its engagement, project, category,
                    ' resource, workgroup, global workgroup and expense type with inner joins. If
                    ' any of those rows is missing, the result is empty and the fallback branch
                    ' below runs; -220 is set only when Execute returns Nothing.
                    orsTemp2 = oUtility.Execute(mCPCon.ADOConnectionString, "Select ex.ExpenseDate, ex.ExpenseType, EC.Name as ECName, ET.Description as ETName, E.Name as EName, P.Name as PName, R.Name As RName, GW.Name as GWName, W.Name as WName from Expense Ex WITH (NOLOCK) Join Engagement e WITH (NOLOCK) on E.EngagementID = EX.EngagementID join Project P WITH (NOLOCK) on p.Projectid = EX.projectid join ExpenseCategory EC WITH (NOLOCK) on Ex.Categoryid = EC.id join resources r WITH (NOLOCK) on r.Resourceid = EX.resourceid join Workgroup w WITH (NOLOCK) on w.workgroupid = EX.workgroupid join GlobalWorkgroup GW WITH (NOLOCK) on GW.Globalworkgroupid = EX.Globalworkgroupid join ExpenseType ET WITH (NOLOCK) on Et.ExpenseTypeId = Ex.ExpenseType where Ex.ExpenseID = ?", "ExpenseId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("ExpenseId").Value)
                    If orsTemp2 Is Nothing Then
                        Dim iErr As Integer = -220
                        thisException.SetError(iErr, "", True, "")
                        Exit Function
                    Else
                        If Not orsTemp2.EOF Then
                            .EngagementName = orsTemp2.Fields("Ename").Value.ToString
                            .ProjectName = orsTemp2.Fields("pName").Value.ToString
                            .ResourceName = orsTemp2.Fields("RName").Value.ToString
                            .WorkgroupName = orsTemp2.Fields("WName").Value.ToString
                            .GlobalWorkGroupName = orsTemp2.Fields("GWName").Value.ToString
                            .ExpenseDate = CDate(COMUtility.DBNull2Empty(orsTemp2.Fields("ExpenseDate").Value, DbType.Date))
                            .CategoryName = orsTemp2.Fields("ECName").Value.ToString
                            .ExpenseTypeId = orsTemp2.Fields("ExpenseType").Value.ToString
                            .ExpenseTypeName = orsTemp2.Fields("ETName").Value.ToString
                        Else
                            ' Fallback: each name shows the matching id, ExpenseDate becomes
                            ' today's date, and the expense type fields are left empty.
                            .EngagementName = .EngagementId
                            .ProjectName = .ProjectId
                            .ResourceName = .ResourceId
                            .WorkgroupName = .WorkgroupId
                            .GlobalWorkGroupName = .GlobalWorkgroupId
                            .CategoryName = .CategoryId
                            .ExpenseDate = Today
                            .ExpenseTypeId = ""
                            .ExpenseTypeName = ""
                        End If
                    End If
                End With
                ' Hashtable.Add throws on a duplicate key. The Catch records the error, and the
                ' caller receives the entries added before the duplicate.
                GetInvoicedExpenses.Add(VInvExpenses.InvoicedExpenseId, VInvExpenses)
                orsTemp.MoveNext()
            End While

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice's fixed-fee lines as ApiInvFixedFee objects keyed by FixedFeeId. Rows
    ''' are read directly from InvoicedFixedFees, with one FixedFeeSchedule lookup per row for the
    ''' engagement name and billing date. Unlike the other line readers, it writes trace logs when
    ''' the connection's log level is above none. An empty result falls through to a loop that does
    ''' not run, so the caller gets an empty Hashtable; a Nothing recordset gives -205 and a failed
    ''' lookup -221.
    ''' </summary>
    Public Function GetInvoicedFixedFees(ByVal InvoiceId As String) As Hashtable
        Dim orsTemp As Recordset
        Dim orsTemp2 As Recordset
        GetInvoicedFixedFees = New Hashtable
        Dim VInvFixedFee As ApiInvFixedFee

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                Dim iErr As Integer = CPERR_CONNECTION_NOT_VALID
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            'Validate ID
            If Len(InvoiceId) = 0 OrElse (COMUtility.IsValidId(InvoiceId, False) = False) Then
                Dim iErr As Integer = -204
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            ' Logs the source at standard level and the invoice id at detail level. The level
            ' check skips building these entries when logging is off.
            If mCPCon.CPException.LogLevel > Albezo.Base.UIBase.CPLogLevelType.none Then
                With mCPCon
                    .CPException.SetLogs(Albezo.Base.UIBase.CPLogLevelType.standard, "COM API Invoice.GetInvoicedFixedFees", "Source:")
                    .CPException.SetLogs(Albezo.Base.UIBase.CPLogLevelType.detail, InvoiceId, "InvoiceId")
                End With
            End If

            orsTemp = oUtility.Execute(mCPCon.ADOConnectionString, "Select * From InvoicedFixedFees WITH (NOLOCK) Where InvoiceId=?", "InvoiceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, InvoiceId)
            If Not orsTemp Is Nothing Then
                If orsTemp.EOF Then
                    GetInvoicedFixedFees = New Hashtable
                Else
                    ' A fine-level trace marks that rows were found. Nothing is logged for the
                    ' empty case.
                    If mCPCon.CPException.LogLevel > Albezo.Base.UIBase.CPLogLevelType.none Then
                        mCPCon.CPException.SetLogs(Albezo.Base.UIBase.CPLogLevelType.fine, "FixedFee has recordsets returned.", "")
                    End If
                End If
            Else
                Dim iErr As Integer = -205
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            GetInvoicedFixedFees = New Hashtable
            While Not orsTemp.EOF
                VInvFixedFee = New ApiInvFixedFee
                With VInvFixedFee
                    .CustomerId = orsTemp.Fields("CustomerId").Value.ToString
                    .EngagementId = orsTemp.Fields("EngagementId").Value.ToString
                    .BillingOfficeId = orsTemp.Fields("BillingOfficeId").Value.ToString
                    .InvoiceId = orsTemp.Fields("InvoiceId").Value.ToString
                    .FixedFeeId = orsTemp.Fields("FixedFeeId").Value.ToString
                    .CreditNoteId = COMUtility.DBNull2Empty(orsTemp.Fields("CreditNoteId").Value, DbType.String).ToString
                    .FixedFeeAmount = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("InvoicedAmount").Value, DbType.Decimal))
                    .FixedFeeDeliverable = COMUtility.DBNull2Empty(orsTemp.Fields("Deliverable").Value, DbType.String).ToString

                    ' The fixed fee id is bound as a GUID from its string form. The inner join to
                    ' Engagement means that a schedule whose engagement row is missing returns no
                    ' row, and the fallback below applies.
                    orsTemp2 = oUtility.Execute(mCPCon.ADOConnectionString, "Select ff.BillingDate, E.Name as EName from FixedFeeSchedule ff WITH (NOLOCK) Join Engagement e WITH (NOLOCK) on E.EngagementID = ff.EngagementID where FF.FixedFeeID = ?", New String() {"FixedFeeID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("FixedFeeId").Value.ToString})
                    If orsTemp2 Is Nothing Then
                        Dim iErr As Integer = -221
                        thisException.SetError(iErr, "", True, "")
                        Exit Function
                    Else
                        If Not orsTemp2.EOF Then
                            .EngagementName = orsTemp2.Fields("Ename").Value.ToString
                            ' BillingDate is converted with CDate directly, so a null billing date
                            ' throws and ends the loop through the Catch.
                            .FixedFeeDate = CDate(orsTemp2.Fields("BillingDate").Value)
                        Else
                            .EngagementName = .EngagementId
                            .FixedFeeDate = Today
                        End If
                    End If
                End With
                ' Keyed by FixedFeeId, so two invoiced rows for the same fixed fee collide on Add
                ' and end the loop through the Catch.
                GetInvoicedFixedFees.Add(VInvFixedFee.FixedFeeId, VInvFixedFee)
                orsTemp.MoveNext()
            End While

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice's invoiced time entries as ApiInvTime objects keyed by InvoicedTimeId.
    ''' Rows come from the legacy InvoicedTime reader, and a per-row query by TimeId adds
    ''' engagement, project, task, resource, workgroup and global workgroup names. Empty results
    ''' give an empty Hashtable and a Nothing recordset gives -205. A failed name query gives -219,
    ''' keeping the entries built so far.
    ''' </summary>
    Public Function GetInvoicedTime(ByVal InvoiceId As String) As Hashtable
        Dim orsTemp As Recordset
        Dim orsTemp2 As Recordset
        Dim VInvTime As ApiInvTime
        GetInvoicedTime = New Hashtable

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                Dim iErr As Integer = CPERR_CONNECTION_NOT_VALID
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            'Validate ID
            If Len(InvoiceId) = 0 OrElse (COMUtility.IsValidId(InvoiceId, False) = False) Then
                Dim iErr As Integer = -204
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            Dim InvTime As New InvoicedTime
            orsTemp = InvTime.GetInvoicedTime(mCPCon.ADOConnectionString, InvoiceId, "")
            If Not orsTemp Is Nothing Then
                If orsTemp.EOF Then
                    GetInvoicedTime = New Hashtable
                    Exit Function
                End If
            Else
                Dim iErr As Integer = -205
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            GetInvoicedTime = New Hashtable
            While Not orsTemp.EOF
                VInvTime = New ApiInvTime
                With VInvTime
                    .CustomerId = orsTemp.Fields("CustomerId").Value.ToString
                    .EngagementId = orsTemp.Fields("EngagementId").Value.ToString
                    .BillingOfficeId = orsTemp.Fields("BillingOfficeId").Value.ToString
                    .InvoiceId = orsTemp.Fields("InvoiceId").Value.ToString
                    .InvoicedTimeId = orsTemp.Fields("InvoicedTimeId").Value.ToString
                    .CreditNoteId = COMUtility.DBNull2Empty(orsTemp.Fields("CreditNoteId").Value, DbType.String).ToString
                    ' Rates and hours pass through DBNull2Empty, so null values in these columns
                    ' do not stop the row.
                    .AppliedRate = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("AppliedRate").Value, DbType.Decimal))
                    .AppliedCostRate = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("AppliedCostRate").Value, DbType.Decimal))
                    .ProjectId = orsTemp.Fields("ProjectId").Value.ToString
                    .TaskId = orsTemp.Fields("TaskId").Value.ToString
                    .GlobalWorkgroupId = orsTemp.Fields("GlobalWorkgroupId").Value.ToString
                    .WorkgroupId = orsTemp.Fields("WorkgroupId").Value.ToString
                    .ResourceId = orsTemp.Fields("ResourceId").Value.ToString
                    .RegularHours = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("RegularHours").Value, DbType.Decimal))
                    .OvertimeHours = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("OvertimeHours").Value, DbType.Decimal))
                    .TimeDate = CDate(COMUtility.DBNull2Empty(orsTemp.Fields("invoicedTimeDate").Value, DbType.Date))
                    .TimeId = orsTemp.Fields("TimeId").Value.ToString

                    ' The names come from inner joins off invoicedTime. Any missing related row
                    ' empties the result, and the ids are used as names instead.
                    orsTemp2 = oUtility.Execute(mCPCon.ADOConnectionString, "Select E.Name as EName, P.Name as PName, R.Name As RName, GW.Name as GWName, TA.Name AS TAName, W.Name as WName from invoicedTime T WITH (NOLOCK) Join Engagement e WITH (NOLOCK) on E.EngagementID = T.EngagementID join Project P WITH (NOLOCK) on p.Projectid = t.projectid join Tasks ta WITH (NOLOCK) on ta.taskid = t.taskid join resources r WITH (NOLOCK) on r.Resourceid = t.resourceid join Workgroup w WITH (NOLOCK) on w.workgroupid = t.workgroupid join GlobalWorkgroup GW WITH (NOLOCK) on GW.Globalworkgroupid = t.Globalworkgroupid where T.timeid = ?", "Timeid", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("TimeId").Value)
                    If orsTemp2 Is Nothing Then
                        Dim iErr As Integer = -219
                        thisException.SetError(iErr, "", True, "")
                        Exit Function
                    Else
                        If Not orsTemp2.EOF Then
                            .EngagementName = orsTemp2.Fields("Ename").Value.ToString
                            .ProjectName = orsTemp2.Fields("pName").Value.ToString
                            .TaskName = orsTemp2.Fields("TAName").Value.ToString
                            .ResourceName = orsTemp2.Fields("RName").Value.ToString
                            .WorkgroupName = orsTemp2.Fields("WName").Value.ToString
                            .GlobalWorkGroupName = orsTemp2.Fields("GWName").Value.ToString
                        Else
                            .EngagementName = .EngagementId
                            .ProjectName = .ProjectId
                            .TaskName = .TaskId
                            .ResourceName = .ResourceId
                            .WorkgroupName = .WorkgroupId
                            .GlobalWorkGroupName = .GlobalWorkgroupId
                        End If
                    End If
                End With
                GetInvoicedTime.Add(VInvTime.InvoicedTimeId, VInvTime)
                orsTemp.MoveNext()
            End While

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice's invoiced request time as ApiInvSupportTime objects keyed by
    ''' InvoicedRequestTimeId. Unlike the other line readers, an invoice with no such rows is an
    ''' error (-10), the same code as a Nothing recordset, so the code alone does not separate an
    ''' empty invoice from a failed read. Regular and overtime hours come from the linked
    ''' RequestTime row (InvRegHours, InvOtHours), not from the invoiced row, and fall back to 0
    ''' when that row is not found.
    ''' </summary>
    Public Function GetInvoicedSupportTime(ByVal InvoiceId As String) As Hashtable
        Dim orsTemp As New Recordset
        Dim orsTemp2 As Recordset
        Dim VInvSupportTime As ApiInvSupportTime
        GetInvoicedSupportTime = New Hashtable

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                Dim iErr As Integer = CPERR_CONNECTION_NOT_VALID
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            'Validate ID
            If Len(InvoiceId) = 0 OrElse (COMUtility.IsValidId(InvoiceId, False) = False) Then
                Dim iErr As Integer = -204
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            Dim InvSupportTime As New InvoicedRequestTime
            orsTemp = InvSupportTime.GetInvoicedRequestTime(mCPCon.ADOConnectionString, InvoiceId, "")
            If Not orsTemp Is Nothing Then
                If orsTemp.EOF Then
                    Dim iErr As Integer = -10
                    thisException.SetError(iErr, "", True, "")
                    Exit Function
                End If
            Else
                Dim iErr As Integer = -10
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            GetInvoicedSupportTime = New Hashtable
            While Not orsTemp.EOF
                VInvSupportTime = New ApiInvSupportTime
                With VInvSupportTime
                    .CustomerId = orsTemp.Fields("CustomerId").Value.ToString
                    .EngagementId = orsTemp.Fields("EngagementId").Value.ToString
                    .BillingOfficeId = orsTemp.Fields("BillingOfficeId").Value.ToString
                    .InvoiceId = orsTemp.Fields("InvoiceId").Value.ToString
                    .InvoicedRequestId = orsTemp.Fields("InvoicedRequestTimeId").Value.ToString
                    .CreditNoteId = COMUtility.DBNull2Empty(orsTemp.Fields("CreditNoteId").Value, DbType.String).ToString
                    ' AppliedRate goes through ToString before CDec, so the text is parsed with
                    ' the current culture's number format and a null value throws.
                    .AppliedRate = CDec(orsTemp.Fields("AppliedRate").Value.ToString)
                    .AppliedCostRate = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("AppliedCostRate").Value, DbType.Decimal))
                    .RequestId = orsTemp.Fields("RequestId").Value.ToString
                    .ResourceId = orsTemp.Fields("ResourceId").Value.ToString
                    .RequestTimeId = orsTemp.Fields("RequestTimeId").Value.ToString

                    ' Inner joins to Engagement, resources and Request mean that any missing
                    ' related row empties the result and triggers the fallback. -222 is set only
                    ' when the query itself returns Nothing.
                    orsTemp2 = oUtility.Execute(mCPCon.ADOConnectionString, "Select rt.StartTime, rt.InvRegHours, rt.InvOtHours, rq.RequestNum, E.Name as EName, R.Name As RName from RequestTime rt WITH (NOLOCK) Join Engagement e WITH (NOLOCK) on E.EngagementID = rt.EngagementID join resources r WITH (NOLOCK) on r.Resourceid = rt.resourceid join Request rq WITH (NOLOCK) on rq.Requestid = rt.Requestid where rt.requesttimeid = ?", "RequestTimeid", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("RequestTimeId").Value)
                    If orsTemp2 Is Nothing Then
                        Dim iErr As Integer = -222
                        thisException.SetError(iErr, "", True, "")
                        Exit Function
                    Else
                        If Not orsTemp2.EOF Then
                            ' The hours are parsed from text like AppliedRate above, so they
                            ' follow the current culture's number format.
                            .RegularHours = CDec(orsTemp2.Fields("InvRegHours").Value.ToString)
                            .OvertimeHours = CDec(orsTemp2.Fields("InvOTHours").Value.ToString)
                            .EngagementName = orsTemp2.Fields("Ename").Value.ToString
                            .ResourceName = orsTemp2.Fields("RName").Value.ToString
                            .StartTime = CDate(orsTemp2.Fields("StartTime").Value.ToString)
                            .RequestNumber = orsTemp2.Fields("RequestNum").Value.ToString
                        Else
                            ' Fallback: zero hours, today's date as StartTime, the request id as
                            ' RequestNumber, and ids in place of names.
                            .RegularHours = 0
                            .OvertimeHours = 0
                            .EngagementName = .EngagementId
                            .StartTime = Today
                            .RequestNumber = .RequestId
                            .ResourceName = .ResourceId
                        End If
                    End If
                End With
                GetInvoicedSupportTime.Add(VInvSupportTime.InvoicedRequestId, VInvSupportTime)
                orsTemp.MoveNext()
            End While

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice's invoiced products as ApiInvProduct objects keyed by InvoicedProductId.
    ''' The legacy InvoicedProduct reader needs the engagement id as well as the invoice id, so the
    ''' invoice row is read first to get it; a missing invoice gives -205. The id checks are split:
    ''' an empty id gives -204 and one that IsValidId rejects gives -7. A second per-row query
    ''' supplies engagement, category, product and request names.
    ''' </summary>
    Public Function GetInvoicedProduct(ByVal InvoiceId As String) As Hashtable
        Dim orsTemp As Recordset
        Dim orsTemp2 As Recordset
        Dim VInvProduct As ApiInvProduct
        GetInvoicedProduct = New Hashtable
        Dim sEngagementId As String

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                Dim iErr As Integer = CPERR_CONNECTION_NOT_VALID
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            If Len(InvoiceId) = 0 Then
                Dim iErr As Integer = -204
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            'Validate ID
            If COMUtility.IsValidId(InvoiceId, True) = False Then
                Dim iErr As Integer = -7
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            'Lookup Engagement ID
            orsTemp = oUtility.Execute(mCPCon.ADOConnectionString, "Select EngagementId from Invoice WITH (NOLOCK) where InvoiceId = ?", "InvoiceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, InvoiceId)
            If Not orsTemp Is Nothing Then
                If orsTemp.EOF Then
                    Dim iErr As Integer = -205
                    thisException.SetError(iErr, "", True, "")
                    Exit Function
                End If
            Else
                Dim iErr As Integer = -205
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If
            ' The engagement id comes from the invoice itself, so callers pass only the invoice
            ' id.
            sEngagementId = orsTemp.Fields("EngagementId").Value.ToString

            Dim InvProduct As New InvoicedProduct
            ' orsTemp is reused: from here on it holds the product rows, not the invoice row.
            orsTemp = InvProduct.GetInvoicedProduct(mCPCon.ADOConnectionString, sEngagementId, "", InvoiceId)
            If Not orsTemp Is Nothing Then
                If orsTemp.EOF Then
                    GetInvoicedProduct = New Hashtable
                    Exit Function
                End If
            Else
                Dim iErr As Integer = -205
                thisException.SetError(iErr, "", True, "")
                Exit Function
            End If

            GetInvoicedProduct = New Hashtable
            While Not orsTemp.EOF
                VInvProduct = New ApiInvProduct
                With VInvProduct
                    .CustomerId = orsTemp.Fields("CustomerId").Value.ToString
                    .EngagementId = orsTemp.Fields("EngagementId").Value.ToString
                    .BillingOfficeId = orsTemp.Fields("BillingOfficeId").Value.ToString
                    .InvoiceId = orsTemp.Fields("InvoiceId").Value.ToString
                    .CreditNoteId = COMUtility.DBNull2Empty(orsTemp.Fields("CreditNoteId").Value, DbType.String).ToString
                    .InvoicedCost = CDec(orsTemp.Fields("InvoicedCost").Value.ToString)
                    .InvoicedProductId = orsTemp.Fields("InvoicedProductId").Value.ToString
                    ' Quantity is converted with CInt, so a fractional stored value is rounded to
                    ' a whole number using banker's rounding at .5.
                    .Quantity = CInt(orsTemp.Fields("Quantity").Value)
                    .StandardCost = CDec(orsTemp.Fields("StandardCost").Value.ToString)
                    .ApplyTax1 = CBool(COMUtility.DBNull2Empty(orsTemp.Fields("ApplyTax1").Value, DbType.Boolean))
                    .ApplyTax2 = CBool(COMUtility.DBNull2Empty(orsTemp.Fields("ApplyTax2").Value, DbType.Boolean))
                    .EngagementProductId = COMUtility.DBNull2Empty(orsTemp.Fields("EngagementProductId").Value.ToString, DbType.String).ToString
                    .ProductCategoryId = orsTemp.Fields("ProductCategory").Value.ToString
                    .ProductId = orsTemp.Fields("Product").Value.ToString
                    .RequestId = COMUtility.DBNull2Empty(orsTemp.Fields("RequestId").Value, DbType.String).ToString

                    ' Request is left-joined because a product line need not belong to a request;
                    ' RequestNum then comes back null. Engagement, category and product are inner
                    ' joins, so a missing one sends the row to the fallback, which shows ids as
                    ' names.
                    orsTemp2 = oUtility.Execute(mCPCon.ADOConnectionString, "Select rq.RequestNum, pc.ProductCategoryName, P.ProductName, E.Name as EName from InvoicedProduct ip WITH (NOLOCK) Join Engagement e WITH (NOLOCK) on E.EngagementID = ip.EngagementID Join ProductCategory PC WITH (NOLOCK) on PC.ProductCategoryid = ip.ProductCategory Join Product P WITH (NOLOCK) on ip.Product = p.productid left outer join Request rq WITH (NOLOCK) on ip.RequestId = rq.requestid where ip.InvoicedProductId = ?", "InvoicedProductId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("InvoicedProductId").Value)
                    If orsTemp2 Is Nothing Then
                        Dim iErr As Integer = -223
                        thisException.SetError(iErr, "", True, "")
                        Exit Function
                    Else
                        If Not orsTemp2.EOF Then
                            .EngagementName = orsTemp2.Fields("Ename").Value.ToString
                            .RequestNumber = COMUtility.DBNull2Empty(orsTemp2.Fields("RequestNum").Value.ToString, DbType.String).ToString
                            .ProductCategoryName = orsTemp2.Fields("ProductCategoryName").Value.ToString
                            .ProductName = orsTemp2.Fields("ProductName").Value.ToString
                        Else
                            .EngagementName = .EngagementId
                            .RequestNumber = .RequestId
                            .ProductCategoryName = .ProductCategoryId
                            .ProductName = .ProductId
                        End If
                    End If
                End With
                GetInvoicedProduct.Add(VInvProduct.InvoicedProductId, VInvProduct)
                orsTemp.MoveNext()
            End While

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice's payments as ApiInvPaymentInfo objects keyed by PaymentInfoId. As a
    ''' side effect, it sets InvoiceTotalPayments on this object to their converted total. An empty
    ''' id gives -204, one that IsValidId rejects gives -7, and a Nothing recordset gives -208. An
    ''' empty recordset gives an empty Hashtable and a total of 0.
    ''' </summary>
    Public Function GetPaymentInfo(ByVal InvoiceId As String) As Hashtable
        Dim orsTemp As Recordset
        Dim VInvPayment As ApiInvPaymentInfo
        Dim InvPayment As PayMent
        GetPaymentInfo = New Hashtable

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                thisException.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Function
            End If

            If Len(InvoiceId) = 0 Then
                thisException.SetError(-204, "", True, "")
                Exit Function
            End If

            'Validate ID
            If COMUtility.IsValidId(InvoiceId, True) = False Then
                thisException.SetError(-7, "", True, "")
                Exit Function
            End If

            InvPayment = New PayMent
            ' The legacy PayMent reader supplies each payment with its exchange rate id and a Rate
            ' column used below.
            orsTemp = InvPayment.GetPayment(mCPCon.ADOConnectionString, InvoiceId)
            If orsTemp Is Nothing Then
                thisException.SetError(-208, "", True, "")
                Exit Function
            End If

            ' Reset before the loop so that repeated calls do not accumulate. If the loop stops
            ' early on an exception, the total covers only the rows read so far.
            InvoiceTotalPayments = 0
            While Not orsTemp.EOF
                VInvPayment = New ApiInvPaymentInfo
                With VInvPayment
                    .CustomerId = orsTemp.Fields("CustomerId").Value.ToString
                    .EngagementId = orsTemp.Fields("EngagementId").Value.ToString
                    .BillingOfficeId = orsTemp.Fields("BillingOfficeId").Value.ToString
                    .InvoiceId = orsTemp.Fields("InvoiceId").Value.ToString
                    .PaymentInfoId = orsTemp.Fields("PaymentInfoId").Value.ToString
                    .PaymentAmount = CDec(orsTemp.Fields("PaymentAmount").Value)
                    .PaymentCurrencyCode = orsTemp.Fields("PaymentCurrency").Value.ToString
                    .PaymentDate = CDate(orsTemp.Fields("PaymentDate").Value.ToString)
                    .PaymentExchangeRateID = COMUtility.DBNull2Empty(orsTemp.Fields("PaymentExchangeRate").Value, DbType.Guid).ToString
                    ' Rate is parsed from text with CDbl. Each payment then adds
                    ' PaymentExchangeRate times PaymentAmount rounded to two places. For example,
                    ' 200.00 at 0.75 adds 150.00, and 10.01 at 1.25 gives 12.5125, which adds
                    ' 12.51.
                    .PaymentExchangeRate = CDbl(orsTemp.Fields("Rate").Value.ToString)

                    'Calculate Invoice Total Payments
                    InvoiceTotalPayments += Math.Round(.PaymentExchangeRate * .PaymentAmount, 2)

                End With
                ' Keyed by PaymentInfoId, so a duplicate id throws on Add and ends the loop
                ' through the Catch.
                GetPaymentInfo.Add(VInvPayment.PaymentInfoId, VInvPayment)
                orsTemp.MoveNext()
            End While

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Validates a payment, inserts it through the legacy PayMent object, returns the new id
    ''' through sId, and then moves the invoice status to PP or P according to what is still owed.
    ''' Checks run in a fixed order: connection, invoice id, nonzero amount, date, currency length
    ''' and existence, invoice existence, invoice status, and, for a foreign currency, an exchange
    ''' rate for the payment date. The first failure sets its code and returns it. The result is 0
    ''' on success, otherwise the failing code or the translated status-update code.
    ''' </summary>
    Public Function AddPaymentInfo(ByRef sId As String, _
                                  ByVal Payment As ApiInvPaymentInfo) As Integer

        ' Created up front, so the Nothing checks below trip only when Execute itself returns
        ' Nothing.
        Dim orsTemp As New Recordset
        Dim sPaymentId As String
        Dim sExchangeRateId As String
        Dim sInvoiceCurrency As String
        Dim decInvoiceTotal As Decimal
        Dim sStatus As String
        Dim VPayment As ApiInvPaymentInfo
        Dim shpaymentTotalCheck As Short '0 or 1 result value. Return 1, if Payment is less than invoicetotal
        ' Starts at -1, so an exception thrown before any code is assigned still returns a nonzero
        ' value.
        Dim lRetVal As Integer = -1


        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                lRetVal = CPERR_CONNECTION_NOT_VALID
                thisException.SetError(lRetVal, "", True, "")
                Exit Function
            End If

            'Validate VData
            VPayment = Payment

            ' Only a zero amount is rejected. A negative amount passes validation and is inserted
            ' as given.
            With VPayment
                'InvoiceId
                If (.InvoiceId.Length = 0) OrElse (COMUtility.IsValidId(.InvoiceId, True) = False) Then
                    lRetVal = -204
                    thisException.SetError(lRetVal, "", True, "")
                    Exit Function
                End If

                'PaymentAmount
                If .PaymentAmount = 0 Then
                    lRetVal = -209
                    thisException.SetError(lRetVal, "", True, "")
                    Exit Function
                End If

                'Payment Date
                If Not IsDate(.PaymentDate) Or .PaymentDate = DateTime.FromOADate(0) Then
                    ' Rejects a value IsDate does not accept, and the OLE Automation zero date
                    ' produced by FromOADate(0).
                    lRetVal = -210
                    thisException.SetError(lRetVal, "", True, "")
                    Exit Function
                End If

                'PaymentCurrencyCode
                If Len(.PaymentCurrencyCode) = 0 Or Len(.PaymentCurrencyCode) > 3 Then
                    ' Codes longer than three characters are rejected before any lookup, matching
                    ' the size 3 declared for PaymentCurrency in the insert. The Currency table
                    ' check that follows gives the same -211 for an unknown code.
                    lRetVal = -211
                    thisException.SetError(lRetVal, "", True, "")
                    Exit Function
                End If
                If .PaymentCurrencyCode.Length <> 0 Then
                    orsTemp = oUtility.Execute(mCPCon.ADOConnectionString, "Select code from Currency WITH (NOLOCK) where Code = ?", "Code", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(.PaymentCurrencyCode), .PaymentCurrencyCode)
                End If
                If Not orsTemp Is Nothing Then
                    If orsTemp.EOF Then
                        lRetVal = -211
                        thisException.SetError(lRetVal, "", True, "")
                        Exit Function
                    End If
                Else
                    lRetVal = -211
                    thisException.SetError(lRetVal, "", True, "")
                    Exit Function
                End If

                'Get Invoice Information
                If COMUtility.IsValidId(.InvoiceId, True) Then
                    ' Reads the invoice currency, total and status. The total is kept for the
                    ' CheckPaymentTotal call after the insert.
                    orsTemp = oUtility.Execute(mCPCon.ADOConnectionString, "Select InvoiceCurrency, InvoiceTotal, Status from Invoice WITH (NOLOCK) where InvoiceId = ?", "InvoiceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, .InvoiceId)
                End If
                If Not orsTemp Is Nothing Then
                    If orsTemp.EOF Then
                        lRetVal = -205
                        thisException.SetError(lRetVal, "", True, "")
                        Exit Function
                    End If
                Else
                    lRetVal = -205
                    thisException.SetError(lRetVal, "", True, "")
                    Exit Function
                End If
                sInvoiceCurrency = orsTemp.Fields("InvoiceCurrency").Value.ToString
                decInvoiceTotal = CDec(orsTemp.Fields("InvoiceTotal").Value)
                sStatus = orsTemp.Fields("Status").Value.ToString
                ' Payments are accepted only for invoices in status P, PP, C or S. Draft and
                ' approval-stage invoices give -214.
                If sStatus <> "P" And sStatus <> "PP" And sStatus <> "C" And sStatus <> "S" Then
                    lRetVal = -214
                    thisException.SetError(lRetVal, "", True, "")
                    Exit Function
                End If

                'Validate Entity
                If sInvoiceCurrency <> .PaymentCurrencyCode Then
                    ' Only a cross-currency payment needs an exchange rate id, looked up from
                    ' payment currency to invoice currency on the payment date; no rate gives
                    ' -212. A same-currency payment stores an empty id, and CheckPaymentTotal uses
                    ' rate 1 for it.
                    Dim oExchangeRate = New ApiExchangeRate : oExchangeRate.CPConnection = mCPCon
                    sExchangeRateId = oExchangeRate.GetExchangeRateId(.PaymentCurrencyCode, sInvoiceCurrency, .PaymentDate)
                    If sExchangeRateId = "" OrElse COMUtility.IsValidId(sExchangeRateId, True) = False Then
                        lRetVal = -212
                        thisException.SetError(lRetVal, "", True, "")
                        Exit Function
                    End If
                    .PaymentExchangeRateID = sExchangeRateId
                Else
                    .PaymentExchangeRateID = ""
                End If

                'Add the Entity
                sPaymentId = New PayMent().AddPayment( _
                        mCPCon.ADOConnectionString, _
                        Payment.InvoiceId, _
                        mCPCon.AlbezoUserId, _
                        New Object() {New Object() {"PaymentCurrency", DataTypeEnum.adVarChar, 3, COMUtility.Empty2Nothing(.PaymentCurrencyCode, DbType.String, COMUtility.CPRetType.ReturnDBNull, "")}, _
                                        New Object() {"PaymentAmount", DataTypeEnum.adNumeric, 24, .PaymentAmount, 24, 2}, _
                                        New Object() {"PaymentDate", DataTypeEnum.adDBTimeStamp, COMUtility.Empty2Nothing(.PaymentDate, DbType.DateTime, COMUtility.CPRetType.ReturnDBNull, "")}, _
                                        New Object() {"PaymentExchangeRate", DataTypeEnum.adGUID, 0, COMUtility.Empty2Nothing(.PaymentExchangeRateID, DbType.String, COMUtility.CPRetType.ReturnDBNull, "")}})

                ' The returned id passes through ValidatedId before it is stored on the payment
                ' and copied to sId. sId is assigned before the -213 check below.
                .PaymentInfoId = COMUtility.ValidatedId(sPaymentId, True, False)

                sId = .PaymentInfoId

                If sPaymentId = "" OrElse COMUtility.IsValidId(sPaymentId, True) = False Then
                    lRetVal = -213
                    thisException.SetError(lRetVal, "", True, "")
                    Exit Function
                End If

                'If paymentinfo equal to invoicetotal, change the status of invoice to Paid.
                lRetVal = 0
                ' The status check runs after the insert so that the new payment is part of the
                ' sum. Example: an invoice totalling 500.00 in status S with 200.00 paid; a new
                ' 300.00 payment leaves 0, CheckPaymentTotal returns 0 and the status becomes P. A
                ' 100.00 payment instead leaves 200.00, returns 1 and the status becomes PP. An
                ' invoice already in the target status is not updated.
                shpaymentTotalCheck = CShort(CheckPaymentTotal(.InvoiceId, decInvoiceTotal))
                If shpaymentTotalCheck = 1 And sStatus <> "PP" Then
                    lRetVal = New Invoice().UpdateInvoiceStatus(mCPCon.ADOConnectionString, .InvoiceId, mCPCon.AlbezoUserId, "PP")
                Else
                    If shpaymentTotalCheck = 0 And sStatus <> "P" Then
                        lRetVal = New Invoice().UpdateInvoiceStatus(mCPCon.ADOConnectionString, .InvoiceId, mCPCon.AlbezoUserId, "P")
                    End If
                End If

                ' A nonzero result from UpdateInvoiceStatus is translated (1 becomes -204) and
                ' becomes the return value. It is not set on thisException, so only the return
                ' value carries it.
                If lRetVal <> 0 Then
                    lRetVal = TranslateError("UpdateInvoiceStatus", lRetVal)
                End If


            End With

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
            ' Assigned in Finally, so every exit path, including Exit Function and a caught
            ' exception, returns the current lRetVal.
            AddPaymentInfo = lRetVal
        End Try


    End Function

    ''' <summary>
    ''' Returns the invoice's expense write-offs as ApiInvWOExpenses objects keyed by WOExpensesId,
    ''' with one query per row for names, the expense date and the write-off reason text. An empty
    ''' or rejected id gives -204, a Nothing recordset -208, and a failed lookup -225. An empty
    ''' recordset gives an empty Hashtable.
    ''' </summary>
    Public Function GetExpenseWriteOffs(ByVal InvoiceId As String) As Hashtable
        Dim orsTemp As Recordset
        Dim orsTemp2 As Recordset
        GetExpenseWriteOffs = New Hashtable
        Dim VInvWOExpense As ApiInvWOExpenses

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                thisException.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Function
            End If

            'Validate ID
            If Len(InvoiceId) = 0 Or COMUtility.IsValidId(InvoiceId, True) = False Then
                thisException.SetError(-204, "", True, "")
                Exit Function
            End If

            Dim InvWOExpense As New WriteOffExpenses
            ' The legacy WriteOffExpenses reader returns the write-off rows with their expense,
            ' reason and category ids.
            orsTemp = InvWOExpense.GetWriteOffExpenses(mCPCon.ADOConnectionString, InvoiceId, "")
            If orsTemp Is Nothing Then
                thisException.SetError(-208, "", True, "")
                Exit Function
            End If

            While Not orsTemp.EOF
                VInvWOExpense = New ApiInvWOExpenses
                With VInvWOExpense
                    .CustomerId = orsTemp.Fields("CustomerId").Value.ToString
                    .EngagementId = orsTemp.Fields("EngagementId").Value.ToString
                    .BillingOfficeId = orsTemp.Fields("BillingOfficeId").Value.ToString
                    .InvoiceId = orsTemp.Fields("InvoiceId").Value.ToString
                    .ExpenseId = orsTemp.Fields("ExpenseId").Value.ToString
                    .WriteOffExpenseId = orsTemp.Fields("WOExpensesId").Value.ToString
                    .ExpenseAmount = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("ExpenseAmount").Value, DbType.Decimal))
                    .ResourceId = COMUtility.DBNull2Empty(orsTemp.Fields("ResourceId").Value.ToString, DbType.String).ToString
                    .ProjectId = COMUtility.DBNull2Empty(orsTemp.Fields("ProjectId").Value.ToString, DbType.String).ToString
                    .RecoverableTaxAmount = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("amountofrecoverabletax").Value, DbType.Decimal))
                    .WriteOffAmount = CDec(orsTemp.Fields("AmountWrittenOff").Value)
                    .CreditNoteId = COMUtility.DBNull2Empty(orsTemp.Fields("CreditNoteId").Value.ToString, DbType.String).ToString
                    .AppliedPercentage = CDec(orsTemp.Fields("AppliedPercentage").Value)
                    .WorkgroupId = orsTemp.Fields("WorkgroupId").Value.ToString
                    .GlobalWorkgroupId = orsTemp.Fields("GlobalWorkgroupId").Value.ToString
                    .CategoryId = orsTemp.Fields("CategoryId").Value.ToString
                    .WriteOffReasonId = COMUtility.DBNull2Empty(orsTemp.Fields("Reasonid").Value.ToString, DbType.String).ToString

                    ' The reason table is cross-joined and filtered by reasonid. A write-off with
                    ' a null or unknown reason id therefore yields no row and falls back to ids
                    ' for every name, not just the reason. The expense joins are inner, with the
                    ' same effect when a related row is missing.
                    orsTemp2 = oUtility.Execute(mCPCon.ADOConnectionString, "Select wr.Description, Ex.ExpenseDate, EC.name as ECName, E.Name as EName, P.Name as PName, R.Name As RName, GW.Name as GWName, W.Name as WName from WriteOffReasons wr WITH (NOLOCK), Expense Ex WITH (NOLOCK) Join Engagement e WITH (NOLOCK) on E.EngagementID = EX.EngagementID join Project P WITH (NOLOCK) on p.Projectid = EX.projectid join resources r WITH (NOLOCK) on r.Resourceid = EX.resourceid join Workgroup w WITH (NOLOCK) on w.workgroupid = EX.workgroupid join GlobalWorkgroup GW WITH (NOLOCK) on GW.Globalworkgroupid = EX.Globalworkgroupid join ExpenseCategory EC WITH (NOLOCK) on EC.Id = Ex.Categoryid where ex.ExpenseId = ? and wr.reasonid = ?", New Object() {"ExpenseId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("ExpenseId").Value}, New Object() {"ReasonId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("Reasonid").Value})
                    If orsTemp2 Is Nothing Then
                        thisException.SetError(-225, "", True, "")
                        Exit Function
                    End If
                    If Not orsTemp2.EOF Then
                        .WriteOffReason = orsTemp2.Fields("Description").Value.ToString
                        .EngagementName = orsTemp2.Fields("Ename").Value.ToString
                        .ProjectName = orsTemp2.Fields("pName").Value.ToString
                        .ResourceName = orsTemp2.Fields("RName").Value.ToString
                        .WorkgroupName = orsTemp2.Fields("WName").Value.ToString
                        .GlobalWorkGroupName = orsTemp2.Fields("GWName").Value.ToString
                        ' ExpenseDate is converted from its text form, so a null date throws here
                        ' and ends the loop through the Catch.
                        .ExpenseDate = CDate(orsTemp2.Fields("ExpenseDate").Value.ToString)
                        .CategoryName = orsTemp2.Fields("ECName").Value.ToString
                    Else
                        .WriteOffReason = .WriteOffReasonId
                        .EngagementName = .EngagementId
                        .ProjectName = .ProjectId
                        .ResourceName = .ResourceId
                        .WorkgroupName = .WorkgroupId
                        .GlobalWorkGroupName = .GlobalWorkgroupId
                        .ExpenseDate = Today
                        .CategoryName = .CategoryId
                    End If
                End With
                GetExpenseWriteOffs.Add(VInvWOExpense.WriteOffExpenseId, VInvWOExpense)
                orsTemp.MoveNext()
            End While

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice's product write-offs as ApiInvWOProduct objects keyed by
    ''' WriteOffProductId. It follows the same validation and lookup pattern as GetExpenseWriteOffs,
    ''' with -227 for a failed lookup and ids as names when the lookup finds no row.
    ''' </summary>
    Public Function GetProductWriteOffs(ByVal InvoiceId As String) As Hashtable
        Dim orsTemp As Recordset
        Dim orsTemp2 As Recordset
        GetProductWriteOffs = New Hashtable
        Dim VInvWOProduct As ApiInvWOProduct

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                thisException.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Function
            End If

            'Validate ID
            If Len(InvoiceId) = 0 Or COMUtility.IsValidId(InvoiceId, True) = False Then
                thisException.SetError(-204, "", True, "")
                Exit Function
            End If

            Dim InvWOProduct As New WriteOffProduct
            ' The legacy WriteOffProduct reader supplies the rows. The id columns go through
            ' DBNull2Empty after ToString, so nulls become empty strings.
            orsTemp = InvWOProduct.GetWriteOffProduct(mCPCon.ADOConnectionString, InvoiceId, "")
            If orsTemp Is Nothing Then
                thisException.SetError(-208, "", True, "")
                Exit Function
            End If

            While Not orsTemp.EOF
                VInvWOProduct = New ApiInvWOProduct
                With VInvWOProduct
                    .CustomerId = COMUtility.DBNull2Empty(orsTemp.Fields("CustomerId").Value.ToString, DbType.String).ToString
                    .EngagementId = COMUtility.DBNull2Empty(orsTemp.Fields("EngagementId").Value.ToString, DbType.String).ToString
                    .EngagementProductId = COMUtility.DBNull2Empty(orsTemp.Fields("EngagementProductId").Value.ToString, DbType.String).ToString
                    .BillingOfficeId = COMUtility.DBNull2Empty(orsTemp.Fields("BillingOfficeId").Value.ToString, DbType.String).ToString
                    .InvoiceId = COMUtility.DBNull2Empty(orsTemp.Fields("InvoiceId").Value.ToString, DbType.String).ToString
                    .WriteOffProductId = COMUtility.DBNull2Empty(orsTemp.Fields("WriteOffProductId").Value.ToString, DbType.String).ToString
                    .ProductCategoryId = orsTemp.Fields("ProductCategory").Value.ToString
                    .ProductId = orsTemp.Fields("Product").Value.ToString
                    .RequestId = COMUtility.DBNull2Empty(orsTemp.Fields("RequestId").Value.ToString, DbType.String).ToString
                    .WriteOffAmount = CDec(orsTemp.Fields("AmountWrittenOff").Value.ToString)
                    .WriteOffReasonId = COMUtility.DBNull2Empty(orsTemp.Fields("Reasonid").Value.ToString, DbType.String).ToString
                    .CreditNoteId = COMUtility.DBNull2Empty(orsTemp.Fields("CreditNoteId").Value.ToString, DbType.String).ToString

                    ' Request is left-joined, so RequestNum may be null. The reason cross join
                    ' behaves as in GetExpenseWriteOffs, so a null reason id sends the row to the
                    ' fallback.
                    orsTemp2 = oUtility.Execute(mCPCon.ADOConnectionString, "Select wr.Description, rq.RequestNum, pc.ProductCategoryName, P.ProductName, E.Name as EName from WriteOffReasons wr WITH (NOLOCK), WriteOffProduct wp WITH (NOLOCK) Join Engagement e WITH (NOLOCK) on E.EngagementID = wp.EngagementID Join ProductCategory PC WITH (NOLOCK) on PC.ProductCategoryid = wp.ProductCategory Join Product P WITH (NOLOCK) on wp.Product = p.productid left outer join Request rq WITH (NOLOCK) on wp.RequestId = rq.requestid where wp.WriteOffProductId = ? and wr.reasonid = ?", New Object() {"WriteOffProductId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("WriteOffProductId").Value}, New Object() {"ReasonId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("Reasonid").Value})
                    If orsTemp2 Is Nothing Then
                        thisException.SetError(-227, "", True, "")
                        Exit Function
                    End If
                    If Not orsTemp2.EOF Then
                        .WriteOffReason = orsTemp2.Fields("Description").Value.ToString
                        .EngagementName = orsTemp2.Fields("Ename").Value.ToString
                        .RequestNumber = COMUtility.DBNull2Empty(orsTemp2.Fields("RequestNum").Value.ToString, DbType.String).ToString
                        .ProductCategoryName = orsTemp2.Fields("ProductCategoryName").Value.ToString
                        .ProductName = orsTemp2.Fields("ProductName").Value.ToString
                    Else
                        .WriteOffReason = .WriteOffReasonId
                        .EngagementName = .EngagementId
                        .RequestNumber = .RequestId
                        .ProductCategoryName = .ProductCategoryId
                        .ProductName = .ProductId
                    End If
                End With
                GetProductWriteOffs.Add(VInvWOProduct.WriteOffProductId, VInvWOProduct)
                orsTemp.MoveNext()
            End While

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice's time write-offs as ApiInvWOTime objects keyed by WOTimeID. The per-row
    ''' lookup joins the Time row by TimeId for names and TimeDate, with -224 for a failed lookup
    ''' and today's date with ids as names when no row is found.
    ''' </summary>
    Public Function GetTimeWriteOffs(ByVal InvoiceId As String) As Hashtable
        Dim orsTemp As Recordset
        Dim orsTemp2 As Recordset
        GetTimeWriteOffs = New Hashtable
        Dim VInvWOTime As ApiInvWOTime

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                thisException.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Function
            End If

            'Validate ID
            If Len(InvoiceId) = 0 Or COMUtility.IsValidId(InvoiceId, True) = False Then
                thisException.SetError(-204, "", True, "")
                Exit Function
            End If

            Dim InvWOTime As New WriteOffTime
            ' The legacy WriteOffTime reader takes only the invoice id.
            orsTemp = InvWOTime.GetWriteOffTime(mCPCon.ADOConnectionString, InvoiceId)
            If orsTemp Is Nothing Then
                thisException.SetError(-208, "", True, "")
                Exit Function
            End If

            While Not orsTemp.EOF
                VInvWOTime = New ApiInvWOTime
                With VInvWOTime
                    .CustomerId = orsTemp.Fields("CustomerId").Value.ToString
                    .EngagementId = orsTemp.Fields("EngagementId").Value.ToString
                    .BillingOfficeId = orsTemp.Fields("BillingOfficeId").Value.ToString
                    .InvoiceId = orsTemp.Fields("InvoiceId").Value.ToString
                    .TimeId = orsTemp.Fields("TimeId").Value.ToString
                    .WriteOffTimeId = orsTemp.Fields("WOTimeID").Value.ToString
                    .WriteOffAmount = CDec(orsTemp.Fields("AmountWrittenOff").Value.ToString)
                    .CreditNoteId = COMUtility.DBNull2Empty(orsTemp.Fields("CreditNoteId").Value.ToString, DbType.String).ToString
                    .ResourceId = COMUtility.DBNull2Empty(orsTemp.Fields("ResourceId").Value.ToString, DbType.String).ToString
                    .ProjectId = COMUtility.DBNull2Empty(orsTemp.Fields("ProjectId").Value.ToString, DbType.String).ToString
                    .TaskId = COMUtility.DBNull2Empty(orsTemp.Fields("TaskId").Value.ToString, DbType.String).ToString
                    .WriteOffReasonId = COMUtility.DBNull2Empty(orsTemp.Fields("Reasonid").Value.ToString, DbType.String).ToString
                    .AppliedCostRate = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("AppliedCostRate").Value, DbType.Decimal))
                    .AppliedRate = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("AppliedRate").Value, DbType.Decimal))
                    .WorkgroupId = orsTemp.Fields("WorkgroupId").Value.ToString
                    .GlobalWorkgroupId = orsTemp.Fields("GlobalWorkgroupId").Value.ToString

                    ' Inner joins plus the reason cross join: a missing task, project, resource,
                    ' workgroup or reason row empties the result and triggers the fallback.
                    orsTemp2 = oUtility.Execute(mCPCon.ADOConnectionString, "Select wr.Description, T.TimeDate, E.Name as EName, P.Name as PName, R.Name As RName, GW.Name as GWName, TA.Name AS TAName, W.Name as WName from WriteOffReasons wr WITH (NOLOCK) , Time T WITH (NOLOCK) Join Engagement e WITH (NOLOCK) on E.EngagementID = T.EngagementID join Project P WITH (NOLOCK) on p.Projectid = t.projectid join Tasks ta WITH (NOLOCK) on ta.taskid = t.taskid join resources r WITH (NOLOCK) on r.Resourceid = t.resourceid join Workgroup w WITH (NOLOCK) on w.workgroupid = t.workgroupid join GlobalWorkgroup GW WITH (NOLOCK) on GW.Globalworkgroupid = t.Globalworkgroupid where T.timeid = ? and wr.reasonid = ?", New Object() {"Timeid", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("TimeId").Value}, New Object() {"ReasonId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("Reasonid").Value})
                    If orsTemp2 Is Nothing Then
                        thisException.SetError(-224, "", True, "")
                        Exit Function
                    End If
                    If Not orsTemp2.EOF Then
                        .WriteOffReason = orsTemp2.Fields("Description").Value.ToString
                        .EngagementName = orsTemp2.Fields("Ename").Value.ToString
                        .ProjectName = orsTemp2.Fields("pName").Value.ToString
                        .TaskName = orsTemp2.Fields("TAName").Value.ToString
                        .ResourceName = orsTemp2.Fields("RName").Value.ToString
                        .WorkgroupName = orsTemp2.Fields("WName").Value.ToString
                        .GlobalWorkGroupName = orsTemp2.Fields("GWName").Value.ToString
                        ' TimeDate is converted from text, so a null value throws and ends the
                        ' loop through the Catch.
                        .TimeDate = CDate(orsTemp2.Fields("TimeDate").Value.ToString)
                    Else
                        .WriteOffReason = .WriteOffReasonId
                        .EngagementName = .EngagementId
                        .ProjectName = .ProjectId
                        .TaskName = .TaskId
                        .ResourceName = .ResourceId
                        .WorkgroupName = .WorkgroupId
                        .GlobalWorkGroupName = .GlobalWorkgroupId
                        .TimeDate = Today
                    End If
                End With
                GetTimeWriteOffs.Add(VInvWOTime.WriteOffTimeId, VInvWOTime)
                orsTemp.MoveNext()
            End While

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice's request-time write-offs as ApiInvWOSupport objects keyed by
    ''' WriteOffRequestTimeId. It follows the same validation and lookup pattern as the other
    ''' write-off readers, with -226 for a failed lookup. The fallback sets StartTime to today and
    ''' uses ids for names and the reason.
    ''' </summary>
    Public Function GetSupportWriteOffs(ByVal InvoiceId As String) As Hashtable
        Dim orsTemp As Recordset
        Dim orsTemp2 As Recordset
        GetSupportWriteOffs = New Hashtable
        Dim VInvWOSupport As ApiInvWOSupport

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                thisException.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Function
            End If

            'Validate ID
            If Len(InvoiceId) = 0 Or COMUtility.IsValidId(InvoiceId, True) = False Then
                thisException.SetError(-204, "", True, "")
                Exit Function
            End If

            Dim InvWOSupport As New WriteOffRequestTime
            ' The legacy WriteOffRequestTime reader takes only the invoice id.
            orsTemp = InvWOSupport.GetWriteOffRequestTime(mCPCon.ADOConnectionString, InvoiceId)
            If orsTemp Is Nothing Then
                thisException.SetError(-208, "", True, "")
                Exit Function
            End If

            While Not orsTemp.EOF
                VInvWOSupport = New ApiInvWOSupport
                With VInvWOSupport
                    .CustomerId = orsTemp.Fields("CustomerId").Value.ToString
                    .EngagementId = orsTemp.Fields("EngagementId").Value.ToString
                    .BillingOfficeId = orsTemp.Fields("BillingOfficeId").Value.ToString
                    .InvoiceId = orsTemp.Fields("InvoiceId").Value.ToString
                    .RequestId = orsTemp.Fields("RequestId").Value.ToString
                    .WriteOffRequestTimeId = orsTemp.Fields("WriteOffRequestTimeId").Value.ToString
                    .WriteOffAmount = CDec(orsTemp.Fields("AmountWrittenOff").Value.ToString)
                    .CreditNoteId = COMUtility.DBNull2Empty(orsTemp.Fields("CreditNoteId").Value.ToString, DbType.String).ToString
                    .ResourceId = COMUtility.DBNull2Empty(orsTemp.Fields("ResourceId").Value.ToString, DbType.String).ToString
                    .WriteOffReasonId = COMUtility.DBNull2Empty(orsTemp.Fields("Reasonid").Value.ToString, DbType.String).ToString
                    ' The rates are parsed from text with CDec, so a null rate throws and ends the
                    ' loop through the Catch.
                    .AppliedCostRate = CDec(orsTemp.Fields("AppliedCostRate").Value.ToString)
                    .AppliedRate = CDec(orsTemp.Fields("AppliedRate").Value.ToString)
                    .AppliedCostRate = CDec(orsTemp.Fields("AppliedCostRate").Value.ToString)
                    .RequestTimeId = orsTemp.Fields("RequestTimeId").Value.ToString

                    ' The RequestTime row is joined to its engagement, resource and request, and
                    ' the reason is cross-joined and filtered by id. Any missing row empties the
                    ' result.
                    orsTemp2 = oUtility.Execute(mCPCon.ADOConnectionString, "Select wr.Description, rt.StartTime, rq.RequestNum, E.Name as EName, R.Name As RName from WriteOFfReasons wr WITH (NOLOCK), RequestTime rt WITH (NOLOCK) Join Engagement e WITH (NOLOCK) on E.EngagementID = rt.EngagementID join resources r WITH (NOLOCK) on r.Resourceid = rt.resourceid join Request rq WITH (NOLOCK) on rq.Requestid = rt.Requestid where rt.requesttimeid = ? and wr.reasonid = ?", New Object() {"RequestTimeid", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("RequestTimeId").Value}, New Object() {"ReasonId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("Reasonid").Value})
                    If orsTemp2 Is Nothing Then
                        thisException.SetError(-226, "", True, "")
                        Exit Function
                    End If
                    If Not orsTemp2.EOF Then
                        .EngagementName = orsTemp2.Fields("Ename").Value.ToString
                        .ResourceName = orsTemp2.Fields("RName").Value.ToString
                        .StartTime = CDate(orsTemp2.Fields("StartTime").Value.ToString)
                        .RequestNumber = orsTemp2.Fields("RequestNum").Value.ToString
                        .WriteOffReason = orsTemp2.Fields("Description").Value.ToString
                    Else
                        .EngagementName = .EngagementId
                        .StartTime = Today
                        .RequestNumber = .RequestId
                        .ResourceName = .ResourceId
                        .WriteOffReason = .WriteOffReasonId
                    End If
                End With
                GetSupportWriteOffs.Add(VInvWOSupport.WriteOffRequestTimeId, VInvWOSupport)
                orsTemp.MoveNext()
            End While

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice's additional items as ApiInvAdditionalItem objects keyed by
    ''' AdditionalItemsId. The legacy reader needs the invoice date and the TaxOnRecordDate flag,
    ''' which are taken from GetInvoiceByID. ApplyTax1 and ApplyTax2 are read as numbers, and any
    ''' nonzero value becomes True. A per-row query fetches the engagement name, with -221 when it
    ''' returns Nothing.
    ''' </summary>
    Public Function GetAdditionalItems(ByVal InvoiceId As String) As Hashtable
        Dim orsTemp As Recordset
        Dim orsTemp2 As Recordset
        Dim VInvAdditionalItem As ApiInvAdditionalItem
        GetAdditionalItems = New Hashtable
        Dim invData As ApiInvoice
        Dim tempInvDate As DateTime
        Dim taxOnRecordDate As Boolean

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                thisException.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Function
            End If

            'Validate ID
            If Len(InvoiceId) = 0 Or COMUtility.IsValidId(InvoiceId, True) = False Then
                thisException.SetError(-204, "", True, "")
                Exit Function
            End If

            ' GetInvoiceByID returns a blank object rather than Nothing when it fails. A missing
            ' invoice therefore yields the default Date and False here, and its own error has
            ' already been copied into mCPEx.
            invData = Me.GetInvoiceByID(InvoiceId)
            If Not invData Is Nothing Then
                tempInvDate = invData.InvoiceDate

            Else
                thisException.SetError(-204, "", True, "")
                Exit Function
            End If

            invData = Me.GetInvoiceByID(InvoiceId)
            If Not invData Is Nothing Then
                taxOnRecordDate = invData.TaxOnRecordDate

            Else
                thisException.SetError(-204, "", True, "")
                Exit Function
            End If

            Dim InvAdditionalItems As New AdditionalItems
            ' The invoice date and TaxOnRecordDate are passed so that the reader can choose the
            ' tax basis for each item.
            orsTemp = InvAdditionalItems.GetAdditionalItems(mCPCon.ADOConnectionString, InvoiceId, tempInvDate, taxOnRecordDate)
            If orsTemp Is Nothing Then
                thisException.SetError(-208, "", True, "")
                Exit Function
            End If

            While Not orsTemp.EOF
                VInvAdditionalItem = New ApiInvAdditionalItem
                With VInvAdditionalItem
                    .InvoiceId = orsTemp.Fields("InvoiceId").Value.ToString
                    .CustomerId = orsTemp.Fields("CustomerId").Value.ToString
                    .EngagementId = orsTemp.Fields("EngagementId").Value.ToString
                    .BillingOfficeId = orsTemp.Fields("BillingOfficeId").Value.ToString
                    .AdditionalItemId = orsTemp.Fields("AdditionalItemsId").Value.ToString
                    .Amount = CDec(COMUtility.DBNull2Empty(orsTemp.Fields("Amount").Value, DbType.Decimal))
                    ' Example: a stored 1 gives True, 0 gives False, and 2 also gives True.
                    .ApplyTax1 = CBool(CDec(COMUtility.DBNull2Empty(orsTemp.Fields("ApplyTax1").Value, DbType.Decimal)))
                    .ApplyTax2 = CBool(CDec(COMUtility.DBNull2Empty(orsTemp.Fields("ApplyTax2").Value, DbType.Decimal)))
                    .Description = orsTemp.Fields("Description").Value.ToString

                    ' A single inner join to Engagement. When it finds no row, the engagement id
                    ' is shown as the name.
                    orsTemp2 = oUtility.Execute(mCPCon.ADOConnectionString, "Select E.Name as EName from AdditionalItems Ai WITH (NOLOCK) Join Engagement e WITH (NOLOCK) on E.EngagementID = ai.EngagementID where ai.AdditionalItemsId = ?", New Object() {"AdditionalItemsId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, orsTemp.Fields("AdditionalItemsId").Value})
                    If orsTemp2 Is Nothing Then
                        thisException.SetError(-221, "", True, "")
                        Exit Function
                    End If
                    If Not orsTemp2.EOF Then
                        .EngagementName = orsTemp2.Fields("Ename").Value
                    Else
                        .EngagementName = .EngagementId
                    End If
                End With
                GetAdditionalItems.Add(VInvAdditionalItem.AdditionalItemId, VInvAdditionalItem)
                orsTemp.MoveNext()
            End While

        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Records the invoice in APIBatches with BatchType 'Invoice', the server date and the current
    ''' user, which moves it from GetInvoices(Batched:=False) to GetInvoices(Batched:=True). Returns
    ''' 0 on success, -104 for an empty or rejected id, and -374 when a row with this id already
    ''' exists. The existence check does not filter on BatchType, so any batch row for the id
    ''' counts.
    ''' </summary>
    Public Function MarkInvoiceAsBatched(ByVal InvoiceId As String) As Integer
        Dim orsTemp As Recordset

        Dim thisMethod As New StackFrame
        Dim thisException As ApiException = mCPEx.Clone()
        MarkInvoiceAsBatched = 0
        Try
            mCPEx.SetSource(thisMethod)
            thisMethod = Nothing

            If mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                MarkInvoiceAsBatched = CPERR_CONNECTION_NOT_VALID
                thisException.SetError(MarkInvoiceAsBatched, "", True, "")
                Exit Function
            End If

            'Validate ID
            If Len(InvoiceId) = 0 Or COMUtility.IsValidId(InvoiceId, True) = False Then
                MarkInvoiceAsBatched = -104
                thisException.SetError(MarkInvoiceAsBatched, "", True, "")
                Exit Function
            End If

            'Check whether the invoice is already batched
            orsTemp = oUtility.Execute(mCPCon.ADOConnectionString, "Select ID from APIBatches WITH (NOLOCK) where ID = ?", "Id", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, InvoiceId)
            ' A Nothing result from the check is not treated as an error, and the insert still
            ' runs.
            If Not orsTemp Is Nothing Then
                If Not orsTemp.EOF Then
                    MarkInvoiceAsBatched = -374
                    thisException.SetError(MarkInvoiceAsBatched, "", True, "")
                    Exit Function
                End If
            End If

            ' The id, the literal batch type and the user id are bound as three parameters, and
            ' the server supplies BatchDate through Getdate(). If Execute throws, the Catch
            ' records the error and the return value remains 0.
            orsTemp = oUtility.Execute(mCPCon.ADOConnectionString, "INSERT APIBatches(Id, BatchType, BatchDate, BatchedBy) VALUES(?,?,Getdate(),?)", New Object() {"InvoiceID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtility.DBNull2Empty(InvoiceId, DbType.String).ToString}, New String() {"Invoice", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len("Invoice"), "Invoice"}, New Object() {"User", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, mCPCon.AlbezoUserId})

            MarkInvoiceAsBatched = 0
        Catch e As Exception
            thisException.CopyError(e, True)
        Finally
            mCPEx.CopyError(thisException, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Resets the header strings and dates, and creates this instance's own connection, SQL helper
    ''' and exception object. It runs from New, so every ApiInvoice, including those that GetInvoice
    ''' and GetInvoiceByID return, starts this way. Decimal and Boolean fields and the tax arrays
    ''' are not touched and keep their language defaults of 0, False and Nothing.
    ''' </summary>
    Protected Overrides Sub initial()
        msInvoiceId = ""
        msCustomerid = ""
        msBillingOfficeId = ""
        msEngagementId = ""
        msDescription = ""
        msStatus = ""
        mdaStatusChangeDate = Nothing
        msStatusChangeById = ""
        mdaInvoiceDate = Nothing
        msInvoiceCurrency = ""
        msInvoiceNumber = ""
        msExchangeApplied = ""
        msStatusChangeReason = ""

        mCPCon = New ApiConnection
        oUtility = New Albezo.LegacyInterface.Utility.Main
        mCPEx = New ApiException
    End Sub

    'This function translates the error code from invoice.dll
    'to API level error code
    Private Function TranslateError(ByVal sProcedure As String, ByVal iRet As Integer) As Integer

        ' Only code 1 from UpdateInvoiceStatus, and codes 1 and 2 from GetPaymentTotal, are
        ' remapped, to -204 and to -204 or -215. Every other code and every other procedure name
        ' passes through unchanged: for example, GetPaymentTotal with 2 gives -215, and with 5
        ' gives 5.
        Select Case sProcedure
            Case "UpdateInvoiceStatus"
                Select Case iRet
                    Case 1
                        TranslateError = -204
                    Case Else
                        TranslateError = iRet
                End Select

            Case "GetPaymentTotal"
                Select Case iRet
                    Case 1
                        TranslateError = -204
                    Case 2
                        TranslateError = -215
                    Case Else
                        TranslateError = iRet
                End Select

            Case Else
                TranslateError = iRet
        End Select
    End Function

End Class
