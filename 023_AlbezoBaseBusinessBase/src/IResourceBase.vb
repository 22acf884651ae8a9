' Declares the contract for a resource record and its maintenance operations. Properties cover
' names, type and titles, login and license details, organization and effective dates, approvers
' and delegates, currency and language, time zone, and user-defined fields. The functions delete,
' check, look up, unassign and update resources, and read user-defined field data; they return
' Integer, Boolean, DataSet or String results depending on the call.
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
    ''' Name is read-only, unlike FirstName, MiddleName and LastName, so it cannot be assigned
    ''' through this interface.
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
    ''' Licensed is a Boolean and License is an Integer; the interface does not relate the two
    ''' values.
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
    Property HireDate() As Date
    Property TerminationDate() As Date
    Property CostCenter() As Identity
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

    ''' <summary>
    ''' Delete and Exists take an optional id and return Integer and Boolean respectively.
    ''' </summary>
    Function Delete(Optional ByVal sId As String = "") As Integer
    Function Exists(Optional ByVal sId As String = "") As Boolean
    Function GetAllNames() As DataSet
    Function GetByXML(ByVal sXML As String, Optional ByVal sResourceId As String = "") As String
    ''' <summary>
    ''' The name format argument has a default, so callers may pass only the name.
    ''' </summary>
    Function GetResourceIdsByName(ByVal sResourceName As String, Optional ByVal sNameFormat As String = "111") As DataSet
    Function GetResourcesByUserDefinedId(ByVal sUserDefinedId As String) As DataSet
    Function GetResTypes() As DataSet
    Function GetUDFCodeOptions(ByVal sCodeName As String, Optional ByVal sSearchString As String = "") As String
    ''' <summary>
    ''' The workgroup id is required; the return type defaults to CPUDFReturnType.ALL when omitted.
    ''' </summary>
    Function GetUDF(ByVal sWorkgroupId As String, Optional ByVal sActionResourceId As String = "", Optional ByVal sResourceId As String = "", Optional ByVal retOption As Albezo.Base.UIBase.CPUDFReturnType = Albezo.Base.UIBase.CPUDFReturnType.ALL) As String
    ''' <summary>
    ''' The effective date is optional and bCheckIfCanUnassign defaults to True, so a plain call
    ''' with only the resource id runs the check.
    ''' </summary>
    Function UnassignResource(ByVal sResourceId As String, Optional ByVal dEffectiveDate As Date = #1/1/1753#, Optional ByVal bCheckIfCanUnassign As Boolean = True) As Integer
    Function UpdateRolesAndFeatures(sResourceId As String, sRoles As String, sFeatures As String) As Integer
    ''' <summary>
    ''' Takes no arguments and returns an Integer.
    ''' </summary>
    Function Update() As Integer

End Interface
