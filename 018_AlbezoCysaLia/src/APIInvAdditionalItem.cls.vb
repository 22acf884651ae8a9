''' <summary>
''' Holds one additional invoice item: its amount, two tax flags, a description, and the invoice,
''' customer, billing office and engagement it belongs to. Every member is a plain get/set property
''' with no validation or database access. Unlike the other classes here, it does not inherit
''' APIBase and has no initial method. A new object therefore keeps the .NET defaults: Nothing for
''' strings, 0 for Amount and False for both tax flags.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> <System.Runtime.InteropServices.Guid("E2747DD7-DD4E-4756-93D6-3777EB07F2DE")> _
Public Class ApiInvAdditionalItem
    ''' <summary>
    ''' Holds the same GUID as the COM Guid attribute on the class.
    ''' </summary>
    Friend Const ClassId As String = "E2747DD7-DD4E-4756-93D6-3777EB07F2DE"
    Private msInvoiceId As String
    Private msAdditionalItemId As String
    Private msInvoicedTimeId As String
    Private msCustomerid As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msEngagementName As String
    Private mdAmount As Decimal
    ''' <summary>
    ''' ApplyTax1 and ApplyTax2 are independent flags; nothing here reads them or works out a tax
    ''' amount.
    ''' </summary>
    Private mbApplyTax1 As Boolean
    Private mbApplyTax2 As Boolean
    Private msDescription As String

    ''' <summary>
    ''' COM creation needs this empty public constructor. AutoDual exposes the public properties
    ''' through a class interface laid out in member order, so reordering or inserting properties
    ''' changes that interface for early-bound COM clients.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property Description() As String
        Get
            Description = msDescription
        End Get
        Set(ByVal Value As String)
            msDescription = Value
        End Set
    End Property

    Public Property EngagementName() As String
        Get
            EngagementName = msEngagementName
        End Get
        Set(ByVal Value As String)
            msEngagementName = Value
        End Set
    End Property

    Public Property AdditionalItemId() As String
        Get
            AdditionalItemId = msAdditionalItemId
        End Get
        Set(ByVal Value As String)
            msAdditionalItemId = Value
        End Set

    End Property

    Public Property Amount() As Decimal
        Get
            Amount = mdAmount
        End Get
        Set(ByVal Value As Decimal)
            mdAmount = Value
        End Set
    End Property

    Public Property ApplyTax1() As Boolean
        Get
            ApplyTax1 = mbApplyTax1
        End Get
        Set(ByVal Value As Boolean)
            mbApplyTax1 = Value
        End Set

    End Property

    Public Property ApplyTax2() As Boolean
        Get
            ApplyTax2 = mbApplyTax2
        End Get
        Set(ByVal Value As Boolean)
            mbApplyTax2 = Value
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

    Public Property CustomerId() As String
        Get
            CustomerId = msCustomerid
        End Get
        Set(ByVal Value As String)
            msCustomerid = Value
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

    Public Property InvoiceId() As String
        Get
            InvoiceId = msInvoiceId
        End Get
        Set(ByVal Value As String)
            msInvoiceId = Value
        End Set
    End Property

End Class
