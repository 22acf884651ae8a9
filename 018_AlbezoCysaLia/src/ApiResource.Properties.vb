' Exposes a staff resource's properties, most of which live in the shared property bag mCPVars,
' where each name is registered with a public name, a DB field and a DbType. It also exposes child
' objects for address, payroll and rates, and lists for roles and features. initial must run
' first: it builds the bag, registers the metadata, creates the children and seeds defaults
' through the property setters. InitializeOnAdd later refills only the values that are still
' unassigned. Setting CPConnection passes the connection down to the address and payroll objects,
' and each stored rate gets the connection as it is added. The lookup helpers clone mCPEx, record
' errors on the clone and merge them back into the instance in Finally.
Imports System
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports System.Collections
Imports Albezo.BusinessServices
Imports Albezo.UIBase.Utilities
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Crypto
Imports Albezo.CommonServices.DataAccess

Imports cpresac = Albezo.CysaLia.ApiResource
Imports cpres = Albezo.BusinessServices.Resource.ResourceEntity

Partial Public Class ApiResource
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IResourceBase

#Region " Declare Variables "

#End Region

#Region " UI Base Members "

    'Property ExpenseApprovalDelegated
    Public Property ExpenseApprovalDelegated() As Boolean Implements Albezo.Base.BusinessBase.IResourceBase.ExpenseApprovalDelegated
        Get
            ' Returns False when the bag holds no value. IIf evaluates both branches, so
            ' GetProperty runs twice on every read, and the stored object is converted to Boolean
            ' on return.
            Return IIf(Me.mCPVars.GetProperty("ExpenseApprovalDelegated") Is Nothing, False, Me.mCPVars.GetProperty("ExpenseApprovalDelegated"))
        End Get
        Set(ByVal Value As Boolean)
            ' Writes the value with its DbType and the DB field name "expenseapprovaldelegated",
            ' the same field registered for this name in initial.
            Me.mCPVars.SetProperty("ExpenseApprovalDelegated", DbType.Boolean, Value, "", "expenseapprovaldelegated", False)
        End Set
    End Property

    'Property Address
    Public Property Address() As ApiResourceAddress
        Get
            ' Address is kept in a plain field, not in mCPVars, so it has no metadata entry of its
            ' own; initial creates it and the CPConnection setter forwards the connection to it.
            Return _Address
        End Get
        Set(ByVal value As ApiResourceAddress)
            _Address = value
        End Set
    End Property

    'Property Payroll Info
    Public Property Payroll() As ApiResourcePayroll
        Get
            ' Payroll is also held outside the bag and receives the same _oResource and connection
            ' as Address.
            Return _Payroll
        End Get
        Set(ByVal Value As ApiResourcePayroll)
            _Payroll = Value
        End Set
    End Property
    'Property lsxmlUDF
    Public Property sxmlUDF() As [String] Implements Albezo.Base.BusinessBase.IResourceBase.sxmlUDF
        Get
            ' An unset value reads as an empty string. The bag key "sxmlUDF" maps to the DB field
            ' "udf", matching its metadata registration.
            Return IIf(Me.mCPVars.GetProperty("sxmlUDF") Is Nothing, String.Empty, Me.mCPVars.GetProperty("sxmlUDF"))

        End Get
        Set(ByVal Value As [String])
            Me.mCPVars.SetProperty("sxmlUDF", DbType.String, Value, "", "udf", False)
        End Set
    End Property

    'URT-220609
    'Property InOutMsg
    Public Property InOut() As Boolean Implements Albezo.Base.BusinessBase.IResourceBase.InOut
        Get
            ' Same pattern as the other Boolean properties: a missing bag entry reads as False.
            Return IIf(Me.mCPVars.GetProperty("InOut") Is Nothing, False, Me.mCPVars.GetProperty("InOut"))
        End Get
        Set(ByVal Value As Boolean)
            Me.mCPVars.SetProperty("InOut", DbType.Boolean, Value, "", "inout", False)
        End Set
    End Property

    'Property InOutMsg
    Public Property InOutMsg() As [String] Implements Albezo.Base.BusinessBase.IResourceBase.InOutMsg
        Get
            ' A missing message reads as an empty string, not Nothing, so callers can test its
            ' Length directly.
            Return IIf(Me.mCPVars.GetProperty("InOutMsg") Is Nothing, String.Empty, Me.mCPVars.GetProperty("InOutMsg"))
        End Get
        Set(ByVal Value As [String])
            Me.mCPVars.SetProperty("InOutMsg", DbType.String, Value, "", "inoutmsg", False)
        End Set
    End Property

    'Property TimeZone
    Public Property TimeZone() As Albezo.CommonServices.DataTypes.Identity Implements Albezo.Base.BusinessBase.IResourceBase.TimeZone
        Get
            ' Unlike the other getters, this one tests HasValue. When there is no value, it builds
            ' a new Identity from _DEFTIMEZONE on every read and never stores that default back
            ' into the bag.
            If Me.mCPVars.HasValue("TimeZone") Then
                Return CType(Me.mCPVars.GetProperty("TimeZone"), Albezo.CommonServices.DataTypes.Identity)
            Else
                Return New Albezo.CommonServices.DataTypes.Identity(_DEFTIMEZONE)
            End If
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            ' This SetProperty overload takes no DbType; the type comes from the DbType.Object
            ' registration made in initial.
            Me.mCPVars.SetProperty("TimeZone", Value, "", "")
        End Set
    End Property

    ' Property ExemptFromResRequest
    Public Property ExemptFromResRequest() As Boolean Implements Albezo.Base.BusinessBase.IResourceBase.ExemptFromResRequest
        Get
            Return IIf(Me.mCPVars.GetProperty("ExemptFromResRequest") Is Nothing, False, Me.mCPVars.GetProperty("ExemptFromResRequest"))
        End Get
        Set(ByVal Value As Boolean)
            Me.mCPVars.SetProperty("ExemptFromResRequest", DbType.Boolean, Value, "", "ExemptFromResRequest", False)
        End Set
    End Property


    ' Property ManagePersonalPortal
    Public Property ManagePersonalPortal() As Boolean Implements Albezo.Base.BusinessBase.IResourceBase.ManagePersonalPortal
        Get
            Return IIf(Me.mCPVars.GetProperty("ManagePersonalPortal") Is Nothing, False, Me.mCPVars.GetProperty("ManagePersonalPortal"))
        End Get
        Set(ByVal Value As Boolean)
            Me.mCPVars.SetProperty("ManagePersonalPortal", DbType.Boolean, Value, "", "ManagePersonalPortal", False)
        End Set
    End Property

    'Property ResourceRoles
    Public Property ResourceRoles() As List(Of String)
        Get
            ' Returns the list instance held by the object, so a caller that adds or removes
            ' entries changes this resource's roles directly.
            Return _ResourceRoles
        End Get
        Set(ByVal value As List(Of String))
            _ResourceRoles = value
        End Set
    End Property

    'Property ResourceFeatures
    Public Property ResourceFeatures() As List(Of String)
        Get
            ' Same as ResourceRoles: callers get the live list, which starts empty after initial.
            Return _ResourceFeatures
        End Get
        Set(ByVal value As List(Of String))
            _ResourceFeatures = value
        End Set
    End Property

