' Exposes a resource record (first, middle and last names, job title, licensing, employment dates
' and links to approvers and groups) as a COM-visible API entity. Almost every value lives in the
' inherited mCPVars property bag, keyed by name. Each getter reads its key and substitutes a fixed
' default when the key is unset. Each setter writes the value with a DbType and, usually, a
' lowercase field name. A few setters do more than store: the name-part setters rebuild the
' read-only Name, and ResourceId pushes a valid id down to the Payroll and Address objects. The
' CreatedBy and UpdatedBy signatures are split into several bag entries on write and reassembled
' into a fresh Signature on each read.
#Region " Imports "
Imports System.Runtime.InteropServices

Imports Albezo.Base.BusinessBase
Imports Albezo.BusinessServices
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Crypto
#End Region

<ClassInterface(ClassInterfaceType.AutoDual), _
 Guid("0CA59A42-A6C2-4841-920B-859CDF7EA5F5")> _
 Partial Public Class ApiResource
    Inherits APIEntityBase
    Implements IResourceBase
    ''' <summary>
    ''' Carries the same identifier as the Guid attribute on the class, so the two must be changed
    ''' together.
    ''' </summary>
    Friend Const ClassId As String = "0CA59A42-A6C2-4841-920B-859CDF7EA5F5"

#Region " Consts "
    ''' <summary>
    ''' Each day is a distinct bit (a power of two), so any set of days fits in one Short. For
    ''' example, MONDAY Or WEDNESDAY Or FRIDAY = 2 + 8 + 32 = 42, a day belongs to a set when (set
    ''' And day) &lt;&gt; 0, and all seven days together give 127.
    ''' </summary>
    Private Const SUNDAY As Short = 1
    Private Const MONDAY As Short = 2
    Private Const TUESDAY As Short = 4
    Private Const WEDNESDAY As Short = 8
    Private Const THURSDAY As Short = 16
    Private Const FRIDAY As Short = 32
    Private Const SATURDAY As Short = 64
    ''' <summary>
    ''' Empty rates skeleton: a resourcerates element with no children, unlike _BASERATEXML below.
    ''' </summary>
    Private Const APIRESOURCERATESTEMPLATE As String = "<root><resourcerates></resourcerates></root>"
#End Region
#Region " Identity Members "
    Private _Action As CPObjectAction
#End Region
#Region " Properties "
#Region " Related Entities "
    ''' <summary>
    ''' Related address and payroll objects whose own ResourceId the ResourceId setter keeps in step
    ''' with this resource.
    ''' </summary>
    Private _Address As ApiResourceAddress
    Private _Payroll As ApiResourcePayroll
    ''' <summary>
    ''' Hashtable keys and values are untyped Object, so anything read from it must be cast by the
    ''' reader.
    ''' </summary>
    Private _ApiResourceRates As Hashtable
#End Region
#End Region
#Region " Common Vars "
    Private _ResourceRoles As List(Of String)
    Private _ResourceFeatures As List(Of String)
#End Region

