' Holds one service line of an opportunity for the API layer. Most values live in the mCPVars
' property bag, which setMetadataFields registers and the typed properties read back. ValidateMe
' needs state left by SetPropertiesByXML (Action, ServiceId, CalculationBase and the user-entered
' flags) and by SetAdditionalParameters (the parent opportunity identities), so those two run
' first. ValidateMe checks ranges and lookups, loads rate defaults through GetDefaults and
' GetServiceRates, and derives discount, negotiated rate and totals in CalculateServiceAmounts
' before it checks fiscal-period children; AssignValues then copies the bag onto a
' WrkServiceEntity. Each step records errors on its own clone of mCPEx and copies them back, while
' the Get...List methods are separate lookups that flatten name-value lists into DataSets.
Imports System.Runtime.Serialization
Imports Albezo.Opportunity
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.CommonServices.[Shared].NameValueLists
Imports Albezo.BusinessServices

Imports Csla


Public Class ApiOppService
    Inherits APIBase
    Implements IOppServiceBase

    ''' <summary>
    ''' Entity code handed to _oMetaData.Validate, so the metadata rules for opportunity services
    ''' are the ones applied.
    ''' </summary>
    Private Const _Entity As CPEntity = CPEntity.OpportunityService
    Private Const _mVersion As String = "15.00"

    ''' <summary>
    ''' Both signatures are recreated in OnDeserialized when deserialization leaves them as Nothing.
    ''' </summary>
    Private _CreatedBy As Signature
    Private _UpdatedBy As Signature
    Private _Deleted As Boolean
    ''' <summary>
    ''' Set by SetPropertiesByXML through ConvertAction. It decides whether an invalid ServiceId is
    ''' tolerated, whether defaults are reloaded, which metadata comparison runs and whether Exists
    ''' is consulted.
    ''' </summary>
    Private _Action As CPObjectAction
    Private _oMetaData As ApiMetadata
    Private _Lookup As ApiLookup
    Private _CustomerId As Guid
    ''' <summary>
    ''' Parsed from the parent opportunity id in SetAdditionalParameters. Guid.Empty skips the
    ''' fixed-fee lookup in ValidateMe and leaves OpportunityId untouched in AssignValues.
    ''' </summary>
    Private _OpportunityId As Guid
    Private _IsDailyAllocationChanged As Boolean
    ''' <summary>
    ''' The parent opportunity's context, set together by SetAdditionalParameters; initial gives
    ''' each one an empty Identity, so none is Nothing before that call.
    ''' </summary>
    Private _OppId As Identity
    Private _OppBillingType As Identity
    Private _OppBillingOffice As Identity
    ''' <summary>
    ''' A valid id here turns on the billing-office and fiscal date checks in ValidateMe and the
    ''' validation of FPDistribution children; an empty or invalid id skips both.
    ''' </summary>
    Private _OppFPBillingOffice As Identity
    Private _OppCurrency As Identity
    Private _OppCostCenter As Identity
    ''' <summary>
    ''' Each flag records that the caller supplied the value, either through the property setter or
    ''' through an element in the XML. GetDefaults reads the flags so a supplied function or
    ''' negotiated rate is not replaced by the looked-up default; initial does not reset them.
    ''' </summary>
    Private _UserEnteredOSFunction As Boolean = False
    Friend _UserEnteredNegotiatedCostRate As Boolean = False
    Friend _UserEnteredNegotiatedBillingRate As Boolean = False
    ''' <summary>
    ''' Fiscal-period children, validated one by one at the end of ValidateMe against the billing
    ''' office date range.
    ''' </summary>
    Private _fpDistribution As List(Of ApiOppServiceFiscalPeriod)

    Public Property CreatedBy() As Signature Implements IBusinessBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal value As Signature)
            _CreatedBy = value
        End Set
    End Property

    Private Property Deleted() As Boolean Implements IBusinessPropertyBase.Deleted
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

    Public Property UpdatedBy() As Signature Implements IBusinessBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal value As Signature)
            _UpdatedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Most properties below read and write the mCPVars bag under their own name. GetDefaults and
    ''' CalculateServiceAmounts write the bag directly, and that changes what these getters return.
    ''' </summary>
    Public Property BillingOffice() As Identity Implements IOppServiceBase.BillingOffice
        Get
            Return CType(mCPVars.GetProperty("BillingOffice"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("BillingOffice", value)
        End Set
    End Property

    Public Property BillingRole() As Identity Implements IOppServiceBase.BillingRole
        Get
            Return CType(mCPVars.GetProperty("BillingRole"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("BillingRole", value)
        End Set
    End Property

    Public Property BOBillingCurrency() As Identity Implements IOppServiceBase.BOBillingCurrency
        Get
            Return CType(mCPVars.GetProperty("BOBillingCurrency"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("BOBillingCurrency", value)
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value. Within this class the value is written through mCPVars by
    ''' GetDefaults, from the BOBillRate column of the service rates.
    ''' </summary>
    Public Property BOBillingRate() As Decimal Implements IOppServiceBase.BOBillingRate
        Get
            Return CDec(mCPVars.GetProperty("BOBillingRate"))
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value; GetDefaults fills it from the BOResCostRate column.
    ''' </summary>
    Public Property BOResourceCostRate() As Decimal Implements IOppServiceBase.BOResourceCostRate
        Get
            Return CDec(mCPVars.GetProperty("BOResourceCostRate"))
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value; GetDefaults fills it from the BORoleCostRate column.
    ''' </summary>
    Public Property BORoleCostRate() As Decimal Implements IOppServiceBase.BORoleCostRate
        Get
            Return CDec(mCPVars.GetProperty("BORoleCostRate"))
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    Public Property Comments() As String Implements IOppServiceBase.Comments
        Get
            Return CStr(mCPVars.GetProperty("Comments"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("Comments", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value; UpdateTotalCostAmount writes 0 here on every recalculation.
    ''' </summary>
    Public Property Cost() As Decimal Implements IOppServiceBase.Cost
        Get
            Return CDec(mCPVars.GetProperty("Cost"))
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value; UpdateTotalCostAmount writes NegotiatedCostRate multiplied by
    ''' EstimatedTime here.
    ''' </summary>
    Public Property TotalCost() As Decimal Implements IOppServiceBase.TotalCost
        Get
            Return CDec(mCPVars.GetProperty("TotalCost"))
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    Public Property Discount() As Decimal Implements IOppServiceBase.Discount
        Get
            Return CDec(mCPVars.GetProperty("Discount"))
        End Get
        Set(ByVal value As Decimal)
            mCPVars.SetProperty("Discount", DbType.Decimal, value)
        End Set
    End Property

    Public Property EndDate() As Date Implements IOppServiceBase.EndDate
        Get
            Return CDate(mCPVars.GetProperty("EndDate"))
        End Get
        Set(ByVal value As Date)
            mCPVars.SetProperty("EndDate", DbType.Date, value)
        End Set
    End Property

    Public Property EstimatedTime() As Double Implements IOppServiceBase.EstimatedTime
        Get
            Return CDbl(mCPVars.GetProperty("EstimatedTime"))
        End Get
        Set(ByVal value As Double)
            mCPVars.SetProperty("EstimatedTime", DbType.Double, value)
        End Set
    End Property

    Public Property FixedFee() As Identity Implements IOppServiceBase.FixedFee
        Get
            Return CType(mCPVars.GetProperty("FixedFee"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("FixedFee", value)
        End Set
    End Property

    Public Property Action() As CPObjectAction Implements IOppServiceBase.Action
        Get
            Return _Action
        End Get
        Set(ByVal value As CPObjectAction)
            _Action = value
        End Set
    End Property

    Public Property IsCapital() As Boolean Implements IOppServiceBase.IsCapital
        Get
            Return CBool(mCPVars.GetProperty("IsCapital"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("IsCapital", DbType.Boolean, value)
        End Set
    End Property

    ''' <summary>
    ''' Setting this marks the rate as user-entered, so GetDefaults keeps it. initial and
    ''' CalculateServiceAmounts write the bag key directly, which avoids setting that flag.
    ''' </summary>
    Public Property NegotiatedBillingRate() As Decimal Implements IOppServiceBase.NegotiatedBillingRate
        Get
            Return CDec(mCPVars.GetProperty("NegotiatedBillingRate"))
        End Get
        Set(ByVal value As Decimal)
            _UserEnteredNegotiatedBillingRate = True
            mCPVars.SetProperty("NegotiatedBillingRate", DbType.Decimal, value)
        End Set
    End Property

    ''' <summary>
    ''' Marks the cost rate as user-entered. GetDefaults then keeps it and copies it into
    ''' RoleCostRate or ResourceCostRate, depending on the parent billing office's cost-rate level.
    ''' </summary>
    Public Property NegotiatedCostRate() As Decimal Implements IOppServiceBase.NegotiatedCostRate
        Get
            Return CDec(mCPVars.GetProperty("NegotiatedCostRate"))
        End Get
        Set(ByVal value As Decimal)
            _UserEnteredNegotiatedCostRate = True
            mCPVars.SetProperty("NegotiatedCostRate", DbType.Decimal, value)
        End Set
    End Property

    Public Property Resource() As Identity Implements IOppServiceBase.Resource
        Get
            Return CType(mCPVars.GetProperty("Resource"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("Resource", value)
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value. GetDefaults writes it from the rates row, or writes the
    ''' user's negotiated cost rate when the billing level is not 0.
    ''' </summary>
    Public Property ResourceCostRate() As Decimal Implements IOppServiceBase.ResourceCostRate
        Get
            Return CDec(mCPVars.GetProperty("ResourceCostRate"))
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    ''' <summary>
    ''' Setting this marks the function as user-entered, so GetDefaults keeps it instead of using
    ''' the FunctionId from the rates row.
    ''' </summary>
    Public Property OSFunction() As Identity Implements IOppServiceBase.OSFunction
        Get
            Return CType(mCPVars.GetProperty("OSFunction"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("OSFunction", value)
            _UserEnteredOSFunction = True
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value. GetDefaults writes it from the rates row, or writes the
    ''' user's negotiated cost rate when the billing level is 0.
    ''' </summary>
    Public Property RoleCostRate() As Decimal Implements IOppServiceBase.RoleCostRate
        Get
            Return CDec(mCPVars.GetProperty("RoleCostRate"))
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    ''' <summary>
    ''' Stored under the bag key "Service", which differs from the property name.
    ''' </summary>
    Public Property ServiceId() As String Implements IOppServiceBase.ServiceId
        Get
            Return CStr(mCPVars.GetProperty("Service"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("Service", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value; UpdateTotalBillingAmount writes NegotiatedBillingRate
    ''' multiplied by EstimatedTime here.
    ''' </summary>
    Public Property ServiceTotal() As Decimal Implements IOppServiceBase.ServiceTotal
        Get
            Return CDec(mCPVars.GetProperty("ServiceTotal"))
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value; GetDefaults writes the BillRate column here, and
    ''' CalculateServiceAmounts derives from it.
    ''' </summary>
    Public Property StandardBillingRate() As Decimal Implements IOppServiceBase.StandardBillingRate
        Get
            Return CDec(mCPVars.GetProperty("StandardBillingRate"))
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value; GetDefaults writes the CostRate column here.
    ''' </summary>
    Public Property StandardCostRate() As Decimal Implements IOppServiceBase.StandardCostRate
        Get
            Return CDec(mCPVars.GetProperty("StandardCostRate"))
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    Public Property StartDate() As Date Implements IOppServiceBase.StartDate
        Get
            Return CDate(mCPVars.GetProperty("StartDate"))
        End Get
        Set(ByVal value As Date)
            mCPVars.SetProperty("StartDate", DbType.Date, value)
        End Set
    End Property

    ''' <summary>
    ''' Derived from FixedFee, so the setter discards its value. The result is True only when
    ''' FixedFee holds an Identity whose Id is non-empty and differs from the empty-Guid text.
    ''' </summary>
    Public Property IsFixedFee() As Boolean Implements IOppServiceBase.IsFixedFee
        Get
            If mCPVars.GetProperty("FixedFee") Is Nothing Then
                Return False
            Else
                Dim oFixedFee As Identity = CType(mCPVars.GetProperty("FixedFee"), Identity)
                If oFixedFee IsNot Nothing Then
                    Return oFixedFee.Id <> String.Empty AndAlso Not COMUtility.CompareGuid(oFixedFee.Id, Guid.Empty.ToString)
                Else
                    Return False
                End If
            End If
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Property FPDistribution() As List(Of ApiOppServiceFiscalPeriod)
        Get
            Return _fpDistribution
        End Get
        Set(ByVal value As List(Of ApiOppServiceFiscalPeriod))
            _fpDistribution = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the object to a blank service: it creates the metadata and lookup helpers, registers
    ''' the bag fields and gives each Identity field an empty instance. SetPropertiesByXML calls it
    ''' again when bNotInitialize is False, which discards earlier values.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        ' mCPEx must already exist at this point; the constructor assigns it before calling
        ' initial.
        mCPEx.SetSource(New System.Diagnostics.StackFrame())

        ' create metadata
        _oMetaData = New ApiMetadata()
        ' create lookup object
        _Lookup = New ApiLookup()


        ' create fields
        setMetadataFields()

        ' create child objects
        _OppId = New Identity
        _OppBillingType = New Identity
        _OppBillingOffice = New Identity
        _OppFPBillingOffice = New Identity
        _OppCurrency = New Identity
        _OppCostCenter = New Identity

        ' create default values
        BillingOffice = New Identity
        BillingRole = New Identity
        BOBillingCurrency = New Identity
        Resource = New Identity
        FixedFee = New Identity
        Comments = String.Empty
        FPDistribution = New List(Of ApiOppServiceFiscalPeriod)

        ' not default to 0
        mCPVars.SetProperty("NegotiatedBillingRate", DbType.Decimal, 0)
        ' The negotiated rates and OSFunction are written straight to mCPVars. Going through their
        ' setters would set the _UserEntered flags and stop GetDefaults from filling these values.
        mCPVars.SetProperty("NegotiatedCostRate", DbType.Decimal, 0)
        mCPVars.SetProperty("OSFunction", New Identity)

    End Sub

    ''' <summary>
    ''' Registers each bag field with its property name, a second name, a lowercase element name and
    ''' a DbType. The lowercase names equal the element names that SetPropertiesByXML tests
    ''' directly, such as negotiatedcostrate and osfunction.
    ''' </summary>
    Private Sub setMetadataFields()

        With mCPVars

            .SetMetadata("BillingOffice", "SrvBillingOffice", "billingoffice", DbType.Object)
            .SetMetadata("BillingRole", "SrvBillingRole", "billingrole", DbType.Object)
            .SetMetadata("BOBillingCurrency", String.Empty, "bobillingcurrency", DbType.Object)
            .SetMetadata("BOBillingRate", String.Empty, "bobillingrate", DbType.Decimal)
            .SetMetadata("BOResourceCostRate", String.Empty, "boresourcecostrate", DbType.Decimal)
            .SetMetadata("BORoleCostRate", String.Empty, "borolecostrate", DbType.Decimal)
            .SetMetadata("Comments", "SrvComments", "comments", DbType.String)
            .SetMetadata("Cost", String.Empty, "cost", DbType.Decimal)
            .SetMetadata("TotalCost", String.Empty, "totalcost", DbType.Decimal)
            .SetMetadata("Discount", "SrvDiscount", "discount", DbType.Decimal)
            .SetMetadata("EndDate", "SrvEndDate", "enddate", DbType.Date)
            .SetMetadata("EstimatedTime", "SrvEstTime", "estimatedtime", DbType.Double)
            .SetMetadata("FixedFee", "SrvFixedFee", "fixedfee", DbType.Object)
            .SetMetadata("IsCapital", "SrvCapital", "iscapital", DbType.Boolean)
            .SetMetadata("NegotiatedBillingRate", "SrvNegBillingRate", "negotiatedbillingrate", DbType.Decimal)
            .SetMetadata("NegotiatedCostRate", "SrvNegCostRate", "negotiatedcostrate", DbType.Decimal)
            .SetMetadata("Resource", "Resource", "resource", DbType.Object)
            .SetMetadata("ResourceCostRate", String.Empty, "resourcecostrate", DbType.Decimal)
            .SetMetadata("OSFunction", "SrvFunction", "osfunction", DbType.Object)
            ' Registered with empty second and element names, and this class has no typed property
            ' for it.
            .SetMetadata("IsResourcePlanningUpdated", String.Empty, String.Empty, DbType.Boolean)
            .SetMetadata("RoleCostRate", String.Empty, "rolecostrate", DbType.Decimal)
            .SetMetadata("ServiceTotal", String.Empty, "servicetotal", DbType.Decimal)
            .SetMetadata("StandardBillingRate", String.Empty, "standardbillingrate", DbType.Decimal)
            .SetMetadata("StandardCostRate", String.Empty, "standardcostrate", DbType.Decimal)
            .SetMetadata("StartDate", "SrvStartDate", "startdate", DbType.Date)

        End With


    End Sub
    ''' <summary>
    ''' Runs the business checks in a fixed order. Each failure is recorded as a numbered error on a
    ''' clone of mCPEx without stopping, and the clone is copied into mCPEx in Finally. The Boolean
    ''' is False only when an exception escapes a step, so validation failures must be read from
    ''' mCPEx. The metadata check and the fiscal-period children run only when nothing failed before
    ''' them.
    ''' </summary>
    Friend Function ValidateMe(ByVal BypassMetadataCheck As BO.CPMetadataCheck, _
                              ByVal objOriginal As ApiOppService) As Boolean

        Dim dtBOstartDate As DateTime
        Dim dtBOendDate As DateTime
        Dim sFrom As New System.Diagnostics.StackFrame
        Dim ex As ApiException = mCPEx.Clone
        Dim sMessage As String = String.Empty
        ex.SetSource(New System.Diagnostics.StackFrame())
        Try
            ex.SetSource(sFrom)
            sFrom = Nothing
            ex.SetLogs(CPLogLevelType.FunctionCalls, "Initial Data Validation")
            'Check that information passed is valid ID
            If COMUtility.IsValidId(ServiceId) = False AndAlso Action <> CPObjectAction.Add Then

                ' An invalid ServiceId is accepted only when adding.
                ex.SetError(-950, String.Empty)

            End If

            ' Used below for the billing role and currency lookups.
            Dim oppSrv As New OpportunityServices(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, mCPCon.ServerSettings.CommandTimeOut)

            ' An unset Date equals the default Date value, so missing dates become today. They are
            ' written back through the properties, so the later checks, GetDefaults and
            ' AssignValues all see today.
            If StartDate = Nothing Then
                StartDate = Today()
            End If

            If EndDate = Nothing Then
                EndDate = Today()
            End If

            ' A service whose start and end fall on the same day passes, because only a start
            ' strictly after the end fails.
            If StartDate > EndDate Then

                ex.SetError(-951, String.Empty)

            End If

            If COMUtility.IsValidId(_OppFPBillingOffice.Id) Then

                Dim oppFP As New OpportunityHelper(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, mCPCon.ServerSettings.CommandTimeOut)
                ' Both lookups fill properties on oppFP that are read just below; a lookup that is
                ' not found records its own error, and the dates are still read.
                Dim blnBO_Found As Boolean = oppFP.GetBillingOfficeDates(_OppFPBillingOffice.Id, sMessage)
                Dim blnFY_Found As Boolean = oppFP.GetCurrentFiscalDates(_OppFPBillingOffice.Id, sMessage)
                ' This constant is True, so dtFYstartDate is replaced by the billing office start.
                ' The -955 check then only requires an added service to start on or after the
                ' billing office start.
                Const blnAllowED_beforeFY As Boolean = True
                If Not blnBO_Found Then
                    ex.SetError(-952, String.Empty)
                End If

                If Not blnFY_Found Then
                    ex.SetError(-954, String.Empty)
                End If

                dtBOstartDate = oppFP.BillingOfficeStartDate
                dtBOendDate = oppFP.BillingOfficeEndDate
                Dim dtFYstartDate As DateTime = oppFP.CurrentStartDate
                Dim dtFYendDate As DateTime = oppFP.CurrentEndDate
                If blnAllowED_beforeFY Then
                    dtFYstartDate = dtBOstartDate
                End If


                ' The service must lie inside the billing office's date range, and both ends count
                ' as inside.
                If StartDate < dtBOstartDate OrElse EndDate > dtBOendDate Then
                    ex.SetError(-953, String.Empty)
                End If

                If Action = CPObjectAction.Add AndAlso StartDate < dtFYstartDate Then
                    ex.SetError(-955, String.Empty)

                End If
            End If

            ' The allowed range is greater than 0 and at most 99999.999: 0 fails, 99999.999 passes
            ' and 100000 fails.
            If EstimatedTime <= 0 OrElse EstimatedTime > 99999.999 Then
                ex.SetError(-956, String.Empty)
            End If

            ' A billing currency is required; an empty Id records -957 even before the currency is
            ' matched against the role.
            If BOBillingCurrency.Id.Length = 0 Then

                ex.SetError(-957, String.Empty)

            End If

            ' A negative discount raises the rate. Under the Discount base, a standard rate of 200
            ' with discount -50 gives a negotiated rate of 200 × 1.5 = 300.
            If Discount < -99999999.99 OrElse Discount > 100 Then

                ex.SetError(-958, String.Empty)

            End If

            ' Both negotiated rates must be between 0 and 99999999.99, inclusive.
            If NegotiatedCostRate < 0 OrElse NegotiatedCostRate > 99999999.99 Then

                ex.SetError(-959, String.Empty)
            End If

            If NegotiatedBillingRate < 0 OrElse NegotiatedBillingRate > 99999999.99 Then

                ex.SetError(-960, String.Empty)

            End If

            ' A parent billing type of "F" requires the service to carry a fixed fee.
            If Not _OppBillingType Is Nothing AndAlso _OppBillingType.Id = "F" AndAlso Not IsFixedFee Then
                ex.SetError(-961, String.Empty)
            End If


            ' Runs only when a parent opportunity is known. IsFixedFee already excludes an empty
            ' or empty-Guid id, but a malformed id makes New Guid throw, and the Catch then
            ' returns False.
            If IsFixedFee AndAlso _OpportunityId <> Guid.Empty Then
                Dim oppFixedFees As New OpportunityFixedFees(mCPCon.ServerSettings.ProviderString, _
                                                             mCPCon.ConnectionString, _
                                                             mCPCon.ServerSettings.CommandTimeOut)
                Dim strFixedFeeError As String = String.Empty
                If oppFixedFees.GetOpportunityFixedFee(New Guid(FixedFee.Id), strFixedFeeError) = False Then
                    ex.SetError(-982, String.Empty)
                End If

            End If


            ' Without a valid billing role, -1409 is recorded and the role-based lookups are
            ' skipped.
            If COMUtility.IsValidId(BillingRole.Id) Then
                ' The role id is brought to the stored form before filtering, so "{ABC-12}"
                ' becomes "abc-12". The role must be one of those offered by the service's billing
                ' office.
                If oppSrv.GetBillingRolesByBillingOffice(BillingOffice.Id).Tables(0).Select("BillingRoleId='" & BillingRole.Id.Replace("{", String.Empty).Replace("}", String.Empty).ToLower & "'").Length = 0 Then
                    ex.SetError(-977, String.Empty)
                End If

                ' The currency code must appear among those offered for the role on StartDate,
                ' compared exactly as given.
                If oppSrv.GetCurrenciesByBillingRole(BillingRole.Id, StartDate).Tables(0).Select("Code='" & BOBillingCurrency.Id & "'").Length = 0 Then
                    ex.SetError(-978, String.Empty)
                End If
            Else
                ex.SetError(-1409, String.Empty)
            End If

            ' AndAlso binds tighter than OrElse, so defaults reload on every Add, and on Update
            ' only when the billing role or billing office differs from objOriginal's. Because of
            ' short-circuiting, objOriginal is never dereferenced for Add.
            If Action = CPObjectAction.Add OrElse Action = CPObjectAction.Update _
                AndAlso (Not COMUtility.CompareGuid(BillingRole.Id, objOriginal.BillingRole.Id) OrElse Not COMUtility.CompareGuid(BillingOffice.Id, objOriginal.BillingOffice.Id)) Then
                GetDefaults()
            End If
            ' Runs even when defaults were not reloaded, so totals and the discount always reflect
            ' the current rates, hours and calculation base.
            CalculateServiceAmounts()
            ' fpdistributions not an input

            If Not ex.HasError Then
                ' check input metadata
                If BypassMetadataCheck <> Albezo.Base.UIBase.CPMetadataCheck.ByPass Then
                    ' filter object
                    Dim oLogs As CPLogs = ValidateMetadata(BypassMetadataCheck, objOriginal)

                    ' Each failed field becomes a log entry on ex, and the error text carries the
                    ' count, so three failures give "3 items failed.".
                    If oLogs.Count > 0 Then
                        For intIndex As Integer = 0 To oLogs.Count - 1
                            ex.AddLog(oLogs(intIndex))
                        Next
                        ex.SetError(-89, oLogs.Count & " items failed.")
                    End If
                End If
            End If

            ' Validate Child fp objects
            If Not ex.HasError Then
                ' dtBOstartDate and dtBOendDate were filled by the earlier block, which has the
                ' same condition. Each child is therefore checked against the real billing office
                ' range.
                If COMUtility.IsValidId(_OppFPBillingOffice.Id) Then
                    If FPDistribution IsNot Nothing AndAlso FPDistribution.Count > 0 Then

                        For Each oOppServiceFiscalPeriod As ApiOppServiceFiscalPeriod In FPDistribution
                            If Not ValidateServiceFiscalPeriod(oOppServiceFiscalPeriod, dtBOstartDate, dtBOendDate, CalculationBase, NegotiatedBillingRate) Then
                                ex.SetError(-988, "")
                            End If
                        Next
                    End If
                End If
            End If

            oppSrv = Nothing
            ' The Finally still runs after this Return and copies ex into mCPEx.
            Return True

        Catch oe As Exception
            ValidateMe = False
            ex.CopyError(oe, True)
        Finally
            mCPEx.CopyError(ex)
            mCPEx.WriteLogs()
            ex.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The metadata check of an opportunity service: on add its values, on update its values
    ''' against objOriginal's. Returns the fields that failed; other actions pass.
    ''' </summary>
    Private Function ValidateMetadata(ByVal BypassMetadataCheck As Albezo.Base.UIBase.CPMetadataCheck, Optional ByVal objOriginal As ApiOppService = Nothing) As CPLogs
        Dim setEx As ApiException = mCPEx.Clone
        Dim oCPLogs As New CPLogs

        Try
            setEx.SetSource(New System.Diagnostics.StackFrame)
            setEx.SetLogs(CPLogLevelType.All, "validateMetadata", "")

            _oMetaData.CPConnection = mCPCon
            ' Only AddNew and Update call the validator; other actions return the empty CPLogs
            ' created above.
            If Action = CPObjectAction.AddNew Then
                oCPLogs = _oMetaData.Validate(_Entity, mCPVars, BypassMetadataCheck, Action, "", Nothing, "")
            End If

            If Action = CPObjectAction.Update Then
                ' Update passes ServiceId and objOriginal's bag so the new values are compared
                ' with the stored ones, so objOriginal must not be Nothing for Update.
                oCPLogs = _oMetaData.Validate(_Entity, mCPVars, BypassMetadataCheck, Action, ServiceId, objOriginal.mCPVars, "")
            End If

            If Not oCPLogs Is Nothing Then
                If oCPLogs.Count = 0 Then
                    setEx.SetLogs(CPLogLevelType.Info, "Validate Metadata successfully.", "")
                Else
                    setEx.SetLogs(CPLogLevelType.Info, CStr(oCPLogs.Count), "Total not valid fields:")
                    setEx.Logs.Append(oCPLogs)
                End If
            End If
        Catch ex As Exception
            setEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(setEx, False)
            setEx.WriteLogs(False)
            setEx.Dispose()
        End Try

        ' Returned even after an exception, in which case it holds whatever was assigned before
        ' the failure.
        Return oCPLogs
    End Function

    ''' <summary>
    ''' Gives the child this object's connection and delegates to the child's ValidateMe. It passes
    ''' the billing office date range, a flag that is True when the calculation base is Discount,
    ''' and the service's negotiated billing rate.
    ''' </summary>
    Private Function ValidateServiceFiscalPeriod(ByVal oOppServiceFiscalPeiod As ApiOppServiceFiscalPeriod, ByVal startDate As Date, ByVal endDate As Date, ByVal rateCalculationBased As ApiOppService.ServiceCalculationBase, ByVal serviceBillingRate As Decimal) As Boolean

        Dim ex As ApiException = Me.mCPEx.Clone
        ex.SetSource(New System.Diagnostics.StackFrame)
        ex.SetLogs(CPLogLevelType.FunctionCalls, "ValidateOppServiceFiscalPeriod", "[ValidateOppServiceFiscalPeriod]")

        oOppServiceFiscalPeiod.CPConnection = Me.mCPCon
        If Not oOppServiceFiscalPeiod.ValidateMe(oOppServiceFiscalPeiod, startDate, endDate, rateCalculationBased = ServiceCalculationBase.Discount, serviceBillingRate) Then
            ex.SetError(-9, "Validation failed.")
        End If

        Return True

    End Function
    ''' <summary>
    ''' Copies this service onto the business entity. A field is written only when mCPVars.HasValue
    ''' reports it, so other entity fields keep what they had. The parent context from
    ''' SetAdditionalParameters is written first, and errors reach mCPEx only when something failed.
    ''' </summary>
    Friend Sub AssignValues(ByRef cpOppService As Albezo.BusinessServices.Opportunity.WrkServiceEntity)

        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New System.Diagnostics.StackFrame())
        Try
            With cpOppService
                If _OpportunityId <> Guid.Empty Then _
                    .OpportunityId = _OpportunityId
                ' The parent's billing office is written first. The BillingOffice step further
                ' down overwrites it when the service has its own value, so the service-level
                ' office wins.
                If Not _OppBillingOffice Is Nothing AndAlso _OppBillingOffice.Id.Length > 0 Then _
                    .BillingOfficeId = COMUtility.Empty2IdentityField(_OppBillingOffice.Id)
                If Not _OppBillingType Is Nothing AndAlso _OppBillingType.Id.Length > 0 Then _
                 .sBillingType = _OppBillingType.Id
                ' Empty2IdentityField is applied to the id fields, turning the Identity text into
                ' the entity's identity-field form.
                If mCPVars.HasValue("FixedFee") Then _
                 .FixedFeeId = COMUtility.Empty2IdentityField(FixedFee.Id)
                If Not _OppCurrency Is Nothing AndAlso _OppCurrency.Id.Length > 0 Then _
                 .OpportunityCurrency = New IdentityField(Of String)(_OppCurrency.Id)
                If mCPVars.HasValue("BillingRole") Then _
                 .BillingRoleId = COMUtility.Empty2IdentityField(BillingRole.Id)
                If mCPVars.HasValue("StandardBillingRate") Then _
                 .StandardBillingRate = StandardBillingRate
                If mCPVars.HasValue("NegotiatedBillingRate") Then _
                .NegotiatedBillingRate = NegotiatedBillingRate
                If mCPVars.HasValue("StandardCostRate") Then _
                 .StandardCostRate = StandardCostRate
                If mCPVars.HasValue("NegotiatedCostRate") Then _
                .NegotiatedCostRate = NegotiatedCostRate
                If mCPVars.HasValue("StartDate") Then _
                    .StartDate = StartDate
                If mCPVars.HasValue("EndDate") Then _
                    .EndDate = EndDate
                If mCPVars.HasValue("EstimatedTime") Then _
                    .EstimatedTime = EstimatedTime
                If mCPVars.HasValue("OSFunction") Then _
                    .FunctionId = COMUtility.GetGUID(OSFunction.Id)
                If mCPVars.HasValue("Resource") Then _
                    .ResourceId = COMUtility.Empty2IdentityField(Resource.Id)
                ' note there is something wrong with the cost rate writing of the BO
                .Cost = 0
                If mCPVars.HasValue("ServiceTotal") Then _
                    .ServiceTotal = ServiceTotal
                If mCPVars.HasValue("IsCapital") Then _
                    .Capital = IsCapital
                If mCPVars.HasValue("ResourceCostRate") Then _
                    .ResourceCostRate = ResourceCostRate
                If mCPVars.HasValue("RoleCostRate") Then _
                    .RoleCostRate = RoleCostRate
                If mCPVars.HasValue("BillingOffice") Then _
                    .BillingOfficeId = COMUtility.Empty2IdentityField(BillingOffice.Id)
                If mCPVars.HasValue("BOBillingRate") Then _
                    .BOBillRate = BOBillingRate
                If mCPVars.HasValue("BORoleCostRate") Then _
                    .BORoleCostRate = BORoleCostRate
                If mCPVars.HasValue("BOResourceCostRate") Then _
                    .BOResCostRate = BOResourceCostRate
                If mCPVars.HasValue("BOBillingCurrency") Then _
                    .BOBillCurr = New IdentityField(Of String)(BOBillingCurrency.Id)
                If mCPVars.HasValue("Discount") Then _
                    .Discount = Discount
                If mCPVars.HasValue("Comments") Then _
                    .Comments = Comments
                ' Each record written through this method is marked as not manual.
                .ManualRecord = False

            End With
        Catch oe As Exception
            ex.CopyError(oe, True)
        End Try
        If ex.HasError Then
            mCPEx.CopyError(ex)
            ex.WriteLogs()
        End If
        ex.Dispose()


    End Sub
    ''' <summary>
    ''' Stores the parent opportunity context that ValidateMe, GetDefaults and AssignValues read. An
    ''' invalid oppId or billing office id records -13 with the parameter name, yet all six values
    ''' are still stored. For an invalid oppId the final New Guid throws, the Catch records that
    ''' too, and _OpportunityId keeps its previous value.
    ''' </summary>
    Friend Sub SetAdditionalParameters(ByVal oppId As String, ByVal oppBillingType As String, ByVal oppCostCenterId As String, _
                                       ByVal oppBillingOfficeId As String, ByVal oppCurrency As String, ByVal oppFPBillingOffice As String)

        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New System.Diagnostics.StackFrame())
        Try
            If Not COMUtility.IsValidId(oppId) Then
                ex.SetError(-13, "oppId")
            End If

            If Not COMUtility.IsValidId(oppBillingOfficeId) Then
                ex.SetError(-13, "oppBillingOfficeId")
            End If

            _OppId = New Identity(oppId)
            _OppBillingType = New Identity(oppBillingType)
            _OppCostCenter = New Identity(oppCostCenterId)
            _OppBillingOffice = New Identity(oppBillingOfficeId)
            _OppFPBillingOffice = New Identity(oppFPBillingOffice)
            _OppCurrency = New Identity(oppCurrency)
            _OpportunityId = New Guid(_OppId.Id)
        Catch oe As Exception
            ex.CopyError(oe, True)
        End Try
        If ex.HasError Then
            mCPEx.CopyError(ex)
            ex.WriteLogs()
        End If

        ex.Dispose()

    End Sub
    ''' <summary>
    ''' For example, a negotiated rate of 180 with 8 estimated hours gives a ServiceTotal of 1440.
    ''' </summary>
    Private Sub UpdateTotalBillingAmount()
        mCPVars.SetProperty("ServiceTotal", DbType.Decimal, NegotiatedBillingRate * EstimatedTime)
    End Sub
    ''' <summary>
    ''' Cost is reset to 0 each time. A negotiated cost rate of 90 with 8 hours gives a TotalCost of
    ''' 720.
    ''' </summary>
    Private Sub UpdateTotalCostAmount()
        mCPVars.SetProperty("Cost", DbType.Decimal, 0)
        mCPVars.SetProperty("TotalCost", DbType.Decimal, NegotiatedCostRate * EstimatedTime)
    End Sub
    ''' <summary>
    ''' Maps the XML action to CPObjectAction, either from the numeric codes 1, 2, 3 and 9 or from
    ''' the enum names compared without regard to case. Any other input records -987 on a local
    ''' clone of mCPEx.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPObjectAction

        Dim oFrom As New System.Diagnostics.StackFrame
        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(oFrom)
        oFrom = Nothing

        If bisInputNumeric Then
            ' The cases compare text, so "01" passes IsNumeric in the caller but matches no case
            ' and records -987.
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return CPObjectAction.Add

                Case "2"
                    Return CPObjectAction.Update

                Case "3"
                    Return CPObjectAction.Delete
                Case "9"
                    Return CPObjectAction.Undelete

                Case Else
                    ex.SetError(-987, "")
                    Exit Select
            End Select

        Else
            ' Both sides are lowercased, so "UPDATE", "Update" and "update" all give Update.
            Dim sCase As String = oSwitchSetting.ToString.ToLower
            If sCase = CPObjectAction.Add.ToString.ToLower Then
                Return CPObjectAction.Add

            ElseIf sCase = CPObjectAction.Update.ToString.ToLower Then
                Return CPObjectAction.Update

            ElseIf sCase = CPObjectAction.Delete.ToString.ToLower Then
                Return CPObjectAction.Delete
            ElseIf sCase = CPObjectAction.Undelete.ToString.ToLower Then
                Return CPObjectAction.Undelete
            Else
                ex.SetError(-987, "")
            End If
        End If

    End Function
    ''' <summary>
    ''' Lists the services of one opportunity as a single-table DataSet, passing iRetRows through
    ''' unchanged. Unlike the other list methods here, it first initializes the global context and
    ''' checks the connection. On any exception it returns Nothing and the error goes to mCPEx.
    ''' </summary>
    Public Function GetList(ByVal sOpportunityId As String, Optional ByVal iRetRows As Short = -1) As System.Data.DataSet Implements IOppServiceBase.GetList

        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame)

        Dim oDataSet As New System.Data.DataSet
        Dim oObject As New Csla.Data.ObjectAdapter
        Dim oResult As Object = Nothing
        GetList = Nothing

        Try

            InitializeGlobalContext()
            validateConnection()

            Dim oppId As Guid = COMUtility.String2Guid(sOpportunityId, False)
            Dim oServicesList As OpportunityServicesNameValueList = OpportunityServicesNameValueList.GetList(oppId, iRetRows)

            ' Csla's ObjectAdapter.Fill builds the table columns from the anonymous type's
            ' properties, so BillingRoleName reaches callers as BillingRoleDescription, and any
            ' change to this projection renames columns.
            oResult = (From item In oServicesList
                Select item.Value.ServicesId, item.Value.OpportunityId, item.Value.OpportunityName, item.Value.CustomerId, item.Value.CustomerName, item.Value.CustomerAlternateName, item.Value.FunctionId, item.Value.FunctionDescription, _
                    item.Value.BillingRoleId, BillingRoleDescription = item.Value.BillingRoleName, item.Value.ResourceId, item.Value.ResourceName, item.Value.ResourceAlternateName, item.Value.EstimatedTime, item.Value.ServiceTotal).ToList

            oObject.Fill(oDataSet, oResult)

            Return oDataSet

        Catch oe As Exception
            GetList = Nothing
            ex.CopyError(oe, True)
        Finally
            mCPEx.CopyError(ex)
            ex.WriteLogs()
            ex = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads one service from an XML fragment. It returns 0 on success, -10 when an Update names a
    ''' service that does not exist, and -9 for an invalid service id or any exception. The fields
    ''' themselves are read by xmlNodeToEntity; the remaining steps set Action, ServiceId,
    ''' CalculationBase and the user-entered flags.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, _
                                       Optional ByVal bNotInitialize As Boolean = True) As Integer

        Dim oApiErrors = mCPEx.Clone
        Dim oFrom As New System.Diagnostics.StackFrame
        Dim oSubXDoc As System.Xml.Linq.XElement
        Dim oXElement As System.Xml.Linq.XElement

        Dim sServiceKey As String = String.Empty
        Dim iReturnCode As Integer = -9


        Try
            oApiErrors.SetSource(oFrom)
            oFrom = Nothing


            ' Literal <root> and </root> tags are stripped when "/root" appears after the first
            ' character, so the element parsed next is the one that was inside the wrapper.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty).Replace("</root>", String.Empty)
            End If

            oXElement = System.Xml.Linq.XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' The default True keeps the current state, so a load can layer onto an existing
            ' object; False resets it through initial first.
            If Not bNotInitialize Then
                initial()
            End If


            oSubXDoc = oXElement
            If oSubXDoc Is Nothing Then

                oApiErrors.SetError(-979, String.Empty)

            End If

            '   numeric actions 1, 2, 3 and 9 mean add, update, delete and undelete respectively.
            If oSubXDoc.Element("action") Is Nothing Then
                ' Without an action element, Action keeps its previous value and -941 is recorded,
                ' but parsing continues.
                oApiErrors.SetError(-941, "")
            Else

                Dim sAction As String = String.Empty
                Dim bisNumeric As Boolean = True
                sAction = oSubXDoc.Element("action").Value

                ' IsNumeric decides whether ConvertAction matches codes or enum names.
                If Not IsNumeric(sAction) Then
                    bisNumeric = False
                End If

                Action = ConvertAction(sAction, bisNumeric)


            End If


            If Not oSubXDoc.Element("serviceid") Is Nothing Then
                sServiceKey = oSubXDoc.Element("serviceid").Value

                ' A blank serviceid on Update falls back to the ServiceId already held by this
                ' object.
                If sServiceKey.Trim.Length = 0 AndAlso Action = CPObjectAction.Update Then
                    sServiceKey = Me.ServiceId
                End If

                If sServiceKey.Length > 0 Then
                    If COMUtility.IsValidId(sServiceKey, True) Then

                        ' For Update the id must name an existing service; for other actions any
                        ' valid id is accepted and stored. Exit Try still runs the Finally before
                        ' the code is returned.
                        If Action = CPObjectAction.Update AndAlso Me.Exists(sServiceKey) = False Then

                            oApiErrors.SetError(-10, "Invalid Opportunity ServicesId.", False)
                            iReturnCode = -10
                            Exit Try

                        Else
                            ServiceId = sServiceKey
                        End If

                    Else
                        oApiErrors.SetError(-9, "Invalid Opportunity ServicesId.", True)
                        iReturnCode = -9
                        Exit Try
                    End If
                End If

            End If

            ' xmlNodeToEntity takes an XmlNode, so the parsed XElement is read back into
            ' System.Xml form through its reader.
            Me.xmlNodeToEntity(New System.Xml.XmlDocument().ReadNode(oXElement.CreateReader), False)


            ' A missing or empty element gives NegotiatedRate. Otherwise the text is parsed
            ' without regard to case, so "discount" gives Discount, and unknown text throws, which
            ' the Catch turns into a return of -9.
            If oSubXDoc.Element("calculationbase") Is Nothing Then
                CalculationBase = ServiceCalculationBase.NegotiatedRate
            ElseIf oSubXDoc.Element("calculationbase").Value.Length > 0 Then
                CalculationBase = System.Enum.Parse(GetType(ApiOppService.ServiceCalculationBase), oSubXDoc.Element("calculationbase").Value, True)
            Else
                CalculationBase = ServiceCalculationBase.NegotiatedRate
            End If

            ' Presence alone marks these values as user-entered, even when an element is empty, so
            ' GetDefaults will not overwrite them.
            If Not oSubXDoc.Element("negotiatedcostrate") Is Nothing Then
                _UserEnteredNegotiatedCostRate = True
            End If

            If Not oSubXDoc.Element("negotiatedbillingrate") Is Nothing Then
                _UserEnteredNegotiatedBillingRate = True
            End If

            If Not oSubXDoc.Element("osfunction") Is Nothing Then
                _UserEnteredOSFunction = True
            End If

            ' An Update that never set an id takes the key read from the XML.
            If Action = CPObjectAction.Update AndAlso Len(ServiceId) = 0 Then
                ServiceId = sServiceKey
            End If

            ' Reached only when no Exit Try was taken and nothing threw.
            iReturnCode = 0
        Catch oe As Exception
            oApiErrors.CopyError(oe, True)
        Finally

            ' Copy errors to master error object
            mCPEx.CopyError(oApiErrors)
            ' Write error log to database
            mCPEx.WriteLogs()
            oApiErrors.Dispose()

        End Try

        Return iReturnCode
    End Function

    ''' <summary>
    ''' Determine if the opportunity service exists
    ''' </summary>
    ''' <param name="sId">A string representation of a unique identifier.</param>
    ''' <returns>
    ''' True          The service exists
    ''' </returns>
    ''' <remarks>
    ''' Validate incoming ServiceId.
    ''' </remarks>
    Public Function Exists(Optional ByVal sId As String = "") As Boolean Implements IOppServiceBase.Exists
        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New System.Diagnostics.StackFrame)
        Try
            ex.SetLogs(CPLogLevelType.Parameters, sId, "sId:")

            ' if not specified, use record identity
            If Trim(sId).Length = 0 Then
                ' A blank sId checks this object's own ServiceId.
                sId = ServiceId
            End If

            ' An invalid id records -7, and New Guid then throws on the next line, so the Catch
            ' returns False.
            If COMUtility.IsValidId(sId) = False Then
                ex.SetError(-7, "[sId]")
            End If

            Exists = BusinessServices.Opportunity.OpportunityCommand.IsServiceExists(New Guid(sId)).bReturn

            ex.SetLogs(CPLogLevelType.ReturnValues, CStr(Exists))
        Catch oe As Exception
            Exists = False
            ex.CopyError(oe, True)
        Finally
            mCPEx.CopyError(ex)
            ex.WriteLogs()
            ex = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the opportunity's fixed fees as one table with the fee id, deliverable, amount and
    ''' date. It returns Nothing on failure.
    ''' </summary>
    Public Function GetFixedFeeList(Optional ByVal sOpportunityId As String = "") As System.Data.DataSet Implements IOppServiceBase.GetFixedFeeList
        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame)

        Dim oDataSet As New System.Data.DataSet
        Dim oObject As New Csla.Data.ObjectAdapter
        Dim oResult As Object = Nothing
        GetFixedFeeList = Nothing

        Try

            ' build filter object
            Dim oppId As Guid = COMUtility.String2Guid(sOpportunityId, False)
            Dim oFixedFeeList As OpportunityFixedFeeNameValueList = OpportunityFixedFeeNameValueList.GetList(oppId)

            oResult = (From item In oFixedFeeList
                Select item.Value.OpportunityFixedFeeId, item.Value.Deliverable, item.Value.FixedFeeAmount, item.Value.FixedFeeDate).ToList

            oObject.Fill(oDataSet, oResult)

            Return oDataSet

        Catch oe As Exception
            GetFixedFeeList = Nothing
            ex.CopyError(oe, True)
        Finally
            mCPEx.CopyError(ex)
            ex.WriteLogs()
            ex = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists the billing offices available to the logged-in user for the given sales rep, as Id and
    ''' Name columns. An empty salesRepId becomes Guid.Empty; any other text must be a Guid string,
    ''' or New Guid throws and Nothing is returned.
    ''' </summary>
    Public Function GetBillingOfficeList(ByVal salesRepId As String, Optional ByVal searchCriteria As String = "") As System.Data.DataSet Implements IOppServiceBase.GetBillingOfficeList

        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame)

        Dim oDataSet As New System.Data.DataSet
        Dim oObject As New Csla.Data.ObjectAdapter
        Dim oResult As Object = Nothing
        GetBillingOfficeList = Nothing

        Try

            ' build filter object
            Dim userId As Guid = New Guid(mCPCon.LoginUser.UserId)
            Dim srId As Guid = If(salesRepId.Length = 0, Guid.Empty, New Guid(salesRepId))

            Dim oOffices As BillingOfficesNameValueList = BillingOfficesNameValueList.GetOpportunityServiceBillingOffices(userId, srId, searchCriteria)

            oResult = (From item In oOffices
               Select Id = item.Key, Name = item.Value).ToList


            oObject.Fill(oDataSet, oResult)

            Return oDataSet

        Catch oe As Exception
            GetBillingOfficeList = Nothing
            ex.CopyError(oe, True)
        Finally
            mCPEx.CopyError(ex)
            ex.WriteLogs()
            ex = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists resources matching the search text as Id and Name columns, passing the fixed code
    ''' "TTP" to the lookup as it stands.
    ''' </summary>
    Public Function GetResourceList(Optional ByVal searchCriteria As String = "") As System.Data.DataSet Implements IOppServiceBase.GetResourceList

        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame)

        Dim oDataSet As New System.Data.DataSet
        Dim oObject As New Csla.Data.ObjectAdapter
        Dim oResult As Object = Nothing
        GetResourceList = Nothing

        Try

            ' build filter object
            Dim oResources As ResourcesNameValueList = ResourcesNameValueList.GetResources("TTP", searchCriteria)

            oResult = (From item In oResources
               Select Id = item.Value.ResourceId, item.Value.Name).ToList


            oObject.Fill(oDataSet, oResult)

            Return oDataSet

        Catch oe As Exception
            GetResourceList = Nothing
            ex.CopyError(oe, True)
        Finally
            mCPEx.CopyError(ex)
            ex.WriteLogs()
            ex = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the roles of a billing office as BillingRoleId and Description columns. A blank
    ''' argument, and Nothing because it compares equal to String.Empty, uses this service's own
    ''' BillingOffice.
    ''' </summary>
    Public Function GetBillingRoleList(Optional ByVal billingOfficeId As String = "") As System.Data.DataSet Implements IOppServiceBase.GetBillingRoleList

        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame)

        Dim oDataSet As New System.Data.DataSet
        Dim roles As BillingRolesNameValueList
        Dim oObject As New Csla.Data.ObjectAdapter
        Dim oResult As Object = Nothing
        GetBillingRoleList = Nothing

        Try

            If billingOfficeId = String.Empty Then
                roles = BillingRolesNameValueList.GetBillingRolesByBillingOffice(COMUtility.String2Guid(BillingOffice.Id, False))
            Else
                roles = BillingRolesNameValueList.GetBillingRolesByBillingOffice(COMUtility.String2Guid(billingOfficeId, False))
            End If

            oResult = (From item In roles
               Select BillingRoleId = item.Key, Description = item.Value).ToList

            oObject.Fill(oDataSet, oResult)

            Return oDataSet

        Catch oe As Exception
            GetBillingRoleList = Nothing
            ex.CopyError(oe, True)
        Finally
            mCPEx.CopyError(ex)
            ex.WriteLogs()
            ex = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists the currencies offered for a billing role on the effective date, as Code and
    ''' Description columns.
    ''' </summary>
    Public Function GetCurrencyByBillingRoleList(ByVal billingRoleId As String, ByVal effectiveDate As Date) As System.Data.DataSet Implements IOppServiceBase.GetCurrencyByBillingRoleList

        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame)

        Dim oDataSet As New System.Data.DataSet
        Dim oObject As New Csla.Data.ObjectAdapter
        Dim oResult As Object = Nothing
        GetCurrencyByBillingRoleList = Nothing

        Try

            ' build filter object
            Dim billingrId As Guid = COMUtility.String2Guid(billingRoleId, False)
            Dim oCurrency As CurrencyNameValueList = CurrencyNameValueList.GetCurrencies(billingrId, effectiveDate)

            oResult = (From item In oCurrency
                Select Code = item.Key, Description = item.Value).ToList

            oObject.Fill(oDataSet, oResult)

            Return oDataSet

        Catch oe As Exception
            GetCurrencyByBillingRoleList = Nothing
            ex.CopyError(oe, True)
        Finally
            mCPEx.CopyError(ex)
            ex.WriteLogs()
            ex = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Converts the string ids to Guids and the dates to SmartDate, then loads the rates for this
    ''' service's office, role, resource, period, hours and currency, in the context of the parent
    ''' opportunity and the user. GetDefaults reads the projected columns by name (BillRate,
    ''' CostRate, ResourceCostRate, RoleCostRate, FunctionId, BOBillRate, BOResCostRate,
    ''' BORoleCostRate), so renaming any of them breaks it. It returns Nothing on failure.
    ''' </summary>
    Friend Function GetServiceRates(ByVal sSrvBillingOfficeId As String, ByVal sBillingRoleId As String, _
                             ByVal sResoureId As String, ByVal dStartDate As Date, _
                             ByVal dEndDate As Date, ByVal iHr As Decimal, _
                             ByVal sSrvCur As String, _
                             ByVal sOppBillingType As String, ByVal sOppCostCenterId As String, _
                             ByVal sOppBillingOfficeId As String, ByVal sOppCur As String, _
                             ByVal sUserId As String) As DataSet

        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New System.Diagnostics.StackFrame)

        Dim oDataSet As New System.Data.DataSet
        Dim oObject As New Csla.Data.ObjectAdapter
        Dim oResult As Object = Nothing

        GetServiceRates = Nothing

        Try

            ' Build filter object
            Dim srbId As Guid = COMUtility.String2Guid(sSrvBillingOfficeId, False)
            Dim brId As Guid = COMUtility.String2Guid(sBillingRoleId, False)
            Dim rId As Guid = COMUtility.String2Guid(sResoureId, False)
            Dim sDate As SmartDate = CType(dStartDate, SmartDate)
            Dim eDate As SmartDate = CType(dEndDate, SmartDate)
            Dim dHours As Decimal = iHr
            Dim sCurrency As String = sSrvCur
            Dim btype As String = sOppBillingType
            Dim ccenterId As Guid = COMUtility.String2Guid(sOppCostCenterId, False)
            Dim oboId As Guid = COMUtility.String2Guid(sOppBillingOfficeId, False)
            Dim oppCurr As String = sOppCur
            Dim uId As Guid = COMUtility.String2Guid(sUserId, False)
            Dim srvRatesList As BusinessServices.Opportunity.OpportunityServiceRatesInfoList = BusinessServices.Opportunity.OpportunityServiceRatesInfoList.GetList(srbId, brId, rId, sDate, eDate, dHours, sCurrency, btype, ccenterId, oboId, oppCurr, uId)

            oResult = (From item In srvRatesList
                Select item.StartDate, item.EndDate, item.Hours, item.BillRate, item.CostRate, item.ResourceCostRate, item.RoleCostRate, item.FunctionId, item.BOBillRate, item.BOResCostRate, item.BORoleCostRate).ToList

            oObject.Fill(oDataSet, oResult)

            Return oDataSet

        Catch oe As Exception
            GetServiceRates = Nothing
            ex.CopyError(oe, True)
        Finally
            mCPEx.CopyError(ex)
            ex.WriteLogs()
            ex = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Applies the first row from GetServiceRates to the bag. Standard and billing-office rates are
    ''' always written; the function and negotiated rates only where the caller did not supply them.
    ''' When no rows come back, every value stays as it was.
    ''' </summary>
    Friend Sub GetDefaults()

        Dim offerDefaults As DataSet = GetServiceRates(BillingOffice.Id, BillingRole.Id, _
                                                    Resource.Id, StartDate, EndDate, _
                                                    EstimatedTime, BOBillingCurrency.Id, _
                                                    _OppBillingType.Id, _OppCostCenter.Id, _
                                                    _OppBillingOffice.Id, _OppCurrency.Id, _
                                                    mCPCon.LoginUser.UserId)

        If offerDefaults.Tables.Count > 0 AndAlso offerDefaults.Tables(0).Rows.Count > 0 Then
            Dim dr As DataRow = offerDefaults.Tables(0).Rows(0)

            ' Set defaults for service
            mCPVars.SetProperty("StandardBillingRate", DbType.Decimal, dr("BillRate"))

            mCPVars.SetProperty("StandardCostRate", DbType.Decimal, dr("CostRate"))

            mCPVars.SetProperty("ResourceCostRate", DbType.Decimal, dr("ResourceCostRate"))

            mCPVars.SetProperty("RoleCostRate", DbType.Decimal, dr("RoleCostRate"))
            mCPVars.SetProperty("BOBillingRate", DbType.Decimal, dr("BOBillRate"))
            mCPVars.SetProperty("BORoleCostRate", DbType.Decimal, dr("BORoleCostRate"))
            mCPVars.SetProperty("BOResourceCostRate", DbType.Decimal, dr("BOResCostRate"))

            If Not _UserEnteredOSFunction Then
                mCPVars.SetProperty("OSFunction", New Identity(dr("FunctionId").ToString))
            End If

            ' Set offer negotiate cost rate and negotiate billing rate only when user has not entered.
            If Not _UserEnteredNegotiatedBillingRate Then
                ' Without a user value the negotiated billing rate starts equal to the standard
                ' rate, which yields a discount of 0 under the NegotiatedRate base.
                mCPVars.SetProperty("NegotiatedBillingRate", DbType.Decimal, dr("BillRate"))
            End If

            If Not _UserEnteredNegotiatedCostRate Then
                ' The default negotiated cost rate is the resource cost rate, not the CostRate
                ' column.
                mCPVars.SetProperty("NegotiatedCostRate", DbType.Decimal, dr("ResourceCostRate"))
            Else
                'determine whether to place user costrate in resource or role cost rate
                Dim billingLevel As Integer = 0
                ' Level 0, which is also used when the parent billing office id is invalid, puts
                ' the user's cost rate into RoleCostRate. Any other level puts it into
                ' ResourceCostRate, overwriting the default just loaded.
                If COMUtility.IsValidId(_OppBillingOffice.Id) Then
                    billingLevel = CType(BusinessServices.Opportunity.OpportunityCommand.GetCostRateToUse(New Guid(_OppBillingOffice.Id)).CostRateToUse, Integer)
                End If

                If billingLevel = 0 Then
                    mCPVars.SetProperty("RoleCostRate", DbType.Decimal, NegotiatedCostRate)
                Else
                    mCPVars.SetProperty("ResourceCostRate", DbType.Decimal, NegotiatedCostRate)
                End If
            End If

        End If

        Return

    End Sub

    ''' <summary>
    ''' Keeps Discount and NegotiatedBillingRate consistent according to the calculation base, then
    ''' recomputes ServiceTotal and TotalCost from the resulting negotiated rates.
    ''' </summary>
    Friend Sub CalculateServiceAmounts()

        Dim oFrom As New System.Diagnostics.StackFrame
        Dim ex As ApiException = mCPEx.Clone
        Dim sMessage As String = String.Empty

        ex.SetSource(New System.Diagnostics.StackFrame())
        Try
            ex.SetSource(oFrom)
            oFrom = Nothing

            ' _CalculationBase is the backing field of the CalculationBase auto-property.
            Select Case _CalculationBase
                Case Is = ServiceCalculationBase.Discount

                    ' An out-of-range discount records -958, but the rate is still computed from
                    ' it.
                    If Discount < -99999999.99 OrElse Discount > 100 Then

                        ex.SetError(-958, String.Empty)

                    End If

                    Dim newRate As Decimal
                    ' With a standard rate of 200 and a discount of 10, the new rate is 200 × 0.9
                    ' = 180. It is written to the bag directly, so it is not marked as
                    ' user-entered.
                    newRate = StandardBillingRate * (1 - Discount / 100)
                    mCPVars.SetProperty("NegotiatedBillingRate", DbType.Decimal, newRate)

                Case Is = ServiceCalculationBase.NegotiatedRate

                    ' A negotiated rate of 150 against a standard rate of 200 gives a discount of
                    ' 100 − 75 = 25. A zero standard rate gives 0 rather than dividing by zero,
                    ' and so does a negative negotiated rate.
                    If StandardBillingRate = 0 OrElse NegotiatedBillingRate < 0 Then
                        Discount = Decimal.Zero
                    Else
                        Discount = 100 - (NegotiatedBillingRate * 100 / StandardBillingRate)
                    End If


            End Select
            ' Totals are computed after the rates are settled, so they use the rate derived just
            ' above.
            UpdateTotalBillingAmount()
            UpdateTotalCostAmount()

        Catch oe As Exception

            ex.CopyError(oe, True)
        Finally
            mCPEx.CopyError(ex)
            mCPEx.WriteLogs()
            ex.Dispose()
        End Try
    End Sub

    Public Sub New()
        ' mCPEx is created before initial, which calls mCPEx.SetSource.
        mCPEx = New ApiException()
        initial()
    End Sub

    <OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        ' Deserialization can leave these members as Nothing. Resetting them restores the
        ' non-Nothing state that construction gives, which code such as Trim(sId).Length in Exists
        ' relies on.
        If _CreatedBy Is Nothing Then
            _CreatedBy = New Signature()
        End If
        If _UpdatedBy Is Nothing Then
            _UpdatedBy = New Signature()
        End If
        If Comments Is Nothing Then
            Comments = String.Empty
        End If
        If ServiceId Is Nothing Then
            ServiceId = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Discount derives the negotiated billing rate from the discount; NegotiatedRate derives the
    ''' discount from the negotiated rate.
    ''' </summary>
    Public Enum ServiceCalculationBase
        Discount
        NegotiatedRate
    End Enum
    ''' <summary>
    ''' SetPropertiesByXML sets this on every load, falling back to NegotiatedRate when the element
    ''' is missing or empty.
    ''' </summary>
    Public Property CalculationBase() As ServiceCalculationBase = ServiceCalculationBase.NegotiatedRate

End Class
