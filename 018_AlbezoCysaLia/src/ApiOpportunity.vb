' ApiOpportunity exposes an opportunity record through IOpportunityBase and keeps most of its
' scalar and Identity fields in the inherited mCPVars property bag, keyed by property name,
' instead of in private fields. The initial override resets the child lists and helpers, registers
' each bag key's metadata mapping through setMetadataFields, and then assigns default values.
' Three private validators check the current values. ValidateMetadata checks them against the
' registered metadata, ValidateWorkFlow checks them against workflow rules, and validateUDF checks
' the user-defined field XML. Each validator works on a clone of mCPEx. ValidateMetadata and
' ValidateWorkFlow merge the clone's errors back into mCPEx. ValidateWorkFlow also keeps original
' workflow values between calls in _dsOrigWorkflow.
Imports System.Linq
Imports System.Diagnostics
Imports Albezo.Opportunity
Imports Albezo.BusinessServices
Imports Albezo.BusinessServices.Opportunity
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

Partial Public Class ApiOpportunity
  Inherits APIEntityBase
  Implements IOpportunityBase
  ''' <summary>
  ''' Returned by the Entity property. ValidateMetadata and validateUDF pass CPEntity.Opportunity
  ''' directly instead of reading this constant.
  ''' </summary>
  Private Const _Entity As CPEntity = CPEntity.Opportunity
  ''' <summary>
  ''' Version string returned unchanged by the mVersion property.
  ''' </summary>
  Private Const _mVersion As String = "15.00"
  Private Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"
  Private Const _DEFLANG As String = "E"
  Private Const _DEFLANGCODE As String = "USA"

  ''' <summary>
  ''' Backing fields for CreatedBy and UpdatedBy, which are stored here rather than in mCPVars.
  ''' </summary>
  Private _CreatedBy As Signature
  Private _UpdatedBy As Signature
  Private _Deleted As Boolean
  Private _Action As CPObjectAction
  Private _oMetaData As ApiMetadata
  Private _oOpportunity As Albezo.Opportunity.Opportunity
  Private _oOpportunityCSLA As Albezo.BusinessServices.Opportunity.OpportunityEntity
  ''' <summary>
  ''' Replaced with new empty lists by initial. The Competitors and SalesTeam setters can swap in a
  ''' different list reference.
  ''' </summary>
  Private _Competitors As List(Of Identity)
  Private _SalesTeam As List(Of Identity)
  ''' <summary>
  ''' Filled by ValidateWorkFlow when it is called with iAction 5, and handed back to the workflow
  ''' API for iAction 1 or 2. The action-5 call must therefore come first, or those later calls
  ''' receive Nothing.
  ''' </summary>
  Private _dsOrigWorkflow As DataSet
  Private _origStatus As String
  ''' <summary>
  ''' Reset to an empty string by initial.
  ''' </summary>
  Private _History As String
  ''' <summary>
  ''' Child line collections. initial creates each one empty through its property setter.
  ''' </summary>
  Private _oppFixedFees As List(Of ApiOppFixedFee)
  Private _oppExpenses As List(Of ApiOppExpense)
  Private _oppProducts As List(Of ApiOppProduct)
  Private _oppServices As List(Of ApiOppService)
  Private Const _ExternalClient As Boolean = True
  ''' <summary>
  ''' Created fresh in initial.
  ''' </summary>
  Private _oLookup As ApiLookup
  Private _resourceName As String

#Region " Properties "
#Region "Interface properties and methods"
  Public Property CreatedBy As Signature Implements IOpportunityBase.CreatedBy
    Get
      Return _CreatedBy
    End Get
    Set(value As Signature)
      _CreatedBy = value
    End Set
  End Property

  Public Property Deleted As Boolean Implements IOpportunityBase.Deleted
    Get
      Return _Deleted
    End Get
    Set(value As Boolean)
      _Deleted = value
    End Set
  End Property

  Public ReadOnly Property Entity As CPEntity Implements IOpportunityBase.Entity
    Get
      Return _Entity
    End Get
  End Property

  Public ReadOnly Property mVersion As String Implements IOpportunityBase.mVersion
    Get
      Return _mVersion
    End Get
  End Property

  Public Property UpdatedBy As Signature Implements IOpportunityBase.UpdatedBy
    Get
      Return _UpdatedBy
    End Get
    Set(value As Signature)
      _UpdatedBy = value
    End Set
  End Property
