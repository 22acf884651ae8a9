' Declares the full property and lookup contract for an engagement object. It builds on
' IBusinessPropertyBase and groups its members the way the source comments lay them out: general
' identity and contacts, amount and effort limits, contract, billing, approval, user-defined
' fields, access and location/code scope. Most references to other records are typed as Identity,
' while some similar values are plain strings or integers. The Get functions return an Integer, a
' DataSet, a String or a Boolean, so callers must handle each result shape separately.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports System.ComponentModel
Imports Albezo.Licensing.UsageTracking

''' <summary>
''' Any implementer must supply every member declared here, plus everything IBusinessPropertyBase
''' requires, because VB interfaces allow no partial implementation.
''' </summary>
Public Interface IEngagementBase
    Inherits IBusinessPropertyBase

    Property AdditionalContact() As Identity
    Property AlternateName() As String
    Property AssociatedEngagement() As Identity
    Property AssociatedWorkGroup() As Identity
    ''' <summary>
    ''' Date is the VB alias for System.DateTime, so this property has the same type as the contract
    ''' dates declared further down.
    ''' </summary>
    Property AuditEnabledDate() As Date
    Property BillingOffice() As Identity
    Property Customer() As Identity
    Property Description() As String
    Property EngagementId() As String
    Property EngagementManager() As Identity
    Property EngagementStatus() As String
    Property FederalAudit() As Boolean
    Property InternalContact() As Identity
    Property LineOfBusiness() As Identity
    Property MainContact() As Identity
    Property Name() As String
    Property Opportunity() As Identity
    Property Request() As Identity
    Property RequestTimeCapital() As Boolean
    Property SecondLevelApprover() As Identity
    Property SupportDesk() As Identity
    Property SupportDeskOverride() As Boolean
    Property Template() As Boolean
    ''' <summary>
    ''' Kept separate from EngagementId, and GetByUserDefinedId looks an engagement up by this value
    ''' rather than by that one.
    ''' </summary>
    Property UserDefinedEngagementId() As String
    Property UseTwoLevelApproval() As Boolean
    Property UseTwoLevelOnContractOverage() As Boolean
    Property UseTwoLevelOnWOffs() As Boolean
    Property WorkPerformedFor() As Identity

    Property UseBODailyConversion() As Boolean

    Property TaxOnSum() As Boolean

    Property GroupByProjectResourceAndRate() As Boolean

    'SOW Feature Start - Bug #4562
    Property AllItemsAmountLimit As Nullable(Of Decimal)
    ''' <summary>
    ''' Each limit in this block is followed by a Reject flag and a Warn flag, starting with
    ''' AllItemsAmountLimit just above, for eleven limit triples in all. Limits are Nullable(Of
    ''' Decimal), so a limit can hold no value, while its two Boolean flags always hold True or
    ''' False.
    ''' </summary>
    Property RejectAllItemsAmount As Boolean
    Property WarnAllItemsAmount As Boolean
    Property TimeAmountLimit As Nullable(Of Decimal)
    Property RejectTimeAmount As Boolean
    Property WarnTimeAmount As Boolean
    Property TimeEffortLimit As Nullable(Of Decimal)
    Property RejectTimeEffort As Boolean
    Property WarnTimeEffort As Boolean
    Property RequestTimeAmountLimit As Nullable(Of Decimal)
    Property RejectRequestTimeAmount As Boolean
    Property WarnRequestTimeAmount As Boolean
    Property RequestTimeEffortLimit As Nullable(Of Decimal)
    Property RejectRequestTimeEffort As Boolean
    Property WarnRequestTimeEffort As Boolean
    Property ProductAmountLimit As Nullable(Of Decimal)
    Property RejectProductAmount As Boolean
    Property WarnProductAmount As Boolean
    Property ProductQuantityLimit As Nullable(Of Decimal)
    Property RejectProductQuantity As Boolean
    Property WarnProductQuantity As Boolean
    Property ExpenseAmountLimit As Nullable(Of Decimal)
    Property RejectExpenseAmount As Boolean
    Property WarnExpenseAmount As Boolean
    Property ExpenseQuantityLimit As Nullable(Of Decimal)
    Property RejectExpenseQuantity As Boolean
    Property WarnExpenseQuantity As Boolean
    Property FixedFeeAmountLimit As Nullable(Of Decimal)
    Property RejectFixedFeeAmount As Boolean
    Property WarnFixedFeeAmount As Boolean
    Property AdditionalItemsAmountLimit As Nullable(Of Decimal)
    Property RejectAdditionalItemsAmount As Boolean
    Property WarnAdditionalItemsAmount As Boolean

    ''' <summary>
    ''' These five account references are typed as Identity, whereas ExpenseGLA in the approval
    ''' group is a plain String, so the two kinds cannot be assigned to each other directly.
    ''' </summary>
    Property TimeGLAId() As Identity
    Property RequestTimeGLAId() As Identity
    Property ExpenseGLAId() As Identity
    Property RequestProductGLAId() As Identity
    Property AdditionalItemsGLAId() As Identity
    'SOW Feature End


    Property InvoiceEmailTo() As String
    Property InvoiceEmailCc() As String
    Property InvoiceEmailSubject() As String
    Property InvoiceEmailComment() As String


    '**********************************************************
    ' This property contains the value of the change tracking
    ' history.
    '**********************************************************
    Property AuditDetail() As String


    '**********************************************************
    ' Defines the engagement's energy contract properties
    '**********************************************************
    Property ContractAmount() As Decimal
    ''' <summary>
    ''' DateTime, System.DateTime and Date all name the same type in VB, so the contract dates are
    ''' interchangeable with the other date properties.
    ''' </summary>
    Property ContractEndDate() As DateTime
    Property ContractNumber() As String
    Property ContractStartDate() As System.DateTime
    Property ContractType() As String


    '*********************************************************
    ' BILLING INFO TAB
    '*********************************************************
    Property AllowProjectOverride() As Boolean
    Property AllowPrjMgrBillCont() As Boolean
    Property Billable() As Boolean
    ''' <summary>
    ''' BillingAddress is an Integer, while RemitToAddress below is an Identity, so the two address
    ''' references take different kinds of value.
    ''' </summary>
    Property BillingAddress() As Integer
    Property BillingCurrency() As String
    Property BillingType() As String
    Property EnableBatchInvoice() As Boolean
    Property ExpenseBillingPercentage() As Decimal
    Property ExpenseBillingType() As String
    Property ForceFixedFeeSelection() As Boolean
    Property InvoiceComments() As String
    Property InvoiceFormat() As Identity
    Property InvoiceMaximum() As Boolean
    ''' <summary>
    ''' The interface does not link this amount to InvoiceMaximum; any check that ties the two
    ''' together has to live in the implementation.
    ''' </summary>
    Property MaximumAmount() As Decimal
    Property OtherBillingInformation() As String
    Property PaymentTerms() As String
    Property PreventTaxChanges() As Boolean
    Property RemitToAddress() As Identity
    Property RemoveAllFixedFee() As Boolean
    Property RemoveAllProduct() As Boolean
    Property SplitBilling() As Boolean
    Property SplitChangeDate() As Date
    Property TaxOnRecordDate() As Boolean
    Property OverrideTaskRestriction() As Boolean


    '*********************************************************
    ' APPROVAL TAB
    '*********************************************************
    Property AltExpenseApprover() As Identity
    ''' <summary>
    ''' Time and expense approval each declare an approver, a delegate and a delegated flag, plus
    ''' alternate versions, and the flag names differ in form (AltExpenseApprovalDelegated versus
    ''' AltTimeApproverDelegated), so implementers must match each name exactly.
    ''' </summary>
    Property AltExpenseApprovalDelegated() As Boolean
    Property AltTimeApprover() As Identity
    Property AltTimeApproverDelegated() As Boolean
    Property DelegateAltExpenseApprover() As Identity
    Property DelegateAltTimeApprover() As Identity
    Property DelegateExpenseApprover() As Identity
    Property DelegateTimeApprover() As Identity
    Property EnableProjectTimeApproval() As Boolean
    Property ExpenseApprover() As Identity
    Property ExpenseApprovalDelegated() As Boolean
    Property ExpenseGLA() As String
    Property TimeApprover() As Identity
    Property TimeApprovalDelegated() As Boolean


    '*********************************************************
    ' USER DEFINED FIELD TAB
    '*********************************************************
    Property sxmlUDF() As String


    Property AllowEditToAll() As Boolean
    Property AvailableToAll() As Boolean
    ''' <summary>
    ''' Edit and view access are arrays of Identity, so a caller gets the whole list at once and may
    ''' receive an empty array.
    ''' </summary>
    Property ResourcesAllowedEdit() As Identity()
    Property ResourcesAllowedView() As Identity()
    ''' <summary>
    ''' These two flags repeat names declared on IEngWorkLocationBase and IEngWorkCodeBase, but
    ''' nothing in the type system keeps the values in step.
    ''' </summary>
    Property AllLocations() As Boolean
    Property AllWorkCodes() As Boolean
    Property BillToWorkLocationGroup() As Identity
    Property BillToWorkLocation() As Identity

    ''' <summary>
    ''' The id is optional, so GetById can be called with no argument; it returns an Integer, not
    ''' the loaded data.
    ''' </summary>
    Function GetById(Optional ByVal sId As String = "") As Integer
    Function GetByName(ByVal sName As String) As DataSet
    Function GetByUserDefinedId(ByVal sUserDefinedEngagementId As String) As Integer
    ''' <summary>
    ''' Both arguments are optional and the result is a String, unlike the DataSet lookups that
    ''' follow.
    ''' </summary>
    Function GetByXML(Optional ByVal sXML As String = "", Optional ByVal sEngagementId As String = "") As String
    Function GetCustomerById(ByVal sId As String) As DataSet
    Function GetCustomers() As DataSet
    ''' <summary>
    ''' The engagement id is required, while the resource id may be left out to widen the lookup.
    ''' </summary>
    Function GetPreferredResources(ByVal sEngagementId As String, Optional ByVal sResourceId As String = "") As DataSet
    Function GetResourcesWithEngAccess() As DataSet
    Function GetWorkDefaults(ByVal sId As String) As DataSet
    ''' <summary>
    ''' Returns only a Boolean for the given id, so callers cannot get the matching invoice data
    ''' through this member.
    ''' </summary>
    Function HasP2AInvoice(ByVal sId As String) As Boolean

End Interface
