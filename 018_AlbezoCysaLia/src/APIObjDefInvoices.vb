' Defines COM-visible data carriers for invoice detail records: a payment, invoiced products,
' support time and time entries, and written-off expenses, products and support time. Each class
' inherits APIBase, carries a fixed Guid with an AutoDual class interface, and repeats that Guid
' in a Friend ClassId constant. State lives only in private fields behind pass-through properties
' that neither validate nor convert, so a caller fills an object one property at a time and reads
' the values back unchanged. Four classes override initial and call it from their constructor
' after MyBase.New, turning strings into empty strings and numbers into zero. The other three
' leave their fields at the runtime defaults, Nothing for strings.
#Region " ApiInvPaymentInfo "
''' <summary>
''' AutoDual makes the runtime generate a class interface that exposes the public properties to COM
''' clients both through IDispatch and through an early-bound vtable whose slot order follows the
''' member declaration order. Inserting, removing or reordering members therefore shifts the slots
''' that early-bound clients see, and changing the Guid changes the identity the class is registered
''' under.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("E9FAFBC1-A73E-4F9C-A956-EE816921E8E0")> _
Public Class ApiInvPaymentInfo
    Inherits APIBase

    ''' <summary>
    ''' Holds the same text as the Guid attribute above, so edit both together or they will name
    ''' different identities; GUID parsing ignores hex case, so mixed-case literals elsewhere in the
    ''' file still name one value each.
    ''' </summary>
    Friend Const ClassId As String = "E9FAFBC1-A73E-4F9C-A956-EE816921E8E0"

    ''' <summary>
    ''' This class neither overrides initial nor declares a constructor, so its string fields start
    ''' as Nothing, its numbers at zero and its Date at Date.MinValue until a setter runs; the
    ''' classes further down that call initial start with empty strings instead.
    ''' </summary>
    Private msInvoiceId As String
    Private msCustomerid As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msPaymentInfoId As String
    Private msPaymentCurrencyCode As String
    ''' <summary>
    ''' Decimal keeps base-10 amounts exact, so a value such as 0.10 is stored without binary
    ''' rounding.
    ''' </summary>
    Private mdPaymentAmount As Decimal
    Private mdaPaymentDate As Date
    ''' <summary>
    ''' This string backs the property named PaymentExchangeRateID, and the Double below backs
    ''' PaymentExchangeRate; the two are separate fields and neither setter touches the other.
    ''' </summary>
    Private msPaymentExRate As String
    ''' <summary>
    ''' Held as Double while the payment amount is Decimal, so any arithmetic that combines them
    ''' needs a conversion; a rate such as 0.1 has no exact Double representation.
    ''' </summary>
    Private mdPaymentExRate As Double

    ''' <summary>
    ''' Like every property in this file, the getter returns the field and the setter stores the
    ''' argument as given, with no trimming, format check or null check, so Nothing or an empty
    ''' string passes straight through.
    ''' </summary>
    Public Property InvoiceId() As String
        Get
            Return msInvoiceId
        End Get
        Set(ByVal Value As String)
            msInvoiceId = Value
        End Set
    End Property

    ''' <summary>
    ''' Customer, billing office and engagement identifiers are plain strings here, and nothing
    ''' checks that they belong together or match the invoice.
    ''' </summary>
    Public Property CustomerId() As String
        Get
            Return msCustomerid
        End Get
        Set(ByVal Value As String)
            msCustomerid = Value
        End Set
    End Property

    Public Property BillingOfficeId() As String
        Get
            Return msBillingOfficeId
        End Get
        Set(ByVal Value As String)
            msBillingOfficeId = Value
        End Set
    End Property

    Public Property EngagementId() As String
        Get
            Return msEngagementId
        End Get
        Set(ByVal Value As String)
            msEngagementId = Value
        End Set
    End Property

    ''' <summary>
    ''' A separate identifier from InvoiceId; setting one never changes the other.
    ''' </summary>
    Public Property PaymentInfoId() As String
        Get
            Return msPaymentInfoId
        End Get
        Set(ByVal Value As String)
            msPaymentInfoId = Value
        End Set
    End Property

    ''' <summary>
    ''' The code is stored verbatim, with no case normalisation or length check, so "usd" and "USD"
    ''' stay different strings.
    ''' </summary>
    Public Property PaymentCurrencyCode() As String
        Get
            Return msPaymentCurrencyCode
        End Get
        Set(ByVal Value As String)
            msPaymentCurrencyCode = Value
        End Set
    End Property

    ''' <summary>
    ''' No sign or range check is applied, so zero or negative amounts are kept exactly as assigned.
    ''' </summary>
    Public Property PaymentAmount() As Decimal
        Get
            Return mdPaymentAmount
        End Get
        Set(ByVal Value As Decimal)
            mdPaymentAmount = Value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so an unset payment date reads back as Date.MinValue rather than
    ''' Nothing; a reader who needs "no date" must test for that value.
    ''' </summary>
    Public Property PaymentDate() As Date
        Get
            Return mdaPaymentDate
        End Get
        Set(ByVal Value As Date)
            mdaPaymentDate = Value
        End Set
    End Property

    ''' <summary>
    ''' The property name says ID but the backing field is msPaymentExRate. The string is returned
    ''' as stored and is not tied to PaymentExchangeRate, so the two can disagree.
    ''' </summary>
    Public Property PaymentExchangeRateID() As String
        Get
            Return msPaymentExRate
        End Get
        Set(ByVal Value As String)
            msPaymentExRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the numeric rate as a Double. Assigning it does not recompute PaymentAmount or any
    ''' converted total, because the class holds no derived values.
    ''' </summary>
    Public Property PaymentExchangeRate() As Double
        Get
            Return mdPaymentExRate
        End Get
        Set(ByVal Value As Double)
            mdPaymentExRate = Value
        End Set
    End Property

End Class
#End Region

#Region " ApiInvProduct "
''' <summary>
''' Same COM exposure rules as the payment class: the Guid and the member order define what
''' registered COM clients bind to.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("397C25B9-03D6-41b4-81B2-949F43A75A7A")> _
Public Class ApiInvProduct
    Inherits APIBase
    ''' <summary>
    ''' Mirrors the Guid attribute text, including its lower-case hex digits.
    ''' </summary>
    Friend Const ClassId As String = "397C25B9-03D6-41b4-81B2-949F43A75A7A"

    ''' <summary>
    ''' Every field declared here is reset by initial, so a new instance exposes empty strings, zero
    ''' and False instead of Nothing.
    ''' </summary>
    Private msInvoiceId As String
    Private msInvoicedProductId As String
    Private msCustomerid As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msCreditNoteId As String
    ''' <summary>
    ''' Despite the md prefix this is an Integer, so it holds only whole units up to
    ''' Integer.MaxValue. An implicit conversion from a fractional value rounds to even, so 2.5
    ''' becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Private mdQuantity As Integer
    ''' <summary>
    ''' Standard and invoiced costs are independent Decimals; nothing derives one from the other or
    ''' from the quantity.
    ''' </summary>
    Private mdStandardCost As Decimal
    Private mdInvoicedCost As Decimal
    ''' <summary>
    ''' The two tax flags are independent Booleans, so both can be True at once; the class holds no
    ''' tax rates or tax amounts.
    ''' </summary>
    Private mbApplyTax1 As Boolean
    Private mbApplyTax2 As Boolean
    Private msProductCategoryId As String
    Private msProductId As String
    Private msProductCategoryName As String
    Private msProductName As String
    ''' <summary>
    ''' Three product-related identifiers (engagement product, product and invoiced product) are
    ''' separate strings with no cross-check between them.
    ''' </summary>
    Private msEngagementProductId As String
    Private msRequestId As String
    Private msRequestNumber As String
    Private msEngagementName As String

    ''' <summary>
    ''' The invoice identifier is stored as given and starts as an empty string because of initial.
    ''' </summary>
    Public Property InvoiceId() As String
        Get
            Return msInvoiceId
        End Get
        Set(ByVal Value As String)
            msInvoiceId = Value
        End Set
    End Property

    ''' <summary>
    ''' The engagement name is kept alongside EngagementId but is not looked up from it, so the two
    ''' can be set inconsistently.
    ''' </summary>
    Public Property EngagementName() As String
        Get
            Return msEngagementName
        End Get
        Set(ByVal Value As String)
            msEngagementName = Value
        End Set
    End Property
    Public Property ProductId() As String
        Get
            Return msProductId
        End Get
        Set(ByVal Value As String)
            msProductId = Value
        End Set
    End Property

    ''' <summary>
    ''' Distinct from ProductId and InvoicedProductId; each of the three has its own field and
    ''' setter.
    ''' </summary>
    Public Property EngagementProductId() As String
        Get
            Return msEngagementProductId
        End Get
        Set(ByVal Value As String)
            msEngagementProductId = Value
        End Set
    End Property

    ''' <summary>
    ''' RequestId and RequestNumber are separate strings, so setting one leaves the other unchanged.
    ''' </summary>
    Public Property RequestId() As String
        Get
            Return msRequestId
        End Get
        Set(ByVal Value As String)
            msRequestId = Value
        End Set
    End Property

    Public Property RequestNumber() As String
        Get
            Return msRequestNumber
        End Get
        Set(ByVal Value As String)
            msRequestNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' The category identifier and the category name below are stored independently, with no lookup
    ''' between them.
    ''' </summary>
    Public Property ProductCategoryId() As String
        Get
            Return msProductCategoryId
        End Get
        Set(ByVal Value As String)
            msProductCategoryId = Value
        End Set
    End Property

    Public Property ProductCategoryName() As String
        Get
            Return msProductCategoryName
        End Get
        Set(ByVal Value As String)
            msProductCategoryName = Value
        End Set
    End Property

    Public Property ProductName() As String
        Get
            Return msProductName
        End Get
        Set(ByVal Value As String)
            msProductName = Value
        End Set
    End Property

    ''' <summary>
    ''' The invoiced-product identifier stays an empty string until it is assigned, because the
    ''' constructor runs initial.
    ''' </summary>
    Public Property InvoicedProductId() As String
        Get
            Return msInvoicedProductId
        End Get
        Set(ByVal Value As String)
            msInvoicedProductId = Value
        End Set
    End Property

    Public Property CustomerId() As String
        Get
            Return msCustomerid
        End Get
        Set(ByVal Value As String)
            msCustomerid = Value
        End Set
    End Property

    Public Property BillingOfficeId() As String
        Get
            Return msBillingOfficeId
        End Get
        Set(ByVal Value As String)
            msBillingOfficeId = Value
        End Set
    End Property

    Public Property EngagementId() As String
        Get
            Return msEngagementId
        End Get
        Set(ByVal Value As String)
            msEngagementId = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty string after construction, the same as every other identifier in this class.
    ''' </summary>
    Public Property CreditNoteId() As String
        Get
            Return msCreditNoteId
        End Get
        Set(ByVal Value As String)
            msCreditNoteId = Value
        End Set
    End Property

    ''' <summary>
    ''' The stored cost is not multiplied by Quantity. For example, with a Quantity of 3 and an
    ''' InvoicedCost of 10, no total of 30 is held anywhere in the object.
    ''' </summary>
    Public Property StandardCost() As Decimal
        Get
            Return mdStandardCost
        End Get
        Set(ByVal Value As Decimal)
            mdStandardCost = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepts zero and negative values, since the setter performs no range check.
    ''' </summary>
    Public Property Quantity() As Integer
        Get
            Return mdQuantity
        End Get
        Set(ByVal Value As Integer)
            mdQuantity = Value
        End Set
    End Property

    Public Property InvoicedCost() As Decimal
        Get
            Return mdInvoicedCost
        End Get
        Set(ByVal Value As Decimal)
            mdInvoicedCost = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False through initial; setting it records only the flag and calculates nothing.
    ''' </summary>
    Public Property ApplyTax1() As Boolean
        Get
            Return mbApplyTax1
        End Get
        Set(ByVal Value As Boolean)
            mbApplyTax1 = Value
        End Set
    End Property

    Public Property ApplyTax2() As Boolean
        Get
            Return mbApplyTax2
        End Get
        Set(ByVal Value As Boolean)
            mbApplyTax2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Overrides the APIBase hook and gives every field of this class a starting value. The zero
    ''' and False assignments restate the type defaults, while the string assignments change the
    ''' start state from Nothing to "". Calling it again on a used instance wipes every value.
    ''' </summary>
    Protected Overrides Sub initial()
        msInvoiceId = ""
        msInvoicedProductId = ""
        msCustomerid = ""
        msBillingOfficeId = ""
        msEngagementId = ""
        msCreditNoteId = ""
        mdQuantity = 0
        mdStandardCost = 0
        mdInvoicedCost = 0
        mbApplyTax1 = False
        mbApplyTax2 = False
        msProductCategoryId = ""
        msProductId = ""
        msProductCategoryName = ""
        msProductName = ""
        msEngagementProductId = ""
        msRequestId = ""
        msRequestNumber = ""
        msEngagementName = ""
    End Sub

    ''' <summary>
    ''' The base constructor runs first and initial runs second, so the defaults are in place before
    ''' the caller assigns anything. Without the initial call, every string property would return
    ''' Nothing on a new instance.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        initial()
    End Sub
End Class
#End Region

#Region " ApiInvSupportTime "
''' <summary>
''' Same COM exposure rules as the other classes: each has its own Guid, and its member order
''' defines the early-bound layout.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("64EA47DA-C233-4700-94AE-85A12DA2ED8A")> _
Public Class ApiInvSupportTime
    Inherits APIBase
    ''' <summary>
    ''' Mirrors the Guid attribute exactly; keep the two in step when either is edited.
    ''' </summary>
    Friend Const ClassId As String = "64EA47DA-C233-4700-94AE-85A12DA2ED8A"

    ''' <summary>
    ''' All fields are reset by initial, including the Date, which is set to its default value.
    ''' </summary>
    Private msInvoiceId As String
    Private msInvoicedRequestId As String
    Private msCustomerid As String
    Private msRequestId As String
    Private msRequestNumber As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msCreditNoteId As String
    ''' <summary>
    ''' The applied rate and the applied cost rate are separate Decimals, and neither is combined
    ''' with the hours fields inside this class.
    ''' </summary>
    Private mdAppliedRate As Decimal
    Private mdAppliedCostRate As Decimal
    Private msResourceId As String
    ''' <summary>
    ''' Decimal hours keep quarter and tenth fractions exact, so 1.25 or 0.1 hours are stored
    ''' without rounding.
    ''' </summary>
    Private mdRegularHours As Decimal
    Private mdOvertimeHours As Decimal
    Private msResourceName As String
    Private msEngagementName As String
    Private msRequestTimeId As String
    ''' <summary>
    ''' The start time is a Date value, so it always holds both a calendar date and a time of day.
    ''' </summary>
    Private mdStartTime As Date

    ''' <summary>
    ''' Identifies the request, separate from RequestTimeId and InvoicedRequestId; none of the three
    ''' is derived from another.
    ''' </summary>
    Public Property RequestId() As String
        Get
            Return msRequestId
        End Get
        Set(ByVal Value As String)
            msRequestId = Value
        End Set
    End Property

    Public Property RequestNumber() As String
        Get
            Return msRequestNumber
        End Get
        Set(ByVal Value As String)
            msRequestNumber = Value
        End Set
    End Property

    Public Property InvoiceId() As String
        Get
            Return msInvoiceId
        End Get
        Set(ByVal Value As String)
            msInvoiceId = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Date.MinValue until a value is assigned, because initial assigns Nothing to a value
    ''' type.
    ''' </summary>
    Public Property StartTime() As Date
        Get
            Return mdStartTime
        End Get
        Set(ByVal Value As Date)
            mdStartTime = Value
        End Set
    End Property

    ''' <summary>
    ''' The resource name is stored independently of ResourceId, with no lookup between them.
    ''' </summary>
    Public Property ResourceName() As String
        Get
            Return msResourceName
        End Get
        Set(ByVal Value As String)
            msResourceName = Value
        End Set
    End Property

    Public Property EngagementName() As String
        Get
            Return msEngagementName
        End Get
        Set(ByVal Value As String)
            msEngagementName = Value
        End Set
    End Property

    ''' <summary>
    ''' Regular and overtime hours are never summed or split here. For example, 6 regular and 2
    ''' overtime hours stay as two values, and no total of 8 is stored.
    ''' </summary>
    Public Property RegularHours() As Decimal
        Get
            Return mdRegularHours
        End Get
        Set(ByVal Value As Decimal)
            mdRegularHours = Value
        End Set
    End Property

    Public Property OvertimeHours() As Decimal
        Get
            Return mdOvertimeHours
        End Get
        Set(ByVal Value As Decimal)
            mdOvertimeHours = Value
        End Set
    End Property

    ''' <summary>
    ''' A separate identifier from RequestId; callers must keep the two consistent themselves.
    ''' </summary>
    Public Property RequestTimeId() As String
        Get
            Return msRequestTimeId
        End Get
        Set(ByVal Value As String)
            msRequestTimeId = Value
        End Set
    End Property

    Public Property ResourceId() As String
        Get
            Return msResourceId
        End Get
        Set(ByVal Value As String)
            msResourceId = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty string after construction and is stored as given.
    ''' </summary>
    Public Property InvoicedRequestId() As String
        Get
            Return msInvoicedRequestId
        End Get
        Set(ByVal Value As String)
            msInvoicedRequestId = Value
        End Set
    End Property

    Public Property CustomerId() As String
        Get
            Return msCustomerid
        End Get
        Set(ByVal Value As String)
            msCustomerid = Value
        End Set
    End Property

    Public Property BillingOfficeId() As String
        Get
            Return msBillingOfficeId
        End Get
        Set(ByVal Value As String)
            msBillingOfficeId = Value
        End Set
    End Property

    Public Property EngagementId() As String
        Get
            Return msEngagementId
        End Get
        Set(ByVal Value As String)
            msEngagementId = Value
        End Set
    End Property

    ''' <summary>
    ''' The credit note identifier is empty until assigned; an empty string and a real identifier
    ''' are the only states initial and the setter produce from string input.
    ''' </summary>
    Public Property CreditNoteId() As String
        Get
            Return msCreditNoteId
        End Get
        Set(ByVal Value As String)
            msCreditNoteId = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no sign check and no link to AppliedCostRate.
    ''' </summary>
    Public Property AppliedRate() As Decimal
        Get
            Return mdAppliedRate
        End Get
        Set(ByVal Value As Decimal)
            mdAppliedRate = Value
        End Set
    End Property

    Public Property AppliedCostRate() As Decimal
        Get
            Return mdAppliedCostRate
        End Get
        Set(ByVal Value As Decimal)
            mdAppliedCostRate = Value
        End Set
    End Property
    ''' <summary>
    ''' Same reset pattern as the product class. Assigning Nothing to the Date gives Date.MinValue,
    ''' not a null, so readers see a real but minimal date.
    ''' </summary>
    Protected Overrides Sub initial()
        msInvoiceId = ""
        msInvoicedRequestId = ""
        msCustomerid = ""
        msRequestId = ""
        msRequestNumber = ""
        msBillingOfficeId = ""
        msEngagementId = ""
        msCreditNoteId = ""
        mdAppliedRate = 0
        mdAppliedCostRate = 0
        msResourceId = ""
        mdRegularHours = 0
        mdOvertimeHours = 0
        msResourceName = ""
        msEngagementName = ""
        msRequestTimeId = ""
        mdStartTime = Nothing
    End Sub
    ''' <summary>
    ''' The base constructor runs before initial, so the reset values above are what a caller first
    ''' reads.
    ''' </summary>
    Public Sub New()
        MyBase.new()

        initial()
    End Sub
End Class
#End Region

#Region " ApiInvTime "
''' <summary>
''' Same COM rules: the Guid and member order fix the interface that COM clients bind to.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("4DA30983-9498-44ac-9BFD-E11C1E2E95FA")> _
Public Class ApiInvTime
    Inherits APIBase
    ''' <summary>
    ''' Mirrors the Guid attribute text for this class.
    ''' </summary>
    Friend Const ClassId As String = "4DA30983-9498-44ac-9BFD-E11C1E2E95FA"

    ''' <summary>
    ''' All fields are reset by initial. The identifiers come in id and name pairs (project, task,
    ''' workgroup, global workgroup), each stored separately.
    ''' </summary>
    Private msInvoiceId As String
    Private msInvoicedTimeId As String
    Private msCustomerid As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msTimeId As String
    Private msProjectId As String
    Private msResourceId As String
    ''' <summary>
    ''' The workgroup and global workgroup identifiers are independent strings, and neither is
    ''' inferred from the other.
    ''' </summary>
    Private msWorkgroupid As String
    Private msGlobalWorkgroupid As String
    Private msTaskId As String
    Private msCreditNoteId As String
    Private mdAppliedRate As Decimal
    Private mdAppliedCostRate As Decimal
    Private mdRegularHours As Decimal
    Private mdOvertimeHours As Decimal
    Private msResourceName As String
    Private msEngagementName As String
    Private msProjectName As String
    Private msTaskName As String
    Private msGlobalWorkgroupName As String
    Private msWorkgroupName As String
    ''' <summary>
    ''' The entry's date is kept as a Date, so an unset value is Date.MinValue.
    ''' </summary>
    Private mdTimeDate As Date

    Public Property InvoiceId() As String
        Get
            Return msInvoiceId
        End Get
        Set(ByVal Value As String)
            msInvoiceId = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored Date unchanged, so any time-of-day part assigned with it is
    ''' kept as well.
    ''' </summary>
    Public Property TimeDate() As Date
        Get
            Return mdTimeDate
        End Get
        Set(ByVal Value As Date)
            mdTimeDate = Value
        End Set
    End Property

    Public Property ResourceName() As String
        Get
            Return msResourceName
        End Get
        Set(ByVal Value As String)
            msResourceName = Value
        End Set
    End Property

    ''' <summary>
    ''' The project name is not looked up from ProjectId, so the two can be set to mismatching
    ''' values.
    ''' </summary>
    Public Property ProjectName() As String
        Get
            Return msProjectName
        End Get
        Set(ByVal Value As String)
            msProjectName = Value
        End Set
    End Property

    Public Property TaskName() As String
        Get
            Return msTaskName
        End Get
        Set(ByVal Value As String)
            msTaskName = Value
        End Set
    End Property

    Public Property EngagementName() As String
        Get
            Return msEngagementName
        End Get
        Set(ByVal Value As String)
            msEngagementName = Value
        End Set
    End Property

    ''' <summary>
    ''' The property spelling differs in case from GlobalWorkgroupId, which Visual Basic ignores
    ''' when resolving names.
    ''' </summary>
    Public Property GlobalWorkGroupName() As String
        Get
            Return msGlobalWorkgroupName
        End Get
        Set(ByVal Value As String)
            msGlobalWorkgroupName = Value
        End Set
    End Property

    Public Property WorkgroupName() As String
        Get
            Return msWorkgroupName
        End Get
        Set(ByVal Value As String)
            msWorkgroupName = Value
        End Set
    End Property

    Public Property ProjectId() As String
        Get
            Return msProjectId
        End Get
        Set(ByVal Value As String)
            msProjectId = Value
        End Set
    End Property

    ''' <summary>
    ''' Decimal hours, with no cap, sign check or link to OvertimeHours.
    ''' </summary>
    Public Property RegularHours() As Decimal
        Get
            Return mdRegularHours
        End Get
        Set(ByVal Value As Decimal)
            mdRegularHours = Value
        End Set
    End Property

    Public Property OvertimeHours() As Decimal
        Get
            Return mdOvertimeHours
        End Get
        Set(ByVal Value As Decimal)
            mdOvertimeHours = Value
        End Set
    End Property

    ''' <summary>
    ''' The task identifier sits beside TaskName, and each is stored independently.
    ''' </summary>
    Public Property TaskId() As String
        Get
            Return msTaskId
        End Get
        Set(ByVal Value As String)
            msTaskId = Value
        End Set
    End Property

    ''' <summary>
    ''' TimeId and InvoicedTimeId are two separate identifiers, and the setter of one leaves the
    ''' other untouched.
    ''' </summary>
    Public Property TimeId() As String
        Get
            Return msTimeId
        End Get
        Set(ByVal Value As String)
            msTimeId = Value
        End Set
    End Property

    Public Property ResourceId() As String
        Get
            Return msResourceId
        End Get
        Set(ByVal Value As String)
            msResourceId = Value
        End Set
    End Property

    Public Property WorkgroupId() As String
        Get
            Return msWorkgroupid
        End Get
        Set(ByVal Value As String)
            msWorkgroupid = Value
        End Set
    End Property

    Public Property GlobalWorkgroupId() As String
        Get
            Return msGlobalWorkgroupid
        End Get
        Set(ByVal Value As String)
            msGlobalWorkgroupid = Value
        End Set
    End Property

    Public Property InvoicedTimeId() As String
        Get
            Return msInvoicedTimeId
        End Get
        Set(ByVal Value As String)
            msInvoicedTimeId = Value
        End Set
    End Property

    Public Property CustomerId() As String
        Get
            Return msCustomerid
        End Get
        Set(ByVal Value As String)
            msCustomerid = Value
        End Set
    End Property

    Public Property BillingOfficeId() As String
        Get
            Return msBillingOfficeId
        End Get
        Set(ByVal Value As String)
            msBillingOfficeId = Value
        End Set
    End Property

    Public Property EngagementId() As String
        Get
            Return msEngagementId
        End Get
        Set(ByVal Value As String)
            msEngagementId = Value
        End Set
    End Property

    Public Property CreditNoteId() As String
        Get
            Return msCreditNoteId
        End Get
        Set(ByVal Value As String)
            msCreditNoteId = Value
        End Set
    End Property

    ''' <summary>
    ''' Rates are not applied to hours inside the class. For example, 7.5 hours at a rate of 100
    ''' leaves no stored amount of 750.
    ''' </summary>
    Public Property AppliedRate() As Decimal
        Get
            Return mdAppliedRate
        End Get
        Set(ByVal Value As Decimal)
            mdAppliedRate = Value
        End Set
    End Property

    Public Property AppliedCostRate() As Decimal
        Get
            Return mdAppliedCostRate
        End Get
        Set(ByVal Value As Decimal)
            mdAppliedCostRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field of this class to an empty string, zero or Date.MinValue. Running it on a
    ''' filled instance clears all values.
    ''' </summary>
    Protected Overrides Sub initial()
        msInvoiceId = ""
        msInvoicedTimeId = ""
        msCustomerid = ""
        msBillingOfficeId = ""
        msEngagementId = ""
        msTimeId = ""
        msProjectId = ""
        msResourceId = ""
        msWorkgroupid = ""
        msGlobalWorkgroupid = ""
        msTaskId = ""
        msCreditNoteId = ""
        mdAppliedRate = 0
        mdAppliedCostRate = 0
        mdRegularHours = 0
        mdOvertimeHours = 0
        msResourceName = ""
        msEngagementName = ""
        msProjectName = ""
        msTaskName = ""
        msGlobalWorkgroupName = ""
        msWorkgroupName = ""
        mdTimeDate = Nothing
    End Sub

    ''' <summary>
    ''' The base constructor runs first, then initial, so every string property starts as "" rather
    ''' than Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        initial()
    End Sub

End Class
#End Region


#Region "ApiInvWOExpenses"

''' <summary>
''' Same COM exposure rules as the other classes, with this class's own Guid.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("3A63CC6D-65D2-4e26-B114-1B552745940D")> _
Public Class ApiInvWOExpenses
    Inherits APIBase
    ''' <summary>
    ''' Mirrors the Guid attribute; keep the two identical.
    ''' </summary>
    Friend Const ClassId As String = "3A63CC6D-65D2-4e26-B114-1B552745940D"
    ''' <summary>
    ''' This class declares no constructor and no initial override, so its strings start as Nothing,
    ''' its Decimals at zero and its Date at Date.MinValue.
    ''' </summary>
    Private msInvoiceId As String
    Private msCustomerid As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msExpenseId As String
    Private msWriteOffExpenseId As String
    Private msProjectId As String
    Private msWriteOffReasonId As String
    Private msWriteOffReason As String
    Private msProjectName As String
    Private msInvoicedExpenseId As String
    Private msResourceId As String
    Private msResourceName As String
    Private msCreditNoteId As String
    Private mdRecoverableTaxAmount As Decimal
    ''' <summary>
    ''' The expense and write-off amounts are independent. Nothing checks that the write-off is no
    ''' larger than the expense, so 100 against 80, or the reverse, is kept as assigned.
    ''' </summary>
    Private mdExpenseAmount As Decimal
    Private mdWriteOffAmount As Decimal
    Private mdAppliedPercentage As Decimal
    Private msCategoryId As String
    Private msWorkgroupid As String
    Private msGlobalWorkgroupid As String
    Private msEngagementName As String
    Private msGlobalWorkgroupName As String
    Private msWorkgroupName As String
    Private mdExpenseDate As Date
    Private msCategoryName As String

    ''' <summary>
    ''' Returns Nothing until assigned, because no initial step sets an empty string here.
    ''' </summary>
    Public Property WorkgroupId() As String
        Get
            Return msWorkgroupid
        End Get
        Set(ByVal Value As String)
            msWorkgroupid = Value
        End Set
    End Property
    Public Property GlobalWorkgroupId() As String
        Get
            Return msGlobalWorkgroupid
        End Get
        Set(ByVal Value As String)
            msGlobalWorkgroupid = Value
        End Set
    End Property
    Public Property EngagementName() As String
        Get
            Return msEngagementName
        End Get
        Set(ByVal Value As String)
            msEngagementName = Value
        End Set
    End Property
    ''' <summary>
    ''' The name is stored independently of GlobalWorkgroupId and is never derived from it.
    ''' </summary>
    Public Property GlobalWorkGroupName() As String
        Get
            Return msGlobalWorkgroupName
        End Get
        Set(ByVal Value As String)
            msGlobalWorkgroupName = Value
        End Set
    End Property
    Public Property WorkgroupName() As String
        Get
            Return msWorkgroupName
        End Get
        Set(ByVal Value As String)
            msWorkgroupName = Value
        End Set
    End Property
    ''' <summary>
    ''' The category identifier and CategoryName are stored separately, with no lookup between them.
    ''' </summary>
    Public Property CategoryId() As String
        Get
            Return msCategoryId
        End Get
        Set(ByVal Value As String)
            msCategoryId = Value
        End Set
    End Property
    Public Property CategoryName() As String
        Get
            Return msCategoryName
        End Get
        Set(ByVal Value As String)
            msCategoryName = Value
        End Set
    End Property
    ''' <summary>
    ''' Date.MinValue until assigned, since the class never sets a starting date.
    ''' </summary>
    Public Property ExpenseDate() As Date
        Get
            Return mdExpenseDate
        End Get
        Set(ByVal Value As Date)
            mdExpenseDate = Value
        End Set
    End Property

    Public Property InvoiceId() As String
        Get
            Return msInvoiceId
        End Get
        Set(ByVal Value As String)
            msInvoiceId = Value
        End Set
    End Property

    Public Property CustomerId() As String
        Get
            Return msCustomerid
        End Get
        Set(ByVal Value As String)
            msCustomerid = Value
        End Set
    End Property

    Public Property BillingOfficeId() As String
        Get
            Return msBillingOfficeId
        End Get
        Set(ByVal Value As String)
            msBillingOfficeId = Value
        End Set
    End Property

    Public Property EngagementId() As String
        Get
            Return msEngagementId
        End Get
        Set(ByVal Value As String)
            msEngagementId = Value
        End Set
    End Property

    ''' <summary>
    ''' ExpenseId and WriteOffExpenseId are separate strings, and setting one does not fill the
    ''' other.
    ''' </summary>
    Public Property ExpenseId() As String
        Get
            Return msExpenseId
        End Get
        Set(ByVal Value As String)
            msExpenseId = Value
        End Set
    End Property

    Public Property WriteOffExpenseId() As String
        Get
            Return msWriteOffExpenseId
        End Get
        Set(ByVal Value As String)
            msWriteOffExpenseId = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing, like every string in this class, until the setter runs.
    ''' </summary>
    Public Property ProjectId() As String
        Get
            Return msProjectId
        End Get
        Set(ByVal Value As String)
            msProjectId = Value
        End Set
    End Property

    Public Property ProjectName() As String
        Get
            Return msProjectName
        End Get
        Set(ByVal Value As String)
            msProjectName = Value
        End Set
    End Property

    Public Property ResourceName() As String
        Get
            Return msResourceName
        End Get
        Set(ByVal Value As String)
            msResourceName = Value
        End Set
    End Property

    Public Property ResourceId() As String
        Get
            Return msResourceId
        End Get
        Set(ByVal Value As String)
            msResourceId = Value
        End Set
    End Property

    Public Property CreditNoteId() As String
        Get
            Return msCreditNoteId
        End Get
        Set(ByVal Value As String)
            msCreditNoteId = Value
        End Set
    End Property


    ''' <summary>
    ''' The reason text is independent of WriteOffReasonId, so the two can disagree.
    ''' </summary>
    Public Property WriteOffReason() As String
        Get
            Return msWriteOffReason
        End Get
        Set(ByVal Value As String)
            msWriteOffReason = Value
        End Set
    End Property

    Public Property WriteOffReasonId() As String
        Get
            Return msWriteOffReasonId
        End Get
        Set(ByVal Value As String)
            msWriteOffReasonId = Value
        End Set
    End Property

    ''' <summary>
    ''' The scale is not fixed by the code: 15 and 0.15 are both accepted and returned unchanged,
    ''' and the value is never applied to ExpenseAmount here.
    ''' </summary>
    Public Property AppliedPercentage() As Decimal
        Get
            Return mdAppliedPercentage
        End Get
        Set(ByVal Value As Decimal)
            mdAppliedPercentage = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as given, with no sign check and no relation to ExpenseAmount enforced.
    ''' </summary>
    Public Property RecoverableTaxAmount() As Decimal
        Get
            Return mdRecoverableTaxAmount
        End Get
        Set(ByVal Value As Decimal)
            mdRecoverableTaxAmount = Value
        End Set
    End Property


    Public Property ExpenseAmount() As Decimal
        Get
            Return mdExpenseAmount
        End Get
        Set(ByVal Value As Decimal)
            mdExpenseAmount = Value
        End Set
    End Property

    ''' <summary>
    ''' Returned exactly as assigned; zero is also the value a new instance reports, because Decimal
    ''' defaults to zero.
    ''' </summary>
    Public Property WriteOffAmount() As Decimal
        Get
            Return mdWriteOffAmount
        End Get
        Set(ByVal Value As Decimal)
            mdWriteOffAmount = Value
        End Set
    End Property

End Class
#End Region


#Region " ApiInvWOProduct "
''' <summary>
''' Same COM exposure rules as the other classes, with this class's own Guid.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("097EB0FE-BF15-4b6e-B243-D6A86BA52ACA")> _
Public Class ApiInvWOProduct
    Inherits APIBase
    ''' <summary>
    ''' Mirrors the Guid attribute text for this class.
    ''' </summary>
    Friend Const ClassId As String = "097EB0FE-BF15-4b6e-B243-D6A86BA52ACA"
    ''' <summary>
    ''' This class has no constructor and no initial override, so strings read back as Nothing until
    ''' they are assigned.
    ''' </summary>
    Private msInvoiceId As String
    Private msCustomerid As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msExpenseId As String
    ''' <summary>
    ''' The write-off product identifier is separate from ProductId and EngagementProductId.
    ''' </summary>
    Private msWriteOffProductId As String
    Private msWriteOffReasonId As String
    Private msWriteOffReason As String
    Private msRequestId As String
    Private msCreditNoteId As String
    Private mdRecoverableTaxAmount As Double
    Private mdExpenseAmount As Decimal
    Private mdWriteOffAmount As Decimal
    Private mdAppliedPercentage As Decimal
    Private msProductCategoryId As String
    Private msProductId As String
    Private msProductCategoryName As String
    Private msProductName As String
    Private msEngagementProductId As String
    Private msRequestNumber As String
    Private msEngagementName As String

    ''' <summary>
    ''' Returns Nothing on a new instance, unlike the matching property on the invoiced-product
    ''' class, which starts as "".
    ''' </summary>
    Public Property EngagementProductId() As String
        Get
            Return msEngagementProductId
        End Get
        Set(ByVal Value As String)
            msEngagementProductId = Value
        End Set
    End Property

    ''' <summary>
    ''' The request number and RequestId are separate strings, and neither is derived from the
    ''' other.
    ''' </summary>
    Public Property RequestNumber() As String
        Get
            Return msRequestNumber
        End Get
        Set(ByVal Value As String)
            msRequestNumber = Value
        End Set
    End Property

    Public Property EngagementName() As String
        Get
            Return msEngagementName
        End Get
        Set(ByVal Value As String)
            msEngagementName = Value
        End Set
    End Property

    ''' <summary>
    ''' The category identifier and ProductCategoryName are not linked, so they can be set
    ''' inconsistently.
    ''' </summary>
    Public Property ProductCategoryId() As String
        Get
            Return msProductCategoryId
        End Get
        Set(ByVal Value As String)
            msProductCategoryId = Value
        End Set
    End Property

    Public Property ProductId() As String
        Get
            Return msProductId
        End Get
        Set(ByVal Value As String)
            msProductId = Value
        End Set
    End Property

    Public Property ProductCategoryName() As String
        Get
            Return msProductCategoryName
        End Get
        Set(ByVal Value As String)
            msProductCategoryName = Value
        End Set
    End Property

    Public Property ProductName() As String
        Get
            Return msProductName
        End Get
        Set(ByVal Value As String)
            msProductName = Value
        End Set
    End Property

    Public Property InvoiceId() As String
        Get
            Return msInvoiceId
        End Get
        Set(ByVal Value As String)
            msInvoiceId = Value
        End Set
    End Property

    Public Property CustomerId() As String
        Get
            Return msCustomerid
        End Get
        Set(ByVal Value As String)
            msCustomerid = Value
        End Set
    End Property

    Public Property BillingOfficeId() As String
        Get
            Return msBillingOfficeId
        End Get
        Set(ByVal Value As String)
            msBillingOfficeId = Value
        End Set
    End Property

    Public Property EngagementId() As String
        Get
            Return msEngagementId
        End Get
        Set(ByVal Value As String)
            msEngagementId = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored verbatim, with no format or null check.
    ''' </summary>
    Public Property WriteOffProductId() As String
        Get
            Return msWriteOffProductId
        End Get
        Set(ByVal Value As String)
            msWriteOffProductId = Value
        End Set
    End Property

    Public Property RequestId() As String
        Get
            Return msRequestId
        End Get
        Set(ByVal Value As String)
            msRequestId = Value
        End Set
    End Property

    Public Property CreditNoteId() As String
        Get
            Return msCreditNoteId
        End Get
        Set(ByVal Value As String)
            msCreditNoteId = Value
        End Set
    End Property


    ''' <summary>
    ''' The reason text and WriteOffReasonId are stored independently of each other.
    ''' </summary>
    Public Property WriteOffReason() As String
        Get
            Return msWriteOffReason
        End Get
        Set(ByVal Value As String)
            msWriteOffReason = Value
        End Set
    End Property

    Public Property WriteOffReasonId() As String
        Get
            Return msWriteOffReasonId
        End Get
        Set(ByVal Value As String)
            msWriteOffReasonId = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no comparison to any product cost, so zero or negative write-offs pass
    ''' unchanged.
    ''' </summary>
    Public Property WriteOffAmount() As Decimal
        Get
            Return mdWriteOffAmount
        End Get
        Set(ByVal Value As Decimal)
            mdWriteOffAmount = Value
        End Set
    End Property

End Class
#End Region

#Region "ApiInvWOSupport"
''' <summary>
''' Same COM exposure rules as the other classes, with this class's own Guid.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("C58E7AD3-74A2-4c75-8422-CD01A6A280F6")> _
Public Class ApiInvWOSupport
    Inherits APIBase
    ''' <summary>
    ''' Mirrors the Guid attribute text for this class.
    ''' </summary>
    Friend Const ClassId As String = "C58E7AD3-74A2-4c75-8422-CD01A6A280F6"

    ''' <summary>
    ''' All fields here are reset by initial, which this class declares ahead of its properties.
    ''' </summary>
    Private msInvoiceId As String
    Private msCustomerid As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msRequestId As String
    ''' <summary>
    ''' WriteOffRequestTimeId and RequestTimeId are separate identifiers, and neither setter changes
    ''' the other.
    ''' </summary>
    Private msWriteOffRequestTimeId As String
    Private msResourceId As String
    Private msResourceName As String
    Private msWriteOffReasonId As String
    Private msWriteOffReason As String
    Private msCreditNoteId As String
    ''' <summary>
    ''' The write-off amount and both rates are independent Decimals, and nothing is derived from
    ''' the rates.
    ''' </summary>
    Private mdWriteOffAmount As Decimal
    Private mdAppliedRate As Decimal
    Private mdAppliedCostRate As Decimal
    Private msRequestNumber As String
    Private msEngagementName As String
    Private msRequestTimeId As String
    Private mdStartTime As Date

    ''' <summary>
    ''' Gives every field a starting value: empty strings, zero Decimals and Date.MinValue for the
    ''' start time. Calling it again clears a filled instance.
    ''' </summary>
    Protected Overrides Sub initial()
        msInvoiceId = ""
        msCustomerid = ""
        msBillingOfficeId = ""
        msEngagementId = ""
        msRequestId = ""
        msWriteOffRequestTimeId = ""
        msResourceId = ""
        msResourceName = ""
        msWriteOffReasonId = ""
        msWriteOffReason = ""
        msCreditNoteId = ""
        mdWriteOffAmount = 0
        mdAppliedRate = 0
        mdAppliedCostRate = 0
        msRequestNumber = ""
        msEngagementName = ""
        msRequestTimeId = ""
        mdStartTime = Nothing
    End Sub

    ''' <summary>
    ''' Runs the base constructor and then initial, so a new instance reports "" instead of Nothing
    ''' for every string.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        initial()
    End Sub


    ''' <summary>
    ''' An empty string after construction, and stored as given afterwards.
    ''' </summary>
    Public Property RequestTimeId() As String
        Get
            Return msRequestTimeId
        End Get
        Set(ByVal Value As String)
            msRequestTimeId = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads as Date.MinValue until assigned, because initial assigns Nothing to a value type.
    ''' </summary>
    Public Property StartTime() As Date
        Get
            Return mdStartTime
        End Get
        Set(ByVal Value As Date)
            mdStartTime = Value
        End Set
    End Property
    Public Property RequestNumber() As String
        Get
            Return msRequestNumber
        End Get
        Set(ByVal Value As String)
            msRequestNumber = Value
        End Set
    End Property

    Public Property EngagementName() As String
        Get
            Return msEngagementName
        End Get
        Set(ByVal Value As String)
            msEngagementName = Value
        End Set
    End Property

    Public Property InvoiceId() As String
        Get
            Return msInvoiceId
        End Get
        Set(ByVal Value As String)
            msInvoiceId = Value
        End Set
    End Property

    Public Property CustomerId() As String
        Get
            Return msCustomerid
        End Get
        Set(ByVal Value As String)
            msCustomerid = Value
        End Set
    End Property

    Public Property BillingOfficeId() As String
        Get
            Return msBillingOfficeId
        End Get
        Set(ByVal Value As String)
            msBillingOfficeId = Value
        End Set
    End Property

    Public Property EngagementId() As String
        Get
            Return msEngagementId
        End Get
        Set(ByVal Value As String)
            msEngagementId = Value
        End Set
    End Property

    Public Property RequestId() As String
        Get
            Return msRequestId
        End Get
        Set(ByVal Value As String)
            msRequestId = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored verbatim, without any check against RequestTimeId.
    ''' </summary>
    Public Property WriteOffRequestTimeId() As String
        Get
            Return msWriteOffRequestTimeId
        End Get
        Set(ByVal Value As String)
            msWriteOffRequestTimeId = Value
        End Set
    End Property

    Public Property ResourceName() As String
        Get
            Return msResourceName
        End Get
        Set(ByVal Value As String)
            msResourceName = Value
        End Set
    End Property

    Public Property ResourceId() As String
        Get
            Return msResourceId
        End Get
        Set(ByVal Value As String)
            msResourceId = Value
        End Set
    End Property

    Public Property CreditNoteId() As String
        Get
            Return msCreditNoteId
        End Get
        Set(ByVal Value As String)
            msCreditNoteId = Value
        End Set
    End Property

    ''' <summary>
    ''' Held separately from AppliedRate, and the class never compares the two.
    ''' </summary>
    Public Property AppliedCostRate() As Decimal
        Get
            Return mdAppliedCostRate
        End Get
        Set(ByVal Value As Decimal)
            mdAppliedCostRate = Value
        End Set
    End Property

    Public Property AppliedRate() As Decimal
        Get
            Return mdAppliedRate
        End Get
        Set(ByVal Value As Decimal)
            mdAppliedRate = Value
        End Set
    End Property
    ''' <summary>
    ''' This class has no hours fields, so an amount such as 1.5 hours at 120, giving 180, must
    ''' arrive already computed. The setter stores any Decimal, negative values included.
    ''' </summary>
    Public Property WriteOffAmount() As Decimal
        Get
            Return mdWriteOffAmount
        End Get
        Set(ByVal Value As Decimal)
            mdWriteOffAmount = Value
        End Set
    End Property

    ''' <summary>
    ''' The reason identifier is stored independently of the reason text below.
    ''' </summary>
    Public Property WriteOffReasonId() As String
        Get
            Return msWriteOffReasonId
        End Get
        Set(ByVal Value As String)
            msWriteOffReasonId = Value
        End Set
    End Property

    ''' <summary>
    ''' The reason text is empty after construction and otherwise returned exactly as assigned.
    ''' </summary>
    Public Property WriteOffReason() As String
        Get
            Return msWriteOffReason
        End Get
        Set(ByVal Value As String)
            msWriteOffReason = Value
        End Set
    End Property

End Class

#End Region
