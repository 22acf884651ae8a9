' Holds one sales opportunity in memory and moves it to and from the Opportunity table and its
' related tables. A constructor picks the connection settings and a write DBAccess object.
' GetOpportunity fills the properties from one row, callers change them, and Save inserts or
' updates according to Action, optionally adding a CustomerHistory trace and refreshing the
' opportunity item links. Read-only queries open a fresh DBAccess from GetDataAccess and release
' it in Finally, while writes share the object in DbAccessWrite through ExecuteWithTran, so
' several calls on one instance can join one transaction. A failing write rolls that shared object
' back, and the class itself never commits.
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataTypes
Namespace Opportunity
  Public Class Opportunity

#Region " Class level variables and Propeties, Constructors "

#Region "Private variables"

    ''' <summary>
    ''' Decides which SQL Save builds: Create produces an INSERT, Edit an UPDATE, and any other
    ''' value makes Save throw and return Guid.Empty.
    ''' </summary>
    Private m_Action As OpportunityAction
    Private m_Id As String
    Private m_Name As String
    Private m_AlternateName As String
    Private m_Customer As Identity
    Private m_Description As String
    Private m_SalesRep As Identity
    Private m_Request As Identity
    Private m_PrimaryContact As Identity
    Private m_OpportunityType As Identity
    Private m_BillingOffice As Identity
    ''' <summary>
    ''' BillingType holds the code that Save writes. BillingTypeDescription is filled only by
    ''' GetOpportunity, from the BillingType table's Code column, and Save never writes it back.
    ''' </summary>
    Private m_BillingType As String
    Private m_BillingTypeDescription As String
    Private m_FPBillingOffice As Identity
    Private m_StaffingWorkgroup As Identity
    Private m_Status As Identity
    ''' <summary>
    ''' Probability and RevenueForecast are kept as text but sent to the database as Double and
    ''' Currency. The Edit history path converts RevenueForecast with Convert.ToDecimal, so a
    ''' non-empty value must be numeric there.
    ''' </summary>
    Private m_Probability As String
    Private m_IncludeInForecast As Boolean
    Private m_RevenueForecast As String
    ''' <summary>
    ''' The close dates are held as strings. The constructors preset InitialClose and ActualClose to
    ''' today's short date in the current culture and leave RevisedClose empty; Save sends all three
    ''' as DateTime parameters.
    ''' </summary>
    Private m_InitialClose As String
    Private m_RevisedClose As String
    Private m_ActualClose As String
    Private m_AvailableToAll As Boolean
    ''' <summary>
    ''' The four outcome flags are independent booleans, and nothing in this class stops more than
    ''' one of them from being True at the same time.
    ''' </summary>
    Private m_OutcomeWon As Boolean
    Private m_OutcomeLost As Boolean
    Private m_OutcomeNoDecision As Boolean
    Private m_OutcomeOther As Boolean
    Private m_AwardedToCompetitor As Identity
    Private m_OutcomeDescription As String
    Private m_OpportunityCurrency As String
    Private m_OpportunityPriority As Identity
    Private m_Product As Identity
    Private m_Campaign As Identity
    Private m_CostCenter As Identity
    ''' <summary>
    ''' Locale identifier, defaulting to 1033 in both filling constructors. GetOpportunity
    ''' overwrites it only when the LCID column is not empty.
    ''' </summary>
    Private m_LCID As Int16
    Private m_LockBudget As Boolean
    ''' <summary>
    ''' Loaded by GetOpportunity only when the column has a value, and written by Save on both
    ''' insert and update.
    ''' </summary>
    Private m_FromUI As Boolean
    ''' <summary>
    ''' Filled only by GetOpportunity from the CreatedBy column. Save takes the user from its
    ''' parUpdatedBy argument instead of reading this field.
    ''' </summary>
    Private m_CreatedBy As Identity        ' @13451
    Private m_UpdatedBy As Identity        ' @13451
    ''' <summary>
    ''' Shared write connection. Save, the status history insert, and the member, competitor, sales
    ''' team and request entity changes all run through ExecuteWithTran on this object. Delete and
    ''' BatchUpdate use their own connection from GetDataAccess instead.
    ''' </summary>
    Private m_DbAccessWrite As DataAccess.DBAccess ' @11016 - transactional ops

#End Region

#Region "Properties"

    Public Property Id() As String
      Get
        Return Me.m_Id
      End Get
      Set(ByVal Value As String)
        m_Id = Value
      End Set
    End Property

    Public Property Name() As String
      Get
        Return Me.m_Name
      End Get
      Set(ByVal Value As String)
        m_Name = Value
      End Set
    End Property

    Public Property AlternateName() As String
      Get
        Return m_AlternateName
      End Get
      Set(ByVal Value As String)
        m_AlternateName = Value
      End Set
    End Property

    Public Property Customer() As Identity
      Get
        Return Me.m_Customer
      End Get
      Set(ByVal Value As Identity)
        m_Customer = Value
      End Set
    End Property

    Public Property Description() As String
      Get
        Return Me.m_Description
      End Get
      Set(ByVal Value As String)
        m_Description = Value
      End Set
    End Property

    Public Property SalesRep() As Identity
      Get
        Return Me.m_SalesRep
      End Get
      Set(ByVal Value As Identity)
        m_SalesRep = Value
      End Set
    End Property

    Public Property Request() As Identity
      Get
        Return Me.m_Request
      End Get
      Set(ByVal Value As Identity)
        m_Request = Value
      End Set
    End Property

    Public Property PrimaryContact() As Identity
      Get
        Return Me.m_PrimaryContact
      End Get
      Set(ByVal Value As Identity)
        m_PrimaryContact = Value
      End Set
    End Property

    Public Property OpportunityType() As Identity
      Get
        Return Me.m_OpportunityType
      End Get
      Set(ByVal Value As Identity)
        m_OpportunityType = Value
      End Set
    End Property

    Public Property BillingOffice() As Identity
      Get
        Return Me.m_BillingOffice
      End Get
      Set(ByVal Value As Identity)
        m_BillingOffice = Value
      End Set
    End Property

    Public Property BillingType() As String
      Get
        Return Me.m_BillingType
      End Get
      Set(ByVal Value As String)
        m_BillingType = Value
      End Set
    End Property

    Public Property BillingTypeDescription() As String
      Get
        Return Me.m_BillingTypeDescription
      End Get
      Set(ByVal Value As String)
        m_BillingTypeDescription = Value
      End Set
    End Property

    Public Property FPBillingOffice() As Identity
      Get
        Return Me.m_FPBillingOffice
      End Get
      Set(ByVal Value As Identity)
        m_FPBillingOffice = Value
      End Set
    End Property

    Public Property StaffingWorkgroup() As Identity
      Get
        Return Me.m_StaffingWorkgroup
      End Get
      Set(ByVal value As Identity)
        m_StaffingWorkgroup = value
      End Set
    End Property

    Public Property Status() As Identity
      Get
        Return Me.m_Status
      End Get
      Set(ByVal Value As Identity)
        m_Status = Value
      End Set
    End Property

    Public Property Probability() As String
      Get
        Return Me.m_Probability
      End Get
      Set(ByVal Value As String)
        m_Probability = Value
      End Set
    End Property

    Public Property IncludeInForecast() As Boolean
      Get
        Return Me.m_IncludeInForecast
      End Get
      Set(ByVal Value As Boolean)
        m_IncludeInForecast = Value
      End Set
    End Property

    Public Property RevenueForecast() As String
      Get
        Return Me.m_RevenueForecast
      End Get
      Set(ByVal Value As String)
        m_RevenueForecast = Value
      End Set
    End Property

    Public Property InitialClose() As String
      Get
        Return Me.m_InitialClose
      End Get
      Set(ByVal Value As String)
        m_InitialClose = Value
      End Set
    End Property

    Public Property RevisedClose() As String
      Get
        Return Me.m_RevisedClose
      End Get
      Set(ByVal Value As String)
        m_RevisedClose = Value
      End Set
    End Property

    Public Property ActualClose() As String
      Get
        Return Me.m_ActualClose
      End Get
      Set(ByVal Value As String)
        m_ActualClose = Value
      End Set
    End Property

    Public Property AvailableToAll() As Boolean
      Get
        Return Me.m_AvailableToAll
      End Get
      Set(ByVal Value As Boolean)
        m_AvailableToAll = Value
      End Set
    End Property

    Public Property OutcomeWon() As Boolean
      Get
        Return Me.m_OutcomeWon
      End Get
      Set(ByVal Value As Boolean)
        m_OutcomeWon = Value
      End Set
    End Property

    Public Property OutcomeLost() As Boolean
      Get
        Return Me.m_OutcomeLost
      End Get
      Set(ByVal Value As Boolean)
        m_OutcomeLost = Value
      End Set
    End Property

    Public Property OutcomeNoDecision() As Boolean
      Get
        Return Me.m_OutcomeNoDecision
      End Get
      Set(ByVal Value As Boolean)
        m_OutcomeNoDecision = Value
      End Set
    End Property

    Public Property OutcomeOther() As Boolean
      Get
        Return Me.m_OutcomeOther
      End Get
      Set(ByVal Value As Boolean)
        m_OutcomeOther = Value
      End Set
    End Property

    Public Property AwardedToCompetitor() As Identity
      Get
        Return Me.m_AwardedToCompetitor
      End Get
      Set(ByVal Value As Identity)
        m_AwardedToCompetitor = Value
      End Set
    End Property

    Public Property OutcomeDescription() As String
      Get
        Return Me.m_OutcomeDescription
      End Get
      Set(ByVal Value As String)
        m_OutcomeDescription = Value
      End Set
    End Property

    Public Property OpportunityCurrency() As String
      Get
        Return Me.m_OpportunityCurrency
      End Get
      Set(ByVal Value As String)
        m_OpportunityCurrency = Value
      End Set
    End Property

    Public Property OpportunityPriority() As Identity
      Get
        Return Me.m_OpportunityPriority
      End Get
      Set(ByVal Value As Identity)
        m_OpportunityPriority = Value
      End Set
    End Property

    Public Property Product() As Identity
      Get
        Return Me.m_Product
      End Get
      Set(Value As Identity)
        m_Product = Value
      End Set
    End Property

    Public Property Campaign() As Identity
      Get
        Return Me.m_Campaign
      End Get
      Set(ByVal Value As Identity)
        Me.m_Campaign = Value
      End Set
    End Property

    Public Property CostCenter() As Identity
      Get
        Return Me.m_CostCenter
      End Get
      Set(ByVal Value As Identity)
        m_CostCenter = Value
      End Set
    End Property

    Public Property LCID() As Int16
      Get
        Return Me.m_LCID
      End Get
      Set(ByVal Value As Int16)
        m_LCID = Value
      End Set
    End Property

    Public Property LockBudget() As Boolean
      Get
        Return Me.m_LockBudget
      End Get
      Set(ByVal Value As Boolean)
        m_LockBudget = Value
      End Set
    End Property

    Public Property FromUI() As Boolean
      Get
        Return Me.m_FromUI
      End Get
      Set(ByVal Value As Boolean)
        m_FromUI = Value
      End Set
    End Property


    ''' <summary>
    ''' Must be Create or Edit before Save is called. The second constructor does not assign it, so
    ''' it keeps the enum's default value unless the caller sets it.
    ''' </summary>
    Public Property Action() As OpportunityAction
      Get
        Return Me.m_Action
      End Get
      Set(ByVal Value As OpportunityAction)
        m_Action = Value
      End Set
    End Property

    Public ReadOnly Property CreatedBy() As Identity    ' @13451
      Get
        Return m_CreatedBy
      End Get
    End Property
    Public ReadOnly Property UpdatedBy() As Identity    ' @13451
      Get
        Return m_UpdatedBy
      End Get
    End Property

    ''' <summary>
    ''' Exposes the shared write object so the code that owns the instance can finish or inspect the
    ''' transaction that the write methods add to.
    ''' </summary>
    Public ReadOnly Property DbAccessWrite() As DataAccess.DBAccess     '@11016
      Get
        Return m_DbAccessWrite
      End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Connection settings are set only by the second constructor. While msConnectionString stays
    ''' empty, GetDataAccess and the Globalization object in Save both fall back to their
    ''' parameterless constructors.
    ''' </summary>
    Dim msProvider As String
    Dim msConnectionString As String = String.Empty
    ''' <summary>
    ''' CShort in the second constructor throws OverflowException when the timeout passed in is
    ''' above 32767.
    ''' </summary>
    Dim miCommandTimeout As Int16

    ''' <summary>
    ''' Builds a new opportunity for the given action with empty or default values.
    ''' msConnectionString still holds its String.Empty initializer when GetDataAccess runs here, so
    ''' without parDbAccessWrite the write object always comes from the parameterless DBAccess
    ''' constructor.
    ''' </summary>
    Public Sub New(parOpportunityAction As OpportunityAction, Optional ByVal parDbAccessWrite As DataAccess.DBAccess = Nothing)

      Dim oDba As DataAccess.DBAccess

      If parDbAccessWrite Is Nothing Then
        oDba = GetDataAccess()
      Else
        oDba = parDbAccessWrite
      End If

      Action = parOpportunityAction

      Id = String.Empty
      Name = String.Empty
      AlternateName = String.Empty
      Customer = New Identity()
      Description = String.Empty
      SalesRep = New Identity()
      PrimaryContact = New Identity()
      OpportunityType = New Identity()
      Request = New Identity()
      BillingOffice = New Identity()
      BillingType = String.Empty
      BillingTypeDescription = String.Empty
      ' These three start from the empty-Guid text rather than a blank Identity. Save passes them,
      ' along with SalesRep and PrimaryContact, through Utility.GetGUID instead of
      ' Utility.String2Guid.
      FPBillingOffice = New Identity(Guid.Empty.ToString())
      StaffingWorkgroup = New Identity(Guid.Empty.ToString())
      Status = New Identity()
      Probability = String.Empty
      RevenueForecast = String.Empty
      ' ToShortDateString follows the current culture, so the stored text depends on the thread's
      ' culture when later parsed as a DateTime parameter.
      InitialClose = DateTime.Today.ToShortDateString
      RevisedClose = String.Empty
      ActualClose = DateTime.Today.ToShortDateString
      AvailableToAll = True
      OutcomeWon = False
      OutcomeLost = False
      OutcomeNoDecision = False
      OutcomeOther = False
      AwardedToCompetitor = New Identity()
      OutcomeDescription = String.Empty
      OpportunityCurrency = String.Empty
      OpportunityPriority = New Identity()
      Product = New Identity()
      Campaign = New Identity()
      CostCenter = New Identity(Guid.Empty.ToString())
      LockBudget = False
      LCID = 1033     'default to English
      m_CreatedBy = New Identity()    ' @13451
      m_UpdatedBy = New Identity()    ' @13451

      m_DbAccessWrite = oDba

    End Sub
    ''' <summary>
    ''' Same defaults as the first constructor, but the provider and connection string are stored
    ''' first so GetDataAccess can build a DBAccess with them. Action is not set here, and
    ''' BillingTypeDescription is left as Nothing because this constructor does not assign it.
    ''' </summary>
    Public Sub New(ByVal sProvider As String, ByVal sConnectionString As String, ByVal iCommandTimeout As Integer, Optional ByVal parDbAccessWrite As DataAccess.DBAccess = Nothing)
      Dim oDba As DataAccess.DBAccess

      msProvider = sProvider
      msConnectionString = sConnectionString
      miCommandTimeout = CShort(iCommandTimeout)

      Id = String.Empty
      Name = String.Empty
      AlternateName = String.Empty
      Customer = New Identity()
      Description = String.Empty
      SalesRep = New Identity()
      PrimaryContact = New Identity()
      OpportunityType = New Identity()
      Request = New Identity()
      BillingOffice = New Identity()
      BillingType = String.Empty
      FPBillingOffice = New Identity(Guid.Empty.ToString())
      StaffingWorkgroup = New Identity(Guid.Empty.ToString())
      Status = New Identity()
      Probability = String.Empty
      RevenueForecast = String.Empty
      InitialClose = DateTime.Today.ToShortDateString
      RevisedClose = String.Empty
      ActualClose = DateTime.Today.ToShortDateString
      AvailableToAll = True
      OutcomeWon = False
      OutcomeLost = False
      OutcomeNoDecision = False
      OutcomeOther = False
      AwardedToCompetitor = New Identity()
      OutcomeDescription = String.Empty
      OpportunityCurrency = String.Empty
      OpportunityPriority = New Identity()
      Product = New Identity()
      Campaign = New Identity()
      CostCenter = New Identity(Guid.Empty.ToString())
      LockBudget = False
      LCID = 1033     'default to English
      m_CreatedBy = New Identity()    ' @13451
      m_UpdatedBy = New Identity()    ' @13451

      ' This must stay after the msConnectionString assignment above; moved earlier, GetDataAccess
      ' would see an empty string and ignore the settings passed in.
      If (parDbAccessWrite Is Nothing) Then
        oDba = GetDataAccess()
      Else
        oDba = parDbAccessWrite
      End If

      m_DbAccessWrite = oDba

    End Sub
    ''' <summary>
    ''' Leaves every field at its type default: no Identity objects, no connection settings and no
    ''' write object are created.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Returns a new DBAccess on each call, and each caller releases it with ReleaseObjects. A
    ''' connection string of length 0 or 1 counts as absent and gives the parameterless constructor.
    ''' </summary>
    Private Function GetDataAccess() As DataAccess.DBAccess
      If (msConnectionString.Length > 1) Then
        Return New DataAccess.DBAccess(msConnectionString, msProvider)
      Else
        Return New DataAccess.DBAccess()
      End If
    End Function

