''' <summary>
''' Carries the data of one expense line for invoicing. It holds the ids of the invoice, credit
''' note, customer, billing office, engagement, project, resource, workgroups, category and expense
''' type, along with their display names, the expense date and the amounts. It inherits APIBase and
''' overrides initial, which New calls so every field starts in a known state. Every property is a
''' direct get/set pair with no checks. Any relation between ExpenseAmount, AppliedPercentage and
''' RecoverableTaxAmount must therefore be kept by the code that fills them.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> <System.Runtime.InteropServices.Guid("B3BB1124-69E9-4162-AB07-A91B350439F6")> _
Public Class ApiInvExpense
    Inherits APIBase
    ''' <summary>
    ''' Holds the same GUID as the COM Guid attribute on the class.
    ''' </summary>
    Friend Const ClassId As String = "B3BB1124-69E9-4162-AB07-A91B350439F6"
    Private msInvoiceId As String
    Private msCustomerid As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msExpenseId As String
    ''' <summary>
    ''' ExpenseId and InvoicedExpenseId are held side by side; nothing here ties one to the other.
    ''' </summary>
    Private msInvoicedExpenseId As String
    Private msCategoryId As String
    Private msExpenseTypeId As String
    Private msProjectId As String
    Private msResourceId As String
    Private msWorkgroupid As String
    ''' <summary>
    ''' WorkgroupId and GlobalWorkgroupId are kept apart, each with its own name field, and neither
    ''' is derived from the other.
    ''' </summary>
    Private msGlobalWorkgroupid As String
    ''' <summary>
    ''' The name fields repeat the text behind the matching ids for display; nothing here keeps them
    ''' in step with the ids.
    ''' </summary>
    Private msResourceName As String
    Private msEngagementName As String
    Private msProjectName As String
    Private msGlobalWorkgroupName As String
    Private msWorkgroupName As String
    ''' <summary>
    ''' Date is a value type, so this field is never Nothing. A fresh object reports the default
    ''' Date value until ExpenseDate is set.
    ''' </summary>
    Private mdExpenseDate As Date
    Private msCategoryName As String
    Private msExpenseTypeName As String
    ''' <summary>
    ''' CreditNoteId sits beside InvoiceId; both can be set at once, as the class checks neither.
    ''' </summary>
    Private msCreditNoteId As String
    Private mdAppliedRate As Decimal
    Private mdRecoverableTaxAmount As Decimal
    ''' <summary>
    ''' Decimal amounts start at 0 through initial, and the class does no rounding or currency
    ''' handling.
    ''' </summary>
    Private mdExpenseAmount As Decimal
    ''' <summary>
    ''' Stored exactly as given; no code here scales it, so the callers decide whether 10 means ten
    ''' percent or a tenth.
    ''' </summary>
    Private mdAppliedPercentage As Decimal

    ''' <summary>
    ''' The public properties form the AutoDual COM class interface in declaration order, so new
    ''' properties belong at the end to keep early-bound COM clients working.
    ''' </summary>
    Public Property InvoiceId() As String
        Get
            InvoiceId = msInvoiceId
        End Get
        Set(ByVal Value As String)
            msInvoiceId = Value
        End Set
    End Property
    Public Property CategoryId() As String
        Get
            CategoryId = msCategoryId
        End Get
        Set(ByVal Value As String)
            msCategoryId = Value
        End Set
    End Property
    Public Property CategoryName() As String
        Get
            CategoryName = msCategoryName
        End Get
        Set(ByVal Value As String)
            msCategoryName = Value
        End Set
    End Property
    Public Property ExpenseTypeId() As String
        Get
            ExpenseTypeId = msExpenseTypeId
        End Get
        Set(ByVal Value As String)
            msExpenseTypeId = Value
        End Set
    End Property
    Public Property ExpenseTypeName() As String
        Get
            ExpenseTypeName = msExpenseTypeName
        End Get
        Set(ByVal Value As String)
            msExpenseTypeName = Value
        End Set
    End Property
    Public Property ExpenseDate() As Date
        Get
            ExpenseDate = mdExpenseDate
        End Get
        Set(ByVal Value As Date)
            mdExpenseDate = Value
        End Set
    End Property
    Public Property ResourceName() As String
        Get
            ResourceName = msResourceName
        End Get
        Set(ByVal Value As String)
            msResourceName = Value
        End Set
    End Property
    Public Property ProjectName() As String
        Get
            ProjectName = msProjectName
        End Get
        Set(ByVal Value As String)
            msProjectName = Value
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
    Public Property GlobalWorkGroupName() As String
        Get
            GlobalWorkGroupName = msGlobalWorkgroupName
        End Get
        Set(ByVal Value As String)
            msGlobalWorkgroupName = Value
        End Set
    End Property
    Public Property WorkgroupName() As String
        Get
            WorkgroupName = msWorkgroupName
        End Get
        Set(ByVal Value As String)
            msWorkgroupName = Value
        End Set
    End Property
    Public Property ProjectId() As String
        Get
            ProjectId = msProjectId
        End Get
        Set(ByVal Value As String)
            msProjectId = Value
        End Set

    End Property


    Public Property ResourceId() As String
        Get
            ResourceId = msResourceId
        End Get
        Set(ByVal Value As String)
            msResourceId = Value
        End Set
    End Property

    Public Property WorkgroupId() As String
        Get
            WorkgroupId = msWorkgroupid
        End Get
        Set(ByVal Value As String)
            msWorkgroupid = Value
        End Set
    End Property

    Public Property GlobalWorkgroupId() As String
        Get
            GlobalWorkgroupId = msGlobalWorkgroupid
        End Get
        Set(ByVal Value As String)
            msGlobalWorkgroupid = Value
        End Set
    End Property

    Public Property ExpenseId() As String
        Get
            ExpenseId = msExpenseId
        End Get
        Set(ByVal Value As String)
            msExpenseId = Value
        End Set

    End Property
    Public Property InvoicedExpenseId() As String
        Get
            InvoicedExpenseId = msInvoicedExpenseId
        End Get
        Set(ByVal Value As String)
            msInvoicedExpenseId = Value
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

    Public Property RecoverableTaxAmount() As Decimal
        Get
            RecoverableTaxAmount = mdRecoverableTaxAmount
        End Get
        Set(ByVal Value As Decimal)
            mdRecoverableTaxAmount = Value
        End Set

    End Property
    Public Property AppliedPercentage() As Decimal
        Get
            AppliedPercentage = mdAppliedPercentage
        End Get
        Set(ByVal Value As Decimal)
            mdAppliedPercentage = Value
        End Set

    End Property
    Public Property ExpenseAmount() As Decimal
        Get
            ExpenseAmount = mdExpenseAmount
        End Get
        Set(ByVal Value As Decimal)
            mdExpenseAmount = Value
        End Set

    End Property

    '**********************************************************************
    'Purpose: re-initialize class properties 
    'Inputs:
    'Returns:
    '**********************************************************************
    Protected Overrides Sub initial()
        ' Strings are reset to empty rather than Nothing, so callers can test Length or compare
        ' them without null checks.
        msInvoiceId = ""
        msCustomerid = ""
        msBillingOfficeId = ""
        msEngagementId = ""
        msExpenseId = ""
        msInvoicedExpenseId = ""
        msCategoryId = ""
        msExpenseTypeId = ""
        msProjectId = ""
        msResourceId = ""
        msWorkgroupid = ""
        msGlobalWorkgroupid = ""
        msResourceName = ""
        msEngagementName = ""
        msProjectName = ""
        msGlobalWorkgroupName = ""
        msWorkgroupName = ""
        ' Assigning Nothing to a Date gives its default value, not a null reference.
        mdExpenseDate = Nothing
        msCategoryName = ""
        msExpenseTypeName = ""
        msCreditNoteId = ""
        ' Nothing on a Decimal field gives 0, so the rate, tax, expense and percentage values all
        ' start at zero.
        mdAppliedRate = Nothing
        mdRecoverableTaxAmount = Nothing
        mdExpenseAmount = Nothing
        mdAppliedPercentage = Nothing

    End Sub

    '**********************************************************************
    'Purpose: Initialize class properties
    'Inputs:
    'Returns: 
    '**********************************************************************
    Public Sub New()
        ' Runs initial before any property can be read; any later call to initial resets every
        ' field, names and amounts included.
        Call initial()
    End Sub


End Class