#End Region
#Region "Matadata fields"
  ''' <summary>
  ''' Metadata-backed properties read and write mCPVars under a key equal to the property name. The
  ''' date-like values are carried as strings here, even though setMetadataFields registers
  ''' ActualClose, InitialClose and RevisedClose with DbType.Date.
  ''' </summary>
  Public Property ActualClose As String Implements IOpportunityBase.ActualClose
    Get
      ' If the key holds Nothing, CStr returns Nothing, so callers can receive Nothing rather than
      ' an empty string.
      Return CStr(mCPVars.GetProperty("ActualClose"))
    End Get
    Set(ByVal Value As String)
      mCPVars.SetProperty("ActualClose", DbType.String, Value, "", "", False)
    End Set
  End Property

  Public Property AlternateName As String Implements IOpportunityBase.AlternateName
    Get
      Return CStr(mCPVars.GetProperty("AlternateName"))
    End Get
    Set(ByVal Value As String)
      mCPVars.SetProperty("AlternateName", DbType.String, Value, "", "", False)
    End Set
  End Property

  Public Property AvailableToAll As Boolean Implements IOpportunityBase.AvailableToAll
    Get
      ' CBool turns a missing (Nothing) value into False, so an unset flag reads as False.
      Return CBool(mCPVars.GetProperty("AvailableToAll"))
    End Get
    Set(ByVal Value As Boolean)
      mCPVars.SetProperty("AvailableToAll", DbType.Boolean, Value, "", "", False)
    End Set
  End Property

  Public Property AwardedToCompetitor As Identity Implements IOpportunityBase.AwardedToCompetitor
    Get
      ' The stored object is cast with CType, so a value of another type in this slot raises
      ' InvalidCastException. After initial, this returns a fresh empty Identity rather than
      ' Nothing.
      Return CType(mCPVars.GetProperty("AwardedToCompetitor"), Identity)
    End Get

    Set(ByVal value As Identity)
      ' Identity values use the shorter SetProperty overload, which takes no DbType argument.
      ' Their type comes from the DbType.Object registration in setMetadataFields.
      mCPVars.SetProperty("AwardedToCompetitor", value, "", "")
    End Set
  End Property

  Public Property BillingOffice As Identity Implements IOpportunityBase.BillingOffice
    Get
      Return CType(mCPVars.GetProperty("BillingOffice"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("BillingOffice", value, "", "")
    End Set
  End Property

  Public Property BillingType As Identity Implements IOpportunityBase.BillingType
    Get
      Return CType(mCPVars.GetProperty("BillingType"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("BillingType", value, "", "")
    End Set
  End Property

  Public Property Campaign As Identity Implements IOpportunityBase.Campaign
    Get
      Return CType(mCPVars.GetProperty("Campaign"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("Campaign", value, "", "")
    End Set
  End Property

  Public Property CostCenter As Identity Implements IOpportunityBase.CostCenter
    Get
      Return CType(mCPVars.GetProperty("CostCenter"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("CostCenter", value, "", "")
    End Set
  End Property

  Public Property Customer As Identity Implements IOpportunityBase.Customer
    Get
      Return CType(mCPVars.GetProperty("Customer"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("Customer", value, "", "")
    End Set
  End Property

  Public Property Description As String Implements IOpportunityBase.Description
    Get
      Return CStr(mCPVars.GetProperty("Description"))
    End Get
    Set(ByVal Value As String)
      mCPVars.SetProperty("Description", DbType.String, Value, "", "", False)
    End Set
  End Property

  Public Property FPBillingOffice As Identity Implements IOpportunityBase.FPBillingOffice
    Get
      Return CType(mCPVars.GetProperty("FPBillingOffice"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("FPBillingOffice", value, "", "")
    End Set
  End Property

  Public Property IncludeInForecast As Boolean Implements IOpportunityBase.IncludeInForecast
    Get
      Return CBool(mCPVars.GetProperty("IncludeInForecast"))
    End Get
    Set(ByVal Value As Boolean)
      mCPVars.SetProperty("IncludeInForecast", DbType.Boolean, Value, "", "", False)
    End Set
  End Property

  Public Property InitialClose As String Implements IOpportunityBase.InitialClose
    Get
      Return CStr(mCPVars.GetProperty("InitialClose"))
    End Get
    Set(ByVal Value As String)
      mCPVars.SetProperty("InitialClose", DbType.String, Value, "", "", False)
    End Set
  End Property

  Public Property LockBudget As Boolean Implements IOpportunityBase.LockBudget
    Get
      Return CBool(mCPVars.GetProperty("LockBudget"))
    End Get
    Set(ByVal Value As Boolean)
      mCPVars.SetProperty("LockBudget", DbType.Boolean, Value, "", "", False)
    End Set
  End Property

  Public Property Name As String Implements IOpportunityBase.Name
    Get
      Return CStr(mCPVars.GetProperty("Name"))
    End Get
    Set(ByVal Value As String)
      mCPVars.SetProperty("Name", DbType.String, Value, "", "", False)
    End Set
  End Property

  Public Property OpportunityCurrency As Identity Implements IOpportunityBase.OpportunityCurrency
    Get
      Return CType(mCPVars.GetProperty("OpportunityCurrency"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("OpportunityCurrency", value, "", "")
    End Set
  End Property

  Public Property OpportunityId As String Implements IOpportunityBase.OpportunityId
    Get
      Return CStr(mCPVars.GetProperty("OpportunityId"))
    End Get
    Set(ByVal Value As String)
      mCPVars.SetProperty("OpportunityId", DbType.String, Value, "", "", False)
    End Set
  End Property

  Public Property OpportunityPriority As Identity Implements IOpportunityBase.OpportunityPriority
    Get
      Return CType(mCPVars.GetProperty("OpportunityPriority"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("OpportunityPriority", value, "", "")
    End Set
  End Property

  Public Property OpportunityType As Identity Implements IOpportunityBase.OpportunityType
    Get
      Return CType(mCPVars.GetProperty("OpportunityType"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("OpportunityType", value, "", "")
    End Set
  End Property

  Public Property OutcomeDescription As String Implements IOpportunityBase.OutcomeDescription
    Get
      Return CStr(mCPVars.GetProperty("OutcomeDescription"))
    End Get
    Set(ByVal Value As String)
      mCPVars.SetProperty("OutcomeDescription", DbType.String, Value, "", "", False)
    End Set
  End Property

  Public Property OutcomeLost As Boolean Implements IOpportunityBase.OutcomeLost
    Get
      Return CBool(mCPVars.GetProperty("OutcomeLost"))
    End Get
    Set(ByVal Value As Boolean)
      mCPVars.SetProperty("OutcomeLost", DbType.Boolean, Value, "", "", False)
    End Set
  End Property

  Public Property OutcomeNoDecision As Boolean Implements IOpportunityBase.OutcomeNoDecision
    Get
      Return CBool(mCPVars.GetProperty("OutcomeNoDecision"))
    End Get
    Set(ByVal Value As Boolean)
      mCPVars.SetProperty("OutcomeNoDecision", DbType.Boolean, Value, "", "", False)
    End Set
  End Property

  Public Property OutcomeOther As Boolean Implements IOpportunityBase.OutcomeOther
    Get
      Return CBool(mCPVars.GetProperty("OutcomeOther"))
    End Get
    Set(ByVal Value As Boolean)
      mCPVars.SetProperty("OutcomeOther", DbType.Boolean, Value, "", "", False)
    End Set
  End Property

  Public Property OutcomeWon As Boolean Implements IOpportunityBase.OutcomeWon
    Get
      Return CBool(mCPVars.GetProperty("OutcomeWon"))
    End Get
    Set(ByVal Value As Boolean)
      mCPVars.SetProperty("OutcomeWon", DbType.Boolean, Value, "", "", False)
    End Set
  End Property

  Public Property PrimaryContact As Identity Implements IOpportunityBase.PrimaryContact
    Get
      Return CType(mCPVars.GetProperty("PrimaryContact"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("PrimaryContact", value, "", "")
    End Set
  End Property

  ''' <summary>
  ''' Probability is stored and registered as a string, so no numeric range is enforced in this
  ''' class.
  ''' </summary>
  Public Property Probability As String Implements IOpportunityBase.Probability
    Get
      Return CStr(mCPVars.GetProperty("Probability"))
    End Get
    Set(ByVal Value As String)
      mCPVars.SetProperty("Probability", DbType.String, Value, "", "", False)
    End Set
  End Property

  Public Property Product As Identity Implements IOpportunityBase.Product
    Get
      Return CType(mCPVars.GetProperty("Product"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("Product", value, "", "")
    End Set
  End Property

  Public Property Request As Identity Implements IOpportunityBase.Request
    Get
      Return CType(mCPVars.GetProperty("Request"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("Request", value, "", "")
    End Set
  End Property

  Public Property RevenueForecast As String Implements IOpportunityBase.RevenueForecast
    Get
      Return CStr(mCPVars.GetProperty("RevenueForecast"))
    End Get
    Set(ByVal Value As String)
      mCPVars.SetProperty("RevenueForecast", DbType.String, Value, "", "", False)
    End Set
  End Property

  Public Property RevisedClose As String Implements IOpportunityBase.RevisedClose
    Get
      Return CStr(mCPVars.GetProperty("RevisedClose"))
    End Get
    Set(ByVal Value As String)
      mCPVars.SetProperty("RevisedClose", DbType.String, Value, "", "", False)
    End Set
  End Property

  Public Property SalesRep As Identity Implements IOpportunityBase.SalesRep
    Get
      Return CType(mCPVars.GetProperty("SalesRep"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("SalesRep", value, "", "")
    End Set
  End Property

  Public Property StaffingWorkgroup As Identity Implements IOpportunityBase.StaffingWorkgroup
    Get
      Return CType(mCPVars.GetProperty("StaffingWorkgroup"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("StaffingWorkgroup", value, "", "")
    End Set
  End Property

  Public Property Status As Identity Implements IOpportunityBase.Status
    Get
      Return CType(mCPVars.GetProperty("Status"), Identity)
    End Get

    Set(ByVal value As Identity)
      mCPVars.SetProperty("Status", value, "", "")
    End Set
  End Property

#End Region
#Region "Other properties"
  ''' <summary>
  ''' validateUDF passes this XML string unchanged to ApiUDF.
  ''' </summary>
  Public Property sxmlUDF As String Implements IOpportunityBase.sxmlUDF
    Get
      Return _sxmlUDF
    End Get
    Set(value As String)
      _sxmlUDF = value
    End Set
  End Property

  ''' <summary>
  ''' Competitors and SalesTeam are not interface members. Their setters replace the list reference,
  ''' so any list that initial created is dropped.
  ''' </summary>
  Public Property Competitors As List(Of Identity)
    Get
      Return _Competitors
    End Get
    Set(value As List(Of Identity))
      _Competitors = value
    End Set
  End Property

  Public Property SalesTeam As List(Of Identity)
    Get
      Return _SalesTeam
    End Get
    Set(value As List(Of Identity))
      _SalesTeam = value
    End Set
  End Property

  Public Property ByPassWorkflow As Boolean Implements IOpportunityBase.ByPassWorkflow
    Get
      ' IIf evaluates both arguments, so GetProperty runs twice. A missing value yields False,
      ' which means workflow validation runs by default.
      Return CBool(IIf(mCPVars.GetProperty("ByPassWorkflow") Is Nothing, False, mCPVars.GetProperty("ByPassWorkflow")))
    End Get
    Set(ByVal Value As Boolean)
      ' This is the only setter that passes a non-empty fifth argument. That argument matches the
      ' lower-case tag registered for ByPassWorkflow in setMetadataFields.
      mCPVars.SetProperty("ByPassWorkflow", DbType.Boolean, Value, "", "bypassworkflow", False)
    End Set
  End Property

  Public Property OppFixedFees As List(Of ApiOppFixedFee)
    Get
      Return _oppFixedFees
    End Get
    Set(ByVal value As List(Of ApiOppFixedFee))
      _oppFixedFees = value
    End Set
  End Property

  Public Property OppExpenses As List(Of ApiOppExpense)
    Get
      Return _oppExpenses
    End Get
    Set(ByVal value As List(Of ApiOppExpense))
      _oppExpenses = value
    End Set
  End Property

  Public Property OppProducts As List(Of ApiOppProduct)
    Get
      Return _oppProducts
    End Get
    Set(ByVal value As List(Of ApiOppProduct))
      _oppProducts = value
    End Set
  End Property

  Public Property OppServices As List(Of ApiOppService)
    Get
      Return _oppServices
    End Get
    Set(ByVal value As List(Of ApiOppService))
      _oppServices = value
    End Set
  End Property

