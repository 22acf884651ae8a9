Imports System.Runtime.InteropServices

''' <summary>
''' The Guid here repeats the ClassId constant below, so the two must change together. AutoDual
''' makes the runtime build a dual COM interface from the public members, so adding, removing or
''' reordering properties changes the interface that early-bound clients were compiled against.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual),Guid("60787BEE-83DE-41cd-9039-8942FF119157")> _
 Public Class ApiInvWOTime
    Inherits APIBase

#Region " COM GUIDs "
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Friend Const ClassId As String = "60787BEE-83DE-41cd-9039-8942FF119157"
#End Region


#Region " Properties "
    ''' <summary>
    ''' Each string field is Nothing, not an empty string, until its property is set, so reading an
    ''' unset id or name returns Nothing.
    ''' </summary>
    Private msInvoiceId As String

    Private msCustomerid As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msEngagementName As String
    Private msTimeId As String
    Private msProjectId As String
    Private msTaskId As String
    Private msWriteOffTimeId As String
    Private msProjectName As String
    Private msTaskName As String
    Private msResourceId As String
    Private msResourceName As String
    Private msWriteOffReason As String
    Private msCreditNoteId As String
    ''' <summary>
    ''' The three Decimal fields default to 0, so an unset amount or rate cannot be told apart from
    ''' one explicitly set to zero. Negative values are stored as given.
    ''' </summary>
    Private mdWriteOffAmount As Decimal
    Private mdAppliedRate As Decimal
    Private mdAppliedCostRate As Decimal
    Private msWriteOffReasonId As String
    Private msWorkgroupid As String
    Private msGlobalWorkgroupid As String
    Private msWorkgroupName As String
    Private msGlobalWorkgroupName As String
    ''' <summary>
    ''' Unlike the Decimal fields that share its prefix, this holds a Date. Until it is set, it
    ''' holds the type's default of midnight on 1 January 0001.
    ''' </summary>
    Private mdTimeDate As Date

    ''' <summary>
    ''' The Invoice Id
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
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


    Public Property EngagementName() As String
        Get
            Return msEngagementName
        End Get
        Set(ByVal Value As String)
            msEngagementName = Value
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

    Public Property TimeId() As String
        Get
            Return msTimeId
        End Get
        Set(ByVal Value As String)
            msTimeId = Value
        End Set
    End Property

    ''' <summary>
    ''' This id is kept separate from TimeId, and the class never links or compares the two.
    ''' </summary>
    Public Property WriteOffTimeId() As String
        Get
            Return msWriteOffTimeId
        End Get
        Set(ByVal Value As String)
            msWriteOffTimeId = Value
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

    Public Property TaskId() As String
        Get
            Return msTaskId
        End Get
        Set(ByVal Value As String)
            msTaskId = Value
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
    Public Property TaskName() As String
        Get
            Return msTaskName
        End Get
        Set(ByVal Value As String)
            msTaskName = Value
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
    ''' The amount is stored independently of AppliedRate and AppliedCostRate. Nothing here computes
    ''' one from the others, so callers must keep them consistent themselves.
    ''' </summary>
    Public Property WriteOffAmount() As Decimal
        Get
            Return mdWriteOffAmount
        End Get
        Set(ByVal Value As Decimal)
            mdWriteOffAmount = Value
        End Set
    End Property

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
    ''' The workgroup and global workgroup ids and names are four separate fields. Setting an id
    ''' does not look up or update the matching name.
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

    ''' <summary>
    ''' A Date has no Nothing state in VB, so assigning Nothing here stores the default date rather
    ''' than clearing the value.
    ''' </summary>
    Public Property TimeDate() As Date
        Get
            Return mdTimeDate
        End Get
        Set(ByVal Value As Date)
            mdTimeDate = Value
        End Set
    End Property
#End Region


End Class
