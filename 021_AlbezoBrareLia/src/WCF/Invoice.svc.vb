' Publishes invoice and payment operations over WCF by handing each call to one
' Albezo.BrareLia.Invoice field. One group reads an invoice, by number or by id, along with its
' detail arrays: payments, additional items, invoiced time, expenses, fixed fees, products,
' support time and the matching write-offs. Another group marks invoices as batched, checks or
' totals payments, and adds a payment either as an ApiInvPaymentInfo or as separate fields. Every
' result comes back in the typed WS* wrapper that the inner object builds.
Imports System.ServiceModel
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase

Namespace WCF
''' <summary>
''' WCF endpoint for invoices and payments. Operations forward unchanged to one
''' Albezo.BrareLia.Invoice, so checks and the errors in the WS* results come from that
''' object.
''' </summary>
Public Class Invoice
    Implements IInvoice

    ''' <summary>
    ''' ReadOnly and created with the service instance, so all calls on that instance share one
    ''' inner Invoice object and any state it holds.
    ''' </summary>
    Private ReadOnly _invoice As New Albezo.BrareLia.Invoice

    ''' <summary>
    ''' iStatus is an Integer code and the two ids are strings. All four filters go through
    ''' unchanged, so the inner GetInvoices decides what an empty id or a given status value
    ''' selects.
    ''' </summary>
    Public Function GetInvoices(bBatched As Boolean, iStatus As Integer, sCustomerId As String, sEngagementId As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IInvoice.GetInvoices
        Return _invoice.GetInvoices(bBatched, iStatus, sCustomerId, sEngagementId)
    End Function
    ''' <summary>
    ''' Looks up by invoice number, whereas GetInvoiceById below looks up by id; both return the
    ''' same WSInvoice type.
    ''' </summary>
    Public Function GetInvoice(sInvoiceNumber As String) As Albezo.BrareLia.Invoice.WSInvoice Implements Albezo.BrareLia.WCF.IInvoice.GetInvoice
        Return _invoice.GetInvoice(sInvoiceNumber)
    End Function
    Public Function GetInvoiceById(sInvoiceId As String) As Albezo.BrareLia.Invoice.WSInvoice Implements Albezo.BrareLia.WCF.IInvoice.GetInvoiceById
        Return _invoice.GetInvoiceById(sInvoiceId)
    End Function
    ''' <summary>
    ''' Every call from here through GetTimeWriteOffs takes only the invoice id and returns its own
    ''' typed array wrapper. A full view of an invoice therefore needs one call for each kind of
    ''' detail.
    ''' </summary>
    Public Function GetPaymentInfo(sInvoiceId As String) As Albezo.BrareLia.Invoice.WSPaymentsInfoArray Implements Albezo.BrareLia.WCF.IInvoice.GetPaymentInfo
        Return _invoice.GetPaymentInfo(sInvoiceId)
    End Function
    Public Function GetAdditionalItems(sInvoiceId As String) As Albezo.BrareLia.Invoice.WSAdditionalItemArray Implements Albezo.BrareLia.WCF.IInvoice.GetAdditionalItems
        Return _invoice.GetAdditionalItems(sInvoiceId)
    End Function
    Public Function GetExpenseWriteOffs(sInvoiceId As String) As Albezo.BrareLia.Invoice.WSExpenseWriteOffArray Implements Albezo.BrareLia.WCF.IInvoice.GetExpenseWriteOffs
        Return _invoice.GetExpenseWriteOffs(sInvoiceId)
    End Function
    Public Function GetInvoicedExpenses(sInvoiceId As String) As Albezo.BrareLia.Invoice.WSInvoicedExpenseArray Implements Albezo.BrareLia.WCF.IInvoice.GetInvoicedExpenses
        Return _invoice.GetInvoicedExpenses(sInvoiceId)
    End Function
    Public Function GetInvoicedFixedFees(sInvoiceId As String) As Albezo.BrareLia.Invoice.WSInvoicedFixedFeeArray Implements Albezo.BrareLia.WCF.IInvoice.GetInvoicedFixedFees
        Return _invoice.GetInvoicedFixedFees(sInvoiceId)
    End Function
    Public Function GetInvoicedProduct(sInvoiceId As String) As Albezo.BrareLia.Invoice.WSInvoicedProductArray Implements Albezo.BrareLia.WCF.IInvoice.GetInvoicedProduct
        Return _invoice.GetInvoicedProduct(sInvoiceId)
    End Function
    Public Function GetInvoicedSupportTime(sInvoiceId As String) As Albezo.BrareLia.Invoice.WSInvoicedSupportTimeArray Implements Albezo.BrareLia.WCF.IInvoice.GetInvoicedSupportTime
        Return _invoice.GetInvoicedSupportTime(sInvoiceId)
    End Function
    Public Function GetInvoicedTime(sInvoiceId As String) As Albezo.BrareLia.Invoice.WSInvoicedTimeArray Implements Albezo.BrareLia.WCF.IInvoice.GetInvoicedTime
        Return _invoice.GetInvoicedTime(sInvoiceId)
    End Function
    Public Function GetProductWriteOffs(sInvoiceId As String) As Albezo.BrareLia.Invoice.WSProductWriteOffArray Implements Albezo.BrareLia.WCF.IInvoice.GetProductWriteOffs
        Return _invoice.GetProductWriteOffs(sInvoiceId)
    End Function
    Public Function GetSupportWriteOffs(sInvoiceId As String) As Albezo.BrareLia.Invoice.WSSupportTimeWriteOffArray Implements Albezo.BrareLia.WCF.IInvoice.GetSupportWriteOffs
        Return _invoice.GetSupportWriteOffs(sInvoiceId)
    End Function
    Public Function GetTimeWriteOffs(sInvoiceId As String) As Albezo.BrareLia.Invoice.WSTimeWriteOffArray Implements Albezo.BrareLia.WCF.IInvoice.GetTimeWriteOffs
        Return _invoice.GetTimeWriteOffs(sInvoiceId)
    End Function
    Public Function MarkInvoiceAsBatched(sInvoiceId As String) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IInvoice.MarkInvoiceAsBatched
        Return _invoice.MarkInvoiceAsBatched(sInvoiceId)
    End Function
    ''' <summary>
    ''' Returns a WSInt32 rather than an amount: the client supplies dInvoiceTotal and gets back the
    ''' inner result for that comparison. GetPaymentTotal, by contrast, returns a WSDecimal.
    ''' </summary>
    Public Function CheckPaymentTotal(sInvoiceId As String, dInvoiceTotal As Decimal) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IInvoice.CheckPaymentTotal
        Return _invoice.CheckPaymentTotal(sInvoiceId, dInvoiceTotal)
    End Function
    Public Function GetPaymentTotal(sInvoiceId As String) As Albezo.BrareLia.WSDecimal Implements Albezo.BrareLia.WCF.IInvoice.GetPaymentTotal
        Return _invoice.GetPaymentTotal(sInvoiceId)
    End Function
    ''' <summary>
    ''' sId is ByRef, so the id that the inner call writes is sent back to the client with the
    ''' result.
    ''' </summary>
    Public Function AddPaymentInfoByClass(ByRef sId As String, oPayment As ApiInvPaymentInfo) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IInvoice.AddPaymentInfoByClass
        Return _invoice.AddPaymentInfoByClass(sId, oPayment)
    End Function
    ''' <summary>
    ''' Uses the same ByRef sId as AddPaymentInfoByClass, but the payment arrives as ten separate
    ''' values. The exchange rate comes both as text (sPaymentExRate) and as a Decimal
    ''' (dPaymentExRate), and all values are passed on in their declared order.
    ''' </summary>
    Public Function AddPaymentInfo(ByRef sId As String, sInvoiceId As String, sCustomerId As String, sBillingOfficeId As String, sEngagementId As String, sPaymentCurrencyCode As String, dPaymentAmount As Decimal, dtaPaymentDate As Date, sPaymentExRate As String, dPaymentExRate As Decimal) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IInvoice.AddPaymentInfo
        Return _invoice.AddPaymentInfo(sId, sInvoiceId, sCustomerId, sBillingOfficeId, sEngagementId, sPaymentCurrencyCode, dPaymentAmount, dtaPaymentDate, sPaymentExRate, dPaymentExRate)
    End Function
    Public Function GetBillingOfficeById(sBillingOfficeId As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IInvoice.GetBillingOfficeById
        Return _invoice.GetBillingOfficeById(sBillingOfficeId)
    End Function
End Class
End Namespace