#End Region
#End Region
#Region " Private Methods "
  ''' <summary>
  ''' Resets the object to defaults. The base reset runs first, then the lists and helpers are
  ''' recreated, the metadata mappings are registered, and finally the default field values are set.
  ''' </summary>
  Protected Overrides Sub initial()
    MyBase.initial()
    ' Records the current stack frame as the source that later logs and errors are attributed to.
    mCPEx.SetSource(New StackFrame)

    _History = String.Empty

    _Competitors = New List(Of Identity)
    _SalesTeam = New List(Of Identity)
    ' These child lists are set through their property setters, while the two lists above are set
    ' through their fields. Both routes store the same new list reference.
    OppFixedFees = New List(Of ApiOppFixedFee)
    OppProducts = New List(Of ApiOppProduct)
    OppExpenses = New List(Of ApiOppExpense)
    OppServices = New List(Of ApiOppService)

    _oLookup = New ApiLookup
    _oMetaData = New ApiMetadata

    ' Registers every metadata mapping before any default value is written to mCPVars.
    setMetadataFields()

    ' Each Identity property gets its own new empty Identity, so the getters return an object
    ' instead of Nothing right after initial.
    AwardedToCompetitor = New Identity
    BillingOffice = New Identity
    Campaign = New Identity
    CostCenter = New Identity
    Customer = New Identity
    FPBillingOffice = New Identity
    OpportunityPriority = New Identity
    OpportunityType = New Identity
    PrimaryContact = New Identity
    Product = New Identity
    Request = New Identity
    SalesRep = New Identity
    StaffingWorkgroup = New Identity
    Status = New Identity
    OpportunityCurrency = New Identity
    BillingType = New Identity
    ' New opportunities default to AvailableToAll True. The other Boolean properties are left
    ' unset and therefore read as False.
    AvailableToAll = True

  End Sub

  'Set all metadata fields to be used in metadata validation later
  Private Sub setMetadataFields()
    ' Each call registers the property key, a second name that can differ from the key
    ' (Description maps to Comments, Campaign to Source, Product to System), a lower-case tag, and
    ' the value's DbType.
    With mCPVars
      .SetMetadata("ActualClose", "ActualClose", "actualclose", DbType.Date)
      .SetMetadata("AlternateName", "AltName", "alternatename", DbType.String)
      .SetMetadata("AvailableToAll", "Available", "availabletoall", DbType.Boolean)
      ' When CompanyProfile equals 1, AwardedToCompetitor is mapped to PrimaryObjective; any other
      ' value maps it to AwardedTo. ValidateMetadata repeats this choice.
      If mCPCon.ServerSettings.CompanyProfile = 1 Then
        .SetMetadata("AwardedToCompetitor", "PrimaryObjective", "awardedtocompetitor", DbType.Object)
      Else
        .SetMetadata("AwardedToCompetitor", "AwardedTo", "awardedtocompetitor", DbType.Object)
      End If

      .SetMetadata("BillingOffice", "BillingOffice", "billingoffice", DbType.Object)
      .SetMetadata("BillingType", "BillingType", "billingtype", DbType.Object)
      .SetMetadata("Description", "Comments", "description", DbType.String)
      .SetMetadata("PrimaryContact", "Contact", "primarycontact", DbType.Object)
      .SetMetadata("CostCenter", "CostCenter", "costcenter", DbType.Object)
      .SetMetadata("OpportunityCurrency", "Currency", "opportunitycurrency", DbType.Object)
      .SetMetadata("Customer", "Customer", "customer", DbType.Object)

      .SetMetadata("RevenueForecast", "Forecast", "revenueforecast", DbType.String)
      .SetMetadata("FPBillingOffice", "FPBillingOffice", "fpbillingoffice", DbType.Object)
      .SetMetadata("IncludeInForecast", "IncludeForecast", "includeinforecast", DbType.Boolean)
      .SetMetadata("InitialClose", "InitialClose", "initialclose", DbType.Date)
      .SetMetadata("LockBudget", "LockBudget", "lockbudget", DbType.Boolean)
      .SetMetadata("OutcomeLost", "Lost", "outcomelost", DbType.Boolean)
      .SetMetadata("Name", "Name", "name", DbType.String)
      .SetMetadata("OutcomeNoDecision", "NoDecision", "outcomenodecision", DbType.Boolean)
      .SetMetadata("OutcomeOther", "Other", "outcomeother", DbType.Boolean)
      .SetMetadata("OutcomeDescription", "OutcomeDesc", "outcomedescription", DbType.String)
      .SetMetadata("OpportunityPriority", "Priority", "opportunitypriority", DbType.Object)
      .SetMetadata("Probability", "Probability", "probability", DbType.String)
      .SetMetadata("Request", "RequestId", "request", DbType.Object)
      .SetMetadata("RevisedClose", "RevisedClose", "revisedclose", DbType.Date)
      .SetMetadata("SalesRep", "SalesRep", "salesrep", DbType.Object)
      .SetMetadata("Campaign", "Source", "campaign", DbType.Object)
      .SetMetadata("StaffingWorkgroup", "StaffingWorkgroupId", "staffingworkgroup", DbType.Object)
      .SetMetadata("Status", "Status", "status", DbType.Object)
      .SetMetadata("Product", "System", "product", DbType.Object)
      .SetMetadata("OpportunityType", "Type", "opportunitytype", DbType.Object)
      .SetMetadata("OutcomeWon", "Won", "outcomewon", DbType.Boolean)

      ' ByPassWorkflow is registered with an empty second name, so it has only its tag and type.
      .SetMetadata("ByPassWorkflow", String.Empty, "bypassworkflow", DbType.Boolean)

      ' Registers only a tag and a Guid type under the key "OpporunityId". That key differs in
      ' spelling from the "OpportunityId" key the OpportunityId property uses, so the two are
      ' separate entries.
      .SetXMLTag("OpporunityId", "opporunityid", DbType.Guid)
    End With
  End Sub

  ''' <summary>
  ''' Validates the values in mCPVars against the opportunity metadata and returns the log entries
  ''' for the fields that fail. Create validates without an id or original values. Edit passes
  ''' OpportunityId and the original object's bag so the two can be compared. For any other action,
  ''' no validation runs and the initial empty CPLogs is returned.
  ''' </summary>
  Private Function ValidateMetadata(ByVal objOriginal As ApiOpportunity) As CPLogs
    Dim newEx As ApiException = mCPEx.Clone
    newEx.SetSource(New StackFrame)
    Dim validateLogs As CPLogs = New CPLogs
    Dim oMetadata As ApiMetadata = New ApiMetadata
    oMetadata.CPConnection = mCPCon

    Try
      ' Re-applies the company-profile mapping so that validation uses the mapping for the current
      ' server setting.
      If mCPCon.ServerSettings.CompanyProfile = 1 Then
        mCPVars.SetMetadata("AwardedToCompetitor", "PrimaryObjective", "awardedtocompetitor", DbType.Object)
      Else
        mCPVars.SetMetadata("AwardedToCompetitor", "AwardedTo", "awardedtocompetitor", DbType.Object)
      End If

      If mAction = CPObjectAction.Create Then
        validateLogs = oMetadata.Validate(CPEntity.Opportunity, mCPVars, BypassMetadataCheck, mAction, "", Nothing, "")
      ElseIf mAction = CPObjectAction.Edit Then
        ' On Edit, objOriginal must not be Nothing. Otherwise reading its mCPVars throws, the
        ' Catch records the error, and an empty log list is returned.
        validateLogs = oMetadata.Validate(CPEntity.Opportunity, mCPVars, BypassMetadataCheck, mAction, OpportunityId, objOriginal.mCPVars, "")
      End If

      ' Validate can return Nothing. In that case nothing is logged and Nothing is returned to the
      ' caller.
      If validateLogs IsNot Nothing Then
        Dim count As Integer = validateLogs.Count

        If count = 0 Then
          newEx.SetLogs(CPLogLevelType.Debug, "Validate Metadata successfully.", "")
        Else
          ' Logs the count of invalid fields, for example "Total not valid fields: 3", then
          ' appends the individual entries.
          newEx.SetLogs(CPLogLevelType.Debug, CStr(count), "Total not valid fields:")
          newEx.Logs.Append(validateLogs)
        End If
      End If

    Catch ex As Exception
      newEx.CopyError(ex, False)
    Finally
      ' objOriginal is passed ByVal, so clearing it here affects only this local reference, not
      ' the caller's object.
      objOriginal = Nothing
      oMetadata = Nothing
      ' Errors are merged back into mCPEx only when the clone holds one, so a successful
      ' validation leaves mCPEx unchanged.
      If newEx.HasError Then
        mCPEx.CopyError(newEx, True)
      End If
      newEx.WriteLogs(False)
      newEx = Nothing
    End Try
    Return validateLogs
  End Function

  ''' <summary>
  ''' Runs the workflow rules for this opportunity and converts the highest severity reported into a
  ''' return code, where 0 means success. iReturn starts at -9, so an exception thrown before the
  ''' severity is mapped returns -9.
  ''' </summary>
  Private Function ValidateWorkFlow(ByVal iAction As Integer) As Integer
    Dim iHighestSeverity As Long = 0
    Dim oStack As New StackFrame
    Dim newEx As ApiException = mCPEx.Clone
    Dim iReturn As Integer = -9
    Dim objWF As Workflow.COMAPI.WorkflowAPI

    Try
      newEx.SetSource(oStack)
      oStack = Nothing
      newEx.SetLogs(CPLogLevelType.Info, CStr(iAction), "iAction : ")

      ' When ByPassWorkflow is True, no workflow API is created and the method returns 0.
      If ByPassWorkflow = False Then
        objWF = New Workflow.COMAPI.WorkflowAPI(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, mCPCon.ServerSettings.CommandTimeOut.ToString)

        ' Actions 1 and 2 receive the original workflow field values captured by an earlier
        ' action-5 call.
        If iAction = 1 Or iAction = 2 Then
          objWF.OrigWorkflowFieldValues = _dsOrigWorkflow
        End If
        ' CByte throws OverflowException for actions outside 0 to 255. The Catch records that
        ' exception and iReturn stays -9. The method also passes this object itself to the
        ' workflow API.
        iHighestSeverity = objWF.ValidateWorkflow(CByte(iAction), "Opportunity", OpportunityId, mCPCon.AlbezoUserId, Me)

        If iAction = 5 Then
          ' Stores the original field values returned for action 5 so that a later action-1 or
          ' action-2 call can compare against them.
          _dsOrigWorkflow = objWF.OrigWorkflowFieldValues
        End If
        ' Severity 1 maps to -90 and 3 to -91. Severity 5 maps to -8 and 0 to 0. Any other value,
        ' such as 2 or 4, maps to -9, and every non-zero result also records an error.
        Select Case iHighestSeverity
          Case 1
            iReturn = -90
            newEx.SetError(-90, "Workflow validation error in workflow state definition", False, "")
          Case 3
            iReturn = -91
            newEx.SetError(-91, "Workflow validation error no transition allowed", False, "")
          Case 5
            iReturn = -8
            newEx.SetError(-8, "Connection error in Workflow validation process", False, "")
          Case 0
            iReturn = 0
            newEx.SetLogs(CPLogLevelType.InfoLevel1, "Successful workflow validation", "")
          Case Else
            iReturn = -9
            newEx.SetError(-9, "Workflow validation error", False, "")
        End Select
      Else
        iReturn = 0
      End If

    Catch ex As Exception
      newEx.CopyError(ex, True)
    Finally
      ' Unlike ValidateMetadata, this copies the clone into mCPEx on every exit, successful or
      ' not, and then writes the mCPEx logs.
      mCPEx.CopyError(newEx, False)
      mCPEx.WriteLogs(False)
      newEx.Dispose()
      objWF = Nothing
    End Try
    Return iReturn

  End Function

  ''' <summary>
  ''' Validates the user-defined field XML for this opportunity by delegating to ApiUDF and
  ''' returning that object's result code. An exception returns -1 instead.
  ''' </summary>
  Private Function validateUDF() As Integer
    Dim newEx As ApiException = mCPEx.Clone
    newEx.SetSource(New StackFrame)
    Dim iRet As Integer = -9
    Try
      Dim oUDF As New ApiUDF
      With oUDF
        .Entity = CPEntity.Opportunity
        ' OpportunityId is passed as the owning id, so it should be set before this is called on
        ' an existing record.
        .EntityId = OpportunityId
        .CPConnection = mCPCon
        .sxmlUDF = _sxmlUDF
        ' MetadataCheck receives the BypassMetadataCheck value exactly as it is.
        .MetadataCheck = BypassMetadataCheck
      End With
      iRet = oUDF.Validate()
    Catch ex As Exception
      ' Any exception during setup or validation returns -1. The error is recorded only on the
      ' local clone newEx, which is not merged into mCPEx.
      iRet = -1
      newEx.CopyError(ex, True)
    End Try
    newEx = Nothing
    Return iRet
  End Function

#End Region
End Class
