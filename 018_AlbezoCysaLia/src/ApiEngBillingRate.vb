' Exposes an engagement billing rate to COM and .NET callers: it reads a rate by id, lists rates
' and billing roles, adds a rate whose standard, cost, overtime and negotiated amounts are
' defaulted from billing office or resource rate tables, deletes a rate, and writes
' engagement-level settings back to the engagement. Property values live in the mCPVars store
' inherited from APIBase, keyed by property name and tied to metadata field codes by
' setMetadataFields. Input usually arrives through SetPropertiesByXML, which fixes _mAction before
' it reads anything else. Add then runs validateMe, loads engagement data into the _Eng* fields
' either directly or through UpdateEngagementInfo, calls setDefaultRate, validates metadata and
' saves the rate list while holding an engagement lock. Public methods work on a clone of mCPEx
' and copy its errors back in Finally, and the integer-returning ones report 0 on success.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices
Imports Albezo.BusinessServices.Engagement
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Shared.NameValueLists
Imports Csla
Imports Csla.Data
Imports Csla.Rules
Imports CPMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck

''' <summary>
''' Marked for COM with an automatically generated dual interface and the class id held in ClassId,
''' so COM clients can bind by name or through the interface table. CreatedBy, Deleted, Entity,
''' mVersion and UpdatedBy each satisfy the same member on both IEngBillingRateBase and
''' IEngBillingRate.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), Guid(ApiEngBillingRate.ClassId)> Public Class ApiEngBillingRate
	Inherits APIBase
	Implements IEngBillingRateBase
    Implements IEngBillingRate
	Implements IApiEngBillingRate
	''' <summary>
	''' The Guid attribute on the class reads this constant, so editing it changes the COM class id
	''' that registered clients look up.
	''' </summary>
	Friend Const ClassId As String = "789D2E65-8CD5-4466-A4A6-16BA2720151C"

	'Root object properties/variables
	Const _Entity As CPEntity = CPEntity.EngBillingRate
	Const _mVersion As String = "15.00"
	''' <summary>
	''' Copied onto each new BillingRateEntity as its ExternalClient flag in
	''' PopulateBillingRateAndHistory.
	''' </summary>
	Const _ExternalClient As Boolean = True

	Private _CreatedBy As Signature
	Private _UpdatedBy As Signature
	''' <summary>
	''' Set from the bypassmetadatacheck XML node, or to Default when that node is absent. Add and
	''' validateEngagementInfo skip metadata validation when it is None_Bypass_Metadata_Check, and
	''' validateMetadata passes it on to ApiMetadata.Validate.
	''' </summary>
	Private _BypassMetadataCheck As CPMetadataCheck
	''' <summary>
	''' The current operation. SetPropertiesByXML sets it from the action node, Add sets it to Add,
	''' and getBillingRateId sets it to None. validateMe runs the duplicate check only for Add,
	''' validateMetadata validates the BR fields only for Add, and SetPropertiesByXML requires an
	''' existing rate id for Edit and Cancel. Declared Friend, so other code in the assembly can
	''' read or set it.
	''' </summary>
	Friend _mAction As CPObjectAction
	Private _Deleted As Boolean
	''' <summary>
	''' Effective date of the rate row that setDefaultRate chose. PopulateBillingRateAndHistory
	''' copies it to the new entity only when it differs from the default Date value.
	''' </summary>
	Friend _dEffectiveDate As Date

	''' <summary>
	''' UpdateEngagementInfo loads and saves this entity. Add then reads its customer, currency,
	''' billing type, cost center and overtime values, so that call has to succeed before Add reads
	''' them.
	''' </summary>
	Private _mEngagement As EngagementEntity = Nothing

	''' <summary>
	''' Only getDefaultRate fills these five fields. It stores the cost-rate choice, the burden
	''' factor, the per-hour overtime fraction and the fetched rate lists here rather than applying
	''' them to this object's rate properties.
	''' </summary>
	Friend _bUseResourceCostRate As Boolean
	Friend _dBurdenRate As Decimal
	Friend _dOTPercentByHour As Decimal
	Friend _oBillingRates As BillingOfficeRatesNameValueList
	Friend _oResourceRates As ResourceRatesNameValueList

    ''' <summary>
    ''' GetById sets this from the engagement row's FedAudit column. Delete reads it on the instance
    ''' it loads and records -342 when it is set.
    ''' </summary>
    Friend _FederalAudit As Boolean                 'Engagement.FedAudit

	''' <summary>
	''' The _Eng* and _Overtime* fields hold engagement data copied in Add or GetById.
	''' setDefaultRate and PopulateBillingRateAndHistory read them, so they must be loaded before
	''' either runs. _OvertimePercentage starts as a percentage, and setDefaultRate or
	''' getDefaultRate replaces it with a fraction.
	''' </summary>
	Friend _EngBillingCurrency As String         'Engagement.BillingCurrency
    Friend _EngCustomerId As String               'Engagement.CustomerId
    Friend _EngBillingType As String              'Engagement.BillingType
	Friend _EngCostCenterId As String             'Engagement.CostCenterId
    Friend _Overtime As Boolean                   'Engagement.Overtime
    Friend _OvertimePercentage As Decimal         'Engagement.OvertimePercentage



	''' <summary>
	''' GetById fills this from the stored row. Add replaces it with a signature for
	''' mCPCon.AlbezoUserId when it is Nothing or its ActionPerson id is not valid.
	''' </summary>
	Public Property CreatedBy() As Signature Implements IEngBillingRateBase.CreatedBy, IEngBillingRate.CreatedBy
		Get
			Return _CreatedBy
		End Get
		Set
			_CreatedBy = Value
		End Set
	End Property
	Public Property Deleted() As Boolean Implements IEngBillingRateBase.Deleted, IEngBillingRate.Deleted
		Get
			Return _Deleted
		End Get
		Set
			_Deleted = Value
		End Set
	End Property
	Public ReadOnly Property Entity() As CPEntity Implements IEngBillingRateBase.Entity, IEngBillingRate.Entity
		Get
			Return _Entity
		End Get
	End Property
	Public ReadOnly Property mVersion() As String Implements IEngBillingRateBase.mVersion, IEngBillingRate.mVersion
		Get
			Return _mVersion
		End Get
	End Property
	Public Property UpdatedBy() As Signature Implements IEngBillingRateBase.UpdatedBy, IEngBillingRate.UpdatedBy
		Get
			Return _UpdatedBy
		End Get
		Set
			_UpdatedBy = Value
		End Set
	End Property

	Public Property BypassMetadataCheck() As CPMetadataCheck Implements IEngBillingRate.BypassMetadataCheck
		Get
			Return _BypassMetadataCheck
		End Get
		Set(value As CPMetadataCheck)
			_BypassMetadataCheck = value
		End Set
	End Property
	Public Property Customer() As Identity Implements IEngBillingRate.Customer
		Get
			Return mCPVars.GetProperty("Customer")
		End Get
		Set
		End Set
	End Property
	''' <summary>
	''' checkDuplicate, checkDefaultBillingRole, PopulateBillingRateAndHistory and
	''' UpdateEngagementInfo all turn Engagement.Id into a Guid with New Guid, which throws on text
	''' that is not a GUID. On the Add path, validateMe reports -239 for such an id before those
	''' calls are reached.
	''' </summary>
	Public Property Engagement() As Identity Implements IEngBillingRate.Engagement
		Get
			Return mCPVars.GetProperty("Engagement")
		End Get
		Set(value As Identity)
			mCPVars.SetProperty("Engagement", value, "", "")
		End Set
	End Property
	''' <summary>
	''' Exists and Delete overwrite this with any non-blank id passed to them, and GetById falls
	''' back to it when given a blank id. Add writes the newly generated id here only after the rate
	''' list has saved.
	''' </summary>
	Public Property RateId() As String Implements IEngBillingRate.RateId
		Get
			Return mCPVars.GetProperty("RateId")
		End Get
		Set(value As String)
			mCPVars.SetProperty("RateId", DbType.String, value, "", "", False)
		End Set
	End Property

	''' <summary>
	''' The key ApiEngagement matches this child against, in lower case like the XML ids it reads.
	''' </summary>
	Friend ReadOnly Property Id() As String
	    Get
	        Return LCase(RateId)
	    End Get
	End Property
	Public Property BillingOffice() As Identity Implements IEngBillingRate.BillingOffice
		Get
			Return mCPVars.GetProperty("BillingOffice")
		End Get
		Set(value As Identity)
			mCPVars.SetProperty("BillingOffice", value, "", "")
		End Set
	End Property
	Public Property BillingOfficeRateId() As String Implements IEngBillingRate.BillingOfficeRateId
		Get
			Return mCPVars.GetProperty("BillingOfficeRateId")
		End Get
		Set(value As String)
        End Set
    End Property
	Public Property BillingRole() As Identity Implements IEngBillingRate.BillingRole
		Get
			Return mCPVars.GetProperty("BillingRole")
		End Get
		Set(value As Identity)
			mCPVars.SetProperty("BillingRole", value, "", "")
		End Set
	End Property
	Public Property BillingCurrency() As String Implements IEngBillingRate.BillingCurrency
		Get
			Return mCPVars.GetProperty("BillingCurrency")
		End Get
		Set(value As String)
			mCPVars.SetProperty("BillingCurrency", DbType.String, value, "", "", False)
		End Set
	End Property
	Public Property CostCurrency() As String Implements IEngBillingRate.CostCurrency
		Get
			Return mCPVars.GetProperty("CostCurrency")
		End Get
		Set(value As String)
			mCPVars.SetProperty("CostCurrency", DbType.String, value, "", "", False)
		End Set
	End Property
	''' <summary>
	''' For CostRate and the other rate properties, Decimal.MinValue counts as not set.
	''' setDefaultRate recomputes a rate that holds it, and PopulateBillingRateAndHistory leaves the
	''' matching column of the new entity untouched.
	''' </summary>
	Public Property CostRate() As Decimal Implements IEngBillingRate.CostRate
		Get
			Return mCPVars.GetProperty("CostRate")
		End Get
		Set(value As Decimal)
			mCPVars.SetProperty("CostRate", DbType.[Decimal], value, "", "", False)
		End Set
	End Property
	Public Property DiscountPercentage() As Decimal Implements IEngBillingRate.DiscountPercentage
		Get
			Return mCPVars.GetProperty("DiscountPercentage")
		End Get
		Set(value As Decimal)
			mCPVars.SetProperty("DiscountPercentage", DbType.[Decimal], value, "", "", False)
		End Set
	End Property
	Public Property NegotiatedRate() As Decimal Implements IEngBillingRate.NegotiatedRate
		Get
			Return mCPVars.GetProperty("NegotiatedRate")
		End Get
		Set(value As Decimal)
		End Set
	End Property
	Public Property OTCostRate() As Decimal Implements IEngBillingRate.OTCostRate
		Get
			Return mCPVars.GetProperty("OTCostRate")
		End Get
		Set(value As Decimal)
			mCPVars.SetProperty("OTCostRate", DbType.[Decimal], value, "", "", False)
		End Set
	End Property
	Public Property RequestOnly() As Boolean Implements IEngBillingRate.RequestOnly
		Get
			Return mCPVars.GetProperty("RequestOnly")
		End Get
		Set(value As Boolean)
			mCPVars.SetProperty("RequestOnly", DbType.[Boolean], value, "", "", False)
		End Set
	End Property
	Public Property Resource() As Identity Implements IEngBillingRate.Resource
		Get
			Return mCPVars.GetProperty("Resource")
		End Get
		Set(value As Identity)
			mCPVars.SetProperty("Resource", value, "", "")
		End Set
	End Property

    ''' <summary>
    ''' setDefaultRate and GetById write this value through mCPVars.SetProperty. setDefaultRate then
    ''' computes NegotiatedRate from it and DiscountPercentage.
    ''' </summary>
    Public Property StandardRate() As Decimal Implements IEngBillingRate.StandardRate
        Get
            Return mCPVars.GetProperty("StandardRate")
        End Get
        Set(ByVal value As Decimal)

        End Set
    End Property
    ''' <summary>
    ''' CostCenter, DefaultBillingRole, EnableAutoUpdateCost, EnableAutoUpdateRate, ExpenseMinimum,
    ''' Overtime and OvertimePercentage describe the engagement rather than the rate. GetById reads
    ''' them from GetEngagementInfo, and UpdateEngagementInfo writes them back onto the engagement
    ''' entity.
    ''' </summary>
    Public Property CostCenter() As Identity Implements IEngBillingRate.CostCenter
        Get
            Return mCPVars.GetProperty("CostCenter")
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("CostCenter", value, "", "")
        End Set
    End Property
    Public Property DefaultBillingRole() As Identity Implements IEngBillingRate.DefaultBillingRole
        Get
            Return mCPVars.GetProperty("DefaultBillingRole")
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("DefaultBillingRole", value, "", "")
        End Set
    End Property
	Public Property EnableAutoUpdateCost() As Boolean Implements IEngBillingRate.EnableAutoUpdateCost
		Get
			Return mCPVars.GetProperty("EnableAutoUpdateCost")
		End Get
		Set(value As Boolean)
			mCPVars.SetProperty("EnableAutoUpdateCost", DbType.[Boolean], value, "", "", False)
		End Set
	End Property
	Public Property EnableAutoUpdateRate() As Boolean Implements IEngBillingRate.EnableAutoUpdateRate
		Get
			Return mCPVars.GetProperty("EnableAutoUpdateRate")
		End Get
		Set(value As Boolean)
			mCPVars.SetProperty("EnableAutoUpdateRate", DbType.[Boolean], value, "", "", False)
		End Set
	End Property
	Public Property ExpenseMinimum() As Decimal Implements IEngBillingRate.ExpenseMinimum
		Get
			Return mCPVars.GetProperty("ExpenseMinimum")
		End Get
		Set(value As Decimal)
			mCPVars.SetProperty("ExpenseMinimum", DbType.[Decimal], value, "", "", False)
		End Set
    End Property
	Public Property Overtime() As Boolean Implements IEngBillingRate.Overtime
		Get
			Return mCPVars.GetProperty("Overtime")
		End Get
		Set(value As Boolean)
			mCPVars.SetProperty("Overtime", DbType.Boolean, value, "", "", False)
		End Set
	End Property
	Public Property OvertimePercentage() As Decimal Implements IEngBillingRate.OvertimePercentage
		Get
			Return mCPVars.GetProperty("OvertimePercentage")
		End Get
		Set(value As Decimal)
			mCPVars.SetProperty("OvertimePercentage", DbType.[Decimal], value, "", "", False)
		End Set
	End Property
    ''' <summary>
    ''' When True, Add saves the engagement-level properties through UpdateEngagementInfo and takes
    ''' customer, currency, billing type, cost center and overtime from the reloaded entity. When
    ''' False, Add reads the same values with GetEngagementInfo and changes nothing on the
    ''' engagement.
    ''' </summary>
    Public Property UpdateEngInfoRequired() As Boolean Implements IEngBillingRate.UpdateEngInfoRequired
        Get
            Return mCPVars.GetProperty("UpdateEngInfoRequired")
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("UpdateEngInfoRequired", DbType.[Boolean], value, "", "", False)
        End Set
    End Property


    ''' <summary>
    ''' Called from New, and from SetPropertiesByXML when bNotInitialize is False. Each identity
    ''' property gets a new Identity, so code that reads .Id, such as validateMe and setDefaultRate,
    ''' finds an object even when the input never mentioned that identity.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        mCPEx.SetSource(New StackFrame())
        setMetadataFields()
        Engagement = New Identity()
        BillingOffice = New Identity()
        BillingRole = New Identity()
        Resource = New Identity()
        CostCenter = New Identity()
        DefaultBillingRole = New Identity()
    End Sub

    ''' <summary>
    ''' Links each store property to the metadata field code that ApiMetadata.Validate checks it
    ''' against. The same codes appear in the field filters built by validateMetadata, so a code
    ''' renamed here must also be renamed there.
    ''' </summary>
    Private Sub setMetadataFields()
        Const CPVARSETMETADATA_1 As String = "BRBillingOffice"
        Const CPVARSETMETADATA_2 As String = "BRBillingRole"
        Const CPVARSETMETADATA_3 As String = "BRBillCurr"
        Const CPVARSETMETADATA_4 As String = "BRCostCurr"
        Const CPVARSETMETADATA_5 As String = "BRCostRate"
        Const CPVARSETMETADATA_6 As String = "BRDiscount"
        Const CPVARSETMETADATA_7 As String = "BRNegRate"
        Const CPVARSETMETADATA_8 As String = "BROTCostRate"
        Const CPVARSETMETADATA_9 As String = "BRRequestOnly"
        Const CPVARSETMETADATA_10 As String = "BRResource"
        Const CPVARSETMETADATA_11 As String = "BRStdRate"
        Const CPVARSETMETADATA_12 As String = "CostCenter"
        Const CPVARSETMETADATA_13 As String = "DefBillRole"
        Const CPVARSETMETADATA_14 As String = "ExpMax"
        Const CPVARSETMETADATA_15 As String = "IncludeOT"
        Const CPVARSETMETADATA_16 As String = "OTPer"
        '15.12.2.3-drop7
        Const CPVARSETMETADATA_17 As String = "AutoUpdateCost"
        Const CPVARSETMETADATA_18 As String = "AutoUpdateRate"
        Const CPVARSETMETADATA_19 As String = "Engagement"
        Const CPVARSETMETADATA_20 As String = "RateId"

        ' Identity properties also register their XML tag and DbType.Object. On Add,
        ' validateMetadata selects the codes matching LIKE 'BR%', which are the eleven BR codes
        ' here. For engagement validation it names CostCenter, DefBillRole, ExpMax, IncludeOT,
        ' OTPer, AutoUpdateCost and AutoUpdateRate explicitly.
        With mCPVars
            .SetMetadata("BillingOffice", CPVARSETMETADATA_1, "billingoffice", DbType.Object)
            .SetMetadata("BillingRole", CPVARSETMETADATA_2, "billingrole", DbType.Object)
            .SetMetadata("BillingCurrency", CPVARSETMETADATA_3)
            .SetMetadata("CostCurrency", CPVARSETMETADATA_4)
            .SetMetadata("CostRate", CPVARSETMETADATA_5)
            .SetMetadata("DiscountPercentage", CPVARSETMETADATA_6)
            .SetMetadata("NegotiatedRate", CPVARSETMETADATA_7)
            .SetMetadata("OTCostRate", CPVARSETMETADATA_8)
            .SetMetadata("RequestOnly", CPVARSETMETADATA_9)
            .SetMetadata("Resource", CPVARSETMETADATA_10, "resource", DbType.Object)
            .SetMetadata("StandardRate", CPVARSETMETADATA_11)
            .SetMetadata("CostCenter", CPVARSETMETADATA_12, "costcenter", DbType.Object)
            .SetMetadata("DefaultBillingRole", CPVARSETMETADATA_13, "defaultbillingrole", DbType.Object)
            .SetMetadata("ExpenseMinimum", CPVARSETMETADATA_14)
            .SetMetadata("Overtime", CPVARSETMETADATA_15)
            .SetMetadata("OvertimePercentage", CPVARSETMETADATA_16)
            '15.12.2.3-drop7
            .SetMetadata("EnableAutoUpdateCost", CPVARSETMETADATA_17)
            .SetMetadata("EnableAutoUpdateRate", CPVARSETMETADATA_18)
            .SetMetadata("Engagement", CPVARSETMETADATA_19, "engagement", DbType.Object)
            .SetMetadata("RateId", CPVARSETMETADATA_20)
        End With
    End Sub


    ''' <summary>
    ''' Returns 0 when no rate exists yet for this engagement, resource and billing role, and -355
    ''' when one does. It stays at -9 if the lookup throws. validateMe treats anything other than 0
    ''' as a failure.
    ''' </summary>
    Private Function checkDuplicate() As Integer
        Const cstFunctionName As String = "checkDuplicate"

        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        Dim lRetVal As Integer = -9
        Dim sResourceId As String = String.Empty
        Dim sBillingRoleId As String = String.Empty
        Try
            validateConnection()

            'BRD: Skip BR creation if present and add* or edit twice.
            If Trim(Resource.Id).Length = 0 Then
                ' A blank resource or role is sent as Guid.Empty text, so New Guid below does not
                ' throw on an empty string and the command still receives three Guid arguments.
                sResourceId = Guid.Empty.ToString
            Else
                sResourceId = Resource.Id
            End If
            If Trim(BillingRole.Id).Length = 0 Then
                sBillingRoleId = Guid.Empty.ToString
            Else
                sBillingRoleId = BillingRole.Id
            End If

            ' Engagement.Id is converted with no fallback. validateMe has already recorded -239
            ' for an invalid engagement id and does not call this method while any error is
            ' pending.
            If CheckCommand.CheckDuplicateBillingRates(New Guid(Engagement.Id), New Guid(sResourceId), New Guid(sBillingRoleId)).Found Then
                lRetVal = -355
                exCatch.SetError(-355, "", False, "")
            Else
                lRetVal = 0
            End If

        Catch ex As Exception
            exCatch.CopyError(ex, True)
        Finally
            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
        End Try

        Return lRetVal
    End Function


    ''' <summary>
    ''' Returns the configured number of hours per day, which turns a daily overtime fraction into a
    ''' per-hour one. If the lookup throws, the error is copied to mCPEx and the Decimal default of
    ''' zero is returned.
    ''' </summary>
    Private Function getHoursPerDay() As Decimal
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())

        Dim dHours As Decimal

        Try
            validateConnection()

            dHours = CheckCommand.GetHoursPerDay().ReturnDecimal
            ' A stored zero would make the divisions in setDefaultRate and getDefaultRate fail, so
            ' eight hours is used instead. For example, with 8 hours a 1.5 overtime fraction
            ' becomes 0.1875 per hour.
            If dHours = 0 Then
                dHours = 8
            End If
        Catch ex As Exception
            exCatch.CopyError(ex, True)
        Finally
            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
        End Try

        Return dHours
    End Function

    ' This function calculates the cost rate that should be used with the current billing type
    Private Function getCostRateByBillingType(sBillingType As String, dDailyCostRate As Decimal, dHourlyCostRate As Decimal) As Decimal
        ' InStr uses binary comparison here and finds D at any position in the code, so any
        ' billing type containing an upper-case D selects the daily figure. With daily 400 and
        ' hourly 50, type D returns 400 and type H returns 50. setDefaultRate uses this for bill
        ' rates as well as cost rates.
        If InStr(sBillingType, "D") > 0 Then ' Bill is by day when "D" is in billing type
            getCostRateByBillingType = dDailyCostRate
        Else
            getCostRateByBillingType = dHourlyCostRate
        End If
    End Function

    ' Validate Engagement Info property defaulting logic
    Private Function validateEngagementInfo(ByRef mEngagement As EngagementEntity) As Boolean
        ' Checks and normalises the engagement-level properties before UpdateEngagementInfo copies
        ' them onto the entity. Only BillingType is read from the passed entity; the other values
        ' come from this object, and OvertimePercentage may be rewritten. Returns True when the
        ' end of the Try is reached and False when an exception reaches the Catch. When the
        ' engagement failed to load and Nothing is passed, reading BillingType throws and the
        ' result is False.
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        Dim mvLogs As CPLogs
        Dim sEngagementBillingType As String = ""

        Try
            validateEngagementInfo = False

            ' Prepare the required fields for entity level metadata required fields validation
            sEngagementBillingType = mEngagement.BillingType.ToString()

            ' validate ExpenseMinimum property, >= 0 AND < 10^17
            If mCPVars.HasValue("ExpenseMinimum") And (ExpenseMinimum < 0 Or CType(ExpenseMinimum, Double) > 100000000000000000) Then
                ' Reached for a stored ExpenseMinimum below zero or above 10^17, for example
                ' -0.01. A property that was never assigned is not checked.
                exCatch.SetError(-254, "", True, "") 'Expense Minutes should be between 0 and 999999999999.99
            End If
            ' validate OvertimePercentage property, >= 0 AND < 1000
            If Overtime Then
                'only validate OvertimePercentage when it's Fixed rate, Hours, Milestone Hours
                If sEngagementBillingType = "F" Or sEngagementBillingType = "H" Or sEngagementBillingType = "MH" Then
                    ' Only billing types F, H and MH keep the caller's percentage, so only they
                    ' are range-checked: 150 passes, while 1000 or -1 records -255. Any other
                    ' billing type has the percentage replaced by 100 when Overtime is on.
                    ' Overtime off forces 0 for every type.
                    If OvertimePercentage < 0 Or CType(OvertimePercentage, Double) > 999.99 Then
                        exCatch.SetError(-255, "", True, "") 'should be set to 999.99
                    End If
                Else
                    'set default to 100 if Overtime = true and OvertimePercentage = 0
                    OvertimePercentage = 100
                End If
            Else
                'When Overtime = false, OvertimePercentage = 0
                OvertimePercentage = 0
            End If

            ' Check DefaultBillingRole
            If Not (DefaultBillingRole Is Nothing) Then
                ' Blank ids and the literal empty-GUID string are skipped. Any other id must pass
                ' checkDefaultBillingRole, which also returns False when either id is not a GUID,
                ' and a False result records -1800.
                If DefaultBillingRole.Id.Length > 0 Then
                    If DefaultBillingRole.Id <> "{00000000-0000-0000-0000-000000000000}" Then
                        If checkDefaultBillingRole() = False Then
                            exCatch.SetError(-1800, "", True, "") 'DefaultBillingRole doesn't exist for this engagement.
                        End If
                    End If
                End If
            End If

            ' validateMetadata(True) checks only the seven engagement-level fields against the
            ' existing rate or the engagement. Each returned log entry is copied into exCatch, and
            ' the count is summarised as error -89, for example "2 items failed.".
            If BypassMetadataCheck <> CPMetadataCheck.None_Bypass_Metadata_Check Then
                ' Check any error logs. If there is any, report errors and exit the sub
                mvLogs = validateMetadata(True)
                If mvLogs.Count > 0 Then
                    Dim i As Short
                    For i = 0 To mvLogs.Count - 1
                        exCatch.AddLog(mvLogs(i))
                    Next i
                    exCatch.SetError(-89, CStr(mvLogs.Count) & " items failed.", True, "")
                End If
            End If

            validateEngagementInfo = True
        Catch ex As Exception
            validateEngagementInfo = False
            exCatch.CopyError(ex, True)
        Finally
            If exCatch.HasError() Then
                exCatch.WriteLogs(False)
            End If
            exCatch = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the rate-level checks that need no engagement data: identity ids, the role, resource
    ''' and office combinations, and rate ranges. Each rule is tested in turn and records its own
    ''' code in exCatch. The result is decided afterwards from exCatch.HasError. Add calls this
    ''' first and stops with -14 when it returns False.
    ''' </summary>
    Friend Function validateMe() As Boolean
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        Try
            validateMe = False

            If Not COMUtility.IsValidId(Engagement.Id, False) Then
                exCatch.SetError(-239, "", False, "")
            End If
            ' Records -247 when neither a billing role nor a resource is given; a blank id and the
            ' empty-GUID string are treated alike. For example, a blank role with a resource set
            ' passes, and both blank fails.
            If (Len(BillingRole.Id) = 0 OrElse BillingRole.Id = "{00000000-0000-0000-0000-000000000000}") And (Len(Resource.Id) = 0 OrElse Resource.Id = "{00000000-0000-0000-0000-000000000000}") Then
                exCatch.SetError(-247, "", False, "")
            End If
            ' The office rules depend on the role. A role needs a valid billing office (-804), and
            ' a valid office without a role is refused (-831). So office plus role passes, a
            ' resource alone passes, and a resource plus office without a role fails.
            If Len(BillingRole.Id) > 0 And Not COMUtility.IsValidId(BillingRole.Id, True) Then
                exCatch.SetError(-7, "[BillingRole.Id]", False, "")
            End If
            If Len(BillingRole.Id) > 0 And Not COMUtility.IsValidId(BillingOffice.Id, False) Then
                exCatch.SetError(-804, "", False, "")
            End If
            If Len(BillingRole.Id) = 0 And COMUtility.IsValidId(BillingOffice.Id, False) Then
                exCatch.SetError(-831, "", False, "")
            End If
            If Len(Resource.Id) > 0 And Not COMUtility.IsValidId(Resource.Id, True) Then
                exCatch.SetError(-7, "[Resource.Id]", False, "")
            End If
            ' Ranges are checked only for values that were actually assigned. CostRate and
            ' OTCostRate must lie between 0 and 99,999,999.99. DiscountPercentage must lie between
            ' -99,999,999.99 and 100, so 120 records -250 and -20 passes.
            If (mCPVars("CostRate").ValueAssigned) Then
                If (CostRate < 0) Or (CType(CostRate, Double) > 99999999.99) Then
                    exCatch.SetError(-249, "", False, "") 'CostRate can't be negative and has to be < 10^8 
                End If
            End If
            If (mCPVars("DiscountPercentage").ValueAssigned) Then
                If CType(DiscountPercentage, Double) < -99999999.99 Or DiscountPercentage > 100 Then
                    exCatch.SetError(-250, "", False, "")
                End If
            End If

            If (mCPVars("OTCostRate").ValueAssigned) Then
                If (OTCostRate < 0) Or (CType(OTCostRate, Double) > 99999999.99) Then
                    exCatch.SetError(-249, "", False, "") 'OTCostRate can't be negative and has to be < 10^8 
                End If
            End If

            ' The duplicate lookup hits the database and runs only after all local rules have
            ' passed, and only when _mAction is Add. A duplicate leaves -355 on mCPEx through
            ' checkDuplicate.
            If exCatch.HasError() Then
                validateMe = False
            Else
                validateMe = True
                If _mAction = CPObjectAction.Add Then
                    If (checkDuplicate() <> 0) Then
                        validateMe = False
                    End If
                End If
            End If

        Catch ex As Exception
            validateMe = False
            exCatch.CopyError(ex, True)
        Finally
            If exCatch.HasError() Then
                exCatch.WriteLogs(False)
            End If
            exCatch = Nothing
        End Try
    End Function

    ' Validate metadata fields
    Private Function validateMetadata(Optional bEngValidate As Boolean = False) As CPLogs
        ' Runs ApiMetadata.Validate over a subset of metadata fields and returns its logs; callers
        ' treat a non-empty result as failure. With bEngValidate, the seven engagement-level
        ' fields are compared against a reference object loaded from the existing rate or from the
        ' engagement. Without it, the BR fields are validated for Add only, and any other action
        ' returns the empty CPLogs created here.
        Const cstFunctionName As String = "validateMetadata"
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        Dim mvLogs As New CPLogs
        Dim objEngBR As ApiEngBillingRate
        Dim objMD As New ApiMetadata()
        Dim criteria As String
        Dim objLookup As New ApiLookup()
        Dim lRetVal As Integer
        Dim i As Integer
        objMD.CPConnection = mCPCon
        objLookup.CPConnection = mCPCon
        Try
            If bEngValidate Then
                ' With a rate id, the existing rate is the reference. A second ApiEngBillingRate
                ' is loaded by GetById so that Validate can compare the new values with the stored
                ' ones under the Edit action, keyed by RateId.
                If Not (RateId) Is Nothing AndAlso RateId.Length > 0 Then
                    objEngBR = New ApiEngBillingRate
                    objEngBR.CPConnection = mCPCon
                    lRetVal = objEngBR.GetById(RateId)
                    If lRetVal = 0 Then
                        criteria = " AND Field in('ExpMax','DefBillRole','IncludeOT','OTPer','CostCenter','AutoUpdateRate','AutoUpdateCost')"
                        mvLogs = objMD.Validate(CPEntity.EngBillingRate, mCPVars, BypassMetadataCheck, CPObjectAction.Edit, RateId, objEngBR.mCPVars, criteria)
                    Else
                        exCatch.SetLogs(CPLogLevelType.Error, "Retrieve existing object failed.", "")
                        exCatch.CopyError(objEngBR.CPException, False)
                    End If
                ElseIf Engagement.Id.Length > 0 Then
                    objEngBR = New ApiEngBillingRate
                    objEngBR.CPConnection = mCPCon
                    Dim dsValue As DataSet = Nothing
                    Dim engagementGuid As Guid
                    ' The lookup builds its filter by concatenating Engagement.Id and runs only
                    ' when that id parses as a GUID. Otherwise dsValue stays Nothing and the
                    ' branch below logs "Retrieve existing object failed.".
                    If Guid.TryParse(Engagement.Id, engagementGuid) Then
                        dsValue = objLookup.GetLookupFields("Engagement", "CostCenterId,DefaultBillingRole,Overtime,OvertimePercentage,EnableAutoUpdateCost,EnableAutoUpdateRate,ExpenseMinimum", "", "", "Deleted = 0 and EngagementId ='" & Engagement.Id & "'")
                    End If
                    If Not dsValue Is Nothing AndAlso dsValue.Tables(0).Rows.Count > 0 Then
                        objEngBR.CostCenter.Id = COMUtility.DBNull2Empty(dsValue.Tables(0).Rows(0)("CostCenterId").ToString, DbType.String)
                        objEngBR.DefaultBillingRole.Id = COMUtility.DBNull2Empty(dsValue.Tables(0).Rows(0)("DefaultBillingRole").ToString, DbType.String)
                        objEngBR.Overtime = COMUtility.DBNull2Nothing(dsValue.Tables(0).Rows(0)("Overtime"))
                        objEngBR.OvertimePercentage = COMUtility.DBNull2Nothing(dsValue.Tables(0).Rows(0)("OvertimePercentage"))
                        objEngBR.EnableAutoUpdateCost = COMUtility.DBNull2Nothing(dsValue.Tables(0).Rows(0)("EnableAutoUpdateCost"))
                        objEngBR.EnableAutoUpdateRate = COMUtility.DBNull2Nothing(dsValue.Tables(0).Rows(0)("EnableAutoUpdateRate"))
                        objEngBR.ExpenseMinimum = COMUtility.DBNull2Nothing(dsValue.Tables(0).Rows(0)("ExpenseMinimum"))
                        criteria = " AND Field in('ExpMax','DefBillRole','IncludeOT','OTPer','CostCenter','AutoUpdateRate','AutoUpdateCost')"
                        mvLogs = objMD.Validate(CPEntity.EngBillingRate, mCPVars, BypassMetadataCheck, CPObjectAction.Edit, Engagement.Id, objEngBR.mCPVars, criteria)
                    Else
                        exCatch.SetLogs(CPLogLevelType.Error, "Retrieve existing object failed.", "")
                        exCatch.CopyError(objEngBR.CPException, False)
                    End If
                End If
            Else
                ' On Add there is no stored record, so Validate receives an empty key and no
                ' reference store. Edit, Delete and Cancel produce no logs on this path.
                If _mAction = CPObjectAction.Add Then
                    criteria = " AND Field LIKE 'BR%'"
                    mvLogs = objMD.Validate(CPEntity.EngBillingRate, mCPVars, BypassMetadataCheck, _mAction, String.Empty, Nothing, criteria)
                End If
            End If

            ' lRetVal is nonzero only when loading the existing rate failed, and in that case the
            ' summary is skipped. Errors raised in this method reach mCPEx only when exCatch holds
            ' one.
            If lRetVal = 0 AndAlso Not mvLogs Is Nothing Then
                i = mvLogs.Count
                Select Case i
                    Case 0
                        exCatch.SetLogs(CPLogLevelType.Info, "Validate Metadata successfully.", "")
                    Case Else
                        exCatch.SetLogs(CPLogLevelType.Info, CStr(i), "Total not valid fields:")
                        exCatch.Logs.Append(mvLogs)
                End Select
            End If
        Catch ex As Exception
            exCatch.CopyError(ex, False)
        Finally
            objEngBR = Nothing
            objMD = Nothing
            objLookup = Nothing
            If exCatch.HasError() Then
                mCPEx.CopyError(exCatch, True)
            End If
            exCatch.WriteLogs(False)
            exCatch = Nothing
        End Try
        Return mvLogs
    End Function

    ''' <summary>
    ''' Maps the action text to CPObjectAction. Numeric text is compared with each enum value
    ''' formatted by CStr; other text is compared with the lower-cased enum name, so EDIT and Edit
    ''' both give Edit. Only Add, Edit, Delete and Cancel are accepted. Anything else records -845,
    ''' and the function returns without assigning a result.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPObjectAction
        Const cstFunctionName As String = "ConvertAction"
        Const cstEnumName As String = "Engagement Billing Rates"
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case CStr(CPObjectAction.Add)
                    ConvertAction = CPObjectAction.Add
                Case CStr(CPObjectAction.Edit)
                    ConvertAction = CPObjectAction.Edit
                Case CStr(CPObjectAction.Delete)
                    ConvertAction = CPObjectAction.Delete
                Case CStr(CPObjectAction.Cancel)
                    ConvertAction = CPObjectAction.Cancel
                Case Else
                    exCatch.SetError(-845, "[" & cstEnumName & "].", True, "") 'invalid Switch Setting/Action passed
            End Select
        Else
            'real text is used
            Select Case oSwitchSetting.ToString().ToLower()
                Case CPObjectAction.Add.ToString().ToLower()
                    ConvertAction = CPObjectAction.Add
                Case CPObjectAction.Edit.ToString().ToLower()
                    ConvertAction = CPObjectAction.Edit
                Case CPObjectAction.Delete.ToString().ToLower()
                    ConvertAction = CPObjectAction.Delete
                Case CPObjectAction.Cancel.ToString().ToLower()
                    ConvertAction = CPObjectAction.Cancel
                Case Else
                    exCatch.SetError(-845, "[" & cstEnumName & "].", True, "") 'invalid Switch Setting/Action passed
            End Select
        End If
    End Function

    ''' <summary>
    ''' Loads this object from an XML fragment and returns 0, -9 or -10. The order matters. The
    ''' action is read first because the rateid rules depend on it, then the rate id, then all other
    ''' nodes through xmlNodeToEntity. Last come the bypass setting, the update flag and the nested
    ''' currency ids. Errors go to mCPEx, which is also written to the log before returning.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        Dim exCatch As ApiException = mCPEx.Clone()
        Dim StackTrace As New System.Diagnostics.StackFrame
        Const strFunctionName As String = "SetPropertiesByXml"
        Dim objXMLDoc As Xml.XmlDocument
        Dim sRateid As String = String.Empty
        Dim lRetVal As Integer = -9
        Dim myXElement As XElement
        Dim s As String = String.Empty
        Dim bItemNum As Boolean = True

        Try
            exCatch.SetSource(StackTrace)
            StackTrace = Nothing
            'Validate the root tag
            If sXML.LastIndexOf("/root") > 0 Then
                ' Stripping happens only when a closing root tag appears after position 0. Both
                ' tags are removed, so the element parsed below is the one that was inside root
                ' and its children can be read directly.
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            myXElement = XElement.Parse(COMUtility.CleanXMLString(sXML))
            ' initial runs again only when the caller passes bNotInitialize as False. It
            ' re-registers the metadata links and replaces the identity properties before the new
            ' values arrive.
            If Not bNotInitialize Then initial()

            ' To assign the action first. 
            ' This is important for "albezoitemid" tag
            If Not (myXElement.Element("action") Is Nothing) Then
                ' Reading the action first lets a blank rateid on Edit or Cancel fall back to the
                ' current RateId, and lets Edit and Cancel require that the id exists.
                s = String.Empty
                bItemNum = True
                s = myXElement.Element("action").Value
                If Not IsNumeric(s) Then
                    bItemNum = False
                End If
                _mAction = ConvertAction(s, bItemNum)
            End If

            If Not (myXElement.Element("rateid") Is Nothing) Then	'Is rateid node present?
                sRateid = myXElement.Element("rateid").Value
                ' A blank rateid on Edit or Cancel keeps the current RateId. For other actions
                ' sRateid stays blank, and the length test below skips all id validation.
                If Trim(sRateid).Length = 0 Then
                    If _mAction = CPObjectAction.Edit OrElse _mAction = CPObjectAction.Cancel Then
                        If Not RateId Is Nothing Then
                            sRateid = RateId
                        End If
                    Else
                        'NOTE: An explicitly passed empty subtag to the rateId tag will be assigned a new GUID in the add case (handled in Add).
                    End If
                End If

                ' A supplied id must pass IsValidId, otherwise -9 is recorded. For Edit and Cancel
                ' it must also exist in one of the two rate tables, otherwise -10; Exists itself
                ' copies the id into RateId. Exit Try skips every later node, leaving the object
                ' partly filled.
                If sRateid.Length > 0 Then 'Is it a real Rate Id value and not padding from the XML?
                    If COMUtility.IsValidId(sRateid, False) Then	   'Is it a valid Rate Id?
                        If _mAction = CPObjectAction.Edit OrElse _mAction = CPObjectAction.Cancel Then
                            If Not (Exists(sRateid)) Then	'Does this Rate Id exist?	
                                exCatch.SetError(-10, "Invalid EngagementBillingRateId.", False, "")
                                lRetVal = -10
                                Exit Try
                            End If
                        End If
                        RateId = sRateid
                    Else
                        exCatch.SetError(-9, "Invalid EngagementBillingRateId.", False, "")
                        lRetVal = -9
                        Exit Try
                    End If
                End If
            End If

            'To assign all other nodes.
            xmlNodeToEntity(New XmlDocument().ReadNode(myXElement.CreateReader), False)

            ' To assign the metadatacheck
            If Not (myXElement.Element("bypassmetadatacheck") Is Nothing) Then	'Is metadatacheck node present?
                ' Numeric text goes through the numeric comparison in BypassMetadataCheckConvert,
                ' and other text through the case-insensitive name match. An absent node resets
                ' the setting to Default instead of keeping the previous value.
                s = String.Empty
                bItemNum = True
                s = myXElement.Element("bypassmetadatacheck").Value
                If Not IsNumeric(s) Then
                    bItemNum = False
                End If
                BypassMetadataCheck = BypassMetadataCheckConvert(s, bItemNum)

            Else
                BypassMetadataCheck = CPMetadataCheck.Default
            End If

            If Not (myXElement.Element("updateenginforequired") Is Nothing) Then
                ' CBool accepts True or False in any case, as well as numeric text. Other text
                ' throws into the Catch, and the method then returns -9.
                UpdateEngInfoRequired = CBool(myXElement.Element("updateenginforequired").Value)
            End If

            If (Not (myXElement.Element("billingcurrency") Is Nothing)) AndAlso (Not (myXElement.Element("billingcurrency").Element("id") Is Nothing)) Then
                ' Currencies arrive as a nested id element inside billingcurrency or costcurrency.
                ' A currency node without an id child is ignored, and the current value is kept.
                BillingCurrency = myXElement.Element("billingcurrency").Element("id").Value
            End If
            If (Not (myXElement.Element("costcurrency") Is Nothing)) AndAlso (Not (myXElement.Element("costcurrency").Element("id") Is Nothing)) Then
                CostCurrency = myXElement.Element("costcurrency").Element("id").Value
            End If
            'Must assign the RateId
            If _mAction = CPObjectAction.Edit OrElse _mAction = CPObjectAction.Cancel Then
                ' Ensures that Edit and Cancel end with RateId taken from the rateid node when
                ' xmlNodeToEntity and the earlier steps left it empty.
                If Len(RateId) = 0 Then
                    RateId = sRateid
                End If
            End If
            lRetVal = 0
        Catch ex As Exception
            exCatch.CopyError(ex, True)
        Finally
            mCPEx.CopyError(exCatch, False)
            mCPEx.WriteLogs(False)
            exCatch.Dispose()
            myXElement = Nothing
        End Try
        Return lRetVal
    End Function

    ''' <summary>
    ''' Unlike ConvertAction, unknown input never records an error. Anything other than the two
    ''' named modes, whether numeric or text, becomes Default.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPMetadataCheck
        Const cstFunctionName As String = "BypassMetadataCheckConvert"
        Const cstEnumName As String = "CPMetadataCheck"
        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case CStr(CPMetadataCheck.None_Bypass_Metadata_Check)
                    BypassMetadataCheckConvert = CPMetadataCheck.None_Bypass_Metadata_Check
                Case CStr(CPMetadataCheck.Required_Fields_Only)
                    BypassMetadataCheckConvert = CPMetadataCheck.Required_Fields_Only
                Case Else
                    BypassMetadataCheckConvert = CPMetadataCheck.Default
            End Select
        Else
            'real text is used
            Select Case oSwitchSetting.ToString().ToLower()
                Case "none_bypass_metadata_check"
                    BypassMetadataCheckConvert = CPMetadataCheck.None_Bypass_Metadata_Check
                Case "required_fields_only"
                    BypassMetadataCheckConvert = CPMetadataCheck.Required_Fields_Only
                Case Else
                    BypassMetadataCheckConvert = CPMetadataCheck.Default
            End Select
        End If
    End Function

    ''' <summary>
    ''' Finds the id of the engagement rate that matches an engagement plus a resource, or an office
    ''' and role. Returns an empty string when nothing matches or the input is rejected. As a side
    ''' effect it sets _mAction to None.
    ''' </summary>
    Friend Function getBillingRateId(ByVal sEngagementId As String, ByVal sBillingOfficeId As String, ByVal sBillingRoleId As String, ByVal sResourceId As String) As String
        Dim StackTrace As New System.Diagnostics.StackFrame
        Const strFunctionName As String = "getBillingRateId"
        Dim exCatch As ApiException = mCPEx.Clone()
        getBillingRateId = String.Empty

        Try
            exCatch.SetSource(StackTrace)
            StackTrace = Nothing
            _mAction = CPObjectAction.None

            exCatch.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId: ")
            exCatch.SetLogs(CPLogLevelType.Debug, sBillingOfficeId, "sBillingOfficeId: ")
            exCatch.SetLogs(CPLogLevelType.Debug, sBillingRoleId, "sBillingRoleId: ")
            exCatch.SetLogs(CPLogLevelType.Debug, sResourceId, "sResourceId: ")

            ' Accepted input comes down to a valid engagement plus either a valid resource or a
            ' valid office and role together. For example, engagement with role alone records -7,
            ' while engagement with a resource passes.
            If Not COMUtility.IsValidId(sEngagementId, False) OrElse (Not COMUtility.IsValidId(sBillingOfficeId, False) AndAlso _
                    Not COMUtility.IsValidId(sBillingRoleId, False) AndAlso Not COMUtility.IsValidId(sResourceId, False)) OrElse _
                    ((Not COMUtility.IsValidId(sBillingOfficeId, False) OrElse Not COMUtility.IsValidId(sBillingRoleId, False)) AndAlso _
                    Not COMUtility.IsValidId(sResourceId, False)) Then
                'Note: Test with combination of valid interactions with this method, allowing for
                'partial values to be included with other valid patterns.
                exCatch.SetError(-7, "", True, "") 'Incorrect Parameters
            End If

            validateConnection()

            ' Missing ids are sent to the command as Guid.Empty text so that New Guid accepts
            ' them.
            If Len(sBillingOfficeId) = 0 Then sBillingOfficeId = Guid.Empty.ToString
            If Len(sResourceId) = 0 Then sResourceId = Guid.Empty.ToString
            If Len(sBillingRoleId) = 0 Then sBillingRoleId = Guid.Empty.ToString

            getBillingRateId = CheckCommand.GetBillingRateId(New Guid(sEngagementId), New Guid(sResourceId), New Guid(sBillingOfficeId), New Guid(sBillingRoleId)).ReturnString
            ' The command reports failure through the returned text -11 or -10. Both become an
            ' empty result together with the matching error code.
            If getBillingRateId = "-11" Then
                getBillingRateId = String.Empty
                exCatch.SetError(-11, "", False, "")
            ElseIf getBillingRateId = "-10" Then
                getBillingRateId = String.Empty
                exCatch.SetError(-10, "The engagement billing rate cannot be found.", False, "")
            End If

        Catch ex As Exception
            getBillingRateId = String.Empty
            exCatch.CopyError(ex, False)
        Finally
            mCPEx.CopyError(exCatch, False)
            mCPEx.WriteLogs(False)
            exCatch = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Defaults the currencies and rates a caller left unset from the first rate row valid today.
    ''' It also always sets StandardRate, NegotiatedRate and _dEffectiveDate. Without a resource,
    ''' billing office rates for the office, role and engagement currency supply everything. With a
    ''' resource, its rates supply the bill side, and office rows can supply cost only when a role
    ''' is given. It needs the _Eng* and _Overtime fields that Add loads. Returns 0, -838, -839, or
    ''' -1 after an exception.
    ''' </summary>
    Friend Function setDefaultRate() As Integer
        Const cstFunctionName As String = "setDefaultRate"
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())

        Dim bUseResourceCostRate As Boolean
        Dim dBurdenRate As Decimal
        Dim dOTPercentByHour As Decimal
        Dim oBillingRates As BillingOfficeRatesNameValueList
        Dim oResourceRates As ResourceRatesNameValueList
        Dim lRetVal As Integer = -1

        Try
            ' When CostRateToUse finds a row for the billing office, cost is taken from resource
            ' rates in the resource branches. With no office, that choice is False.
            If Len(BillingOffice.Id) > 0 Then
                bUseResourceCostRate = CheckCommand.CostRateToUse(New Guid(BillingOffice.Id)).Found
            Else
                bUseResourceCostRate = False
            End If

            ' Converts the engagement percentage to a fraction in place: 150 becomes 1.5, and zero
            ' or a negative value becomes 1, the same as 100. With Overtime off the result is 0.
            ' Because the field is overwritten, a second call without reloading it would divide by
            ' 100 again.
            If _Overtime Then
                If CType(_OvertimePercentage, Double) <= 0 Then
                    _OvertimePercentage = 1
                Else
                    _OvertimePercentage = _OvertimePercentage / 100
                End If
            Else
                _OvertimePercentage = 0
            End If

            ' Daily billing spreads the fraction over the working day: 1.5 with 8 hours gives
            ' 0.1875 per hour. A CostRate of 40 then yields an OTCostRate of 7.5 wherever CostRate
            ' times this value is used.
            If InStr(_EngBillingType, "D") > 0 Then
                dOTPercentByHour = _OvertimePercentage / getHoursPerDay()
            Else
                dOTPercentByHour = _OvertimePercentage
            End If

            ' With no resource (blank or the empty-GUID string), the burden comes from the
            ' engagement cost center alone, and every amount comes from the first billing office
            ' rate for the role in the engagement currency.
            If Trim(Resource.Id).Length = 0 OrElse Resource.Id = "{00000000-0000-0000-0000-000000000000}" Then
                dBurdenRate = CheckCommand.GetBurdenRate(Guid.Empty, New Guid(_EngCostCenterId), Date.Today).ReturnDecimal / 100

                'Default billing office rates to use the first item that comes back.
                oBillingRates = BillingOfficeRatesNameValueList.GetList(New Guid(BillingOffice.Id), New Guid(BillingRole.Id), _EngBillingCurrency, Date.Today) 'Current date parameter needed to properly retrieve COST rate as well.

                If Not oBillingRates Is Nothing AndAlso oBillingRates.Count > 0 Then
                    ' Only row 0 is used. StandardRate takes the daily or hourly bill rate
                    ' according to the billing type, and BillingOfficeRateId records which office
                    ' rate row supplied it.
                    mCPVars.SetProperty("StandardRate", DbType.[Decimal], getCostRateByBillingType(_EngBillingType, oBillingRates(0).Value.DailyBillRate, oBillingRates(0).Value.HourlyBillRate), "", "", False)
                    mCPVars.SetProperty("BillingOfficeRateId", DbType.String, oBillingRates(0).Value.BillingOfficeRateId.ToString, "", "", False)

                    ' Currencies the caller assigned are kept. Unassigned or Nothing values fall
                    ' back to the office's billing currency, which is used for both billing and
                    ' cost in this branch.
                    If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                        BillingCurrency = oBillingRates(0).Value.BillingCurrency
                    End If
                    If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                        CostCurrency = oBillingRates(0).Value.BillingCurrency
                    End If

                    ' GetBurdenRate returns a percentage, which is divided by 100 above. Daily
                    ' cost 400 with a burden of 120 gives 400 × 1.2 = 480 on a daily engagement.
                    If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = Decimal.MinValue Then
                        CostRate = getCostRateByBillingType(_EngBillingType, oBillingRates(0).Value.DailyCostRate, oBillingRates(0).Value.HourlyCostRate) * dBurdenRate
                    End If

                    ' Derived from the CostRate settled just above, so a CostRate supplied by the
                    ' caller also drives the overtime cost.
                    If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = Decimal.MinValue Then
                        OTCostRate = CostRate * dOTPercentByHour
                    End If

                    ' Discount falls back to 0 when it is unassigned or MinValue, and also when
                    ' StandardRate is zero even if the caller gave a discount.
                    If Not (mCPVars("DiscountPercentage").ValueAssigned) OrElse DiscountPercentage = Decimal.MinValue OrElse (mCPVars("DiscountPercentage").ValueAssigned And StandardRate = 0) Then
                        DiscountPercentage = 0
                    End If

                    _dEffectiveDate = oBillingRates(0).Value.EffectiveDate
                    ' NegotiatedRate is recomputed from the final values: StandardRate 200 with a
                    ' discount of 10 gives 200 × (100 − 10) / 100 = 180.
                    mCPVars.SetProperty("NegotiatedRate", DbType.[Decimal], StandardRate * (100 - DiscountPercentage) / 100, "", "", False)

                Else
                    lRetVal = -839
                    exCatch.SetError(lRetVal, "[BillingRoleId:" & BillingRole.Id & "] [BillingOfficeId:" & BillingOffice.Id & "] [Engagement Currency:" & _EngBillingCurrency & "]", False, "")
                    Exit Try
                End If
            Else
                ' An empty engagement cost center is replaced by Guid.Empty text so that New Guid
                ' accepts it in the burden lookup.
                If Len(_EngCostCenterId) = 0 Then _EngCostCenterId = Guid.Empty.ToString
                dBurdenRate = CheckCommand.GetBurdenRate(New Guid(Resource.Id), New Guid(_EngCostCenterId), Date.Today).ReturnDecimal / 100
                oResourceRates = ResourceRatesNameValueList.GetList(New Guid(Resource.Id), "", Date.Today)

                ' Row 0 of the resource's rates for today is used. An empty list ends with -838
                ' before any rate property is assigned.
                If Not oResourceRates Is Nothing AndAlso oResourceRates.Count > 0 Then
                    If Trim(BillingRole.Id).Length = 0 Then
                        ' Resource without a role. The resource supplies the bill rate and
                        ' currencies. If the office uses resource cost rates, CostRate is the
                        ' resource cost times burden and OTCostRate is the resource overtime cost
                        ' times burden.
                        If bUseResourceCostRate Then
                            'Use resource billing and Cost rates if found
                            mCPVars.SetProperty("StandardRate", DbType.[Decimal], getCostRateByBillingType(_EngBillingType, oResourceRates(0).Value.DailyBillRate, oResourceRates(0).Value.HourlyBillRate), "", "", False)

                            If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                                BillingCurrency = oResourceRates(0).Value.Currency
                            End If
                            If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                                CostCurrency = oResourceRates(0).Value.Currency
                            End If

                            If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = Decimal.MinValue Then
                                CostRate = getCostRateByBillingType(_EngBillingType, oResourceRates(0).Value.DailyCostRate, oResourceRates(0).Value.HourlyCostRate) * dBurdenRate
                            End If

                            If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = Decimal.MinValue Then
                                OTCostRate = oResourceRates(0).Value.OvertimeCostRate * dBurdenRate
                            End If

                            If Not (mCPVars("DiscountPercentage").ValueAssigned) OrElse DiscountPercentage = Decimal.MinValue OrElse (mCPVars("DiscountPercentage").ValueAssigned And StandardRate = 0) Then
                                DiscountPercentage = 0
                            End If

                            _dEffectiveDate = oResourceRates(0).Value.EffectiveDate
                            mCPVars.SetProperty("NegotiatedRate", DbType.[Decimal], StandardRate * (100 - DiscountPercentage) / 100, "", "", False)
                        Else   'We can only use the resource rate (billing = cost )
                            ' Without resource cost rates, an unset CostRate becomes 0. The
                            ' derived OTCostRate is therefore 0 unless the caller supplied
                            ' amounts.
                            mCPVars.SetProperty("StandardRate", DbType.[Decimal], getCostRateByBillingType(_EngBillingType, oResourceRates(0).Value.DailyBillRate, oResourceRates(0).Value.HourlyBillRate), "", "", False)

                            If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                                BillingCurrency = oResourceRates(0).Value.Currency
                            End If

                            If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                                CostCurrency = oResourceRates(0).Value.Currency
                            End If

                            If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = Decimal.MinValue Then
                                CostRate = 0
                            End If

                            If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = Decimal.MinValue Then
                                OTCostRate = CostRate * dOTPercentByHour
                            End If

                            If Not (mCPVars("DiscountPercentage").ValueAssigned) OrElse DiscountPercentage = Decimal.MinValue OrElse (mCPVars("DiscountPercentage").ValueAssigned And StandardRate = 0) Then
                                DiscountPercentage = 0
                            End If
                            _dEffectiveDate = oResourceRates(0).Value.EffectiveDate
                            mCPVars.SetProperty("NegotiatedRate", DbType.[Decimal], StandardRate * (100 - DiscountPercentage) / 100, "", "", False)
                        End If
                    Else

                        ' With a role, the office rates for office, role and engagement currency
                        ' are fetched too. StandardRate, BillingCurrency and the effective date
                        ' still come from the resource row, and the office row can supply only
                        ' cost values.
                        oBillingRates = BillingOfficeRatesNameValueList.GetList(New Guid(BillingOffice.Id), New Guid(BillingRole.Id), _EngBillingCurrency, Date.Today) 'Current date parameter needed to properly retrieve COST rate.

                        If Not oBillingRates Is Nothing AndAlso oBillingRates.Count > 0 Then
                            If bUseResourceCostRate Then
                                mCPVars.SetProperty("StandardRate", DbType.[Decimal], getCostRateByBillingType(_EngBillingType, oResourceRates(0).Value.DailyBillRate, oResourceRates(0).Value.HourlyBillRate), "", "", False)
                                If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                                    BillingCurrency = oResourceRates(0).Value.Currency
                                End If
                                If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                                    CostCurrency = oResourceRates(0).Value.Currency
                                End If
                                If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = Decimal.MinValue Then
                                    CostRate = getCostRateByBillingType(_EngBillingType, oResourceRates(0).Value.DailyCostRate, oResourceRates(0).Value.HourlyCostRate) * dBurdenRate
                                End If

                                If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = Decimal.MinValue Then
                                    OTCostRate = oResourceRates(0).Value.OvertimeCostRate * dBurdenRate
                                End If
                                If Not (mCPVars("DiscountPercentage").ValueAssigned) OrElse DiscountPercentage = Decimal.MinValue OrElse (mCPVars("DiscountPercentage").ValueAssigned And StandardRate = 0) Then
                                    DiscountPercentage = 0
                                End If
                                _dEffectiveDate = oResourceRates(0).Value.EffectiveDate
                                mCPVars.SetProperty("NegotiatedRate", DbType.[Decimal], StandardRate * (100 - DiscountPercentage) / 100, "", "", False)

                            Else
                                ' Office-based cost. Cost currency and cost rate come from the
                                ' office's first row, with cost multiplied by burden, and
                                ' OTCostRate is CostRate times the per-hour fraction.
                                mCPVars.SetProperty("StandardRate", DbType.[Decimal], getCostRateByBillingType(_EngBillingType, oResourceRates(0).Value.DailyBillRate, oResourceRates(0).Value.HourlyBillRate), "", "", False)
                                If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                                    BillingCurrency = oResourceRates(0).Value.Currency
                                End If
                                If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                                    CostCurrency = oBillingRates(0).Value.BillingCurrency
                                End If
                                If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = Decimal.MinValue Then
                                    CostRate = getCostRateByBillingType(_EngBillingType, oBillingRates(0).Value.DailyCostRate, oBillingRates(0).Value.HourlyCostRate) * dBurdenRate
                                End If

                                If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = Decimal.MinValue Then
                                    OTCostRate = CostRate * dOTPercentByHour
                                End If
                                If Not (mCPVars("DiscountPercentage").ValueAssigned) OrElse DiscountPercentage = Decimal.MinValue OrElse (mCPVars("DiscountPercentage").ValueAssigned And StandardRate = 0) Then
                                    DiscountPercentage = 0
                                End If
                                _dEffectiveDate = oResourceRates(0).Value.EffectiveDate
                                mCPVars.SetProperty("NegotiatedRate", DbType.[Decimal], StandardRate * (100 - DiscountPercentage) / 100, "", "", False)
                            End If
                        Else
                            ' No office row exists for this role. Resource cost rates are used
                            ' when the office allows them. Otherwise cost currency defaults to the
                            ' engagement billing currency and CostRate to 0.
                            If bUseResourceCostRate Then
                                mCPVars.SetProperty("StandardRate", DbType.[Decimal], getCostRateByBillingType(_EngBillingType, oResourceRates(0).Value.DailyBillRate, oResourceRates(0).Value.HourlyBillRate), "", "", False)
                                If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                                    BillingCurrency = oResourceRates(0).Value.Currency
                                End If
                                If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                                    CostCurrency = oResourceRates(0).Value.Currency
                                End If
                                If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = Decimal.MinValue Then
                                    CostRate = getCostRateByBillingType(_EngBillingType, oResourceRates(0).Value.DailyCostRate, oResourceRates(0).Value.HourlyCostRate) * dBurdenRate
                                End If

                                If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = Decimal.MinValue Then
                                    OTCostRate = oResourceRates(0).Value.OvertimeCostRate * dBurdenRate
                                End If
                                If Not (mCPVars("DiscountPercentage").ValueAssigned) OrElse DiscountPercentage = Decimal.MinValue OrElse (mCPVars("DiscountPercentage").ValueAssigned And StandardRate = 0) Then
                                    DiscountPercentage = 0
                                End If
                                _dEffectiveDate = oResourceRates(0).Value.EffectiveDate
                                mCPVars.SetProperty("NegotiatedRate", DbType.[Decimal], StandardRate * (100 - DiscountPercentage) / 100, "", "", False)
                            Else
                                mCPVars.SetProperty("StandardRate", DbType.[Decimal], getCostRateByBillingType(_EngBillingType, oResourceRates(0).Value.DailyBillRate, oResourceRates(0).Value.HourlyBillRate), "", "", False)
                                If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                                    BillingCurrency = oResourceRates(0).Value.Currency
                                End If
                                If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                                    CostCurrency = _EngBillingCurrency
                                End If
                                If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = Decimal.MinValue Then
                                    CostRate = 0
                                End If

                                If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = Decimal.MinValue Then
                                    OTCostRate = CostRate * dOTPercentByHour
                                End If
                                If Not (mCPVars("DiscountPercentage").ValueAssigned) OrElse DiscountPercentage = Decimal.MinValue OrElse (mCPVars("DiscountPercentage").ValueAssigned And StandardRate = 0) Then
                                    DiscountPercentage = 0
                                End If
                                _dEffectiveDate = oResourceRates(0).Value.EffectiveDate
                                mCPVars.SetProperty("NegotiatedRate", DbType.[Decimal], StandardRate * (100 - DiscountPercentage) / 100, "", "", False)
                            End If
                        End If
                    End If
                Else
                    'Resource not found
                    lRetVal = -838
                    exCatch.SetError(lRetVal, "[" & Resource.Id & "]", False, "")
                    Exit Try
                End If
            End If
            ' Reaching this line with no recorded error gives 0. An exception inside the Try
            ' leaves -1.
            If Not exCatch.HasError Then lRetVal = 0
        Catch ex As Exception
            exCatch.CopyError(ex, True)
        Finally
            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
        End Try

        Return lRetVal
    End Function

    ''' <summary>
    ''' Runs the same overtime, per-hour and burden calculations as setDefaultRate, but stores the
    ''' results and the fetched rate lists in the Friend fields and assigns no rate property. Office
    ''' rates are fetched when there is no resource, or when a resource has a role. Returns 0, -838,
    ''' -839, or -1 after an exception. Like setDefaultRate, it rewrites _OvertimePercentage.
    ''' </summary>
    Friend Function getDefaultRate() As Integer
        Const cstFunctionName As String = "getDefaultRate"
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())

        Dim lRetVal As Integer = -1

        Try

            If Len(BillingOffice.Id) > 0 Then
                _bUseResourceCostRate = CheckCommand.CostRateToUse(New Guid(BillingOffice.Id)).Found
            Else
                _bUseResourceCostRate = False
            End If

            If _Overtime Then
                If CType(_OvertimePercentage, Double) <= 0 Then
                    _OvertimePercentage = 1
                Else
                    _OvertimePercentage = _OvertimePercentage / 100
                End If
            Else
                _OvertimePercentage = 0
            End If

            If InStr(_EngBillingType, "D") > 0 Then
                _dOTPercentByHour = _OvertimePercentage / getHoursPerDay()
            Else
                _dOTPercentByHour = _OvertimePercentage
            End If

            If Trim(Resource.Id).Length = 0 OrElse Resource.Id = "{00000000-0000-0000-0000-000000000000}" Then
                _dBurdenRate = CheckCommand.GetBurdenRate(Guid.Empty, New Guid(_EngCostCenterId), Date.Today).ReturnDecimal / 100

                'Default billing office rates to use the first item that comes back.
                _oBillingRates = BillingOfficeRatesNameValueList.GetList(New Guid(BillingOffice.Id), New Guid(BillingRole.Id), _EngBillingCurrency, Date.Today) 'Current date parameter needed to properly retrieve COST rate as well.

                ' Unlike setDefaultRate, only an empty office list is checked here, and no row is
                ' read.
                If _oBillingRates Is Nothing OrElse _oBillingRates.Count = 0 Then
                    lRetVal = -839
                    exCatch.SetError(lRetVal, "[BillingRoleId:" & BillingRole.Id & "] [BillingOfficeId:" & BillingOffice.Id & "] [Engagement Currency:" & _EngBillingCurrency & "]", False, "")
                    Exit Try
                End If
            Else
                If Len(_EngCostCenterId) = 0 Then _EngCostCenterId = Guid.Empty.ToString
                _dBurdenRate = CheckCommand.GetBurdenRate(New Guid(Resource.Id), New Guid(_EngCostCenterId), Date.Today).ReturnDecimal / 100
                _oResourceRates = ResourceRatesNameValueList.GetList(New Guid(Resource.Id), "", Date.Today)

                If Not _oResourceRates Is Nothing AndAlso _oResourceRates.Count > 0 Then
                    If Trim(BillingRole.Id).Length > 0 Then
                        _oBillingRates = BillingOfficeRatesNameValueList.GetList(New Guid(BillingOffice.Id), New Guid(BillingRole.Id), _EngBillingCurrency, Date.Today) 'Current date parameter needed to properly retrieve COST rate.
                    End If
                Else
                    'Resource not found
                    lRetVal = -838
                    exCatch.SetError(lRetVal, "[" & Resource.Id & "]", False, "")
                    Exit Try
                End If
            End If
            If Not exCatch.HasError Then lRetVal = 0
        Catch ex As Exception
            exCatch.CopyError(ex, True)
        Finally
            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
        End Try

        Return lRetVal
    End Function

    ' This function is to check if the default billing role is the role of DefaultBillingRole property.
    Friend Function checkDefaultBillingRole() As Boolean
        ' True when CheckDefaultBillingRole finds the default role for the engagement. Any
        ' exception, including an id that is not a GUID, yields False, which
        ' validateEngagementInfo reports as -1800.
        Const cstFunctionName As String = "checkDefaultBillingRole"
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        checkDefaultBillingRole = False
        Try
            validateConnection()
            checkDefaultBillingRole = CheckCommand.CheckDefaultBillingRole(New Guid(Engagement.Id), New Guid(DefaultBillingRole.Id)).Found
        Catch ex As Exception
            checkDefaultBillingRole = False
            exCatch.CopyError(ex, True)
        Finally
            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
        End Try
    End Function

    Public Sub New()
        ' mCPEx has to exist before initial runs, because initial calls mCPEx.SetSource.
        MyBase.New()
        mCPEx = New ApiException
        initial()
    End Sub

    ''' <summary>
    ''' Creates a rate for Engagement, returns 0 and passes the id used back through sId. The steps
    ''' run in a fixed order: validateMe, engagement data into the _Eng* fields, CreatedBy
    ''' defaulting, setDefaultRate, BR metadata validation. Then, under an engagement lock, the
    ''' engagement's rate list is loaded, the new item is appended and the list is saved. Each
    ''' failing step exits early with its own code. Finally releases the lock whenever one was
    ''' requested.
    ''' </summary>
    Public Function Add(Optional ByRef sId As String = "") As Integer Implements IEngBillingRate.Add
        Const cstFunctionName As String = "Add"
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        Dim vInfo As DataSet
        Dim lRetVal As Integer = -9
        Dim Id As String = ""
        Dim sLockUser As String = String.Empty
        Dim myEngagement As ApiEngagement = Nothing

        ' Set before validateMe so that the duplicate check and the BR metadata validation run as
        ' for an insert, whatever action the XML supplied.
        _mAction = CPObjectAction.Add
        Try
            exCatch.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            ' Failure here happens before any database write. Add returns -14, and the specific
            ' codes remain in the logs.
            If Not validateMe() Then
                lRetVal = -14
                exCatch.SetError(lRetVal, "[Validation failed]", False, "")
                Exit Try
            End If

            'Step 1. Validate Connection
            InitializeGlobalContext() 'BRD: Add and set CurrentUserIdProperty, ImpersonatedUserIdProperty for albezo.

            validateConnection()

            'Step 2. try to get the engagement infor from the resouce
            If UpdateEngInfoRequired Then
                'calling the ApiEngagement.UpdateEngagementInfo to get the newest info, then calling GetEngagementInfo
                lRetVal = UpdateEngagementInfo()
                ' A nonzero result, or an engagement that did not load, stops Add before rate
                ' defaulting. Otherwise _mEngagement supplies the fields setDefaultRate needs.
                If lRetVal <> 0 Then
                    exCatch.SetError(lRetVal, "UpdateEngagementInfo failed", False, "")
                    Exit Try
                Else
                    If Not _mEngagement Is Nothing Then
                        _EngCustomerId = _mEngagement.CustomerId.ToString
                        _EngBillingCurrency = _mEngagement.BillingCurrency.ToString
                        _EngBillingType = _mEngagement.BillingType.ToString
                        _EngCostCenterId = COMUtility.FormatGuid(_mEngagement.CostCenterId.ToString, False)

                        _Overtime = _mEngagement.Overtime
                        _OvertimePercentage = COMUtility.DBNull2Nothing(_mEngagement.OvertimePercentage)
                    Else
                        lRetVal = -296
                        exCatch.SetError(lRetVal, "[" & Engagement.Id & "]", False, "")
                        Exit Try
                    End If

                End If
            Else
                'fetching engagement info from the engagement
                vInfo = GetEngagementInfo(Engagement.Id)
                ' GetEngagementInfo returns Nothing both when the engagement is not found and when
                ' its lookup throws, so -9 covers both cases. -296 below covers a result with no
                ' row.
                If vInfo Is Nothing Then
                    lRetVal = -9
                    exCatch.SetError(lRetVal, "GetEngagementInfo failed", False, "")
                    Exit Try
                End If

                If vInfo.Tables.Count > 0 AndAlso vInfo.Tables(0).Rows.Count > 0 Then
                    _EngCustomerId = COMUtility.FormatGuid(vInfo.Tables(0).Rows(0)("CustomerId").ToString, False)
                    _EngBillingCurrency = vInfo.Tables(0).Rows(0)("BillingCurrency").ToString
                    _EngBillingType = vInfo.Tables(0).Rows(0)("BillingType").ToString
                    _EngCostCenterId = COMUtility.FormatGuid(vInfo.Tables(0).Rows(0)("CostCenterId").ToString, False)
                    _Overtime = vInfo.Tables(0).Rows(0)("OverTime")
                    _OvertimePercentage = COMUtility.DBNull2Nothing(vInfo.Tables(0).Rows(0)("OvertimePercentage"))
                Else
                    lRetVal = -296
                    exCatch.SetError(lRetVal, "[" & Engagement.Id & "]", False, "")
                    Exit Try
                End If
            End If
            'Step 3. Create it with get parameters for Add
            'Step 4. Create Entity Object
            If (Not _CreatedBy Is Nothing) Then
                ' A creator with no valid ActionPerson id is replaced by a signature for
                ' mCPCon.AlbezoUserId.
                If Not COMUtility.IsValidId(_CreatedBy.ActionPerson.Id, False) Then
                    'set createdBy to the default albezo login user
                    _CreatedBy = New Signature(mCPCon.AlbezoUserId)
                End If
            Else
                _CreatedBy = New Signature(mCPCon.AlbezoUserId)
            End If

            'Step 5- get the defaut rate value from the Resource or BillingOffice object
            lRetVal = setDefaultRate()
            ' Rate defaulting depends on the engagement fields set above. Its error code (-838,
            ' -839 or -1) becomes Add's result.
            If lRetVal <> 0 Then
                exCatch.SetError(lRetVal, "setDefaultRate failed", False, "")
                Exit Try
            End If

            'Step 6. Validate Metadata
            If BypassMetadataCheck <> CPMetadataCheck.None_Bypass_Metadata_Check Then
                ' Metadata validation runs after defaulting, so defaulted values are validated
                ' too. Only the BR fields are checked, because _mAction is Add.
                Dim mvLogs As CPLogs
                ' Check any error logs. If there is any, report errors and exit the sub
                mvLogs = validateMetadata(False)
                If mvLogs.Count > 0 Then
                    Dim i As Short
                    For i = 0 To mvLogs.Count - 1
                        exCatch.AddLog(mvLogs(i))
                    Next i
                    lRetVal = -89
                    exCatch.SetError(lRetVal, CStr(mvLogs.Count) & " items failed.", False, "")
                    Exit Try
                End If
            End If

            myEngagement = New ApiEngagement
            myEngagement.CPConnection = mCPCon
            ' LockEngagement returns the name of the user holding the lock. A name other than the
            ' current login user records -832. Finally releases the lock with LockEngagement(...,
            ' False).
            sLockUser = myEngagement.LockEngagement(Engagement.Id, True)
            If Trim(sLockUser).Length > 0 AndAlso sLockUser <> mCPCon.LoginUser.Name Then
                exCatch.SetError(-832, "[" & sLockUser & "]", True, "")
            End If
            'Step 7. Using CheckCommand for Validate, Add, and Edit
            Dim oBR As BillingRateEntityList = BillingRateEntityList.GetBillingRates(New Guid(Engagement.Id))

            ' The engagement's rate list is saved as a whole, and the new rate enters it as an
            ' appended item.
            If Not (oBR Is Nothing) Then
                'Step 8. generate the rate Id if sId is empty
                If Len(sId) > 0 Then
                    ' A caller-supplied id must be valid and must not already exist in either rate
                    ' table; otherwise -7 is recorded. Calling Exists also copies sId into RateId.
                    If Not COMUtility.IsValidId(sId, False) Then
                        exCatch.SetError(-7, "[sId]", True, "")
                    End If
                    Id = sId
                    If Exists(sId) Then
                        exCatch.SetError(-7, "The Engagement Billing Rate Id already exists.", True, "")
                    End If
                Else
                    ' When no id was given, a fresh GUID is generated and later handed back
                    ' through sId.
                    Id = Guid.NewGuid.ToString
                End If

                PopulateBillingRateAndHistory(oBR, Id)

                If oBR.IsSavable Then
                    Try
                        ' RateId takes the new id only after Save returns. A save exception clears
                        ' Id, so sId comes back empty.
                        oBR.Save()
                        'step 8 no error, and return the Id
                        RateId = Id
                        lRetVal = 0
                        mCPEx.SetLogs(CPLogLevelType.Success, "Successfully saved new engagement billing rate.", "")
                    Catch ex As Exception
                        Id = String.Empty
                        exCatch.CopyError(ex, True)
                    End Try
                Else
                    lRetVal = -9
                    RateId = String.Empty
                    Id = String.Empty
                    Dim sbMsg As New StringBuilder
                    sbMsg.AppendFormat("Add Engagement Billing Rate failed")
                    exCatch.SetError(lRetVal, sbMsg.ToString(), False, "")
                End If
            End If

        Catch ex As Exception
            sId = String.Empty
            Id = String.Empty
            exCatch.CopyError(ex, True)
        Finally
            ' UnLock Engagement (set locker to empty string if unlock successful)
            If Not (myEngagement Is Nothing) Then
                ' Releases the lock requested above whether Add succeeded or failed.
                sLockUser = myEngagement.LockEngagement(Engagement.Id, False)
                myEngagement = Nothing
            End If

            ' sId is ByRef. It returns the id used, or an empty string after a failure that
            ' cleared Id or happened before the id was chosen.
            sId = Id
            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
        End Try
        Return lRetVal
    End Function

    ''' <summary>
    ''' PopulateBillingRateAndHistory adds a new BillingRateEntity to the list and sets its properties from this object.
    ''' </summary>
    ''' <param name="mBillingRateEntityList">The BillingRateEntityList to which the new BillingRateEntity is added.</param>
    ''' <param name="sRateId">The rate Id of the new item.</param>
    Private Sub PopulateBillingRateAndHistory(ByRef mBillingRateEntityList As BillingRateEntityList, Optional ByVal sRateId As String = "")
        ' Appends a new item to the engagement's rate list and copies this object's values into
        ' it. The customer comes from _EngCustomerId, so Add must load the engagement data first.
        ' Any id that is not a GUID throws from New Guid into Add's Catch. Blank identities become
        ' null IdentityFields, and Decimal.MinValue rates are left unset. The item's own metadata
        ' check is BypassAll, so metadata validation on this path is the validateMetadata call in
        ' Add.
        Dim stackTrace As New System.Diagnostics.StackFrame
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(stackTrace)
        stackTrace = Nothing

        'finally set the other values
        Dim item As BillingRateEntity = mBillingRateEntityList.NewItem(New Guid(_EngCustomerId), New Guid(Engagement.Id), New Guid(sRateId))

        With item
            .ExternalClient = _ExternalClient
            .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)
            If String.IsNullOrEmpty(BillingOffice.Id) Then
                .BillingOfficeId = New IdentityField(Of Guid?)(Nothing)
            Else
                .BillingOfficeId = New IdentityField(Of Guid?)(New Guid(BillingOffice.Id))
            End If
            If Not String.IsNullOrEmpty(BillingOfficeRateId) Then
                .BillingOfficeRateId = New Guid(BillingOfficeRateId)
            End If
            If String.IsNullOrEmpty(BillingRole.Id) Then
                .BillingRoleId = New IdentityField(Of Guid?)(Nothing)
            Else
                .BillingRoleId = New IdentityField(Of Guid?)(New Guid(BillingRole.Id))
            End If
            .BillingCurrency = BillingCurrency
            .CostCurrency = CostCurrency
            If CostRate <> Decimal.MinValue Then
                .CostRate = Me.CostRate
            End If
            If DiscountPercentage <> Decimal.MinValue Then
                .Discount = Me.DiscountPercentage
            End If
            If NegotiatedRate <> Decimal.MinValue Then
                .NegotiatedRate = Me.NegotiatedRate
            End If
            If OTCostRate <> Decimal.MinValue Then
                .OTCostRate = Me.OTCostRate
            End If
            .RequestOnly = RequestOnly
            If String.IsNullOrEmpty(Resource.Id) Then
                .ResourceId = New IdentityField(Of Guid?)(Nothing)
            Else
                .ResourceId = New IdentityField(Of Guid?)(New Guid(Resource.Id))
            End If
            If StandardRate <> Decimal.MinValue Then
                .StandardRate = Me.StandardRate
            End If
            ' Only a date that setDefaultRate chose is copied. The default Date value leaves the
            ' entity's effective date unset.
            If _dEffectiveDate <> Nothing Then
                .EffectiveDate = _dEffectiveDate
            End If
        End With
        item = Nothing

    End Sub

    '7-Dec-2009 - Clean up
    Public Function Delete(Optional ByVal sId As String = "") As Integer Implements IEngBillingRate.Delete
        ' Removes a rate by id. The id is validated, and a separate instance is loaded with
        ' GetById to learn the rate's engagement and audit flag. The engagement is locked, and the
        ' rate is removed from the engagement's rate list, which is then saved. Records -7 for an
        ' invalid id, the GetById code when loading fails, -342 for a federal-audit engagement,
        ' and -9 when the list cannot be saved.
        Const cstFunctionName As String = "Delete"
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        Dim r As ApiEngBillingRate = Nothing
        Dim lRetVal As Integer
        Dim oBR As BillingRateEntityList
        Dim bre As BillingRateEntity = Nothing
        Dim sLockUser As String = String.Empty
        Dim myEngagement As ApiEngagement = Nothing

        Try
            Delete = -1

            exCatch.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            ' A non-blank sId replaces RateId, so calling Delete with no argument deletes the rate
            ' this object already holds.
            If Trim(sId).Length > 0 Then
                RateId = sId
            End If

            If Not COMUtility.IsValidId(RateId, False) Then
                Delete = -7
                exCatch.SetError(-7, "[RateId]", True, "")
            End If

            'Step 1. Validate Connection
            InitializeGlobalContext() 'BRD: Add and set CurrentUserIdProperty, ImpersonatedUserIdProperty for albezo.

            validateConnection()

            ' Make sure the ID passed in exists.
            r = New ApiEngBillingRate
            r.CPConnection = mCPCon
            ' The load uses a separate instance, so the stored row does not overwrite this
            ' object's own properties.
            lRetVal = r.GetById(RateId)
            If lRetVal <> 0 Then
                Delete = lRetVal
                exCatch.SetError(lRetVal, "This sId doesn't exist.", True, "")
            End If

            ' Read from the loaded instance, where GetById set it from the engagement's FedAudit
            ' column.
            If r._FederalAudit Then
                Delete = -342
                exCatch.SetError(-342, "", True, "")
            End If

            myEngagement = New ApiEngagement
            myEngagement.CPConnection = mCPCon
            ' The lock is taken on the loaded rate's engagement, not on this object's Engagement
            ' property.
            sLockUser = myEngagement.LockEngagement(r.Engagement.Id, True)
            If Trim(sLockUser).Length > 0 AndAlso sLockUser <> mCPCon.LoginUser.Name Then
                exCatch.SetError(-832, "[" & sLockUser & "]", True, "")
            End If

            oBR = BillingRateEntityList.GetBillingRates(New Guid(r.Engagement.Id))
            If Not (oBR Is Nothing) Then
                ' A rate missing from the list is not an error in itself. In that case the list is
                ' saved unchanged if it still reports IsSavable.
                bre = oBR.FindBillingRateItem(New Guid(RateId))
                If Not (bre Is Nothing) Then
                    oBR.Remove(bre)
                End If

                If oBR.IsSavable Then
                    Try
                        oBR.Save()
                        lRetVal = 0
                        mCPEx.SetLogs(CPLogLevelType.Success, "Successfully deleted engagement billing rate.", "")
                    Catch ex As Exception
                        lRetVal = -9
                        exCatch.CopyError(ex, True)
                    End Try
                Else
                    lRetVal = -9
                    Dim sbMsg As New StringBuilder
                    sbMsg.AppendFormat("Delete Engagement Billing Rate failed")
                    exCatch.SetError(lRetVal, sbMsg.ToString(), False, "")
                End If
            End If

            Delete = lRetVal
        Catch ex As Exception
            ' After an exception, the engagement is unlocked only when the lock was recorded as
            ' held.
            If Not (myEngagement Is Nothing) Then
                If myEngagement.bRecordLocked Then
                    sLockUser = myEngagement.LockEngagement(r.Engagement.Id, False)
                    myEngagement = Nothing
                End If
            End If

            exCatch.CopyError(ex, True)
        Finally


            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
        End Try
    End Function

    Public Function Exists(Optional ByVal sId As String = "") As Boolean Implements IEngBillingRate.Exists
        ' True when RateId names a row in either the resource rate table or the billing rate
        ' table. A non-blank sId is first stored in RateId, so callers such as Add and
        ' SetPropertiesByXML change RateId as a side effect. Exceptions give False.
        Const cstFunctionName As String = "Exists"
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        Dim sSqlStatement As String
        Dim tblEngBillingRate As New ArrayList
        Dim objLookup As New ApiLookup()

        Try
            exCatch.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            If Trim(sId).Length > 0 Then
                RateId = sId
            End If

            If Not COMUtility.IsValidId(RateId, False) Then
                exCatch.SetError(-7, "[RateId]", True, "")
            End If

            'Step 1. Validate Connection
            validateConnection()
            ' Make sure Id and Resource Id are mapped to GUIDs for send independently and another to make
            ' sure they are not exchanged for each other.
            sSqlStatement = "SELECT 1 FROM   EngagementResourceRates E " _
                & " WITH (NOLOCK)" _
                & " WHERE E.ResourceRateId = ?" _
                & " UNION" _
                & " Select 1 FROM   EngagementBillingRates E " _
                & " WITH (NOLOCK)" _
                & " WHERE E.BillingRateId = ? "

            ' Both positional ? markers take the same GUID. The parameters are added in marker
            ' order, resource table first, and String2Guid converts the text.
            tblEngBillingRate.Add(New CPDBParameter("@ResourceRateId", DbType.Guid, COMUtility.String2Guid(RateId, False)))
            tblEngBillingRate.Add(New CPDBParameter("@BillingRateId", DbType.Guid, COMUtility.String2Guid(RateId, False)))

            objLookup.CPConnection = mCPCon
            ' The UNION query returns a row if either table holds the id.
            Exists = objLookup.exists(sSqlStatement, tblEngBillingRate)
            exCatch.SetLogs(CPLogLevelType.Info, CStr(Exists), "")
        Catch ex As Exception
            Exists = False
            exCatch.CopyError(ex, True)
        Finally
            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
            tblEngBillingRate = Nothing
            objLookup = Nothing
        End Try
    End Function

    ''' <summary>
    ''' API method to Get Engagement Billing Rate by RateId.
    ''' Accepts the record Id and returns the record in the output.
    ''' </summary>
    Public Function GetById(Optional ByVal sId As String = "") As Integer Implements IEngBillingRate.GetById
        ' Loads the rate for sId, or for the current RateId when sId is blank, and then the
        ' engagement's data. Rate columns fill the properties, with database nulls turned into
        ' Nothing by DBNull2Nothing. Engagement columns fill the engagement-level properties,
        ' _FederalAudit and the _Eng* fields that setDefaultRate uses. Returns 0 when the
        ' engagement info is found, -7 for an invalid id, and -9 or -10 otherwise.
        Const cstFunctionName As String = "GetById"
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        Dim lRetVal As Integer = -9
        Dim oBR As EngagementBillingRateNameValueList
        Dim vInfo As DataSet = Nothing
        Dim sBillingOfficeRateId As String

        Try
            mCPEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            ' A blank sId falls back to the current RateId. An invalid id returns -7 from inside
            ' the Try, and Finally still copies the error to mCPEx.
            If Trim(sId).Length = 0 Then
                sId = RateId
            End If
            If Not COMUtility.IsValidId(sId, False) Then
                lRetVal = -7
                exCatch.SetError(lRetVal, "[sId]", False, "")
                Return lRetVal
            End If

            ' Setup the connection to the database.
            'Step 1. Validate Connection
            InitializeGlobalContext() 'BRD: Add and set CurrentUserIdProperty, ImpersonatedUserIdProperty for albezo.

            validateConnection()

            oBR = EngagementBillingRateNameValueList.GetBillingRate(New Guid(sId))
            ' Only the first row of the returned list is read.
            If (Not oBR Is Nothing) And oBR.Count > 0 Then
                ' Copy the values across to the engObj object.
                mCPVars.SetProperty("Customer", New Identity(oBR(0).Value.CustomerId.ToString, oBR(0).Value.CustomerName, oBR(0).Value.CustomerAltName), "", "")
                Me.Engagement = New Identity(oBR(0).Value.EngagementId.ToString, oBR(0).Value.EngagementName, oBR(0).Value.EngagementAltName)
                Me.RateId = oBR(0).Value.RateId.ToString
                If Not COMUtility.DBNull2Nothing(oBR(0).Value.BillingOfficeId) Is Nothing Then
                    Me.BillingOffice = New Identity(oBR(0).Value.BillingOfficeId.ToString, oBR(0).Value.BillingOfficeName)
                End If
                Me.mCPVars.SetProperty("BillingOfficeRateId", DbType.String, COMUtility.ValidatedId(oBR(0).Value.BillingOfficeRateId.ToString, False, False), "", "", False) ' Ticket 1311189 09/15/2014
                If Not COMUtility.DBNull2Nothing(oBR(0).Value.BillingRoleId) Is Nothing Then
                    Me.BillingRole = New Identity(oBR(0).Value.BillingRoleId.ToString, oBR(0).Value.BillingRoleDescription)
                End If
                Me.BillingCurrency = COMUtility.DBNull2Nothing(oBR(0).Value.Currency)
                If Not COMUtility.DBNull2Nothing(oBR(0).Value.ResourceId) Is Nothing Then
                    Me.Resource = New Identity(oBR(0).Value.ResourceId.ToString, COMUtility.DBNull2Nothing(oBR(0).Value.ResourceName), COMUtility.DBNull2Nothing(oBR(0).Value.AlternateResource))
                End If
                ' Nulls become Nothing, and CType turns Nothing into 0 for Decimal. So a missing
                ' CostRate, DiscountPercentage or OTCostRate reads back as 0, not
                ' Decimal.MinValue.
                Me.CostRate = CType(COMUtility.DBNull2Nothing(oBR(0).Value.CostRate), Decimal)
                Me.CostCurrency = COMUtility.DBNull2Nothing(oBR(0).Value.CostCurrency)
                Me.DiscountPercentage = CType(COMUtility.DBNull2Nothing(oBR(0).Value.DiscountPercentage), Decimal)
                Me.mCPVars.SetProperty("NegotiatedRate", DbType.[Decimal], COMUtility.DBNull2Nothing(oBR(0).Value.NegotiatedRate), "", "", False)
                Me.OTCostRate = CType(COMUtility.DBNull2Nothing(oBR(0).Value.OTCostRate), Decimal)
                Me.RequestOnly = oBR(0).Value.RequestOnly
                Me.mCPVars.SetProperty("StandardRate", DbType.[Decimal], COMUtility.DBNull2Nothing(oBR(0).Value.StandardRate), "", "", False)
                sBillingOfficeRateId = oBR(0).Value.CreatedBy.ToString
                ' Each signature carries the person id, the names and only the date part of the
                ' timestamp.
                Me.CreatedBy = New Signature(COMUtility.ValidatedId(sBillingOfficeRateId, True, False), oBR(0).Value.CreatedByName, oBR(0).Value.CreatedByAltName, COMUtility.DBNull2Nothing(oBR(0).Value.CreatedOn.Date))
                sBillingOfficeRateId = oBR(0).Value.UpdatedBy.ToString
                Me.UpdatedBy = New Signature(COMUtility.ValidatedId(sBillingOfficeRateId, True, False), oBR(0).Value.UpdatedByName, oBR(0).Value.UpdatedByAltName, COMUtility.DBNull2Nothing(oBR(0).Value.UpdatedOn.Date))
                Me.BypassMetadataCheck = CPMetadataCheck.Default
            Else
                exCatch.SetError(-10, "No data found.", False, "")
            End If

            ' Engagement comes from the row just read. If no row was found, it is whatever
            ' Engagement held before the call.
            vInfo = GetEngagementInfo(Engagement.Id)
            If vInfo Is Nothing Then
                lRetVal = -9
                exCatch.SetError(lRetVal, "Failed to get engagement info", False, "")
                Exit Try
            End If

            If vInfo.Tables.Count > 0 AndAlso vInfo.Tables(0).Rows.Count > 0 Then
                ' Delete checks this flag on the instance it loads through this method.
                _FederalAudit = COMUtility.DBNull2Nothing(vInfo.Tables(0).Rows(0)("FedAudit"))
                Me.CostCenter = New Identity(COMUtility.FormatGuid(vInfo.Tables(0).Rows(0)("CostCenterId").ToString, False), CType(vInfo.Tables(0).Rows(0)("CostCenterName"), String))
                Me.DefaultBillingRole = New Identity(COMUtility.FormatGuid(vInfo.Tables(0).Rows(0)("DefaultBillingRole").ToString, False), CType(vInfo.Tables(0).Rows(0)("DefaultBillingRoleName"), String))
                Me.EnableAutoUpdateCost = COMUtility.DBNull2Nothing(vInfo.Tables(0).Rows(0)("EnableAutoUpdateCost"))
                Me.EnableAutoUpdateRate = COMUtility.DBNull2Nothing(vInfo.Tables(0).Rows(0)("EnableAutoUpdateRate"))
                Me.ExpenseMinimum = COMUtility.DBNull2Nothing(vInfo.Tables(0).Rows(0)("ExpenseMinimum"))
                Me.Overtime = COMUtility.DBNull2Nothing(vInfo.Tables(0).Rows(0)("Overtime"))
                Me.OvertimePercentage = COMUtility.DBNull2Nothing(vInfo.Tables(0).Rows(0)("OvertimePercentage"))
                _EngCustomerId = COMUtility.FormatGuid(vInfo.Tables(0).Rows(0)("CustomerId").ToString, False)
                _EngBillingCurrency = vInfo.Tables(0).Rows(0)("BillingCurrency").ToString
                _EngBillingType = vInfo.Tables(0).Rows(0)("BillingType").ToString
                _EngCostCenterId = COMUtility.FormatGuid(vInfo.Tables(0).Rows(0)("CostCenterId").ToString, False)
                ' _Overtime and _OvertimePercentage receive the raw engagement values, so
                ' setDefaultRate converts a fresh percentage after a GetById.
                _Overtime = vInfo.Tables(0).Rows(0)("OverTime")
                _OvertimePercentage = COMUtility.DBNull2Nothing(vInfo.Tables(0).Rows(0)("OvertimePercentage"))
                lRetVal = 0
            Else
                lRetVal = -10
                exCatch.SetError(lRetVal, "Invalid engagement", False, "")
                Exit Try
            End If

        Catch ex As Exception
            exCatch.CopyError(ex, True)
        Finally
            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
        End Try
        Return lRetVal
    End Function

    Public Function GetBillingRoles(ByVal sBillingOfficeId As String) As DataSet Implements IEngBillingRate.GetBillingRoles
        ' Returns the billing roles for a billing office as a DataSet with the columns
        ' BillingRoleId and Description. Returns Nothing when the call throws.
        Const cstFunctionName As String = "GetBillingRoles"
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        Dim dsTemp As DataSet = Nothing
        Dim nvl As BillingRolesNameValueList
        Dim pairList As List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)
        Dim da As New Csla.Data.ObjectAdapter
        Dim data As New DataSet

        Try
            mCPEx.SetLogs(CPLogLevelType.Debug, sBillingOfficeId, "sBillingOfficeId:")
            If COMUtility.IsValidId(sBillingOfficeId, False) = False Then
                exCatch.SetError(-7, "[sBillingOfficeId]", True, "")
            End If

            ' Setup the connection to the database.
            'Step 1. Validate Connection
            InitializeGlobalContext() 'BRD: Add and set CurrentUserIdProperty, ImpersonatedUserIdProperty for albezo.

            validateConnection()

            'Albezo-31086, 27951 singleton mainentity in the ctor cause corruption if other APIs trying to data.fill using the same object in different session.

            nvl = BillingRolesNameValueList.GetBillingRolesProjectedResource(New Guid(sBillingOfficeId))
            ' A new pair list and a new ObjectAdapter are created on each call and filled from the
            ' name-value list.
            pairList = New List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)()
            da = New Csla.Data.ObjectAdapter
            For Each keyValuePair As Csla.NameValueListBase(Of Guid, String).NameValuePair In nvl
                pairList.Add(keyValuePair)
            Next
            da.Fill(data, pairList)
            ' The adapter names columns after the pair's properties. Renaming the first two gives
            ' callers the fixed names BillingRoleId and Description.
            data.Tables(0).Columns(0).ColumnName = "BillingRoleId"
            data.Tables(0).Columns(1).ColumnName = "Description"
            dsTemp = data
        Catch ex As Exception
            dsTemp = Nothing
            exCatch.CopyError(ex, True)
        Finally
            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
        End Try

        Return dsTemp
    End Function

    Public Function GetByEngagementId(ByVal sEngagementId As String) As DataSet Implements IEngBillingRate.GetByEngagementId
        ' Returns all rates of an engagement as one DataSet table, one row per rate, with the
        ' twenty projected fields as columns. When there are no rates it records -10 and returns
        ' Nothing.
        Const cstFunctionName As String = "GetByEngagementId"
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        Dim dsTemp As DataSet = Nothing
        Dim nvl As EngagementBillingRateNameValueList
        Dim data As Object = Nothing
        Dim da As New Csla.Data.ObjectAdapter
        Dim output As New DataSet

        Try
            mCPEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
            If COMUtility.IsValidId(sEngagementId, False) = False Then
                exCatch.SetError(-7, "[sEngagementId]", True, "")
            End If

            ' Setup the connection to the database.
            'Step 1. Validate Connection
            InitializeGlobalContext() 'BRD: Add and set CurrentUserIdProperty, ImpersonatedUserIdProperty for albezo.

            validateConnection()

            nvl = EngagementBillingRateNameValueList.GetBillingRatesByEngagementId(New Guid(sEngagementId))
            If Not (nvl Is Nothing) And nvl.Count > 0 Then
                data = (From item In nvl
                        Select item.Value.BillingOfficeName,
                               item.Value.BillingRoleDescription,
                               item.Value.CurrencyDescription,
                               item.Value.ResourceName,
                               item.Value.AlternateResource,
                               item.Value.RateId,
                               item.Value.ResourceId,
                               item.Value.BillingOfficeId,
                               item.Value.BillingRoleId,
                               item.Value.StandardRate,
                               item.Value.DiscountPercentage,
                               item.Value.NegotiatedRate,
                               item.Value.Currency,
                               item.Value.CostRate,
                               item.Value.CostCurrency,
                               item.Value.RequestOnly,
                               item.Value.BillingOfficeRateId,
                               item.Value.OTCostRate,
                               item.Value.EngagementId,
                               item.Value.CustomerId).ToList()

                ' ObjectAdapter.Fill turns each property of the anonymous projection into a
                ' column, so the column names follow the property names listed above.
                da.Fill(output, data)
                dsTemp = output
            Else
                exCatch.SetError(-10, "[GetByEngagementId]", False, "") ' record not found
            End If
        Catch ex As Exception
            dsTemp = Nothing
            exCatch.CopyError(ex, True)
        Finally
            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
            nvl = Nothing
        End Try
        Return dsTemp
    End Function

    Public Function GetEngagementInfo(ByVal sEngagementId As String) As DataSet Implements IEngBillingRate.GetEngagementInfo
        ' Returns one table of engagement data for rate work. Returns Nothing when the engagement
        ' is not found or an exception occurs.
        Const cstFunctionName As String = "GetEngagementInfo"
        Dim exCatch As ApiException = mCPEx.Clone()
        exCatch.SetSource(New StackFrame())
        Dim dsTemp As DataSet = Nothing
        Dim ben As EngagementNameValueList
        Dim data As Object = Nothing
        Dim da As New Csla.Data.ObjectAdapter
        Dim output As New DataSet

        Try
            mCPEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
            If COMUtility.IsValidId(sEngagementId, False) = False Then
                exCatch.SetError(-7, "[sEngagementId]", True, "")
            End If

            ' Setup the connection to the database.
            'Step 1. Validate Connection
            InitializeGlobalContext() 'BRD: Add and set CurrentUserIdProperty, ImpersonatedUserIdProperty for albezo.

            validateConnection()

            ben = EngagementNameValueList.GetEngagementForBillingRate(New Guid(sEngagementId))
            If Not (ben Is Nothing) And ben.Count > 0 Then
                ' CustId and DefaultBillingRoleId are renamed to CustomerId and
                ' DefaultBillingRole. Add and GetById read columns by these names, and by OverTime
                ' and CostCenterId, so renaming a projected field breaks them.
                data = (From item In ben
                        Select item.Value.BillingCurrency,
                               item.Value.BillingType,
                               CustomerId = item.Value.CustId,
                               item.Value.FedAudit,
                               item.Value.CostCenterId,
                               DefaultBillingRole = item.Value.DefaultBillingRoleId,
                               item.Value.EnableAutoUpdateCost,
                               item.Value.EnableAutoUpdateRate,
                               item.Value.ExpenseMinimum,
                               item.Value.OverTime,
                               item.Value.OverTimePercentage,
                               item.Value.DefaultBillingRoleName,
                               item.Value.CostCenterName).ToList()

                da.Fill(output, data)
                dsTemp = output
            Else
                exCatch.SetError(-10, "[GetEngagementInfo]", False, "") ' record not found
            End If
        Catch ex As Exception
            exCatch.CopyError(ex, True)
        Finally
            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
        End Try
        Return dsTemp
    End Function

    Public Function UpdateEngagementInfo() As Integer Implements IEngBillingRate.UpdateEngagementInfo
        ' Writes this object's engagement-level properties onto the engagement and saves it. The
        ' entity is loaded into _mEngagement, the engagement is locked, and validateEngagementInfo
        ' normalises and checks the values. The values are then copied onto the entity, which is
        ' saved and unlocked. Returns 0 after a successful save and -9 when saving fails, and
        ' records -7, -10 or -14 for the earlier checks. Add reads _mEngagement afterwards.
        Const cstFunctionName As String = "updateEngagementInfo"
        Dim exCatch As ApiException = mCPEx.Clone()
        Dim sLockUser As String = String.Empty
        exCatch.SetSource(New StackFrame())

        Dim myEngagement As ApiEngagement = Nothing

        Try
            UpdateEngagementInfo = -1
            If Not COMUtility.IsValidId(Engagement.Id, False) Then
                UpdateEngagementInfo = -7
                exCatch.SetError(-7, "[Engagement.Id]", True, "")
            End If

            ' Setup the connection to the database.
            'Step 1. Validate Connection
            InitializeGlobalContext() 'BRD: Add and set CurrentUserIdProperty, ImpersonatedUserIdProperty for albezo.

            validateConnection()

            'Step 2. Since the maintenace metadata field and engagement metadata fields are not identical, set the maintenance
            ' to validate the engagement, I added new bEngValidate for the validateEngagement validation.

            'SCR-25763 - Add EngagementBillingRates API BypassMetadata and Metadata scope

            'New logic: Assign Engagement object from the database
            'The code to get the engagedment id from the engagement
            Try
                ' A missing engagement is caught here only as a DataPortalException wrapping
                ' RecordNotFoundException. Any other load error goes to the outer Catch.
                _mEngagement = EngagementEntity.GetEngagement(New Guid(Engagement.Id), True)
            Catch dpEx As Csla.DataPortalException When TypeOf dpEx.BusinessException Is RecordNotFoundException
                UpdateEngagementInfo = -10
                exCatch.SetError(-10, "The Engagement does not exist.", True, "")
            End Try

            'LockEngagement
            myEngagement = New ApiEngagement
            myEngagement.CPConnection = mCPCon
            sLockUser = myEngagement.LockEngagement(Engagement.Id, True)
            If Trim(sLockUser).Length > 0 AndAlso sLockUser <> mCPCon.LoginUser.Name Then
                exCatch.SetError(-832, "[" & sLockUser & "]", True, "")
            End If

            'Step 3. Call validateEngagementInfo to do the defaulting logic
            If Not validateEngagementInfo(_mEngagement) Then
                UpdateEngagementInfo = -14
                exCatch.SetError(-14, "Validation failed.", True, "")
            End If

            'Assign values back to the _mEngagement
            If String.IsNullOrEmpty(DefaultBillingRole.Id) OrElse DefaultBillingRole.Id = "{00000000-0000-0000-0000-000000000000}" Then
                ' A blank DefaultBillingRole, or one holding the empty-GUID string, clears the
                ' engagement's default role. A blank CostCenter leaves the engagement's cost
                ' center unchanged.
                _mEngagement.DefaultBillingRole = New IdentityField(Of Guid?)(Nothing)
            Else
                _mEngagement.DefaultBillingRole = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(DefaultBillingRole.Id))
            End If
            If Not String.IsNullOrEmpty(CostCenter.Id) Then
                _mEngagement.CostCenterId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(CostCenter.Id))
            End If
            _mEngagement.Overtime = Overtime
            ' Decimal.MinValue means not set, so the engagement keeps its stored
            ' OvertimePercentage and ExpenseMinimum. Overtime and the two auto-update flags are
            ' copied unconditionally.
            If (OvertimePercentage <> Decimal.MinValue) Then
                _mEngagement.OvertimePercentage = OvertimePercentage
            End If

            If (ExpenseMinimum <> Decimal.MinValue) Then
                _mEngagement.ExpenseMinimum = ExpenseMinimum
            End If
            _mEngagement.EnableAutoUpdateCost = EnableAutoUpdateCost
            _mEngagement.EnableAutoUpdateRate = EnableAutoUpdateRate

            If _mEngagement.IsSavable Then
                Try
                    _mEngagement.Save()
                    UpdateEngagementInfo = 0
                    mCPEx.SetLogs(CPLogLevelType.Success, "Successfully update existing engagement.", "")
                Catch ex As Exception
                    UpdateEngagementInfo = -9
                    exCatch.CopyError(ex, True)
                End Try
            Else
                ' When the entity is not savable, every broken rule is listed on its own line as
                ' RuleName and Description in the -9 error.
                UpdateEngagementInfo = -9
                Dim brokenRule As BrokenRule
                Dim sbMsg As New StringBuilder
                For Each brokenRule In _mEngagement.GetAllBrokenRules
                    sbMsg.AppendFormat("RuleName: {0} Description: {1}", brokenRule.RuleName, brokenRule.Description)
                    sbMsg.AppendLine()
                Next
                exCatch.SetError(-9, sbMsg.ToString(), False, "")
            End If

            'unlock the engagement
            sLockUser = myEngagement.LockEngagement(Engagement.Id, False)
        Catch ex As Exception
            ' The engagement is unlocked after an exception only when the lock was recorded as
            ' held.
            If Not myEngagement Is Nothing AndAlso myEngagement.bRecordLocked Then
                sLockUser = myEngagement.LockEngagement(Engagement.Id, False)
            End If
            exCatch.CopyError(ex, True)
        Finally
            mCPEx.CopyError(exCatch, False)
            exCatch.WriteLogs(False)
            exCatch = Nothing
            myEngagement = Nothing
        End Try
    End Function

    ' Called after deserialization: values missing from the input are set to defaults.
    <OnDeserialized> _
    Private Sub OnDeserialized(ByVal context As StreamingContext)

        ' Runs after deserialization. Null signatures become new Signature objects and null text
        ' properties become empty strings, so later string and signature reads do not meet
        ' Nothing.
        If _CreatedBy Is Nothing Then
            _CreatedBy = New Signature()
        End If
        If _UpdatedBy Is Nothing Then
            _UpdatedBy = New Signature()
        End If
        If BillingCurrency Is Nothing Then
            BillingCurrency = String.Empty
        End If
        If BillingOfficeRateId Is Nothing Then
            BillingOfficeRateId = String.Empty
        End If

        If RateId Is Nothing Then
            RateId = String.Empty
        End If

        If CostCurrency Is Nothing Then
            CostCurrency = String.Empty
        End If

    End Sub


End Class