#End Region

#Region " Friend and Private Methods "

    ''' <summary>
    ''' Rates are stored in the _ApiResourceRates Hashtable, keyed by ResourceRateId. The getter
    ''' copies the values into a new array sized to Count. With zero rates the upper bound is -1,
    ''' which gives an empty array, not Nothing. Array order follows Hashtable enumeration, not
    ''' insertion order.
    ''' </summary>
    Public Property ApiResourceRates() As ApiResourceRate()
        Get
            Dim iCount As Integer = 0
            Dim oApiResourceRatesArr As ApiResourceRate() = New ApiResourceRate(_ApiResourceRates.Count - 1) {}

            ' The guard skips enumeration when the table is empty; the zero-length array built
            ' above is returned as is.
            If _ApiResourceRates.Count > 0 Then
                Dim orates As IEnumerator = _ApiResourceRates.Values.GetEnumerator
                While orates.MoveNext
                    Dim oApiResourceRate As ApiResourceRate = CType(orates.Current, ApiResourceRate)
                    ' iCount tracks the next free slot; it ends equal to Count, so every slot is
                    ' filled.
                    oApiResourceRatesArr.SetValue(oApiResourceRate, iCount)
                    iCount += 1
                End While
            End If
            Return oApiResourceRatesArr
        End Get
        Set(ByVal value As ApiResourceRate())
            ' Merges the incoming rates into the existing table. Rates already stored but absent
            ' from value are kept, and a Nothing array changes nothing.
            If Not (value Is Nothing) Then
                Dim oApiResourceRate As ApiResourceRate
                Dim orates As IEnumerator = value.GetEnumerator

                ' The first MoveNext only tests that the array has at least one element. Reset
                ' rewinds so the loop below still visits that first element.
                If orates.MoveNext Then
                    orates.Reset()
                    While orates.MoveNext
                        oApiResourceRate = New ApiResourceRate
                        ' The incoming element itself is stored, not a copy, so later changes by
                        ' the caller show up in this object's table.
                        oApiResourceRate = CType(orates.Current, ApiResourceRate)

                        ' A rate with no Resource is skipped. A rate is accepted only when its
                        ' Resource.Id is empty or equals this object's ResourceId; rates for other
                        ' resources are dropped without an error.
                        If Not (oApiResourceRate.Resource Is Nothing) Then
                            If oApiResourceRate.Resource.Id = String.Empty OrElse oApiResourceRate.Resource.Id = ResourceId Then

                                ' Every accepted rate is given this object's connection before it
                                ' is stored or passed on, so its own DB work uses the same
                                ' connection.
                                oApiResourceRate.CPConnection = Me.mCPCon

                                ' An existing key is replaced by removing and re-adding it. For
                                ' example, if "R1" is already stored, the incoming "R1" rate takes
                                ' its place and Count stays the same.
                                If _ApiResourceRates.ContainsKey(oApiResourceRate.ResourceRateId) Then
                                    _ApiResourceRates.Remove(oApiResourceRate.ResourceRateId)
                                    _ApiResourceRates.Add(oApiResourceRate.ResourceRateId, oApiResourceRate)

                                ElseIf Not oApiResourceRate.ResourceRateId Is Nothing AndAlso oApiResourceRate.ResourceRateId.Length > 0 Then
                                    ' A new rate with a non-empty id is added under that id.
                                    _ApiResourceRates.Add(oApiResourceRate.ResourceRateId, oApiResourceRate)

                                Else
                                    ' A rate with a Nothing or empty id has no key for the table.
                                    ' It is bound to this resource by setting Resource to an
                                    ' Identity of ResourceId and is handed to SetRates instead.
                                    oApiResourceRate.Resource = New Albezo.CommonServices.DataTypes.Identity(ResourceId)
                                    SetRates(oApiResourceRate)
                                End If

                            End If
                        End If
                    End While
                End If
            End If
        End Set
    End Property

    '
    ' Our connection to the db is being set with the value which defined at ApiConnection 
    ' so we need also set the connection to sub objects to sinchronize it and use for DB activities.
    ' 
    Public Overrides WriteOnly Property CPConnection() As ApiConnection
        Set(ByVal value As ApiConnection)
            ' The base connection is set first, then passed to each child. The Nothing checks
            ' allow Address or Payroll to have been replaced with Nothing by a caller.
            MyBase.CPConnection = value

            If Not Me._Address Is Nothing Then
                Me._Address.CPConnection = value
            End If

            If Not Me._Payroll Is Nothing Then
                Me._Payroll.CPConnection = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order matters here: the bag must exist before SetMetadata, the metadata must be registered
    ''' before the property setters below write defaults, and the children must exist before
    ''' SetCOMResource is called on them.
    ''' </summary>
    Protected Overrides Sub initial()
        ' An existing bag is kept, so values already in it survive a call to initial; only a
        ' missing bag is created.
        If mCPVars Is Nothing Then
            mCPVars = New CPVariable
        End If
        ' The connection is always replaced with a new, unconnected ApiConnection. A real one must
        ' be supplied later through CPConnection.
        mCPCon = New ApiConnection

        Me._Action = New Base.BusinessBase.CPObjectAction

        '
        ' Set default mapping parameters of Business Object. 
        ' It defines "Public Name", "Property name" and "DB field" mapped relations.
        '
        MyBase.BypassMetadataCheck = Base.UIBase.CPMetadataCheck.Disabled

        'Set metadata parameters for properties
        mCPVars.SetMetadata("CreatedById", String.Empty, "createdby", DbType.Guid)
        ' Each call registers the property name, the public name, the DB field and the DbType.
        ' Entries such as CreatedByName pass empty strings for both the public name and the DB
        ' field, unlike CreatedOn, which maps to "createdon".
        mCPVars.SetMetadata("CreatedOn", String.Empty, "createdon", DbType.Date)
        mCPVars.SetMetadata("CreatedByName", String.Empty, String.Empty, DbType.String)
        mCPVars.SetMetadata("CreatedByAlternateName", String.Empty, String.Empty, DbType.String)
        mCPVars.SetMetadata("UpdatedById", String.Empty, "updatedby", DbType.Guid)
        mCPVars.SetMetadata("UpdatedByName", String.Empty, String.Empty, DbType.String)
        mCPVars.SetMetadata("UpdatedByAlternateName", String.Empty, String.Empty, DbType.String)
        mCPVars.SetMetadata("UpdatedOn", String.Empty, "updatedon", DbType.Date)
        mCPVars.SetMetadata("ResourceId", String.Empty, "resourceid", DbType.String)
        mCPVars.SetMetadata("ResourceType", String.Empty, "resourcetype", DbType.String)
        mCPVars.SetMetadata("Name", "Name", "name", DbType.String)
        mCPVars.SetMetadata("FirstName", "FirstName", "firstname", DbType.String)
        mCPVars.SetMetadata("MiddleName", "MiddleName", "middlename", DbType.String)
        mCPVars.SetMetadata("LastName", "LastName", "lastname", DbType.String)
        mCPVars.SetMetadata("Description", "Description", "description", DbType.String)
        mCPVars.SetMetadata("Title", "Title", "title", DbType.String)
        mCPVars.SetMetadata("TitleEffectiveDate", String.Empty, "titleeffectivedate", DbType.Date)
        mCPVars.SetMetadata("UserDefinedResourceId", String.Empty, "userdefinedresourceid", DbType.String)
        mCPVars.SetMetadata("SQLUserId", "DBLogin", "sqluserid", DbType.String)
        mCPVars.SetMetadata("NTUserId", String.Empty, "ntuserid", DbType.String)
        mCPVars.SetMetadata("Licensed", String.Empty, "licensed", DbType.Boolean)
        mCPVars.SetMetadata("License", "License", "license", DbType.Int32)
        mCPVars.SetMetadata("EmployeeType", String.Empty, "employeetype", DbType.String)
        mCPVars.SetMetadata("Signature", String.Empty, "signature", DbType.String)
        mCPVars.SetMetadata("WebPassword", String.Empty, "webpassword", DbType.String)
        mCPVars.SetMetadata("AllowGaps", "AllowGaps", "allowgaps", DbType.Boolean)
        mCPVars.SetMetadata("MailURL", String.Empty, "mailurl", DbType.String)
        mCPVars.SetMetadata("AlternateName", "AltName", "alternatename", DbType.String)
        ' The Identity-valued properties (PrimaryFunction, workgroups, ReportsTo, CostCenter, the
        ' approvers, TimeZone) are registered as DbType.Object, not Guid or String.
        mCPVars.SetMetadata("PrimaryFunction", "PrimaryFunction", "primaryfunction", DbType.Object)
        mCPVars.SetMetadata("PrimaryFuncEffectiveDate", String.Empty, "primaryfunceffectivedate", DbType.Date)
        mCPVars.SetMetadata("GlobalWorkgroup", String.Empty, "globalworkgroup", DbType.Object)
        mCPVars.SetMetadata("Workgroup", "Workgroup", "workgroup", DbType.Object)
        mCPVars.SetMetadata("ReportsTo", "ReportsTo", "reportsto", DbType.Object)
        mCPVars.SetMetadata("OrganizationalInfoEffectiveDate", String.Empty, "organizationalinfoeffectivedate", DbType.Date)
        mCPVars.SetMetadata("Language", String.Empty, "language", DbType.String)
        mCPVars.SetMetadata("BaseCurrency", "Currency", "basecurrency", DbType.String)
        mCPVars.SetMetadata("IndustryExperience", String.Empty, "industryexperience", DbType.Int32)
        mCPVars.SetMetadata("sxmlUDF", String.Empty, "udf", DbType.String)
        mCPVars.SetMetadata("HireDate", "HireDate", "hiredate", DbType.Date)
        mCPVars.SetMetadata("TerminationDate", "TerminationDate", "terminationdate", DbType.Date)
        mCPVars.SetMetadata("CostCenter", "CostCenter", "costcenter", DbType.Object)
        mCPVars.SetMetadata("TimeApprover", String.Empty, "timeapprover", DbType.Object)
        mCPVars.SetMetadata("DelegateTimeApprover", String.Empty, "delegatetimeapprover", DbType.Object)
        mCPVars.SetMetadata("TimeApprovalDelegated", String.Empty, "timeapprovaldelegated", DbType.Boolean)
        mCPVars.SetMetadata("ExpenseApprover", String.Empty, "expenseapprover", DbType.Object)
        mCPVars.SetMetadata("DelegateExpenseApprover", String.Empty, "delegateexpenseapprover", DbType.Object)
        mCPVars.SetMetadata("ExpenseApprovalDelegated", String.Empty, "expenseapprovaldelegated", DbType.Boolean)
        mCPVars.SetMetadata("InOut", String.Empty, "inout", DbType.Boolean)
        mCPVars.SetMetadata("InOutMsg", String.Empty, "inoutmsg", DbType.String)
        mCPVars.SetMetadata("TimeZone", String.Empty, "timezone", DbType.Object)
        mCPVars.SetMetadata("ExemptFromResRequest", String.Empty, "exemptfromresrequest", DbType.Boolean)
        mCPVars.SetMetadata("ManagePersonalPortal", String.Empty, "managepersonalportal", DbType.Boolean)

        ' The children are created through the property setters, which only store the field. They
        ' do not get a connection here, because mCPCon was just replaced; they get it when the
        ' CPConnection setter runs.
        Me.Address = New ApiResourceAddress
        Me.Payroll = New ApiResourcePayroll
        _ApiResourceRates = New Hashtable
        aResCheckMessage = New ArrayList
        _oMetaData = New ApiMetadata

        ' Payroll and Address are handed the same _oResource reference, whatever that field holds
        ' when initial runs.
        Me.Payroll.SetCOMResource(_oResource)
        Me.Address.SetCOMResource(_oResource)

        ' Each entry pairs a SQL parameter name with a ResourceCheckMessages value as a
        ' two-element object array. Code reading the list depends on that shape: index 0 is the
        ' parameter name and index 1 is the message.
        With aResCheckMessage
            .Add(New Object() {"@engManager", ResourceCheckMessages.EngagementManager})
            .Add(New Object() {"@prjManager", ResourceCheckMessages.ProjectManager})
            .Add(New Object() {"@helpdeskMgr", ResourceCheckMessages.HelpDeskManager})
            .Add(New Object() {"@engtimeApprover", ResourceCheckMessages.EngagementTimeApprover})
            .Add(New Object() {"@engalttimeApprover", ResourceCheckMessages.EngagementAltTimeApprover})
            .Add(New Object() {"@engexpApprover", ResourceCheckMessages.EngagementExpenseApprover})
            .Add(New Object() {"@engaltexpApprover", ResourceCheckMessages.EngagementAltExpenseApprover})
            .Add(New Object() {"@prjtimeApprover", ResourceCheckMessages.ProjectTimeApprover})
            .Add(New Object() {"@prjalttimeApprover", ResourceCheckMessages.ProjectAltTimeApprover})
            .Add(New Object() {"@restimeApprover", ResourceCheckMessages.ResourceTimeApprover})
            .Add(New Object() {"@resexpApprover", ResourceCheckMessages.ResourceExpenseApprover})
            .Add(New Object() {"@thresholdExpId", ResourceCheckMessages.ThresholdExpenseApprover})
            .Add(New Object() {"@nonprjtimeApprover", ResourceCheckMessages.NonProjectTimeApprover})
            .Add(New Object() {"@nonprjalttimeApprover", ResourceCheckMessages.NonProjectAltTimeApprover})
            .Add(New Object() {"@InvSeclvlApprover", ResourceCheckMessages.InvSecondLevelApprover})
            .Add(New Object() {"@boSeclvlApprover", ResourceCheckMessages.BOSecondLevelApprover})
            .Add(New Object() {"@salesRep", ResourceCheckMessages.SalesRep})
            .Add(New Object() {"@ipimetricassign", ResourceCheckMessages.HasIPIMetricAssigned})
            .Add(New Object() {"@reportsTo", ResourceCheckMessages.ReportsTo})
        End With

        ' Defaults go through the property setters, so each one lands in the bag under the
        ' metadata registered above.
        ResourceId = String.Empty
        ResourceType = String.Empty
        FirstName = String.Empty
        MiddleName = String.Empty
        LastName = String.Empty
        Description = String.Empty
        Title = String.Empty
        TitleEffectiveDate = Now.Date
        UserDefinedResourceId = String.Empty
        SQLUserId = String.Empty
        NTUserId = String.Empty
        EmployeeType = String.Empty
        Signature = String.Empty
        ' WebPassword is written straight into the bag with its DbType and DB field instead of
        ' through its property, unlike InitializeOnAdd, which uses the property.
        Me.mCPVars.SetProperty("WebPassword", DbType.String, String.Empty, "", "webpassword", False)
        MailURL = String.Empty
        AlternateName = String.Empty
        ' PrimaryFunction and the two workgroups default to an Identity with an empty id, while
        ' ReportsTo, CostCenter and the approvers default to an Identity of _NULLGUID.
        PrimaryFunction = New Albezo.CommonServices.DataTypes.Identity("")
        PrimaryFuncEffectiveDate = Now.Date
        GlobalWorkgroup = New Albezo.CommonServices.DataTypes.Identity("")
        Workgroup = New Albezo.CommonServices.DataTypes.Identity("")
        ReportsTo = New Albezo.CommonServices.DataTypes.Identity(_NULLGUID)
        Language = String.Empty
        BaseCurrency = String.Empty
        sxmlUDF = String.Empty
        HireDate = Now
        TerminationDate = New DateTime(1753, 1, 1)
        CostCenter = New Albezo.CommonServices.DataTypes.Identity(_NULLGUID)
        TimeApprover = New Albezo.CommonServices.DataTypes.Identity(_NULLGUID)
        ' The DelegateTimeApprover bag entry is written directly and then again through its
        ' property. DelegateExpenseApprover is written only directly.
        Me.mCPVars.SetProperty("DelegateTimeApprover", New Albezo.CommonServices.DataTypes.Identity(_NULLGUID), "", "delegatetimeapprover")
        DelegateTimeApprover = New Albezo.CommonServices.DataTypes.Identity(_NULLGUID)
        ExpenseApprover = New Albezo.CommonServices.DataTypes.Identity(_NULLGUID)
        Me.mCPVars.SetProperty("DelegateExpenseApprover", New Albezo.CommonServices.DataTypes.Identity(_NULLGUID), "", "delegateexpenseapprover")
        ' These later assignments override the today's-date values set earlier for
        ' TitleEffectiveDate and PrimaryFuncEffectiveDate. After initial, both hold this fixed
        ' early date, whereas InitializeOnAdd fills them with today's date.
        TitleEffectiveDate = New DateTime(1753, 1, 1)
        PrimaryFuncEffectiveDate = New DateTime(1753, 1, 1)
        PrimaryFuncEffectiveDate = New DateTime(1753, 1, 1)
        InOutMsg = String.Empty
        ' TimeZone is seeded with an Identity of empty id, not with the _DEFTIMEZONE value that
        ' the getter falls back to.
        TimeZone = New Albezo.CommonServices.DataTypes.Identity("")

        'Init Security Profile
        Me._ResourceRoles = New List(Of String)
        ' Roles and features start as empty lists rather than Nothing, so their getters can be
        ' enumerated right after construction.
        Me._ResourceFeatures = New List(Of String)

    End Sub
    ''' <summary>
    ''' Set default value to the props which have not been defined in CPVariable.
    ''' This function is required to support defaults properly after changing construction of the Class via the VB6->VB.Net migration of the component.
    ''' VB6 component initializes the one object for all the instances in Class_Initialize at once (shared object, "Me" reference was not exists), 
    ''' and it is recognized that it was assigned later via the Property assignment.
    ''' But in .Net the private variable maintains per instance of the component. In "Add" method most common settings are collected and CPVars->Add method
    ''' is called incidentally to define the instance properties. So we need to take care on that and do set the values a-priori till AssignWrite is called.
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeOnAdd()
        ' Each check fills a property only when its bag entry reports ValueAssigned as False, so
        ' values a caller set before Add are kept. FirstName, LastName, BaseCurrency, InOut and
        ' the Boolean flags are not refilled here.
        If Not Me.mCPVars.Item("ResourceId").ValueAssigned Then
            ResourceId = String.Empty
        End If
        If Not Me.mCPVars.Item("ResourceType").ValueAssigned Then
            ResourceType = String.Empty
        End If
        If Not Me.mCPVars.Item("MiddleName").ValueAssigned Then
            MiddleName = String.Empty
        End If
        If Not Me.mCPVars.Item("Description").ValueAssigned Then
            Description = String.Empty
        End If
        If Not Me.mCPVars.Item("Title").ValueAssigned Then
            Title = String.Empty
        End If
        If Not Me.mCPVars.Item("TitleEffectiveDate").ValueAssigned Then
            ' Unlike initial, unassigned effective dates here get today's date without time, and
            ' HireDate below gets the current date and time.
            TitleEffectiveDate = Now.Date
        End If
        If Not Me.mCPVars.Item("UserDefinedResourceId").ValueAssigned Then
            UserDefinedResourceId = String.Empty
        End If
        If Not Me.mCPVars.Item("SQLUserId").ValueAssigned Then
            SQLUserId = String.Empty
        End If
        If Not Me.mCPVars.Item("NTUserId").ValueAssigned Then
            NTUserId = String.Empty
        End If
        If Not Me.mCPVars.Item("EmployeeType").ValueAssigned Then
            EmployeeType = String.Empty
        End If
        If Not Me.mCPVars.Item("Signature").ValueAssigned Then
            Signature = String.Empty
        End If
        If Not Me.mCPVars.Item("WebPassword").ValueAssigned Then
            ' Here WebPassword goes through its property setter, not a direct bag write as in
            ' initial.
            WebPassword = String.Empty
        End If
        If Not Me.mCPVars.Item("MailURL").ValueAssigned Then
            MailURL = String.Empty
        End If
        If Not Me.mCPVars.Item("AlternateName").ValueAssigned Then
            AlternateName = String.Empty
        End If
        If Not Me.mCPVars.Item("PrimaryFunction").ValueAssigned Then
            PrimaryFunction = New Albezo.CommonServices.DataTypes.Identity("")
        End If
        If Not Me.mCPVars.Item("PrimaryFuncEffectiveDate").ValueAssigned Then
            PrimaryFuncEffectiveDate = Now.Date
        End If
        If Not Me.mCPVars.Item("GlobalWorkgroup").ValueAssigned Then
            GlobalWorkgroup = New Albezo.CommonServices.DataTypes.Identity("")
        End If
        If Not Me.mCPVars.Item("Workgroup").ValueAssigned Then
            Workgroup = New Albezo.CommonServices.DataTypes.Identity("")
        End If
        If Not Me.mCPVars.Item("ReportsTo").ValueAssigned Then
            ' Reference-type defaults match initial: identities of _NULLGUID for ReportsTo,
            ' CostCenter and the approvers, and empty-id identities for the function and
            ' workgroups.
            ReportsTo = New Albezo.CommonServices.DataTypes.Identity(_NULLGUID)
        End If
        If Not Me.mCPVars.Item("Language").ValueAssigned Then
            Language = String.Empty
        End If
        If Not Me.mCPVars.Item("sxmlUDF").ValueAssigned Then
            sxmlUDF = String.Empty
        End If
        If Not Me.mCPVars.Item("HireDate").ValueAssigned Then
            HireDate = Now
        End If
        If Not Me.mCPVars.Item("TerminationDate").ValueAssigned Then
            ' An unassigned TerminationDate gets the same fixed early date used in initial.
            TerminationDate = New DateTime(1753, 1, 1)
        End If
        If Not Me.mCPVars.Item("CostCenter").ValueAssigned Then
            CostCenter = New Albezo.CommonServices.DataTypes.Identity(_NULLGUID)
        End If
        If Not Me.mCPVars.Item("TimeApprover").ValueAssigned Then
            TimeApprover = New Albezo.CommonServices.DataTypes.Identity(_NULLGUID)
        End If
        If Not Me.mCPVars.Item("DelegateTimeApprover").ValueAssigned Then
            DelegateTimeApprover = New Albezo.CommonServices.DataTypes.Identity(_NULLGUID)
        End If
        If Not Me.mCPVars.Item("ExpenseApprover").ValueAssigned Then
            ExpenseApprover = New Albezo.CommonServices.DataTypes.Identity(_NULLGUID)
        End If
        If Not Me.mCPVars.Item("DelegateExpenseApprover").ValueAssigned Then
            DelegateExpenseApprover = New Albezo.CommonServices.DataTypes.Identity(_NULLGUID)
        End If
        If Not Me.mCPVars.Item("InOutMsg").ValueAssigned Then
            InOutMsg = String.Empty
        End If
        If Not Me.mCPVars.Item("TimeZone").ValueAssigned Then
            ' An unassigned TimeZone gets an empty-id Identity, matching initial.
            TimeZone = New Albezo.CommonServices.DataTypes.Identity("")
        End If


    End Sub

    ''' <summary>
    ''' Maps a switch setting to a CPMetadataCheck value. In numeric mode the value is compared as a
    ''' string: "1" gives Mandatory, "2" gives HybridCulture, and anything else, such as "0" or "3",
    ''' gives Disabled. In string mode it is compared with the enum member names, so "Mandatory"
    ''' gives Mandatory and any unmatched text gives Disabled. In string mode oSwitchSetting must
    ''' not be Nothing, because ToString is called on it.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CommonServices.BO.CPMetadataCheck
        'Cast for Metadata Check Switch:
        If bisInputNumeric Then
            'Numeric switch settings were exposed in previous builds.
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return Albezo.Base.UIBase.CPMetadataCheck.Mandatory
                Case "2"
                    Return Albezo.Base.UIBase.CPMetadataCheck.HybridCulture
                Case Else
                    Return Albezo.Base.UIBase.CPMetadataCheck.Disabled
            End Select
        Else
            'This is used when string constant is passed in. getting the numberic equivvalent from enum object.
            Select Case oSwitchSetting.ToString
                Case Albezo.Base.UIBase.CPMetadataCheck.Mandatory.ToString
                    Return Albezo.Base.UIBase.CPMetadataCheck.Mandatory
                Case Albezo.Base.UIBase.CPMetadataCheck.HybridCulture.ToString
                    Return Albezo.Base.UIBase.CPMetadataCheck.HybridCulture
                Case Else
                    Return Albezo.Base.UIBase.CPMetadataCheck.Disabled
            End Select
        End If
    End Function

    ''' <summary>
    ''' Returns the GlobalWorkgroupId of the non-deleted workgroup whose id is sWorkGrp. It returns
    ''' an empty string when the id is invalid, when no row or more than one row matches, or when an
    ''' error occurs. The local mCPEx shadows the field, so errors are recorded on the clone first.
    ''' </summary>
    Private Function GetGlobalWorkgroup(ByVal sWorkGrp As String) As String
        Dim mCPEx As APIException = Me.mCPEx.Clone
        Dim sGWorkGrp As String = String.Empty
        Dim oResultDS As New DataSet
        Dim oApiLookup As New ApiLookup

        Try
            mCPEx.SetSource(New StackFrame())

            oApiLookup.CPConnection = Me.mCPCon

            ' An invalid id records an error and leaves through Exit Try. Finally still runs, so
            ' the error is merged into the instance and logged.
            If Not COMUtility.IsValidId(sWorkGrp, False) Then
                mCPEx.SetError(BO.ErrorNumbers.InvalidParameter, "Missing or invalid parameters.", True, "")
                Exit Try
            End If

            ' The filter is built as text. Single quotes in the id are doubled so that they stay
            ' inside the quoted literal.
            oResultDS = oApiLookup.GetLookupFields("Workgroup", "GlobalWorkgroupId", String.Empty,
                                               String.Empty, " WorkgroupId = '" + sWorkGrp.Replace("'", "''") + "' and deleted = 0")

            ' Exactly one row is required; zero or several rows leave sGWorkGrp empty.
            If oResultDS.Tables.Count > 0 AndAlso
               oResultDS.Tables(0).Rows.Count = 1 Then
                sGWorkGrp =
                    COMUtility.DBNull2Empty(oResultDS.Tables(0).Rows(0)("GlobalWorkGroupId"), DbType.Guid).ToString
            End If

        Catch ex As Exception
            ' The exception is recorded, not rethrown, so the caller gets whatever sGWorkGrp held
            ' when the failure happened.
            mCPEx.CopyError(ex, True)
        Finally
            ' The clone's errors are merged into the instance exception and the logs are written
            ' before the clone, the DataSet and the lookup object are disposed.
            Me.mCPEx.CopyError(mCPEx, False)
            Me.mCPEx.WriteLogs(False)

            mCPEx.Dispose()
            oResultDS.Dispose()
            oApiLookup.Dispose()
        End Try

        Return sGWorkGrp
    End Function

#End Region

    ''' <summary>
    ''' Returns True only when exactly one WorkgroupHistoryMember row matches: same resource, same
    ''' member type, updated = 0, and an effective date equal to dDate once dbo.F_DropTime removes
    ''' the stored time. Two or more matches also return False. sResId must parse as a Guid;
    ''' otherwise New Guid throws, the error is recorded, and False is returned.
    ''' </summary>
    Private Function CheckExistEffDate(ByVal sResId As String, ByVal dDate As Date, ByVal sType As String) As Boolean
        Dim bRet As Boolean
        Dim oDB As DBAccess = Nothing
        Dim oDBParams As ArrayList
        Dim sSql As String
        Dim mCPEx As APIException = Me.mCPEx.Clone
        Dim dsResult As New DataSet
        Try
            mCPEx.SetSource(New StackFrame())

            ' The ? placeholders are positional and are filled in the order the parameters are
            ' added below.
            sSql = "Select HistoryId From WorkgroupHistoryMember WITH (NOLOCK) " &
                   " Where ResourceId=? and WorkgroupHistoryMemberType=? And updated = 0 And dbo.F_DropTime(EffectiveDate) = ?"

            If Me.mCPCon.Connected Then
                oDBParams = New ArrayList
                oDB = New DBAccess(Me.mCPCon.ConnectionString, "SqlClient")

                '--Add parameters.
                oDBParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@P1", DbType.Guid, New Guid(sResId)))
                ' The parameters are added in placeholder order: resource id as a Guid, member
                ' type as a string, then the date.
                oDBParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@P2", DbType.String, sType))
                oDBParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@P3", DbType.Date, dDate))

                dsResult = oDB.ExecuteDataSet(sSql, oDBParams, CommandType.Text, MissingSchemaAction.Add, 0)

                ' The row count is checked against exactly one, consistent with
                ' GetGlobalWorkgroup.
                If dsResult.Tables.Count > 0 AndAlso dsResult.Tables(0).Rows.Count = 1 Then
                    bRet = True
                Else
                    bRet = False
                End If

            Else
                ' Without a connection, bRet keeps its default False and only the error is
                ' recorded.
                mCPEx.SetError(BO.ErrorNumbers.IsNotConnectedToDB, "No Connection to the database.", True, "")
            End If
        Catch ex As Exception
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            Me.mCPEx.WriteLogs(False)
            mCPEx.Dispose()

            oDBParams = Nothing
            ' oDB is created only inside the connected branch, so it is released only when it
            ' exists.
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
            End If

            dsResult.Dispose()

        End Try
        Return bRet
    End Function

    'Design comment:
    'There no DUAL ApiResource data access. We can provide data access via NOT DUAL ApiResources component that is way more preferable
    'The reason is that the all possible/reasonable logic this is already written on ADO and easy to reuse.
    'The only tricky thing is to make sure maximum extreme behaviority is correct.
    'metadata retrival via CPVariable can be used where DataSet is based on OUT DB parameter, otherwise the custom logic ahas been written, that expected 
    'that the first cursor SELECT contains defaults meta info.
    Public Function GetDefaultEffDate(ByVal sResourceId As String) As Date
        ' Returns the resource's HireDate with the time removed. It falls back to today's date
        ' when the id is invalid, there is no connection, the hire date is null or not a date, or
        ' any error occurs.
        Dim oDB As DBAccess = Nothing
        Dim oDBParams As ArrayList
        Dim sSql As String
        Dim mCPEx As APIException = Me.mCPEx.Clone

        Dim dataOut As New DataSet
        Dim dateEffDate As DateTime
        Dim effDate As String

        Try
            mCPEx.SetSource(New StackFrame())
            ' The incoming id is logged at Info level before it is validated, so invalid ids also
            ' appear in the log.
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.Info, sResourceId, "sResourceId: ")

            ' Today's date is set before any check, so every failure path returns it.
            dateEffDate = Now.Date

            sSql = "SELECT HireDate FROM Resources WITH (NOLOCK)  WHERE ResourceId=?"

            If COMUtility.IsValidId(sResourceId, True) Then

                If Me.mCPCon.Connected Then

                    oDBParams = New ArrayList

                    '--Add parameters.
                    oDBParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@P1", DbType.Guid, New Guid(sResourceId)))
                    oDB = New DBAccess(Me.mCPCon.ConnectionString, "SqlClient")
                    ' The scalar result is turned into a string. The check below treats an empty
                    ' string as "no hire date", and the default is kept.
                    effDate = CStr(COMUtility.DBNull2Empty(oDB.ExecuteScalar(sSql, oDBParams, CommandType.Text, 0), DbType.String))

                    ' Both the length and the IsDate test must pass. A hire date stored with a
                    ' time of 09:30 gives the same day at midnight through .Date.
                    If effDate.Length > 0 AndAlso IsDate(effDate) Then '15034-- Also verify that effDate is a date
                        dateEffDate = CDate(effDate).Date
                    End If

                Else
                    mCPEx.SetError(BO.ErrorNumbers.IsNotConnectedToDB, "No connection to the database", True, "")
                End If

            Else
                mCPEx.SetError(BO.ErrorNumbers.InvalidParameter, ("Missing or incorrect parameter sResourceId: " + sResourceId), True, "")
            End If

        Catch ex As Exception
            mCPEx.CopyError(ex, True)

        Finally
            ' As in the other helpers, the clone's errors reach the instance exception and are
            ' logged even when an exception was caught.
            Me.mCPEx.CopyError(mCPEx, False)
            Me.mCPEx.WriteLogs(False)
            mCPEx.Dispose()

            oDBParams = Nothing
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
            End If

            dataOut.Dispose()

        End Try
        ' The date is returned whether or not an error was recorded, so callers must inspect mCPEx
        ' to tell a real hire date from the today fallback.
        Return dateEffDate
    End Function
End Class