#End Region

#End Region

#Region " Public methods "

#Region "Retrieval methods"

    ''' <summary>
    ''' Loads one opportunity into this instance's properties and returns True, or sets errorMsg and
    ''' returns False. It opens its own connection, so DbAccessWrite is neither needed nor touched.
    ''' </summary>
    Public Function GetOpportunity(ByVal parOpportunityId As Guid, ByRef errorMsg As String) As Boolean
      Dim oDba As DataAccess.DBAccess = Nothing, oRow As DataRow, sSQL As String
      Dim oAlParams As ArrayList, oDs As DataSet, bRetVal As Boolean = True

      Try
        oAlParams = New ArrayList
        oDba = GetDataAccess()
        oAlParams.Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))

        ' The inner join to Customer means an opportunity whose customer row is missing returns no
        ' rows. If several RequestEntity links exist, the query returns several rows, and only the
        ' first is read below.
        sSQL = "SELECT o.*, c.Name AS CustomerName, c.AlternateName as CustomerAltName, res.Name AS SalesRepName, " & _
               "r.RequestId, r.RequestNum, r.Product, t.Code as BillingTypeDescription " & _
               " FROM (Opportunity o WITH (NOLOCK) INNER JOIN Customer c WITH (NOLOCK) ON (o.CustomerID = c.CustomerId)) " & _
               "LEFT JOIN Resources res ON (o.SalesRepId = res.ResourceId) " & _
               " LEFT OUTER JOIN RequestEntity re on o.OpportunityId = re.EntityId LEFT OUTER JOIN Request r on " & _
               "re.RequestId = r.RequestId " & _
               " LEFT OUTER JOIN BillingType t on o.BillingType = t.Code " & _
               " WHERE o.OpportunityId = @OpportunityId"

        oDs = oDba.ExecuteDataSet(sSQL, oAlParams, CommandType.Text, MissingSchemaAction.Add, 0)
        ' When no row matches, Rows(0) throws. The Catch turns that into False with the exception
        ' text in errorMsg, and properties set before the failure keep their new values.
        oRow = oDs.Tables(0).Rows(0)

        Id = oRow("OpportunityId").ToString()
        Name = oRow("Name").ToString()
        AlternateName = oRow("AlternateName").ToString
        ' Identity.SetValues is given the id, the name and the alternate name. Most references
        ' here get only an id, with empty name parts.
        Identity.SetValues(Customer, oRow("CustomerId").ToString(), oRow("CustomerName").ToString(), oRow("CustomerAltName").ToString)
        Description = oRow("Description").ToString()
        Identity.SetValues(SalesRep, oRow("SalesRepId").ToString(), oRow("SalesRepName").ToString(), "")
        Identity.SetValues(Request, oRow("RequestId").ToString(), oRow("RequestNum").ToString(), "")
        Identity.SetValues(PrimaryContact, oRow("PrimaryContactId").ToString(), "", "")
        Identity.SetValues(OpportunityType, oRow("OpportunityType").ToString(), "", "")
        Identity.SetValues(BillingOffice, oRow("BillingOfficeId").ToString(), "", "")
        BillingType = oRow("BillingType").ToString
        BillingTypeDescription = oRow("BillingTypeDescription").ToString
        Identity.SetValues(Me.FPBillingOffice, oRow("FPBillingOfficeId").ToString, "", "")
        Identity.SetValues(Me.StaffingWorkgroup, oRow("StaffingWorkgroupId").ToString, "", "")
        Identity.SetValues(Status, oRow("Status").ToString(), "", "")
        Probability = oRow("Probability").ToString()
        ' IncludeInForecast converts the raw value, so a DBNull throws and fails the whole load.
        ' The flags below go through ToString first, so only "True" or "False" text converts; an
        ' empty string throws FormatException.
        IncludeInForecast = Convert.ToBoolean(oRow("IncludeInForecast"))
        RevenueForecast = oRow("RevenueForecast").ToString()

        ' A NULL close date reads as an empty string and is skipped, so the constructor's default
        ' of today's date stays in place.
        If oRow("InitialClose").ToString() <> String.Empty Then InitialClose = oRow("InitialClose").ToString()
        If oRow("RevisedClose").ToString() <> String.Empty Then RevisedClose = oRow("RevisedClose").ToString()
        If oRow("ActualClose").ToString() <> String.Empty Then ActualClose = oRow("ActualClose").ToString()
        AvailableToAll = Convert.ToBoolean(oRow("AvailableToAll").ToString())
        OutcomeWon = Convert.ToBoolean(oRow("OutcomeWon").ToString())
        OutcomeLost = Convert.ToBoolean(oRow("OutcomeLost").ToString())
        OutcomeNoDecision = Convert.ToBoolean(oRow("OutcomeNoDecision").ToString())
        OutcomeOther = Convert.ToBoolean(oRow("OutcomeOther").ToString())
        Identity.SetValues(AwardedToCompetitor, oRow("AwardedToCompetitorId").ToString(), "", "")
        OutcomeDescription = oRow("OutcomeDescription").ToString()
        OpportunityCurrency = oRow("OpportunityCurrency").ToString()
        Identity.SetValues(OpportunityPriority, oRow("OpportunityPriority").ToString(), "", "")
        Identity.SetValues(Product, oRow("Product").ToString(), "", "")
        Identity.SetValues(Campaign, oRow("CampaignId").ToString(), "", "")
        Identity.SetValues(CostCenter, oRow("CostCenterId").ToString(), "", "")

        ' These three columns are guarded against NULL, so their constructor defaults (1033,
        ' False, False) stay in place when the column is empty.
        If oRow("LCID").ToString() <> String.Empty Then LCID = Convert.ToInt16(oRow("LCID").ToString())
        If oRow("LockBudget").ToString() <> String.Empty Then LockBudget = Convert.ToBoolean(oRow("LockBudget").ToString)
        If oRow("FromUI").ToString() <> String.Empty Then FromUI = Convert.ToBoolean(oRow("FromUI").ToString)

        ' @13451
        Identity.SetValues(m_CreatedBy, oRow("CreatedBy").ToString, "", "")
        Identity.SetValues(m_UpdatedBy, oRow("UpdatedBy").ToString, "", "")

      Catch ex As Exception
        ' The method name is prefixed so the caller can tell which call produced the message.
        errorMsg = "GetOpportunity --> " + ex.Message
        bRetVal = False
      Finally
        ' Runs on success and failure alike, so each read connection from GetDataAccess is
        ' released before returning.
        If (oDba IsNot Nothing) Then
          oDba.ReleaseObjects()
        End If
        oDba = Nothing
      End Try
      Return bRetVal
    End Function