#Region " Consts "

    Private Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"
    Private Const _NOCHANGEID As String = "{11111111-1111-1111-1111-111111111111}"
    Private Const _DEFTIMEZONE As String = "EST"
    ''' <summary>
    ''' Same skeleton as APIRESOURCERATESTEMPLATE but already holding one empty rate element.
    ''' </summary>
    Private Const _BASERATEXML As String = "<root><resourcerates><rate></rate></resourcerates></root>"
    Private Const _ExternalClient As Boolean = True

#End Region
#Region " Properties "

    Private aResCheckMessage As ArrayList

    Private _oMetaData As ApiMetadata
    Private _oResource As Albezo.BusinessServices.Resource.ResourceEntity

#End Region

#Region " Identity Properties "

    ''' <summary>
    ''' Rebuilt from four bag entries on every read, so the returned Signature is a new object and
    ''' editing it stores nothing; assign a Signature back through the setter instead. When
    ''' CreatedById is unset an empty Signature is returned; a missing name becomes String.Empty and
    ''' a missing CreatedOn becomes #1/1/1753#.
    ''' </summary>
    Public Property CreatedBy() As Signature Implements IBusinessBase.CreatedBy
        Get
            If mCPVars.HasValue("CreatedById") Then
                CreatedBy = New Signature(CStr(mCPVars.GetProperty("CreatedById")), _
                    CStr(IIf(mCPVars.GetProperty("CreatedByName") Is Nothing, String.Empty, mCPVars.GetProperty("CreatedByName"))), _
                    CStr(IIf(mCPVars.GetProperty("CreatedByAlternateName") Is Nothing, String.Empty, mCPVars.GetProperty("CreatedByAlternateName"))), _
                    CDate(IIf(mCPVars.GetProperty("CreatedOn") Is Nothing, #1/1/1753#, mCPVars.GetProperty("CreatedOn"))))
            Else
                CreatedBy = New Signature()
            End If
        End Get
        Set(ByVal value As Signature)
            ' A Nothing signature is ignored and the stored creator stays as it was. Only the id
            ' and date entries get a lowercase field name; the two name entries pass an empty one.
            If value IsNot Nothing Then
                mCPVars.SetProperty("CreatedById", DbType.Guid, value.ActionPerson.Id, "", "createdby", False)
                mCPVars.SetProperty("CreatedOn", DbType.Date, value.ActionDate, "", "createdon", False)
                mCPVars.SetProperty("CreatedByName", DbType.String, value.ActionPerson.Name, "", "", False)
                mCPVars.SetProperty("CreatedByAlternateName", DbType.String, value.ActionPerson.AlternateName, "", "", False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backed by the _Deleted field rather than by mCPVars like most properties here.
    ''' </summary>
    Public Property Deleted() As Boolean Implements IBusinessPropertyBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal value As Boolean)
            _Deleted = value
        End Set
    End Property

    Public ReadOnly Property Entity() As CPEntity Implements IBusinessBase.Entity
        Get
            Return _Entity
        End Get
    End Property

    Public ReadOnly Property mVersion() As String Implements IBusinessBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    ''' <summary>
    ''' Assembled the same way as CreatedBy, except that a missing UpdatedOn falls back to today's
    ''' date instead of #1/1/1753#.
    ''' </summary>
    Public Property UpdatedBy() As Signature Implements IBusinessBase.UpdatedBy
        Get
            If mCPVars.HasValue("UpdatedById") Then
                UpdatedBy = New Signature(CStr(mCPVars.GetProperty("UpdatedById")), _
                    CStr(IIf(mCPVars.GetProperty("UpdatedByName") Is Nothing, String.Empty, mCPVars.GetProperty("UpdatedByName"))), _
                    CStr(IIf(mCPVars.GetProperty("UpdatedByAlternateName") Is Nothing, String.Empty, mCPVars.GetProperty("UpdatedByAlternateName"))), _
                    CDate(IIf(mCPVars.GetProperty("UpdatedOn") Is Nothing, Now.Date, mCPVars.GetProperty("UpdatedOn"))))
            Else
                UpdatedBy = New Signature()
            End If
        End Get
        Set(ByVal value As Signature)
            If value IsNot Nothing Then
                ' The person id goes through COMUtility.Empty2DataTypeMini with ReturnNullIdString
                ' before it is stored, whereas the CreatedBy setter stores the id exactly as
                ' given.
                mCPVars.SetProperty("UpdatedById", DbType.Guid, COMUtility.Empty2DataTypeMini(value.ActionPerson.Id, DbType.Guid, COMUtility.CPEmptyGuidType.ReturnNullIdString), "", "updatedby", False)
                mCPVars.SetProperty("UpdatedByName", DbType.String, value.ActionPerson.Name, "", "", False)
                mCPVars.SetProperty("UpdatedByAlternateName", DbType.String, value.ActionPerson.AlternateName, "", "", False)
                ' A value that IsDate rejects is replaced with today's date. IIf evaluates both of
                ' its arguments before choosing, so Now.Date is computed on every call.
                mCPVars.SetProperty("UpdatedOn", DbType.Date, IIf(IsDate(value.ActionDate), value.ActionDate, Now.Date), "", "updatedon", False)
            End If
        End Set
    End Property

