' Defines the customer entity exposed to COM through an AutoDual class interface and a fixed Guid.
' Most properties keep no field of their own: they read and write the inherited mCPVars store
' under a string key equal to the property name. setMetadataFields ties each key to a second name,
' a lowercase XML tag and a DbType. A few members (signatures, addresses, billing offices, UDF
' text, history) live in private fields instead. initial runs the base setup, creates those
' objects, registers the metadata, seeds every lookup property with an empty Identity and builds
' the customer XML template whose element names match the registered tags.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports Albezo.CommonServices.CPExceptionHandling
Imports Albezo.CysaLia.API2CriteriaOperator
Imports Albezo.Base.BusinessBase

<ClassInterface(ClassInterfaceType.AutoDual), Guid(ApiCustomer.ClassId)>
Partial Public Class ApiCustomer
    Inherits APIEntityBase
    Implements ICustomerBase

    ''' <summary>
    ''' Feeds the Guid attribute on the class, so COM clients see this fixed class identifier;
    ''' changing it changes the identity they bind to.
    ''' </summary>
    Friend Const ClassId As String = "6DFC06CF-C905-927a-0655-CF39F0A838CA"
    ''' <summary>
    ''' Entity returns this constant unchanged for every instance.
    ''' </summary>
    Private Const _Entity As Albezo.CommonServices.Enumerations.CPEntity = Albezo.CommonServices.Enumerations.CPEntity.Customer
    Private Const _mVersion As String = "15.00"
    ''' <summary>
    ''' Under VB's Boolean conversion the integer 1 becomes True.
    ''' </summary>
    Private Const _ExternalClient As Boolean = 1
    ''' <summary>
    ''' CreatedBy and UpdatedBy are held in plain fields, not in mCPVars, so setMetadataFields gives
    ''' them no key, tag or DbType.
    ''' </summary>
    Private _CreatedBy As Signature
    Private _UpdatedBy As Signature
    Private _Deleted As Boolean
    ''' <summary>
    ''' The three address objects are created in initial and then kept as direct references; nothing
    ''' here routes them through mCPVars.
    ''' </summary>
    Private _BusinessAddress1 As ApiCustomerAddress
    Private _BusinessAddress2 As ApiCustomerAddress
    Private _BusinessAddress3 As ApiCustomerAddress
    ''' <summary>
    ''' Created empty in initial; the BillingOffices getter hands out this same list, so callers can
    ''' add to it without calling the setter.
    ''' </summary>
    Private _BillingOffices As List(Of Identity)
    ''' <summary>
    ''' Kept outside mCPVars and absent from setMetadataFields, although the template carries a udf
    ''' element.
    ''' </summary>
    Private _sxmlUDF As String
    ''' <summary>
    ''' Set to String.Empty in initial; the History setter discards its value, so nothing in this
    ''' file changes it afterwards.
    ''' </summary>
    Private _History As String
    Private _Action As CPObjectAction
    Private _oLookup As ApiLookup

    Public Property CreatedBy() As Signature Implements ICustomerBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal Value As Signature)
            _CreatedBy = Value
        End Set
    End Property

    Public Property Deleted() As Boolean Implements ICustomerBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal Value As Boolean)
            _Deleted = Value
        End Set
    End Property

    Public ReadOnly Property Entity() As CPEntity Implements ICustomerBase.Entity
        Get
            Return _Entity
        End Get
    End Property

    Public ReadOnly Property mVersion() As String Implements ICustomerBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    Public Property UpdatedBy() As Signature Implements ICustomerBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal Value As Signature)
            _UpdatedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' Identity-valued properties call the two-argument SetProperty with no DbType; their
    ''' setMetadataFields entries declare DbType.Object instead. initial seeds each of them with a
    ''' new Identity, so a fresh object returns an empty Identity rather than Nothing.
    ''' </summary>
    Public Property AccountManager() As Identity
        Get
            Return mCPVars.GetProperty("AccountManager")
        End Get
        Set(ByVal acctMgrVal As Identity)
            mCPVars.SetProperty("AccountManager", acctMgrVal)
        End Set
    End Property

    Public Property AccountType() As Identity
        Get
            Return mCPVars.GetProperty("AccountType")
        End Get
        Set(ByVal acctTypeVal As Identity)
            mCPVars.SetProperty("AccountType", acctTypeVal)
        End Set
    End Property

    ''' <summary>
    ''' Scalar properties pass a DbType on every write, and that type matches the one registered for
    ''' the same key in setMetadataFields, here Boolean.
    ''' </summary>
    Public Property AllowEngagement() As Boolean
        Get
            Return mCPVars.GetProperty("AllowEngagement")
        End Get
        Set(ByVal allowEngageVal As Boolean)
            mCPVars.SetProperty("AllowEngagement", DbType.Boolean, allowEngageVal)
        End Set
    End Property

    Public Property AllowReportCard() As Boolean
        Get
            Return mCPVars.GetProperty("AllowReportCard")
        End Get
        Set(ByVal AllowReportCardVal As Boolean)
            mCPVars.SetProperty("AllowReportCard", DbType.Boolean, AllowReportCardVal)
        End Set
    End Property

    Public Property AlternateName() As String
        Get
            Return mCPVars.GetProperty("AlternateName")
        End Get
        Set(ByVal altNameVal As String)
            mCPVars.SetProperty("AlternateName", DbType.String, altNameVal)
        End Set
    End Property

    Public Property AnnualRevenue() As Identity
        Get
            Return mCPVars.GetProperty("AnnualRevenue")
        End Get
        Set(ByVal annRevVal As Identity)
            mCPVars.SetProperty("AnnualRevenue", annRevVal)
        End Set
    End Property

    Public Property AvailableToAll() As Boolean
        Get
            Return mCPVars.GetProperty("AvailableToAll")
        End Get
        Set(ByVal availVal As Boolean)
            mCPVars.SetProperty("AvailableToAll", DbType.Boolean, availVal)
        End Set
    End Property

    Public Property Campaign() As Identity
        Get
            Return mCPVars.GetProperty("Campaign")
        End Get
        Set(ByVal campVal As Identity)
            mCPVars.SetProperty("Campaign", campVal)
        End Set
    End Property

    ''' <summary>
    ''' The value is a String, but it is stored with DbType.Guid. Its key is registered only through
    ''' SetXMLTag("CustomerId", "customerid", DbType.Guid), so unlike the other keys it gets no
    ''' second name.
    ''' </summary>
    Public Property CustomerId() As String
        Get
            Return mCPVars.GetProperty("CustomerId")
        End Get
        Set(ByVal idVal As String)
            mCPVars.SetProperty("CustomerId", DbType.Guid, idVal)
        End Set
    End Property

    Public Property CustomerServicePhone() As String
        Get
            Return mCPVars.GetProperty("CustomerServicePhone")
        End Get
        Set(ByVal ph As String)
            mCPVars.SetProperty("CustomerServicePhone", DbType.String, ph)
        End Set
    End Property

    Public Property CustomerStatus() As Identity
        Get
            Return mCPVars.GetProperty("CustomerStatus")
        End Get
        Set(ByVal statusVal As Identity)
            mCPVars.SetProperty("CustomerStatus", statusVal)
        End Set
    End Property

    Public Property Description() As String
        Get
            Return mCPVars.GetProperty("Description")
        End Get
        Set(ByVal descVal As String)
            mCPVars.SetProperty("Description", DbType.String, descVal)
        End Set
    End Property

    Public Property Employees() As Identity
        Get
            Return mCPVars.GetProperty("Employees")
        End Get
        Set(ByVal empVal As Identity)
            mCPVars.SetProperty("Employees", empVal)
        End Set
    End Property

    Public Property ExecutiveOfficePhone() As String
        Get
            Return mCPVars.GetProperty("ExecutiveOfficePhone")
        End Get
        Set(ByVal ph As String)
            mCPVars.SetProperty("ExecutiveOfficePhone", DbType.String, ph)
        End Set
    End Property

    Public Property FaxPhone() As String
        Get
            Return mCPVars.GetProperty("FaxPhone")
        End Get
        Set(ByVal ph As String)
            mCPVars.SetProperty("FaxPhone", DbType.String, ph)
        End Set
    End Property

    Public Property HRPhone() As String
        Get
            Return mCPVars.GetProperty("HRPhone")
        End Get
        Set(ByVal ph As String)
            mCPVars.SetProperty("HRPhone", DbType.String, ph)
        End Set
    End Property

    Public Property IndustryType() As Identity
        Get
            Return mCPVars.GetProperty("IndustryType")
        End Get
        Set(ByVal indrategVal As Identity)
            mCPVars.SetProperty("IndustryType", indrategVal)
        End Set
    End Property

    Public Property MainPhone() As String
        Get
            Return mCPVars.GetProperty("MainPhone")
        End Get
        Set(ByVal ph As String)
            mCPVars.SetProperty("MainPhone", DbType.String, ph)
        End Set
    End Property

    Public Property MarketingPhone() As String
        Get
            Return mCPVars.GetProperty("MarketingPhone")
        End Get
        Set(ByVal ph As String)
            mCPVars.SetProperty("MarketingPhone", DbType.String, ph)
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mCPVars.GetProperty("Name")
        End Get
        Set(ByVal nameVal As String)
            mCPVars.SetProperty("Name", DbType.String, nameVal)
        End Set
    End Property

    Public Property OtherPhone() As String
        Get
            Return mCPVars.GetProperty("OtherPhone")
        End Get
        Set(ByVal ph As String)
            mCPVars.SetProperty("OtherPhone", DbType.String, ph)
        End Set
    End Property

    Public Property ParentCustomer() As Identity
        Get
            Return mCPVars.GetProperty("ParentCustomer")
        End Get
        Set(ByVal parentCustVal As Identity)
            mCPVars.SetProperty("ParentCustomer", parentCustVal)
        End Set
    End Property

    Public Property Reference() As Boolean
        Get
            Return mCPVars.GetProperty("Reference")
        End Get
        Set(ByVal referenceVal As Boolean)
            mCPVars.SetProperty("Reference", DbType.Boolean, referenceVal)
        End Set
    End Property

    Public Property SalesPhone() As String
        Get
            Return mCPVars.GetProperty("SalesPhone")
        End Get
        Set(ByVal ph As String)
            mCPVars.SetProperty("SalesPhone", DbType.String, ph)
        End Set
    End Property

    Public Property SalesRegion() As Identity
        Get
            Return mCPVars.GetProperty("SalesRegion")
        End Get
        Set(ByVal salesRegVal As Identity)
            mCPVars.SetProperty("SalesRegion", salesRegVal)
        End Set
    End Property

    Public Property SalesRep() As Identity
        Get
            Return mCPVars.GetProperty("SalesRep")
        End Get
        Set(ByVal salesRepVal As Identity)
            mCPVars.SetProperty("SalesRep", salesRepVal)
        End Set
    End Property

    Public Property SalesStatus() As Identity
        Get
            Return mCPVars.GetProperty("SalesStatus")
        End Get
        Set(ByVal salesStatVal As Identity)
            mCPVars.SetProperty("SalesStatus", salesStatVal)
        End Set
    End Property

    Public Property SANSurveyCustomer() As Boolean
        Get
            Return mCPVars.GetProperty("SANSurveyCustomer")
        End Get
        Set(ByVal sansurveycustomerVal As Boolean)
            mCPVars.SetProperty("SANSurveyCustomer", DbType.Boolean, sansurveycustomerVal)
        End Set
    End Property

    Public Property SecurityPhone() As String
        Get
            Return mCPVars.GetProperty("SecurityPhone")
        End Get
        Set(ByVal ph As String)
            mCPVars.SetProperty("SecurityPhone", DbType.String, ph)
        End Set
    End Property

    ''' <summary>
    ''' Plain field access; mCPVars is not involved, so the value carries no metadata entry.
    ''' </summary>
    Public Property sxmlUDF() As String
        Get
            Return _sxmlUDF
        End Get
        Set(ByVal Value As String)
            _sxmlUDF = Value
        End Set
    End Property

    Public Property TaxExempt() As Boolean
        Get
            Return mCPVars.GetProperty("TaxExempt")
        End Get
        Set(ByVal exemptVal As Boolean)
            mCPVars.SetProperty("TaxExempt", DbType.Boolean, exemptVal)
        End Set
    End Property

    Public Property TaxExemptId() As String
        Get
            Return mCPVars.GetProperty("TaxExemptId")
        End Get
        Set(ByVal taxExemptIdVal As String)
            mCPVars.SetProperty("TaxExemptId", DbType.String, taxExemptIdVal)
        End Set
    End Property

    Public Property TechnicalSupportPhone() As String
        Get
            Return mCPVars.GetProperty("TechnicalSupportPhone")
        End Get
        Set(ByVal ph As String)
            mCPVars.SetProperty("TechnicalSupportPhone", DbType.String, ph)
        End Set
    End Property

    Public Property Telemarketer() As Identity
        Get
            Return mCPVars.GetProperty("Telemarketer")
        End Get
        Set(ByVal telemarketerVal As Identity)
            mCPVars.SetProperty("Telemarketer", telemarketerVal)
        End Set
    End Property

    Public Property TollfreePhone() As String
        Get
            Return mCPVars.GetProperty("TollfreePhone")
        End Get
        Set(ByVal ph As String)
            mCPVars.SetProperty("TollfreePhone", DbType.String, ph)
        End Set
    End Property

    Public Property UserDefinedCustomerId() As String
        Get
            Return mCPVars.GetProperty("UserDefinedCustomerId")
        End Get
        Set(ByVal udidVal As String)
            mCPVars.SetProperty("UserDefinedCustomerId", DbType.String, udidVal)
        End Set
    End Property

    Public Property WebSite() As String
        Get
            Return mCPVars.GetProperty("WebSite")
        End Get
        Set(ByVal webVal As String)
            mCPVars.SetProperty("WebSite", DbType.String, webVal)
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the whole object, and Nothing is accepted as a value. Until a caller
    ''' assigns one, this returns the instance created in initial.
    ''' </summary>
    Public Property BusinessAddress1() As ApiCustomerAddress
        Get
            Return _BusinessAddress1
        End Get
        Set(value As ApiCustomerAddress)
            _BusinessAddress1 = value
        End Set
    End Property

    Public Property BusinessAddress2() As ApiCustomerAddress
        Get
            Return _BusinessAddress2
        End Get
        Set(value As ApiCustomerAddress)
            _BusinessAddress2 = value
        End Set
    End Property

    Public Property BusinessAddress3() As ApiCustomerAddress
        Get
            Return _BusinessAddress3
        End Get
        Set(value As ApiCustomerAddress)
            _BusinessAddress3 = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning replaces the list reference that initial created; it does not copy items into the
    ''' existing list.
    ''' </summary>
    Public Property BillingOffices() As List(Of Identity)
        Get
            Return _BillingOffices
        End Get
        Set(value As List(Of Identity))
            _BillingOffices = value
        End Set
    End Property

    ''' <summary>
    ''' Assignments are dropped by the empty setter. Reads return _History, which is String.Empty
    ''' after initial; stored history text goes through HistoryUpdates instead.
    ''' </summary>
    Public Property History() As String
        Get
            Return _History
        End Get
        Set(value As String)
        End Set
    End Property
    ''' <summary>
    ''' Backed by mCPVars under "HistoryUpdates". Its metadata entry uses the two-argument
    ''' SetMetadata with the second name "History" and no XML tag or DbType, and the template has no
    ''' element for it.
    ''' </summary>
    Public Property HistoryUpdates() As String
        Get
            Return mCPVars.GetProperty("HistoryUpdates")
        End Get
        Set(value As String)
            mCPVars.SetProperty("HistoryUpdates", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' Stored as a String; registered with the tag "vatregnumber", which appears in the template
    ''' next to website.
    ''' </summary>
    Public Property VATRegNumber() As String
        Get
            Return mCPVars.GetProperty("VATRegNumber")
        End Get
        Set(ByVal ph As String)
            mCPVars.SetProperty("VATRegNumber", DbType.String, ph)
        End Set
    End Property

    ''' <summary>
    ''' Runs MyBase.initial first. The steps after it use mCPVars, mCPEx and _CustomerXMLTemplate,
    ''' none of which this class declares.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        ' A StackFrame built with no arguments captures the frame of the calling method, so the
        ' exception helper is given initial as its source.
        mCPEx.SetSource(New StackFrame())
        _History = String.Empty
        ' Each object below is created fresh, so the getters for addresses and billing offices
        ' return objects rather than Nothing on a new customer.
        _oLookup = New ApiLookup
        _BusinessAddress1 = New ApiCustomerAddress
        _BusinessAddress2 = New ApiCustomerAddress
        _BusinessAddress3 = New ApiCustomerAddress
        _BillingOffices = New List(Of Identity)
        ' Runs before the Identity defaults below, so each lookup key is registered with its tag
        ' and DbType.Object before its first SetProperty call.
        Me.setMetadataFields()
        ' Each of the twelve lookup properties gets its own empty Identity instance; none is
        ' shared between properties.
        Me.AccountManager = New Identity
        Me.AccountType = New Identity
        Me.AnnualRevenue = New Identity
        Me.Campaign = New Identity
        Me.CustomerStatus = New Identity
        Me.Employees = New Identity
        Me.IndustryType = New Identity
        Me.ParentCustomer = New Identity
        Me.SalesRegion = New Identity
        Me.SalesRep = New Identity
        Me.SalesStatus = New Identity
        Me.Telemarketer = New Identity
        ' Builds one XML skeleton of empty elements under root/customer. Lookups carry id, name
        ' and alternatename children; people lookups (accountmanager, salesrep, telemarketer) also
        ' carry firstname, lastname and userdefinedid. Element names equal the third argument of
        ' SetMetadata, e.g. AccountManager maps to accountmanager.
        With _CustomerXMLTemplate
#Region "Customer Update XML"
            .Append("<root><customer>")
            ' The top-level bypassmetadatacheck is preset to the text "checkall". That is
            ' CPMetadataCheck.checkall.ToString(), which the text path of
            ' BypassMetadataCheckConvert maps back to checkall. Each address block's own
            ' bypassmetadatacheck is left empty.
            .Append("<bypassmetadatacheck>checkall</bypassmetadatacheck><createdbyid/><updatedbyid/><customerid/><name/><alternatename/><description/><userdefinedcustomerid/>")
            .Append("<industrytype><id/><name/><alternatename/></industrytype><annualrevenue><id/><name/><alternatename/></annualrevenue>")
            .Append("<employees><id/><name/><alternatename/></employees><accountmanager><id/><name/><alternatename/><firstname/><lastname/><userdefinedid/></accountmanager>")
            .Append("<salesrep><id/><name/><alternatename/><firstname/><lastname/><userdefinedid/></salesrep><accounttype><id/><name/><alternatename/></accounttype>")
            .Append("<customerstatus><id/><name/><alternatename/></customerstatus><salesstatus><id/><name/><alternatename/></salesstatus>")
            .Append("<salesregion><id/><name/><alternatename/></salesregion><campaign><id/><name/><alternatename/></campaign>")
            ' parentcustomer has userdefinedid but no firstname or lastname, unlike the people
            ' lookups on the same line.
            .Append("<telemarketer><id/><name/><alternatename/><firstname/><lastname/><userdefinedid/></telemarketer><parentcustomer><id/><name/><alternatename/><userdefinedid/></parentcustomer>")
            ' The Boolean flags and phone fields below appear as empty elements whose names match
            ' the tags registered in setMetadataFields, e.g. MainPhone to mainphone.
            .Append("<taxexempt/><taxexemptid/><allowengagement/><availabletoall/><reference/><allowreportcard/><sansurveycustomer/>")
            .Append("<customerservicephone/><executiveofficephone/><faxphone/><hrphone/><mainphone/><marketingphone/>")
            .Append("<otherphone/><salesphone/><securityphone/><technicalsupportphone/><tollfreephone/>")
            .Append("<website/><vatregnumber/>")
            ' Only one billingoffice placeholder is present, however many Identity items
            ' BillingOffices holds.
            .Append("<billingoffices><billingoffice><id/><name/><alternatename/></billingoffice></billingoffices>")
            .Append("<udf/>")
            ' Three customeraddress blocks with id attributes 1, 2 and 3 follow, each holding the
            ' same set of children: address lines, city, stateprovince, country, postalcode,
            ' worklocation, worklocationgroup and bypassmetadatacheck.
            .Append("<customeraddresses><customeraddress id='1'><addressline /><addressline2 /><addressline3 /><city /><stateprovince><id />")
            .Append("<name /><alternatename /></stateprovince><country><id /><name /><alternatename /></country><postalcode />")
            .Append("<worklocation><id /><name /><alternatename /><userdefinedid /></worklocation><worklocationgroup>")
            .Append("<id /><name /><alternatename /><userdefinedid /></worklocationgroup><bypassmetadatacheck /></customeraddress><customeraddress id='2'><addressline />")
            .Append("<addressline2 /><addressline3 /><city /><stateprovince><id /><name /><alternatename /></stateprovince>")
            .Append("<country><id /><name /><alternatename /></country><postalcode /><worklocation><id /><name /><alternatename />")
            .Append("<userdefinedid /></worklocation><worklocationgroup><id /><name /><alternatename /><userdefinedid /></worklocationgroup>")
            .Append("<bypassmetadatacheck /></customeraddress><customeraddress id='3'><addressline /><addressline2 /><addressline3 /><city /><stateprovince>")
            .Append("<id /><name /><alternatename /></stateprovince><country><id /><name /><alternatename /></country><postalcode />")
            .Append("<worklocation><id /><name /><alternatename /><userdefinedid /></worklocation><worklocationgroup><id /><name /><alternatename />")
            .Append("<userdefinedid /></worklocationgroup><bypassmetadatacheck /></customeraddress></customeraddresses>")
            .Append("</customer></root>")
#End Region
        End With
    End Sub

    ''' <summary>
    ''' Each call takes, in order, the key the property passes to GetProperty/SetProperty, a second
    ''' name, the XML tag used in the template and the DbType. Example:
    ''' SetMetadata("AccountManager", "AcctMgrId", "accountmanager", DbType.Object). The first
    ''' argument must equal the property's key string exactly, since the properties look values up
    ''' by that text.
    ''' </summary>
    Private Sub setMetadataFields()
        With Me.mCPVars
            .SetMetadata("AccountType", "AccountType", "accounttype", DbType.Object)
            .SetMetadata("AccountManager", "AcctMgrId", "accountmanager", DbType.Object)
            .SetMetadata("AllowEngagement", "AllowEngagement", "allowengagement", DbType.Boolean)
            .SetMetadata("AlternateName", "AltName", "alternatename", DbType.String)
            .SetMetadata("AnnualRevenue", "AnnualRevenue", "annualrevenue", DbType.Object)
            .SetMetadata("AvailableToAll", "Available", "availabletoall", DbType.Boolean)
            .SetMetadata("Campaign", "CampaignId", "campaign", DbType.Object)
            .SetMetadata("CustomerServicePhone", "CustomerPh", "customerservicephone", DbType.String)
            .SetMetadata("Description", "Description", "description", DbType.String)
            .SetMetadata("Employees", "Employees", "employees", DbType.Object)
            .SetMetadata("ExecutiveOfficePhone", "ExecutivePh", "executiveofficephone", DbType.String)
            .SetMetadata("FaxPhone", "FaxPh", "faxphone", DbType.String)
            ' Only the key and second name are given here, with no tag or DbType, which matches
            ' the missing history element in the template.
            .SetMetadata("HistoryUpdates", "History")
            .SetMetadata("HRPhone", "HRPh", "hrphone", DbType.String)
            .SetMetadata("IndustryType", "IndustryType", "industrytype", DbType.Object)
            .SetMetadata("MainPhone", "MainPh", "mainphone", DbType.String)
            .SetMetadata("MarketingPhone", "MarketingPh", "marketingphone", DbType.String)
            .SetMetadata("Name", "Name", "name", DbType.String)
            .SetMetadata("OtherPhone", "OtherPh", "otherphone", DbType.String)
            .SetMetadata("ParentCustomer", "Parent", "parentcustomer", DbType.Object)
            .SetMetadata("Reference", "Reference", "reference", DbType.Boolean)
            .SetMetadata("AllowReportCard", "ReportCard", "allowreportcard", DbType.Boolean)
            .SetMetadata("SalesPhone", "SalesPh", "salesphone", DbType.String)
            .SetMetadata("SalesRegion", "SalesRegion", "salesregion", DbType.Object)
            .SetMetadata("SalesRep", "SalesRepId", "salesrep", DbType.Object)
            .SetMetadata("SalesStatus", "SalesStatus", "salesstatus", DbType.Object)
            .SetMetadata("SecurityPhone", "SecurityPh", "securityphone", DbType.String)
            ' The key CustomerStatus is paired with the second name "Status", and AllowReportCard
            ' with "ReportCard"; second names need not match keys.
            .SetMetadata("CustomerStatus", "Status", "customerstatus", DbType.Object)
            .SetMetadata("SANSurveyCustomer", "Survey", "sansurveycustomer", DbType.Boolean)
            .SetMetadata("TaxExempt", "TaxExempt", "taxexempt", DbType.Boolean)
            .SetMetadata("TaxExemptId", "TaxExemptId", "taxexemptid", DbType.String)
            .SetMetadata("TechnicalSupportPhone", "TechSupportPh", "technicalsupportphone", DbType.String)
            .SetMetadata("Telemarketer", "TeleMktrId", "telemarketer", DbType.Object)
            .SetMetadata("TollfreePhone", "TollFreePh", "tollfreephone", DbType.String)
            .SetMetadata("UserDefinedCustomerId", "UserDefinedID", "userdefinedcustomerid", DbType.String)
            .SetMetadata("VATRegNumber", "VATRegNumber", "vatregnumber", DbType.String)
            .SetMetadata("WebSite", "WebSite", "website", DbType.String)
            ' CustomerId gets only an XML tag and type, through SetXMLTag, with no second name.
            .SetXMLTag("CustomerId", "customerid", DbType.Guid)
        End With
    End Sub
    ''' <summary>
    ''' Maps a switch value to CPMetadataCheck. When bisInputNumeric is True, "1" gives
    ''' checkall, "2" gives BypassAll, and anything else, such as "0" or "3", gives
    ''' OnlyMandatory.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Albezo.CommonServices.BO.CPMetadataCheck
        ' Every branch of both Select Case blocks assigns this, so the function never returns it
        ' unset.
        Dim _CPMetadataCheck As Albezo.CommonServices.BO.CPMetadataCheck


        ' When bisInputNumeric is True, oSwitchSetting is matched against the string literals "1"
        ' and "2", not against enum names.
        If (bisInputNumeric = True) Then
            Select Case oSwitchSetting

                Case "1"
                    _CPMetadataCheck = Albezo.CommonServices.BO.CPMetadataCheck.checkall
                Case "2"
                    _CPMetadataCheck = Albezo.CommonServices.BO.CPMetadataCheck.BypassAll
                Case Else
                    _CPMetadataCheck = Albezo.CommonServices.BO.CPMetadataCheck.OnlyMandatory
            End Select
        Else
            ' This path compares text against the enum member names. "checkall" gives
            ' checkall, "ignoreall" gives BypassAll, and any other text gives OnlyMandatory.
            ' oSwitchSetting must not be Nothing here, because ToString is called on it.
            Select Case oSwitchSetting.ToString()
                ' The comparison is against the enum member name as text, so with a binary string
                ' compare "checkall" matches and "CheckAll" falls through to Case Else.
                Case Albezo.CommonServices.BO.CPMetadataCheck.checkall.ToString


                    _CPMetadataCheck = Albezo.CommonServices.BO.CPMetadataCheck.checkall
                ' The name text comes from the UIBase CPMetadataCheck enum, but the result comes
                ' from the BO enum. So "ignoreall" yields BypassAll, while the text "BypassAll"
                ' matches neither case and yields OnlyMandatory.
                Case Albezo.Base.UIBase.CPMetadataCheck.ignoreall.ToString


                    _CPMetadataCheck = Albezo.CommonServices.BO.CPMetadataCheck.BypassAll
                ' Empty text or any unrecognised name lands here, which makes OnlyMandatory the
                ' default for the text path as well.
                Case Else

                    _CPMetadataCheck = Albezo.CommonServices.BO.CPMetadataCheck.OnlyMandatory
            End Select
        End If

        ' The result is always one of checkall, BypassAll or OnlyMandatory.
        Return _CPMetadataCheck
    End Function


End Class