#End Region

#Region "Create / Edit methods"

    ''' <summary>
    ''' Writes this instance as a new or changed Opportunity row and returns its id, or Guid.Empty
    ''' with errorMsg set on failure. The last five flags decide whether the item link tables and
    ''' Opp_SaveOpportunityItems are touched. All writes go through DbAccessWrite, and a separate
    ''' read connection serves the lookups.
    ''' </summary>
    Public Function Save(ByVal parLanguageId As String, ByVal parLanguageCode As String, ByVal parHistoryComments As String, _
                         ByVal parCustomerId As Guid, ByVal parUpdatedBy As Guid, ByVal parStatusTrace As String, ByVal parRevisedCloseTrace As String, _
                         ByVal parClosedTrace As String, ByVal parHistoryId As Guid, ByVal parTimeStamp As DateTime, ByVal bServices As Boolean, ByVal bFixedFees As Boolean, ByVal bProducts As Boolean, _
                         ByVal bExpenses As Boolean, ByVal bAssosiation As Boolean, ByRef errorMsg As String) As Guid
      Dim oSb As New Text.StringBuilder(1024), oAlParams As New ArrayList
      Dim sSqlCustHistory As String = String.Empty, oAlCustHistoryParams As New ArrayList
      Dim objId As Object, RetVal As Guid = Guid.Empty
      Dim bCustomerHistoryTracking As Boolean = False, oDba As DataAccess.DBAccess = Nothing
      Dim oHtResourceInfo As Collections.Hashtable = Nothing, oGlobation As Globalization                      ' @10202
      Dim oHtLabels As Collections.Hashtable, oSbTrace As Text.StringBuilder                                    '
      Dim dRevenueForecastCurrent As Decimal = -1, dRevenueForecastOriginal As Decimal = -1
      Dim sFpBillingOffice As String = String.Empty
      Dim sDeleteFilterEntryCommand As String = String.Empty
      Dim bFpChanged As Boolean = False

      Try
        ' On Create an empty Id, or one holding the empty Guid, gets a fresh Guid; otherwise the
        ' caller's Id is kept. Edit always uses the existing Id.
        If m_Action = OpportunityAction.Create Then
          If String.IsNullOrEmpty(Id) OrElse Utility.IsEmptyGuid(Id) Then
            RetVal = Guid.NewGuid
          Else
            RetVal = Utility.GetGUID(Id)
          End If
        Else
          ' Edit operation: Id must exist
          RetVal = Utility.GetGUID(Id)
          ' The stored value is read before the UPDATE runs, so the comparison after the write can
          ' tell whether this save changed it.
          Dim oppGuid = Me.getFPBillingOffice(Utility.GetGUID(Id))
          sFpBillingOffice = oppGuid.ToString()
        End If

        ' Prepare common parameter list
        With oAlParams
          ' One parameter list serves both the INSERT and the UPDATE. @CreatedBy is added only on
          ' Create, because the UPDATE text has no CreatedBy column.
          .Add(New DataAccess.CPDBParameter("@Name", DbType.String, Name))
          .Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, RetVal))
          .Add(New DataAccess.CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
          .Add(New DataAccess.CPDBParameter("@Description", DbType.String, Description))
          .Add(New DataAccess.CPDBParameter("@SalesRepId", DbType.Guid, Utility.GetGUID(SalesRep.Id)))
          .Add(New DataAccess.CPDBParameter("@PrimaryContactId", DbType.Guid, Utility.GetGUID(PrimaryContact.Id)))
          .Add(New DataAccess.CPDBParameter("@OpportunityType", DbType.Guid, Utility.String2Guid(OpportunityType.Id, True)))
          .Add(New DataAccess.CPDBParameter("@Status", DbType.Guid, Utility.String2Guid(Status.Id, True)))
          .Add(New DataAccess.CPDBParameter("@Probability", DbType.Double, OpportunityHelper.EmptyStrToNull(Probability)))
          .Add(New DataAccess.CPDBParameter("@IncludeInForecast", DbType.Boolean, IncludeInForecast))
          .Add(New DataAccess.CPDBParameter("@RevenueForecast", DbType.Currency, OpportunityHelper.EmptyStrToNull(RevenueForecast)))
          .Add(New DataAccess.CPDBParameter("@InitialClose", DbType.DateTime, OpportunityHelper.EmptyStrToNull(InitialClose)))
          .Add(New DataAccess.CPDBParameter("@RevisedClose", DbType.DateTime, OpportunityHelper.EmptyStrToNull(RevisedClose)))
          .Add(New DataAccess.CPDBParameter("@ActualClose", DbType.DateTime, OpportunityHelper.EmptyStrToNull(ActualClose)))
          .Add(New DataAccess.CPDBParameter("@AvailableToAll", DbType.Boolean, AvailableToAll))
          .Add(New DataAccess.CPDBParameter("@OutcomeWon", DbType.Boolean, OutcomeWon))
          .Add(New DataAccess.CPDBParameter("@OutcomeLost", DbType.Boolean, OutcomeLost))
          .Add(New DataAccess.CPDBParameter("@OutcomeNoDecision", DbType.Boolean, OutcomeNoDecision))
          .Add(New DataAccess.CPDBParameter("@OutcomeOther", DbType.Boolean, OutcomeOther))
          .Add(New DataAccess.CPDBParameter("@AwardedToCompetitorId", DbType.Guid, Utility.String2Guid(AwardedToCompetitor.Id, True)))
          .Add(New DataAccess.CPDBParameter("@OutcomeDescription", DbType.String, OpportunityHelper.EmptyStrToNull(OutcomeDescription)))
          .Add(New DataAccess.CPDBParameter("@OpportunityCurrency", DbType.String, OpportunityHelper.EmptyStrToNull(OpportunityCurrency)))
          .Add(New DataAccess.CPDBParameter("@CampaignId", DbType.Guid, Utility.String2Guid(Campaign.Id, True)))
          If m_Action = OpportunityAction.Create Then
            .Add(New DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, Utility.String2Guid(parUpdatedBy.ToString, True)))
          End If
          .Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, Utility.String2Guid(parUpdatedBy.ToString, True)))
          .Add(New DataAccess.CPDBParameter("@BillingOfficeId", DbType.Guid, Utility.String2Guid(BillingOffice.Id, True)))
          .Add(New DataAccess.CPDBParameter("@BillingType", DbType.String, OpportunityHelper.EmptyStrToNull(BillingType)))
          .Add(New DataAccess.CPDBParameter("@AlternateName", DbType.String, OpportunityHelper.EmptyStrToNull(AlternateName)))
          .Add(New DataAccess.CPDBParameter("@LCID", DbType.Int16, LCID))
          .Add(New DataAccess.CPDBParameter("@LockBudget", DbType.Boolean, LockBudget))
          .Add(New DataAccess.CPDBParameter("@OpportunityPriority", DbType.Guid, Utility.String2Guid(OpportunityPriority.Id, True)))
          .Add(New DataAccess.CPDBParameter("@Product", DbType.Guid, Utility.String2Guid(Product.Id, True)))
          .Add(New DataAccess.CPDBParameter("@FPBillingOfficeId", DbType.Guid, Utility.GetGUID(FPBillingOffice.Id)))
          .Add(New DataAccess.CPDBParameter("@StaffingWorkgroupId", DbType.Guid, Utility.GetGUID(StaffingWorkgroup.Id)))
          .Add(New DataAccess.CPDBParameter("@CostCenterId", DbType.Guid, Utility.GetGUID(CostCenter.Id)))
          .Add(New DataAccess.CPDBParameter("@FromUI", DbType.Boolean, Me.FromUI))
        End With

        ' This read connection is separate from DbAccessWrite. It serves the settings query, the
        ' status and revenue lookups and GetResourceInfo, and it is released in Finally.
        oDba = GetDataAccess()

        'Process @4451 Start
        objId = oDba.ExecuteScalar("SELECT CustomerHistoryTracking FROM ServerSettings WITH (NOLOCK)", Nothing, CommandType.Text, 0)
        ' Convert.ToBoolean returns False when ExecuteScalar yields Nothing, so a missing
        ' ServerSettings row turns history tracking off.
        bCustomerHistoryTracking = Convert.ToBoolean(objId)

        ' A history row is prepared only when tracking is on and GetResourceInfo found the user.
        ' An empty parHistoryId is replaced with a new Guid so the history insert always has a
        ' key.
        If (bCustomerHistoryTracking) Then
          ' Get user resource info
          oHtResourceInfo = GetResourceInfo(parUpdatedBy)

          ' If oHtResourceInfo.Count = 0, user is public, skip history trace generation
          If (parHistoryId.ToString() = String.Empty OrElse parHistoryId = Guid.Empty) Then parHistoryId = Guid.NewGuid()
          If Convert.IsDBNull(parTimeStamp) Then parTimeStamp = Utility.GetDbTimeStamp()
          'Process @4451 End
        End If

        ' Built with the same settings as GetDataAccess, so labels come from the same database as
        ' the data.
        If (msConnectionString.Length > 1) Then
          oGlobation = New Globalization(msProvider, msConnectionString, String.Empty)
        Else
          oGlobation = New Globalization()
        End If
        Select Case m_Action
          Case OpportunityAction.Create

            With oSb
              ' CreatedOn and UpdatedOn come from GETDATE(), so they carry the database server's
              ' clock, not the caller's.
              .Append("INSERT INTO Opportunity (")
              .Append("CustomerId, OpportunityId, Name, Description, SalesRepId, PrimaryContactId, OpportunityType, ")
              .Append("Status, Probability, IncludeInForecast, RevenueForecast, InitialClose, RevisedClose, ActualClose, ")
              .Append("AvailableToAll, OutcomeWon, OutcomeLost, OutcomeNoDecision, OutcomeOther, ")
              .Append("AwardedToCompetitorId, OutcomeDescription, OpportunityCurrency, CampaignId, ")
              .Append("CreatedOn, CreatedBy, UpdatedOn, UpdatedBy, BillingOfficeId, ")
              .Append("BillingType, AlternateName, LCID, LockBudget, OpportunityPriority, Product, ")
              .Append("FPBillingOfficeId, StaffingWorkgroupId, CostCenterId, FromUI")
              .Append(") VALUES (")
              .Append("@CustomerId, @OpportunityId, @Name, @Description, @SalesRepId, @PrimaryContactId, @OpportunityType, ")
              .Append("@Status, @Probability, @IncludeInForecast, @RevenueForecast, @InitialClose, @RevisedClose, @ActualClose, ")
              .Append("@AvailableToAll, @OutcomeWon, @OutcomeLost, @OutcomeNoDecision, @OutcomeOther, ")
              .Append("@AwardedToCompetitorId, @OutcomeDescription, @OpportunityCurrency, @CampaignId, ")
              .Append("GETDATE(), @CreatedBy, GETDATE(), @UpdatedBy, @BillingOfficeId, ")
              .Append("@BillingType, @AlternateName, @LCID, @LockBudget, @OpportunityPriority, @Product, ")
              .Append("@FPBillingOfficeId, @StaffingWorkgroupId, @CostCenterId, @FromUI")
              .Append(")")
            End With

            If (bCustomerHistoryTracking) Then

              ' GetResourceInfo returns an empty table when the user is missing or deleted, and in
              ' that case no history row is written.
              If oHtResourceInfo.Count > 0 Then

                ' Looks up the caption text for the listed keys in the caller's language. Each
                ' caption becomes the label half of a trace pair.
                oHtLabels = oGlobation.GetStrings(parLanguageId, parLanguageCode, New String() {"64466", "95739", "96146", "64051"})
                Dim strOppInitialCloseDate As String = String.Empty
                If InitialClose.Length > 0 Then strOppInitialCloseDate = InitialClose

                ' dRevenueForecastCurrent stays at -1 when the text is not numeric, and -1 is what
                ' hides the revenue pair below.
                If Not Convert.IsDBNull(RevenueForecast) AndAlso IsNumeric(RevenueForecast) Then dRevenueForecastCurrent = Convert.ToDecimal(RevenueForecast)

                oSbTrace = New Text.StringBuilder(512)

                ' Trace format: each pair is label "|2||" value, and pairs are joined by "|1||".
                ' For example "A|2||B|1||C|2||D" is shown by GetOpportunityHistoryTrace as the
                ' lines "A B" and "C D".
                oSbTrace.Append(oHtLabels.Item("64466") & "|2||" & oHtResourceInfo("Name"))
                oSbTrace.Append("|1||" & oHtLabels.Item("95739") & "|2||" & strOppInitialCloseDate)
                If dRevenueForecastCurrent >= 0 Then
                  ' FormatNumber with two decimals and all three TriState options False gives
                  ' 1234.5 as "1234.50" with no grouping, and 0.5 as ".50" with no leading zero.
                  oSbTrace.Append("|1||" & oHtLabels.Item("96146") & "|2||" & FormatNumber(dRevenueForecastCurrent, 2, TriState.False, TriState.False, TriState.False))
                End If

                ' A non-empty Status.Id must be Guid text, or New Guid throws and Save fails. A
                ' status that is missing or marked deleted simply leaves the status pair out.
                If Status.Id <> String.Empty Then
                  Dim dr As IDataReader
                  Dim oAlParamsTemp As New ArrayList
                  oAlParamsTemp.Add(New DataAccess.CPDBParameter("@Code", DbType.Guid, New Guid(Status.Id)))

                  dr = oDba.ExecuteReader("SELECT Description FROM OpportunityStatus WHERE Code = @Code AND Deleted = 0", oAlParamsTemp, CommandType.Text, CommandBehavior.Default, 0)

                  If (dr.Read()) Then
                    oSbTrace.Append("|1||" & oHtLabels.Item("64051") & "|2||" & dr("Description").ToString)
                  End If

                  ' The reader is closed before the next command runs on the same read connection.
                  dr.Dispose()
                  dr = Nothing
                End If

                ' The history insert is only prepared here and runs at the end, after the
                ' opportunity write. Filter 2 is the value that GetOpportunityHistoryTrace selects
                ' on.
                sSqlCustHistory = "INSERT INTO CustomerHistory (CustomerId, HistoryId, ReferenceId, CustomerHistoryType, Filter, Trace, Comments, CreatedBy, CreatedOn) VALUES (@CustomerId, @HistoryId, @ReferenceId, @CustomerHistoryType, @Filter, @Trace, @Comments, @CreatedBy, @CreatedOn)"
                With oAlCustHistoryParams
                  .Add(New DataAccess.CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
                  .Add(New DataAccess.CPDBParameter("@HistoryId", DbType.Guid, parHistoryId))
                  .Add(New DataAccess.CPDBParameter("@ReferenceId", DbType.Guid, RetVal))
                  .Add(New DataAccess.CPDBParameter("@CustomerHistoryType", DbType.String, "Opportunity"))
                  .Add(New DataAccess.CPDBParameter("@Filter", DbType.Int16, 2))
                  .Add(New DataAccess.CPDBParameter("@Trace", DbType.String, oSbTrace.ToString))
                  .Add(New DataAccess.CPDBParameter("@Comments", DbType.String, parHistoryComments))
                  .Add(New DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, parUpdatedBy))
                  .Add(New DataAccess.CPDBParameter("@CreatedOn", DbType.DateTime, parTimeStamp))
                End With

              End If
            End If

          Case OpportunityAction.Edit

            ' The UPDATE rewrites every column, including CustomerId, and leaves CreatedOn and
            ' CreatedBy untouched.
            With oSb
              .Append("UPDATE Opportunity SET ")
              .Append("CustomerId = @CustomerId, ")
              .Append("Name = @Name, ")
              .Append("Description = @Description, ")
              .Append("SalesRepId = @SalesRepId, ")
              .Append("PrimaryContactId = @PrimaryContactId, ")
              .Append("OpportunityType = @OpportunityType, ")
              .Append("Status = @Status, ")
              .Append("Probability = @Probability, ")
              .Append("IncludeInForecast = @IncludeInForecast, ")
              .Append("RevenueForecast = @RevenueForecast, ")
              .Append("InitialClose = @InitialClose, ")
              .Append("RevisedClose = @RevisedClose, ")
              .Append("ActualClose = @ActualClose, ")
              .Append("AvailableToAll = @AvailableToAll, ")
              .Append("OutcomeWon = @OutcomeWon, ")
              .Append("OutcomeLost = @OutcomeLost, ")
              .Append("OutcomeNoDecision = @OutcomeNoDecision, ")
              .Append("OutcomeOther = @OutcomeOther, ")
              .Append("AwardedToCompetitorId = @AwardedToCompetitorId, ")
              .Append("OutcomeDescription = @OutcomeDescription, ")
              .Append("OpportunityCurrency = @OpportunityCurrency, ")
              .Append("CampaignId = @CampaignId, ")
              .Append("UpdatedOn = GETDATE(), ")
              .Append("UpdatedBy = @UpdatedBy, ")
              .Append("BillingOfficeId = @BillingOfficeId, ")
              .Append("BillingType = @BillingType, ")
              .Append("AlternateName = @AlternateName, ")
              .Append("LCID = @LCID, ")
              .Append("LockBudget = @LockBudget, ")
              .Append("OpportunityPriority = @OpportunityPriority, ")
              .Append("Product = @Product, ")
              .Append("FPBillingOfficeId = @FPBillingOfficeId, ")
              .Append("StaffingWorkgroupId = @StaffingWorkgroupId, ")
              .Append("CostCenterId = @CostCenterId, ")
              .Append("FromUI = @FromUI")
              .Append(" WHERE OpportunityId = @OpportunityId")
            End With

            If (bCustomerHistoryTracking) Then
              If oHtResourceInfo.Count > 0 Then
                ' On Edit the trace starts with the caption and the user's name. The caller's
                ' status, revised close and closed traces are appended as ready-made pairs when
                ' they are not empty.
                oHtLabels = oGlobation.GetStrings(parLanguageId, parLanguageCode, New String() {"64475", "96146"})
                oSbTrace = New Text.StringBuilder(512)
                oSbTrace.Append(oHtLabels.Item("64475") & "|2||" & oHtResourceInfo("Name"))
                If parStatusTrace.Length <> 0 Then oSbTrace.Append("|1||" + parStatusTrace)
                If parRevisedCloseTrace.Length <> 0 Then oSbTrace.Append("|1||" + parRevisedCloseTrace)
                If parClosedTrace.Length <> 0 Then oSbTrace.Append("|1||" + parClosedTrace)

                'update history if revenue changes.
                dRevenueForecastOriginal = -1

                ' Reads the stored forecast before the UPDATE at the end of Save runs, so the old
                ' value is still there. ISNULL maps a NULL forecast to -1, the same marker used
                ' for "no value" on the new side.
                Dim dr As IDataReader
                Dim oAlParamsTemp As New ArrayList
                oAlParamsTemp.Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, RetVal))
                dr = oDba.ExecuteReader("SELECT ISNULL(RevenueForecast, -1) AS Rev FROM Opportunity WITH (NOLOCK) WHERE OpportunityId = @OpportunityId", oAlParamsTemp, CommandType.Text, CommandBehavior.Default, 0)

                If dr.Read Then
                  If dr.Item("Rev").ToString <> String.Empty Then
                    dRevenueForecastOriginal = Convert.ToDecimal(dr.Item("Rev"))
                  End If
                End If
                dr.Dispose()

                ' Unlike the Create branch there is no IsNumeric check here, so non-numeric text
                ' throws and Save returns Guid.Empty.
                If Not Convert.IsDBNull(RevenueForecast) AndAlso RevenueForecast.Length > 0 Then
                  dRevenueForecastCurrent = Convert.ToDecimal(RevenueForecast)
                End If

                ' A pair is added only on a change. For example, old 500 and new 750 adds
                ' "750.00", while clearing the field (old 500, new -1) adds the caption with an
                ' empty value; if both are -1, nothing is added.
                If dRevenueForecastCurrent <> dRevenueForecastOriginal Then
                  oSbTrace.Append("|1||" & oHtLabels.Item("96146") & "|2||" & IIf(dRevenueForecastCurrent > -1, FormatNumber(dRevenueForecastCurrent, 2, TriState.False, _
                                                                                                                                           TriState.False, TriState.False), String.Empty))
                End If


                sSqlCustHistory = "INSERT INTO CustomerHistory (CustomerId, HistoryId, ReferenceId, CustomerHistoryType, Filter, Trace, Comments, CreatedBy, CreatedOn) VALUES (@CustomerId, @HistoryId, @ReferenceId, @CustomerHistoryType, @Filter, @Trace, @Comments, @CreatedBy, @CreatedOn)"
                With oAlCustHistoryParams
                  .Add(New DataAccess.CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
                  .Add(New DataAccess.CPDBParameter("@HistoryId", DbType.Guid, parHistoryId))
                  .Add(New DataAccess.CPDBParameter("@ReferenceId", DbType.Guid, RetVal))
                  .Add(New DataAccess.CPDBParameter("@CustomerHistoryType", DbType.String, "Opportunity"))
                  .Add(New DataAccess.CPDBParameter("@Filter", DbType.Int16, 2))
                  .Add(New DataAccess.CPDBParameter("@Trace", DbType.String, oSbTrace.ToString))
                  .Add(New DataAccess.CPDBParameter("@Comments", DbType.String, parHistoryComments))
                  .Add(New DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, parUpdatedBy))
                  .Add(New DataAccess.CPDBParameter("@CreatedOn", DbType.DateTime, parTimeStamp))
                End With
              End If
            End If

          Case Else
            ' Reached when Action holds neither value; the Catch turns this into Guid.Empty with
            ' the message in errorMsg.
            Throw New Exception("Invalid OpportunityAction value (must be either Create or Edit, found: " + m_Action.ToString() + ")")
        End Select

        ' The opportunity row is written before the history row and before the item updates, all
        ' inside DbAccessWrite's transaction.
        DbAccessWrite.ExecuteWithTran(oSb.ToString(), oAlParams, CommandType.Text, 0)
        ' sSqlCustHistory is empty when the user lookup came back empty, so no history row is
        ' written in that case.
        If bCustomerHistoryTracking AndAlso sSqlCustHistory.Length > 0 Then DbAccessWrite.ExecuteWithTran(sSqlCustHistory, oAlCustHistoryParams, CommandType.Text, 0)

        'delete FP Filter
        If (sFpBillingOffice.ToUpper.Replace("{", "").Replace("}", "") <> FPBillingOffice.Id.ToUpper.Replace("{", "").Replace("}", "")) Then
          ' Braces and case are stripped before comparing, so "{ab...}" and "AB..." match. On
          ' Create, sFpBillingOffice is empty while the Id at least holds the empty-Guid text, so
          ' this delete runs for every new opportunity.
          sDeleteFilterEntryCommand = "delete from OpportunityFilters where Opportunity=?"
          oAlParams.Clear()
          oAlParams.Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, RetVal))
          DbAccessWrite.ExecuteWithTran(sDeleteFilterEntryCommand, oAlParams, CommandType.Text, 0)

          ' Only an Edit reports a change to the stored procedure below; a Create never sets
          ' @FPChanged.
          If m_Action = OpportunityAction.Edit Then
            bFpChanged = True
          End If
        End If

        ' Update opportunity items
        If (bServices Or bFixedFees Or bProducts Or bExpenses Or bAssosiation) Then

          ' Each delete clears one work-source link table for this opportunity unless RecordLock
          ' holds a row for it of that record type created by the saving user. The ? placeholders
          ' are bound by position.
          sDeleteFilterEntryCommand = "Delete from IP_OppServiceWrkSourceLink where OpportunityId=? and OpportunityId not in (select RecordId from RecordLock WITH (NOLOCK) where RecordType='FSA' and CreatedBy=?); " & _
              "Delete from IP_OppFixedFeeWrkSourceLink where OpportunityId=? and OpportunityId not in (select RecordId from RecordLock WITH (NOLOCK) where RecordType='FSA' and CreatedBy=?); " & _
              "Delete from IP_OppDetailWrkSourceLink where OpportunityId=? and OpportunityId not in (select RecordId from RecordLock WITH (NOLOCK) where RecordType='FSA' and CreatedBy=?); " & _
              "Delete from IP_OppExpenseWrkSourceLink where OpportunityId=? and OpportunityId not in (select RecordId from RecordLock WITH (NOLOCK) where RecordType='FSA' and CreatedBy=?); "

          ' The parameters must stay in OpportunityId, CreatedBy pairs in this order to match the
          ' four positional placeholder pairs above.
          oAlParams.Clear()
          oAlParams.Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, RetVal))
          oAlParams.Add(New DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, parUpdatedBy))
          oAlParams.Add(New DataAccess.CPDBParameter("@OpportunityId1", DbType.Guid, RetVal))
          oAlParams.Add(New DataAccess.CPDBParameter("@CreatedBy1", DbType.Guid, parUpdatedBy))
          oAlParams.Add(New DataAccess.CPDBParameter("@OpportunityId2", DbType.Guid, RetVal))
          oAlParams.Add(New DataAccess.CPDBParameter("@CreatedBy2", DbType.Guid, parUpdatedBy))
          oAlParams.Add(New DataAccess.CPDBParameter("@OpportunityId3", DbType.Guid, RetVal))
          oAlParams.Add(New DataAccess.CPDBParameter("@CreatedBy3", DbType.Guid, parUpdatedBy))

          DbAccessWrite.ExecuteWithTran(sDeleteFilterEntryCommand, oAlParams, CommandType.Text, 0)

          oAlParams.Clear()
          oAlParams.Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, RetVal))

          ' An empty Id is sent as DBNull. Any other value must parse as a Guid, or the
          ' constructor throws and the whole save rolls back.
          If (FPBillingOffice.Id.Length > 0) Then
            oAlParams.Add(New DataAccess.CPDBParameter("@FPBillingOfficeId", DbType.Guid, New Guid(FPBillingOffice.Id)))
          Else
            oAlParams.Add(New DataAccess.CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
          End If
          oAlParams.Add(New DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parUpdatedBy))
          oAlParams.Add(New DataAccess.CPDBParameter("@FPChanged", DbType.Boolean, bFpChanged))
          ' Each flag tells the procedure which item group to save; the products flag is passed as
          ' @bSaveDetails.
          oAlParams.Add(New DataAccess.CPDBParameter("@bSaveServices", DbType.Boolean, bServices))
          oAlParams.Add(New DataAccess.CPDBParameter("@bSaveDetails", DbType.Boolean, bProducts))
          oAlParams.Add(New DataAccess.CPDBParameter("@bSaveExpenses", DbType.Boolean, bExpenses))
          oAlParams.Add(New DataAccess.CPDBParameter("@bSaveFixedFees", DbType.Boolean, bFixedFees))
          oAlParams.Add(New DataAccess.CPDBParameter("@bSaveAssosiation", DbType.Boolean, bAssosiation))


          ' Apply object level t/x context to the stored procedure batch update
          DbAccessWrite.ExecuteWithTran("Opp_SaveOpportunityItems", oAlParams, CommandType.StoredProcedure, 0)

        End If

      Catch ex As Exception
        ' The rollback undoes everything pending on the shared write object, including writes made
        ' by earlier calls on the same instance, not only this save.
        If (DbAccessWrite IsNot Nothing) Then
          DbAccessWrite.RollbackTran()
          DbAccessWrite.ReleaseObjects()
        End If
        errorMsg = "Save --> " + ex.Message
        ' Guid.Empty is the failure signal; a successful save always returns a non-empty id.
        RetVal = Guid.Empty
      Finally
        ' Only the read connection is released here; the write object is released only in the
        ' failure path.
        If oDba IsNot Nothing Then
          oDba.ReleaseObjects()
        End If
        oDba = Nothing
        oGlobation = Nothing
      End Try

      Return RetVal

    End Function