#End Region

#Region " Resource Properties "

    Public Property ResourceId() As String Implements IResourceBase.ResourceId
        Get
            ' Most getters below share this pattern: an unset key yields String.Empty or a fixed
            ' default. Because IIf evaluates both arguments, GetProperty runs twice per read.
            Return CStr(IIf(mCPVars.GetProperty("ResourceId") Is Nothing, String.Empty, mCPVars.GetProperty("ResourceId")))
        End Get
        Set(ByVal Value As String)
            Dim sId As String = Value
            ' Only a non-empty id that COMUtility.IsValidId accepts is copied to Payroll and
            ' Address. An empty or rejected id is still stored on the resource itself, so the
            ' resource and its related objects can then hold different ids.
            If sId <> String.Empty AndAlso COMUtility.IsValidId(sId, False) Then
                Payroll.ResourceId = sId
                Address.ResourceId = sId
            End If
            ' Stored as DbType.String with no field name, even though the value is an id.
            mCPVars.SetProperty("ResourceId", DbType.String, sId, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Read-only here; Name is written only as a side effect of the FirstName, MiddleName and
    ''' LastName setters.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IResourceBase.Name
        Get
            Return CStr(IIf(mCPVars.GetProperty("Name") Is Nothing, String.Empty, mCPVars.GetProperty("Name")))
        End Get
    End Property

    Public Property ResourceType() As String Implements IResourceBase.ResourceType
        Get
            ' An unset type reads as "E".
            Return CStr(IIf(mCPVars.GetProperty("ResourceType") Is Nothing, "E", mCPVars.GetProperty("ResourceType")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("ResourceType", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property FirstName() As String Implements IResourceBase.FirstName
        Get
            Return CStr(IIf(mCPVars.GetProperty("FirstName") Is Nothing, String.Empty, mCPVars.GetProperty("FirstName")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("FirstName", DbType.String, Value, "", "firstname", False)
            ' Rebuilds Name from the new first name plus the currently stored middle and last
            ' names, joined by single spaces. An empty part therefore leaves a doubled space:
            ' "Ann", an empty middle name and "Lee" give "Ann  Lee". Because each name setter
            ' reads the other two parts from the bag, setting the parts in any order ends with the
            ' same Name.
            mCPVars.SetProperty("Name", DbType.String, Value & " " & mCPVars("MiddleName").cpValue & " " & mCPVars("LastName").cpValue, "", "name", False)
        End Set
    End Property

    Public Property MiddleName() As String Implements IResourceBase.MiddleName
        Get
            Return CStr(IIf(mCPVars.GetProperty("MiddleName") Is Nothing, String.Empty, mCPVars.GetProperty("MiddleName")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("MiddleName", DbType.String, Value, "", "middlename", False)
            ' Same rebuild as in FirstName, with the new value in the middle position.
            mCPVars.SetProperty("Name", DbType.String, mCPVars("FirstName").cpValue + " " & Value & " " & mCPVars("LastName").cpValue, "", "name", False)
        End Set
    End Property

    Public Property LastName() As String Implements IResourceBase.LastName
        Get
            Return CStr(IIf(mCPVars.GetProperty("LastName") Is Nothing, String.Empty, mCPVars.GetProperty("LastName")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("LastName", DbType.String, Value, "", "lastname", False)
            ' Same rebuild as in FirstName, with the new value in the last position.
            mCPVars.SetProperty("Name", DbType.String, mCPVars("FirstName").cpValue + " " & mCPVars("MiddleName").cpValue & " " & Value, "", "name", False)
        End Set
    End Property

    Public Property Description() As String Implements IResourceBase.Description
        Get
            Return CStr(IIf(mCPVars.GetProperty("Description") Is Nothing, String.Empty, mCPVars.GetProperty("Description")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Description", DbType.String, Value, "", "description", False)
        End Set
    End Property

    Public Property Title() As String Implements IResourceBase.Title
        Get
            Return CStr(IIf(mCPVars.GetProperty("Title") Is Nothing, String.Empty, mCPVars.GetProperty("Title")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Title", DbType.String, Value, "", "title", False)
        End Set
    End Property

    Public Property TitleEffectiveDate() As DateTime Implements IResourceBase.TitleEffectiveDate
        Get
            ' Unlike HireDate and the other 1753-defaulted dates, an unset title effective date
            ' reads as today. Reads made on different days can therefore return different values.
            Return CDate(IIf(mCPVars.GetProperty("TitleEffectiveDate") Is Nothing, Now.Date, mCPVars.GetProperty("TitleEffectiveDate")))
        End Get
        Set(ByVal Value As DateTime)
            mCPVars.SetProperty("TitleEffectiveDate", DbType.Date, Value, "", "titleeffectivedate", False)
        End Set
    End Property

    Public Property UserDefinedResourceId() As String Implements IResourceBase.UserDefinedResourceId
        Get
            Return CStr(IIf(mCPVars.GetProperty("UserDefinedResourceId") Is Nothing, String.Empty, mCPVars.GetProperty("UserDefinedResourceId")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("UserDefinedResourceId", DbType.String, Value, "", "userdefinedresourceid", False)
        End Set
    End Property

    Public Property AlternateName() As String Implements IResourceBase.AlternateName
        Get
            Return CStr(IIf(mCPVars.GetProperty("AlternateName") Is Nothing, String.Empty, mCPVars.GetProperty("AlternateName")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("AlternateName", DbType.String, Value, "", "alternatename", False)
        End Set
    End Property

    Public Property SQLUserId() As String Implements IResourceBase.SQLUserId
        Get
            Return CStr(IIf(mCPVars.GetProperty("SQLUserId") Is Nothing, String.Empty, mCPVars.GetProperty("SQLUserId")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("SQLUserId", DbType.String, Value, "", "sqluserid", False)
        End Set
    End Property

    Public Property NTUserId() As String Implements IResourceBase.NTUserId
        Get
            Return CStr(IIf(mCPVars.GetProperty("NTUserId") Is Nothing, String.Empty, mCPVars.GetProperty("NTUserId")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("NTUserId", DbType.String, Value, "", "ntuserid", False)
        End Set
    End Property

    Public Property Licensed() As Boolean Implements IResourceBase.Licensed
        Get
            ' An unset Licensed flag reads as True, not False.
            Return CBool(IIf(mCPVars.GetProperty("Licensed") Is Nothing, True, mCPVars.GetProperty("Licensed")))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("Licensed", DbType.Boolean, Value, "", "licensed", False)
        End Set
    End Property

    Public Property License() As Integer Implements IResourceBase.License
        Get
            ' An unset license number reads as 0.
            Return CInt(IIf(mCPVars.GetProperty("License") Is Nothing, 0, mCPVars.GetProperty("License")))
        End Get
        Set(ByVal Value As Integer)
            mCPVars.SetProperty("License", DbType.Int32, Value, "", "license", False)
        End Set
    End Property

    Public Property EmployeeType() As String Implements IResourceBase.EmployeeType
        Get
            ' An unset employee type reads as "FT".
            Return CStr(IIf(mCPVars.GetProperty("EmployeeType") Is Nothing, "FT", mCPVars.GetProperty("EmployeeType")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("EmployeeType", DbType.String, Value, "", "employeetype", False)
        End Set
    End Property

    Public Property Signature() As String Implements IResourceBase.Signature
        Get
            Return CStr(IIf(mCPVars.GetProperty("Signature") Is Nothing, String.Empty, mCPVars.GetProperty("Signature")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Signature", DbType.String, Value, "", "signature", False)
        End Set
    End Property

    Public Property WebPassword() As String Implements IResourceBase.WebPassword
        Get
            Return CStr(IIf(mCPVars.GetProperty("WebPassword") Is Nothing, String.Empty, mCPVars.GetProperty("WebPassword")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("WebPassword", DbType.String, Value, "", "webpassword", False)
        End Set
    End Property

    Public Property AllowGaps() As Boolean Implements IResourceBase.AllowGaps
        Get
            ' An unset AllowGaps flag reads as True.
            Return CBool(IIf(mCPVars.GetProperty("AllowGaps") Is Nothing, True, mCPVars.GetProperty("AllowGaps")))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("AllowGaps", DbType.Boolean, Value, "", "allowgaps", False)
        End Set
    End Property

    Public Property MailURL() As String Implements IResourceBase.MailURL
        Get
            ' Returns the stored value without the String.Empty fallback that the other string
            ' getters apply.
            Return CStr(mCPVars.GetProperty("MailURL"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("MailURL", DbType.String, Value, "", "mailurl", False)
        End Set
    End Property

    Public Property PrimaryFunction() As Identity Implements IResourceBase.PrimaryFunction
        Get
            ' Identity-valued properties are stored through a SetProperty overload that takes no
            ' DbType, field name or flag. They are read back by a plain CType cast, with no
            ' default for an unset key.
            Return CType(mCPVars.GetProperty("PrimaryFunction"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("PrimaryFunction", value, "", "")
        End Set
    End Property

    Public Property PrimaryFuncEffectiveDate() As DateTime Implements IResourceBase.PrimaryFuncEffectiveDate
        Get
            ' An unset date here, as in HireDate and TerminationDate, reads as #1/1/1753#.
            Return CDate(IIf(mCPVars.GetProperty("PrimaryFuncEffectiveDate") Is Nothing, #1/1/1753#, mCPVars.GetProperty("PrimaryFuncEffectiveDate")))
        End Get
        Set(ByVal Value As DateTime)
            mCPVars.SetProperty("PrimaryFuncEffectiveDate", DbType.Date, Value, "", "primaryfunceffectivedate", False)
        End Set
    End Property

    Public Property GlobalWorkgroup() As Identity Implements IResourceBase.GlobalWorkgroup
        Get
            Return CType(mCPVars.GetProperty("GlobalWorkgroup"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("GlobalWorkgroup", value, "", "")
        End Set
    End Property

    Public Property Workgroup() As Identity Implements IResourceBase.Workgroup
        Get
            Return CType(mCPVars.GetProperty("Workgroup"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("Workgroup", value, "", "")
        End Set
    End Property

    Public Property ReportsTo() As Identity Implements IResourceBase.ReportsTo
        Get
            Return CType(mCPVars.GetProperty("ReportsTo"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("ReportsTo", value, "", "")
        End Set
    End Property

    Public Property OrganizationalInfoEffectiveDate() As DateTime Implements IResourceBase.OrganizationalInfoEffectiveDate
        Get
            ' Returns today's date when the stored value equals DateTime.MinValue, instead of
            ' testing for an unset key as the other date getters do.
            Return CDate(IIf(DateTime.MinValue = mCPVars.GetProperty("OrganizationalInfoEffectiveDate"), Today, mCPVars.GetProperty("OrganizationalInfoEffectiveDate")))
        End Get
        Set(ByVal Value As DateTime)
            mCPVars.SetProperty("OrganizationalInfoEffectiveDate", DbType.Date, Value, "", "organizationalinfoeffectivedate", False)
        End Set
    End Property

    Public Property Language() As String Implements IResourceBase.Language
        Get
            Return CStr(IIf(mCPVars.GetProperty("Language") Is Nothing, String.Empty, mCPVars.GetProperty("Language")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Language", DbType.String, Value, "", "language", False)
        End Set
    End Property

    Public Property BaseCurrency() As String Implements IResourceBase.BaseCurrency
        Get
            Return CStr(IIf(mCPVars.GetProperty("BaseCurrency") Is Nothing, String.Empty, mCPVars.GetProperty("BaseCurrency")))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("BaseCurrency", DbType.String, Value, "", "basecurrency", False)
        End Set
    End Property

    Public Property IndustryExperience() As Integer Implements IResourceBase.IndustryExperience
        Get
            ' Unset experience reads as 0.
            Return CInt(IIf(mCPVars.GetProperty("IndustryExperience") Is Nothing, 0, mCPVars.GetProperty("IndustryExperience")))
        End Get
        Set(ByVal Value As Integer)
            mCPVars.SetProperty("IndustryExperience", DbType.Int32, Value, "", "industryexperience", False)
        End Set
    End Property

    Public Property HireDate() As DateTime Implements IResourceBase.HireDate
        Get
            ' An unset hire date reads as #1/1/1753#, so callers can compare against that value to
            ' tell "never set" from a real date.
            Return CDate(IIf(mCPVars.GetProperty("HireDate") Is Nothing, #1/1/1753#, mCPVars.GetProperty("HireDate")))
        End Get
        Set(ByVal Value As DateTime)
            mCPVars.SetProperty("HireDate", DbType.Date, Value, "", "hiredate", False)
        End Set
    End Property

    Public Property TerminationDate() As DateTime Implements IResourceBase.TerminationDate
        Get
            Return CDate(IIf(mCPVars.GetProperty("TerminationDate") Is Nothing, #1/1/1753#, mCPVars.GetProperty("TerminationDate")))
        End Get
        Set(ByVal Value As DateTime)
            mCPVars.SetProperty("TerminationDate", DbType.Date, Value, "", "terminationdate", False)
        End Set
    End Property

    Public Property CostCenter() As Identity Implements IResourceBase.CostCenter
        Get
            Return CType(mCPVars.GetProperty("CostCenter"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("CostCenter", value, "", "")
        End Set
    End Property

    Public Property TimeApprover() As Identity Implements IResourceBase.TimeApprover
        Get
            Return CType(mCPVars.GetProperty("TimeApprover"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("TimeApprover", value, "", "")
        End Set
    End Property

    Public Property DelegateTimeApprover() As Identity Implements IResourceBase.DelegateTimeApprover
        Get
            Return CType(mCPVars.GetProperty("DelegateTimeApprover"), Identity)
        End Get
        Set(ByVal Value As Identity)
        End Set
    End Property

    Public Property TimeApprovalDelegated() As Boolean Implements IResourceBase.TimeApprovalDelegated
        Get
            ' An unset delegation flag reads as False.
            Return CBool(IIf(mCPVars.GetProperty("TimeApprovalDelegated") Is Nothing, False, mCPVars.GetProperty("TimeApprovalDelegated")))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("TimeApprovalDelegated", DbType.Boolean, Value, "", "timeapprovaldelegated", False)
        End Set
    End Property

    Public Property ExpenseApprover() As Identity Implements IResourceBase.ExpenseApprover
        Get
            Return CType(mCPVars.GetProperty("ExpenseApprover"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("ExpenseApprover", value, "", "")
        End Set
    End Property

    Public Property DelegateExpenseApprover() As Identity Implements IResourceBase.DelegateExpenseApprover
        Get
            Return CType(mCPVars.GetProperty("DelegateExpenseApprover"), Identity)
        End Get
        Set(ByVal Value As Identity)
        End Set
    End Property

#End Region
End Class
