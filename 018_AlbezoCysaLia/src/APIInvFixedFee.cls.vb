''' <summary>
''' Carries one fixed-fee line for invoicing: the invoice, credit note, customer, billing office and
''' engagement ids, the engagement name, and the fee's deliverable text, date and amount. It
''' inherits APIBase, and New calls the overridden initial. A new object therefore starts with empty
''' strings, the default Date and a zero amount. Every property is a plain get/set pair with no
''' checks.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> <System.Runtime.InteropServices.Guid("48A719DF-DA9D-4762-90F0-3F6783F331BB")> _
Public Class ApiInvFixedFee
    Inherits APIBase
    ''' <summary>
    ''' Holds the same GUID as the COM Guid attribute on the class.
    ''' </summary>
    Friend Const ClassId As String = "48A719DF-DA9D-4762-90F0-3F6783F331BB"
    Private msInvoiceId As String
    Private msFixedFeeId As String
    Private msCustomerid As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msEngagementName As String
    ''' <summary>
    ''' The property names spell out FixedFee while the fields use the FF prefix; FixedFeeDate,
    ''' FixedFeeDeliverable and FixedFeeAmount read and write these three fields.
    ''' </summary>
    Private mdFFDate As Date
    ''' <summary>
    ''' Kept beside InvoiceId with no check between them, so both can be set at once.
    ''' </summary>
    Private msCreditNoteId As String
    Private msFFDeliverable As String
    Private mdFFAmount As Decimal


    Public Property InvoiceId() As String
        Get
            InvoiceId = msInvoiceId
        End Get
        Set(ByVal Value As String)
            msInvoiceId = Value
        End Set

    End Property

    Public Property FixedFeeId() As String
        Get
            FixedFeeId = msFixedFeeId
        End Get
        Set(ByVal Value As String)
            msFixedFeeId = Value
        End Set

    End Property
    Public Property FixedFeeDeliverable() As String
        Get
            FixedFeeDeliverable = msFFDeliverable
        End Get
        Set(ByVal Value As String)
            msFFDeliverable = Value
        End Set
    End Property
    Public Property FixedFeeAmount() As Decimal
        Get
            FixedFeeAmount = mdFFAmount
        End Get
        Set(ByVal Value As Decimal)
            mdFFAmount = Value
        End Set
    End Property
    Public Property FixedFeeDate() As Date
        Get
            FixedFeeDate = mdFFDate
        End Get
        Set(ByVal Value As Date)
            mdFFDate = Value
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

    Public Property CreditNoteId() As String
        Get
            CreditNoteId = msCreditNoteId
        End Get
        Set(ByVal Value As String)
            msCreditNoteId = Value
        End Set
    End Property


    Public Sub New()
        ' Sets every field before any property is read; without this call the strings would start
        ' as Nothing.
        Call initial()
    End Sub

    Protected Overrides Sub initial()
        msInvoiceId = ""
        msFixedFeeId = ""
        msCustomerid = ""
        msBillingOfficeId = ""
        msEngagementId = ""
        msEngagementName = ""
        ' Nothing on the Date and Decimal fields gives their default values, the default Date and
        ' 0, not null references.
        mdFFDate = Nothing
        msCreditNoteId = ""
        msFFDeliverable = ""
        mdFFAmount = Nothing

    End Sub

End Class