#End Region

#Region "Delete methods"

    ''' <summary>
    ''' Runs the DeleteOpportunity procedure on its own connection, outside DbAccessWrite's
    ''' transaction. It returns the procedure's result sets, or Nothing with errorMsg set on
    ''' failure.
    ''' </summary>
    Public Function Delete(ByVal parOpportunityId As Guid, ByVal parUpdatedBy As Guid, ByRef errorMsg As String) As DataSet

      Dim oDba As DataAccess.DBAccess = Nothing, oDs As DataSet = Nothing, oAlParams As ArrayList
      Dim sSQL As String, parDeleted As Boolean = False

      Try
        oAlParams = New ArrayList
        oDba = GetDataAccess()
        With oAlParams
          .Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
          .Add(New DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parUpdatedBy))
          ' @deleted is sent as an output parameter in the EXEC text, but the method returns only
          ' the DataSet.
          .Add(New DataAccess.CPDBParameter("@deleted", DbType.Boolean, parDeleted, ParameterDirection.Output))
        End With

        sSQL = "EXEC DeleteOpportunity @OpportunityId, @ResourceId, @deleted"

        oDs = oDba.ExecuteDataSet(sSQL, oAlParams, CommandType.Text, MissingSchemaAction.Add, 0)

      Catch ex As Exception
        oDs = Nothing
        errorMsg = "Delete --> " + ex.Message
      Finally
        If (oDba IsNot Nothing) Then
          oDba.ReleaseObjects()
        End If
        oDba = Nothing

      End Try

      Return oDs

    End Function

#End Region

#Region "Opportunity history operations"
    ''' <summary>
    ''' Builds a readable history text for one opportunity from its CustomerHistory rows. It returns
    ''' an empty string for the empty Guid or on any error.
    ''' </summary>
    Public Function GetOpportunityHistoryTrace(ByVal parOpportunityId As Guid, ByVal parHistoryCommentCaption As String) As String
      If parOpportunityId = Guid.Empty Then Return String.Empty
      Dim oDba As DataAccess.DBAccess = Nothing, sSQL As String, oAlParams As ArrayList, oDs As DataSet, oDr As DataRow, i As Integer, sTrace() As String
      Dim oSb As Text.StringBuilder, sRetVal As String = String.Empty

      Try
        oSb = New Text.StringBuilder(1024)

        oDba = GetDataAccess()
        oAlParams = New ArrayList
        ' Filter = 2 selects the rows Save writes for opportunities, oldest first.
        sSQL = "SELECT Trace, Comments, CreatedOn FROM CustomerHistory WHERE ReferenceId = @OpportunityId AND Filter = 2 ORDER BY CreatedOn"

        oAlParams.Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
        oDs = oDba.ExecuteDataSet(sSQL, oAlParams, CommandType.Text, MissingSchemaAction.Add, 0)

        For Each oDr In oDs.Tables(0).Rows
          oSb.Append(oDr("CreatedOn").ToString() + vbCrLf)

          ' Splitting turns each pair into one line. For example "A|2||B|1||C|2||D" becomes "A B"
          ' and "C D", each followed by vbCrLf.
          sTrace = oDr("Trace").ToString().Replace("|2||", " ").Split(New String() {"|1||"}, StringSplitOptions.None)
          For i = 0 To sTrace.Length - 1
            oSb.Append(sTrace(i) + vbCrLf)
          Next i

          ' Comments get a line of their own, prefixed by the caller's caption, and a blank line
          ' separates entries.
          If oDr("Comments").ToString().Length > 0 Then oSb.Append(parHistoryCommentCaption + oDr("Comments").ToString() + vbCrLf)
          oSb.Append(vbCrLf)
        Next oDr

        sRetVal = oSb.ToString()

      Catch ex As Exception
        ' Failures are swallowed, so callers cannot tell an error apart from an opportunity with
        ' no history.
        sRetVal = String.Empty
      Finally
        If (oDba IsNot Nothing) Then
          oDba.ReleaseObjects()
          oDba = Nothing
        End If
      End Try

      Return sRetVal

    End Function

    ''' <summary>
    ''' Records one status change for an opportunity in the shared write transaction. It returns
    ''' False with errorMsg set on invalid input or failure.
    ''' </summary>
    Public Function InsertOpportunityStatusHistory(ByVal parCustomerId As Guid, ByVal parOpportunityId As Guid, ByVal parStatusId As Guid,
            ByVal parProbability As Decimal, ByVal parUpdatedBy As Guid, ByRef errorMsg As String) As Boolean
      Dim oAlParams As ArrayList, bRetVal As Boolean = True, sSql As String, oGuid As Guid

      Try
        ' Every id must be non-empty, and probability must lie between 0 and 100 inclusive: 100
        ' passes, while 100.5 and -1 are rejected before any SQL runs.
        If parCustomerId = Guid.Empty OrElse parOpportunityId = Guid.Empty OrElse parStatusId = Guid.Empty _
        OrElse parUpdatedBy = Guid.Empty OrElse parProbability < 0 OrElse parProbability > 100 Then
          errorMsg = "InsertOpportunityStatusHistory --> Invalid value for one or more passed parameters"
          Return False
        End If
        oAlParams = New ArrayList
        oGuid = Guid.NewGuid()

        With oAlParams
          .Add(New DataAccess.CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
          .Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
          .Add(New DataAccess.CPDBParameter("@OpportunityStatusHistoryId", DbType.Guid, oGuid))
          .Add(New DataAccess.CPDBParameter("@Status", DbType.Guid, parStatusId))
          .Add(New DataAccess.CPDBParameter("@Probability", DbType.Decimal, parProbability))
          .Add(New DataAccess.CPDBParameter("@ChangedBy", DbType.Guid, parUpdatedBy))
        End With

        ' ChangeDate comes from GETDATE(), and each call adds a new row with a fresh id rather
        ' than updating an existing one.
        sSql = "INSERT INTO OpportunityStatusHistory (CustomerId, OpportunityId, OpportunityStatusHistoryId, Status, Probability, ChangeDate, " & _
               "ChangedBy) VALUES (@CustomerId, @OpportunityId, @OpportunityStatusHistoryId, @Status, @Probability, GETDATE(), @ChangedBy)"

        DbAccessWrite.ExecuteWithTran(sSql, oAlParams, CommandType.Text, 0)
      Catch ex As Exception
        errorMsg = "InsertOpportunityStatusHistory --> " + ex.Message
        bRetVal = False
        ' A failure rolls back and releases the shared write object, discarding any other pending
        ' writes made on this instance.
        If DbAccessWrite IsNot Nothing Then
          DbAccessWrite.RollbackTran()
          DbAccessWrite.ReleaseObjects()
        End If
      End Try

      Return bRetVal
    End Function

#End Region

#Region "Available To operations"

    ''' <summary>
    ''' Returns the resources the opportunity is available to, through OpportunityHelper with code
    ''' "OPP". Any error yields Nothing.
    ''' </summary>
    Public Function GetOpportunityAvailableTo(ByVal parOpportunityId As Guid) As DataSet

      Dim oDsRetVal As DataSet = Nothing

      Try
        oDsRetVal = OpportunityHelper.GetAvailableToResources(parOpportunityId, "OPP")
      Catch ex As Exception
        oDsRetVal = Nothing
      End Try

      Return oDsRetVal

    End Function

    ''' <summary>
    ''' Adds one member row in the shared write transaction. There is no existence check, so whether
    ''' a duplicate is rejected depends on the table.
    ''' </summary>
    Public Function AddOpportunityResource(ByVal parCustomerId As Guid, ByVal parOpportunityId As Guid, ByVal parResourceId As Guid, ByRef errorMsg As String) As Boolean

      Dim oAlParams As New ArrayList, sSql As String, bRetVal As Boolean = True

      If parCustomerId = Guid.Empty OrElse parOpportunityId = Guid.Empty OrElse parResourceId = Guid.Empty Then
        errorMsg = "AddOpportunityResource --> Invalid parameter values"
        Return False
      End If

      Try

        With oAlParams
          .Add(New DataAccess.CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
          .Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
          .Add(New DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parResourceId))
        End With

        sSql = "INSERT INTO OpportunityMembers (CustomerId, OpportunityId, ResourceId) VALUES (@CustomerId, @OpportunityId, @ResourceId)"

        DbAccessWrite.ExecuteWithTran(sSql, oAlParams, CommandType.Text, 0)

      Catch ex As Exception
        If (DbAccessWrite IsNot Nothing) Then
          DbAccessWrite.RollbackTran()
          DbAccessWrite.ReleaseObjects()
        End If
        errorMsg = "AddOpportunityResource --> " + ex.Message
        bRetVal = False
      End Try

      Return bRetVal

    End Function

    ''' <summary>
    ''' Removes one member, or every member when parResourcesId is "*". Any other value must be Guid
    ''' text, or New Guid throws and the transaction is rolled back.
    ''' </summary>
    Public Function RemoveOpportunityResource(ByVal parOpportunityId As Guid, ByVal parResourcesId As String, ByRef errorMsg As String) As Boolean

      Dim bRetVal As Boolean = True

      If parOpportunityId = Guid.Empty OrElse parResourcesId.Length = 0 Then
        errorMsg = "RemoveOpportunityResource --> Invalid parameter values"
        Return False
      End If

      Try

        Dim oAlParams As New ArrayList
        With oAlParams
          .Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
          If parResourcesId <> "*" Then .Add(New DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(parResourcesId)))
        End With

        Dim sSql As String = "DELETE FROM OpportunityMembers WHERE OpportunityId = @OpportunityId"
        If parResourcesId <> "*" Then sSql &= " AND ResourceId = @ResourceId"

        DbAccessWrite.ExecuteWithTran(sSql, oAlParams, CommandType.Text, 0)

      Catch ex As Exception
        If (DbAccessWrite IsNot Nothing) Then
          DbAccessWrite.RollbackTran()
          DbAccessWrite.ReleaseObjects()
        End If
        errorMsg = "RemoveOpportunityResource --> " + ex.Message
        bRetVal = False
      End Try

      Return bRetVal

    End Function

#End Region

#Region "Competitors related operations"

    ''' <summary>
    ''' Lists the competitors linked to the opportunity that are not marked deleted, ordered by
    ''' name. Any error yields Nothing.
    ''' </summary>
    Public Function LoadCompetitors(ByVal parOpportunityId As Guid) As DataSet

      Dim oDba As DataAccess.DBAccess = Nothing, oDs As DataSet = Nothing, oAlParams As ArrayList
      Dim sSQL As String

      Try

        oDba = GetDataAccess()
        oAlParams = New ArrayList
        oAlParams.Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))

        sSQL = "SELECT oc.CompetitorId, c.Name FROM Competitors c WITH (NOLOCK) INNER JOIN OpportunityCompetitors oc WITH (NOLOCK) ON " & _
               "(oc.CompetitorID = c.CompetitorID) WHERE oc.OpportunityID = @OpportunityId AND c.Deleted = 0 ORDER BY c.Name"

        oDs = oDba.ExecuteDataSet(sSQL, oAlParams, CommandType.Text, MissingSchemaAction.Add, 0)

      Catch ex As Exception
        oDs = Nothing
      Finally
        If (oDba IsNot Nothing) Then
          oDba.ReleaseObjects()
        End If
        oDba = Nothing
      End Try

      Return oDs

    End Function

    ''' <summary>
    ''' Links a competitor to the opportunity only when the link is not already there, so repeated
    ''' calls still return True without adding duplicates.
    ''' </summary>
    Public Function InsertCompetitors(ByVal parCustomerId As Guid, ByVal parOpportunityId As Guid, ByVal parCompetitorId As Guid, ByRef errorMsg As String) As Boolean

      Dim bRetVal As Boolean = True, oAlParams As ArrayList, sSql As String
      Dim oDba As DataAccess.DBAccess = Nothing, dr As IDataReader = Nothing

      If parCustomerId = Guid.Empty OrElse parOpportunityId = Guid.Empty OrElse parCompetitorId = Guid.Empty Then
        errorMsg = "InsertCompetitors --> Invalid parameter values"
        Return False
      End If

      Try
        oDba = GetDataAccess()
        oAlParams = New ArrayList

        With oAlParams
          .Add(New DataAccess.CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
          .Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
          .Add(New DataAccess.CPDBParameter("@CompetitorId", DbType.Guid, parCompetitorId))
        End With

        ' Check if competitor already exists
        sSql = "SELECT CompetitorId FROM OpportunityCompetitors WITH (NOLOCK) WHERE CustomerId = @CustomerId AND " & _
               "OpportunityId = @OpportunityId AND CompetitorId = @CompetitorId"

        ' The existence check uses a separate read connection, not DbAccessWrite, and the reader
        ' is closed before the insert runs.
        dr = oDba.ExecuteReader(sSql, oAlParams, CommandType.Text, CommandBehavior.Default, 0)
        Dim bExists As Boolean = dr.Read()
        dr.Dispose()

        If Not bExists Then

          ' competitor does not exist - create it
          sSql = "INSERT INTO OpportunityCompetitors (CustomerID, OpportunityId, CompetitorID) VALUES (@CustomerID, " & _
                 "@OpportunityId, @CompetitorID)"

          ' The same three parameters serve both the check and the insert.
          DbAccessWrite.ExecuteWithTran(sSql, oAlParams, CommandType.Text, 0)

        End If

      Catch ex As Exception
        If (DbAccessWrite IsNot Nothing) Then
          DbAccessWrite.RollbackTran()
          DbAccessWrite.ReleaseObjects()
        End If
        bRetVal = False
        errorMsg = "InsertCompetitors --> " + ex.Message
        ' On failure both the reader and the read connection are cleaned up here; on success the
        ' reader is already closed and the read connection is not released.
        If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Dispose()
        If oDba IsNot Nothing Then
          oDba.ReleaseObjects()
          oDba = Nothing
        End If
      End Try

      Return bRetVal

    End Function

    ''' <summary>
    ''' Removes one competitor link, or all of them for this customer and opportunity when
    ''' parCompetitorId is "*". Any other value must be Guid text.
    ''' </summary>
    Public Function RemoveCompetitors(ByVal parCustomerId As Guid, ByVal parOpportunityId As Guid, ByVal parCompetitorId As String, ByRef errorMsg As String) As Boolean

      Dim bRetVal As Boolean = True

      If parCustomerId = Guid.Empty OrElse parOpportunityId = Guid.Empty OrElse parCompetitorId.Length = 0 Then
        errorMsg = "RemoveCompetitors --> Invalid parameter values"
        Return False
      End If

      Try

        Dim oAlParams As New ArrayList
        With oAlParams
          .Add(New DataAccess.CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
          .Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
          If parCompetitorId <> "*" Then .Add(New DataAccess.CPDBParameter("@CompetitorId", DbType.Guid, New Guid(parCompetitorId)))
        End With

        Dim sSql As String = "DELETE FROM OpportunityCompetitors WHERE CustomerId = @CustomerId AND OpportunityId = @OpportunityId"
        If parCompetitorId <> "*" Then sSql &= " AND CompetitorId = @CompetitorId"

        DbAccessWrite.ExecuteWithTran(sSql, oAlParams, CommandType.Text, 0)

      Catch ex As Exception
        If (DbAccessWrite IsNot Nothing) Then
          DbAccessWrite.RollbackTran()
          DbAccessWrite.ReleaseObjects()
        End If
        errorMsg = "RemoveCompetitors --> " + ex.Message
        bRetVal = False
      End Try

      Return bRetVal

    End Function

#End Region

#Region "Sales Team related operations"

    ''' <remarks>Available Sales Team related operations, to be moved to Profile DLL</remarks>
    Public Function GetSalesTeam(ByVal parOpportunityId As Guid) As DataSet

      ' Same helper as GetOpportunityAvailableTo, called with code "OPS" instead of "OPP". Any
      ' error yields Nothing.
      Dim oDsRetVal As DataSet = Nothing

      Try
        oDsRetVal = OpportunityHelper.GetAvailableToResources(parOpportunityId, "OPS")
      Catch ex As Exception
        oDsRetVal = Nothing
      End Try

      Return oDsRetVal

    End Function

    ''' <summary>
    ''' Adds one sales team row in the shared write transaction, with no duplicate check.
    ''' </summary>
    Public Function AddSalesTeam(ByVal parCustomerId As Guid, ByVal parOpportunityId As Guid, ByVal parResourceId As Guid, ByRef errorMsg As String) As Boolean

      Dim oAlParams As New ArrayList, sSql As String, bRetVal As Boolean = True
      If parCustomerId = Guid.Empty OrElse parOpportunityId = Guid.Empty OrElse parResourceId = Guid.Empty Then
        errorMsg = "AddSalesTeam --> Invalid parameter values"
        Return False
      End If

      Try

        With oAlParams
          .Add(New DataAccess.CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
          .Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
          .Add(New DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parResourceId))
        End With

        sSql = "INSERT INTO OpportunitySalesTeam (CustomerId, OpportunityId, ResourceId) VALUES (@CustomerId, @OpportunityId, @ResourceId)"

        DbAccessWrite.ExecuteWithTran(sSql, oAlParams, CommandType.Text, 0)
      Catch ex As Exception
        If (DbAccessWrite IsNot Nothing) Then
          DbAccessWrite.RollbackTran()
          DbAccessWrite.ReleaseObjects()
        End If
        errorMsg = "AddSalesTeam --> " + ex.Message
        bRetVal = False
      End Try

      Return bRetVal

    End Function

    ''' <summary>
    ''' Removes one sales team member, or the whole team when parResourceId is "*". Other values
    ''' must parse as a Guid.
    ''' </summary>
    Public Function RemoveSalesTeam(ByVal parOpportunityId As Guid, ByVal parResourceId As String, ByRef errorMsg As String) As Boolean

      Dim bRetVal As Boolean = True

      If parOpportunityId = Guid.Empty OrElse parResourceId.Length = 0 Then
        errorMsg = "RemoveSalesTeam --> Invalid parameter values"
        Return False
      End If

      Try

        Dim oAlParams As New ArrayList
        With oAlParams
          .Add(New DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
          If parResourceId <> "*" Then .Add(New DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(parResourceId)))
        End With

        Dim sSql As String = "DELETE FROM OpportunitySalesTeam WHERE OpportunityId = @OpportunityId"
        If parResourceId <> "*" Then sSql &= " AND ResourceId = @ResourceId"

        DbAccessWrite.ExecuteWithTran(sSql, oAlParams, CommandType.Text, 0)

      Catch ex As Exception
        If (DbAccessWrite IsNot Nothing) Then
          DbAccessWrite.RollbackTran()
          DbAccessWrite.ReleaseObjects()
        End If
        errorMsg = "RemoveSalesTeam --> " + ex.Message
        bRetVal = False
      End Try

      Return bRetVal

    End Function

#End Region

#Region " Batch update method "

    ''' <summary>
    ''' Runs the ITD_BatchCreateOpps procedure on its own connection with the caller's XML. It
    ''' returns the procedure's result sets, or Nothing on failure.
    ''' </summary>
    Public Function BatchUpdate(ByVal parXmlData As String, ByVal parResourceId As Guid, ByVal parLanguageId As String, ByVal parIsITD As Boolean, ByVal parCnd As String, ByVal parCreateAgain As Boolean) As DataSet

      ' This check runs outside the Try, so parXmlData must not be Nothing.
      If parXmlData.Length = 0 OrElse parResourceId = Guid.Empty Then Return Nothing

      Dim oDsOk As DataSet = Nothing, oDba As DataAccess.DBAccess = Nothing, sSQL As String, oAlParams As ArrayList

      Try

        oDba = GetDataAccess()
        oAlParams = New ArrayList
        sSQL = "EXEC ITD_BatchCreateOpps @XMLData, @ResourceId, @LanguageId, @ITD, @cnd"

        With oAlParams
          .Add(New DataAccess.CPDBParameter("@XMLData", DbType.String, parXmlData))
          .Add(New DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parResourceId))
          .Add(New DataAccess.CPDBParameter("@Language", DbType.String, parLanguageId))
          .Add(New DataAccess.CPDBParameter("@iITD", DbType.Boolean, parIsITD))
          ' An empty parCnd is sent as DBNull.
          .Add(New DataAccess.CPDBParameter("@cnd", DbType.String, IIf(parCnd.Length = 0, DBNull.Value, parCnd)))
          ' The optional fifth argument is added to both the parameter list and the EXEC text, so
          ' the two stay in step.
          If parCreateAgain Then
            .Add(New DataAccess.CPDBParameter("@again", DbType.String, "Y"))
            sSQL &= ", @again"
          End If
        End With

        oDsOk = oDba.ExecuteDataSet(sSQL, oAlParams, CommandType.Text, MissingSchemaAction.Add, 0)

      Catch ex As Exception
        ' Errors give Nothing without a message.
        oDsOk = Nothing
      Finally
        If oDba IsNot Nothing Then oDba.ReleaseObjects()
      End Try

      Return oDsOk

    End Function

#End Region

#Region " Methods for RequestEntity exchange "

    ''' <summary>
    ''' Links an opportunity to a request with type "O" and action "C", the same values the update,
    ''' delete and read methods filter on. Empty ids make it return at once, and failures are silent
    ''' apart from the rollback.
    ''' </summary>
    Public Sub InsertRequestEntity(ByVal parRequestId As Guid, ByVal parEntityId As Guid)
      If parRequestId = Guid.Empty OrElse parEntityId = Guid.Empty Then Exit Sub
      Dim oAlParams As ArrayList = Nothing

      Try
        oAlParams = New ArrayList
        With oAlParams
          .Add(New DataAccess.CPDBParameter("@RequestId", DbType.Guid, parRequestId))
          .Add(New DataAccess.CPDBParameter("@Type", DbType.String, "O"))
          .Add(New DataAccess.CPDBParameter("@EntityId", DbType.Guid, parEntityId))
          .Add(New DataAccess.CPDBParameter("@Action", DbType.String, "C"))
        End With

        Dim sSql As String = "EXEC AddRequestEntity @RequestId, @Type, @EntityId, @Action"

        DbAccessWrite.ExecuteWithTran(sSql, oAlParams, CommandType.Text, 0)

      Catch ex As Exception
        If (DbAccessWrite IsNot Nothing) Then
          DbAccessWrite.RollbackTran()
          DbAccessWrite.ReleaseObjects()
        End If
      End Try

    End Sub

    ''' <summary>
    ''' Moves an opportunity's existing request link to another request; no row is added if none
    ''' exists.
    ''' </summary>
    Public Sub UpdateRequestEntity(ByVal parRequestId As Guid, ByVal parEntityId As Guid)
      If parRequestId = Guid.Empty OrElse parEntityId = Guid.Empty Then Exit Sub
      Dim oAlParams As ArrayList = Nothing

      Try
        oAlParams = New ArrayList
        With oAlParams
          .Add(New DataAccess.CPDBParameter("@RequestId", DbType.Guid, parRequestId))
          .Add(New DataAccess.CPDBParameter("@EntityId", DbType.Guid, parEntityId))
        End With

        Dim sSql As String = "UPDATE RequestEntity SET RequestId = @RequestId WHERE RequestEntityType = 'O' AND EntityID = @EntityId AND Action='C'"

        DbAccessWrite.ExecuteWithTran(sSql, oAlParams, CommandType.Text, 0)

      Catch ex As Exception
        If (DbAccessWrite IsNot Nothing) Then
          DbAccessWrite.RollbackTran()
          DbAccessWrite.ReleaseObjects()
        End If
      End Try

    End Sub

    ''' <summary>
    ''' Removes the opportunity's request link. Failures roll back the shared write object without
    ''' reporting.
    ''' </summary>
    Public Sub DeleteRequestEntity(ByVal parEntityId As Guid)
      If parEntityId = Guid.Empty Then Exit Sub
      Dim oAlParams As ArrayList = Nothing

      Try
        oAlParams = New ArrayList
        oAlParams.Add(New DataAccess.CPDBParameter("@EntityId", DbType.Guid, parEntityId))

        Dim sSql As String = "DELETE RequestEntity WHERE RequestEntityType = 'O' AND EntityID = @EntityId AND Action = 'C'"

        DbAccessWrite.ExecuteWithTran(sSql, oAlParams, CommandType.Text, 0)

      Catch ex As Exception
        If (DbAccessWrite IsNot Nothing) Then
          DbAccessWrite.RollbackTran()
          DbAccessWrite.ReleaseObjects()
        End If
      End Try

    End Sub

    ''' <summary>
    ''' Reads the request linked to an opportunity, or Nothing for the empty Guid or on error.
    ''' </summary>
    Public Function GetRequestEntity(ByVal parEntityId As Guid) As DataSet

      If parEntityId = Guid.Empty Then Return Nothing

      Dim oDba As DataAccess.DBAccess = Nothing, oAlParams As ArrayList = Nothing, oDs As DataSet = Nothing

      Try
        oDba = GetDataAccess()
        oAlParams = New ArrayList

        oAlParams.Add(New DataAccess.CPDBParameter("@EntityId", DbType.Guid, parEntityId))
        ' The vbTab characters only separate SQL clauses. UPPER makes the type and action filters
        ' case-insensitive.
        Dim sSql As String = " SELECT r.RequestId, r.RequestNum, r.RequestPriority, r.Product FROM Request r INNER JOIN RequestEntity rt ON rt.RequestId = r.RequestId" & _
         vbTab & "LEFT OUTER JOIN RequestPriority rp ON rp.Code = r.RequestPriority " & vbTab & "LEFT OUTER JOIN Product p ON r.Product = p.ProductId " & _
         " WHERE UPPER(rt.RequestEntityType) = 'O' and UPPER(rt.Action) = 'C' AND rt.EntityId = @EntityId"

        oDs = oDba.ExecuteDataSet(sSql, oAlParams, CommandType.Text, MissingSchemaAction.Add, 0)

      Catch
        oDs = Nothing

      Finally
        If oDba IsNot Nothing Then
          oDba.ReleaseObjects()
          oDba = Nothing
        End If
      End Try

      Return oDs

    End Function

#End Region

    ''' <summary>
    ''' Get the FP billing office for Opportuinty From Opportunity table 
    ''' </summary>
    ''' <param name="gOpportunityId"></param>
    ''' <returns>Return the FP Billing office </returns>
    Public Function getFPBillingOffice(ByVal gOpportunityId As Guid) As Guid

      Dim sSql As String = String.Empty
      ' The connection is created as the variable is declared, before the Try, and is released in
      ' Finally.
      Dim oDBA As DataAccess.DBAccess = GetDataAccess()
      Dim oAlParams As New ArrayList
      Dim dr As IDataReader = Nothing

      Try
        sSql = "SELECT FPBillingOfficeId from Opportunity WITH (NOLOCK) where OpportunityId = ? "
        oAlParams.Add(New DataAccess.CPDBParameter("@opportunityExpensesId", DbType.Guid, gOpportunityId))

        ' CloseConnection closes the underlying connection when the reader is closed in Finally.
        dr = oDBA.ExecuteReader(sSql, oAlParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

        ' Read return
        If dr.Read() Then
          Return dr.Item("FPBillingOfficeId")
        Else
          ' Guid.Empty means no opportunity row was found.
          Return Guid.Empty
        End If
      Catch ex As Exception
        ' Errors are passed on to the caller. Save catches them and returns Guid.Empty.
        Throw ex
      Finally
        If dr IsNot Nothing Then
          dr.Close()
          dr.Dispose()
          dr = Nothing
        End If
        If oDBA IsNot Nothing Then
          oDBA.ReleaseObjects()
          oDBA = Nothing
        End If
        oAlParams = Nothing
      End Try

    End Function

    ''' <summary>
    ''' Get the cost rate to use of the Opportunity's billing office
    ''' </summary>
    ''' <param name="gOpportunityId"></param>
    ''' <returns>Return the cost rate to use, or -1 if none is found</returns>
    Public Function getCostRateToUse(ByVal gOpportunityId As Guid) As String

      Dim sSql As String = String.Empty
      ' Returns the CostRateToUse of the opportunity's billing office, or "-1" when the
      ' opportunity is deleted, missing or has no matching office.
      Dim oDBA As DataAccess.DBAccess = GetDataAccess()
      Dim oAlParams As New ArrayList
      Dim dr As IDataReader = Nothing

      Try
        ' The inner join means an opportunity without a matching BillingOffice row falls to the
        ' "-1" result.
        sSql = "Select b.CostRateToUse From BillingOffice b WITH (NOLOCK) " _
               & " Inner Join Opportunity o WITH (NOLOCK) ON b.BillingOfficeId=o.BillingOfficeId " _
              & " Where o.OpportunityId = ? and o.Deleted=0"

        oAlParams.Add(New DataAccess.CPDBParameter("@opportunityId", DbType.Guid, gOpportunityId))
        dr = oDBA.ExecuteReader(sSql, oAlParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

        ' Read return
        If dr.Read() Then
          Return dr.Item("CostRateToUse")
        Else
          Return "-1"
        End If
      Catch ex As Exception
        Throw ex
      Finally
        If dr IsNot Nothing Then
          dr.Close()
          dr.Dispose()
          dr = Nothing
        End If
        If oDBA IsNot Nothing Then
          oDBA.ReleaseObjects()
          oDBA = Nothing
        End If
        oAlParams = Nothing
      End Try

    End Function

    ''' <remarks>@10202, @10638</remarks>
    Private Function GetResourceInfo(ByVal parResourceId As Guid) As Collections.Hashtable ' @10638

      ' Returns the user's Name and AlternateName keyed by column name, or an empty table when the
      ' user is missing or deleted. Save treats a table with any entries as a user to record in
      ' history.
      Dim oHtable As New Collections.Hashtable

      Dim oAlParams As ArrayList, oDr As IDataReader, oDba As DataAccess.DBAccess

      Try

        oDba = GetDataAccess()

        oAlParams = New ArrayList
        oAlParams.Add(New DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parResourceId))

        ' Deleted resources are excluded, so a deleted user produces an empty table and no history
        ' row.
        oDr = oDba.ExecuteReader("SELECT Name, AlternateName FROM Resources WITH (NOLOCK) WHERE ResourceId = @ResourceId AND Deleted = 0", oAlParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

        If oDr.Read() Then
          Dim i As Integer
          ' GetString throws on a NULL column, and the empty Catch keeps what was already added.
          ' For example, a user with a Name but a NULL AlternateName gives a table of one entry,
          ' and Save still writes history.
          For i = 0 To oDr.FieldCount - 1
            oHtable.Add(oDr.GetName(i), oDr.GetString(i))
          Next i
        End If

        oDr.Dispose()

      Catch ex As Exception
      Finally
        ' Errors are swallowed, so a failed lookup looks the same as an unknown user.
        oDr = Nothing
      End Try

      Return oHtable

    End Function

#End Region


  End Class
End Namespace
