Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports System.ComponentModel
Imports Albezo.Licensing.UsageTracking

'PST045 Adding MailURL
'PST021 Adding Licence
Public Interface IResourceBase
    Inherits IBusinessPropertyBase

    Property ResourceId() As String
    ''' <summary>
    ''' Name is ReadOnly here, unlike FirstName, MiddleName and LastName, so code using this
    ''' contract cannot assign it.
    ''' </summary>
    ReadOnly Property Name() As String
    Property ResourceType() As String
    Property FirstName() As String
    Property MiddleName() As String
    Property LastName() As String
    Property Description() As String
    Property Title() As String
    Property UserDefinedResourceId() As String
    Property AlternateName() As String
    Property ExemptFromResRequest() As Boolean
    Property ManagePersonalPortal() As Boolean
    Property SQLUserId() As String
    Property NTUserId() As String
    Property Licensed() As Boolean
    ''' <summary>
    ''' Licensed is a Boolean and License an Integer, and the contract does not link them.
    ''' </summary>
    Property License() As Integer
    Property EmployeeType() As String
    Property Signature() As String
    Property WebPassword() As String
    Property AllowGaps() As Boolean
    Property MailURL() As String
    Property PrimaryFunction() As Identity
    Property PrimaryFuncEffectiveDate() As Date
    Property TitleEffectiveDate() As Date
    Property OrganizationalInfoEffectiveDate() As Date
    Property GlobalWorkgroup() As Identity
    Property Workgroup() As Identity
    Property ReportsTo() As Identity
    Property Language() As String
    Property BaseCurrency() As String
    Property IndustryExperience() As Integer
    ''' <summary>
    ''' HireDate and TerminationDate are non-nullable Dates, so an unset date reads as
    ''' Date.MinValue, not Nothing.
    ''' </summary>
    Property HireDate() As Date
    Property TerminationDate() As Date
    Property CostCenter() As Identity
    ''' <summary>
    ''' Time and expense approvers each pair with a delegate and a Delegated flag, all stored
    ''' independently.
    ''' </summary>
    Property TimeApprover() As Identity
    Property DelegateTimeApprover() As Identity
    Property TimeApprovalDelegated() As Boolean
    Property ExpenseApprover() As Identity
    Property DelegateExpenseApprover() As Identity
    Property ExpenseApprovalDelegated() As Boolean
    Property InOut() As Boolean
    Property InOutMsg() As String
    Property TimeZone() As Identity
    Property sxmlUDF() As String


End Interface
