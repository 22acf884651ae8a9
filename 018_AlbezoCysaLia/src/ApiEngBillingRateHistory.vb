' Exposes one effective-dated entry of an engagement billing rate's history to COM and API
' callers, keeping its values in the inherited mCPVars property bag under the names registered in
' setMetadataFields. A caller fills properties directly or through SetPropertiesByXML, then calls
' Add or Update. Both run local checks (validateMe, validateActiveStatus) and metadata checks
' (validateMetadata), lock the engagement through ApiEngagement, load the engagement's
' BillingRateEntityList, write this object's values into a history entity with
' PopulateBillingRateHistory, save the list and unlock. GetById, GetByBillingRateId,
' GetByEngagementId and Exists read stored entries back. The shared field _mAction is set by Add,
' Update, SetPropertiesByXML and getBillingRateHistoryId, and it decides which validation fields
' and which population branch are used. _objOriginal holds the stored copy only while Update runs.
Option Explicit On
Imports System.Xml
Imports System.Runtime.InteropServices

''' <summary>
''' AutoDual gives COM clients a dual interface built from the public members, and the fixed Guid
''' keeps the COM class identity the same across builds; the same text is repeated in ClassId below.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
<Guid("4737AC93-9B2A-4ff9-9486-4AFC28AEADA6")>
Public Class ApiEngBillingRateHistory : Inherits APIBase : Implements Base.BusinessBase.IEngBillingRateHistoryBase, IApiEngBillingRateHistory
    ' COM GUID for this class
    Friend Const ClassId As String = "4737AC93-9B2A-4ff9-9486-4AFC28AEADA6"
    'Entity Name
    Const _Entity As Albezo.CommonServices.Enumerations.CPEntity = Albezo.CommonServices.Enumerations.CPEntity.EngHistoryRate
    Const _mVersion As String = "15.00"
    Const _ExternalClient As Boolean = True
    ''' <summary>
    ''' The creator signature is filled from the stored record by GetById. Add replaces it with a
    ''' signature of the connection's user when it is Nothing or its person id is not a valid id.
    ''' OnDeserialized swaps Nothing for an empty Signature.
    ''' </summary>
    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature
    ''' <summary>
    ''' The updater signature is loaded by GetById. Update defaults it to the connection's user in
    ''' the same way Add handles _CreatedBy.
    ''' </summary>
    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _Deleted As Boolean
    ''' <summary>
    ''' Set from the bypassmetadatacheck XML element, or reset to None whenever SetPropertiesByXML
    ''' or GetById runs. Add and Update skip validateMetadata only when it equals BypassAllCheck.
    ''' </summary>
    Private _BypassMetadataCheck As Albezo.CommonServices.BO.CPMetadataCheck
    ''' <summary>
    ''' The current operation. validateMe checks for duplicate effective dates only on Add,
    ''' validateMetadata picks its field list by it, and PopulateBillingRateHistory creates a new
    ''' history item on Add but looks up an existing one on Modify.
    ''' </summary>
    Friend _mAction As Base.BusinessBase.CPObjectAction
    ''' <summary>
    ''' Filled by GetById from the first history record's CustomerId, as text.
    ''' </summary>
    Friend _CustomerId As String
    ''' <summary>
    ''' The stored version of this entry, which Update loads before any check runs.
    ''' validateActiveStatus and the Modify branch of validateMetadata read it, so they can only run
    ''' while Update holds it. Update's Finally sets it back to Nothing.
    ''' </summary>
    Friend _objOriginal As ApiEngBillingRateHistory
    ''' <summary>
    ''' Read by setDefaultRate when a resource is present. When True, cost and overtime rates come
    ''' from the resource's own rates; when False, the engagement's billing code or office rates are
    ''' used, or zero.
    ''' </summary>
    Friend _bUseResourceCostRate As Boolean
    ''' <summary>
    ''' A multiplier applied to every cost rate that setDefaultRate derives. For example, an hourly
    ''' cost of 50 with a burden of 1.2 gives CostRate 60.
    ''' </summary>
    Friend _dBurdenRate As Decimal
    ''' <summary>
    ''' Multiplied directly, not divided by 100: with CostRate 60 and a value of 1.5, setDefaultRate
    ''' derives an OTCostRate of 90.
    ''' </summary>
    Friend _dOTPercentByHour As Decimal
    ''' <summary>
    ''' Billing office rates that setDefaultRate uses when there is no resource, or alongside
    ''' resource rates. Only Item(0) is ever read.
    ''' </summary>
    Friend _oBillingRates As Albezo.CommonServices.Shared.NameValueLists.BillingOfficeRatesNameValueList
    ''' <summary>
    ''' Resource rates that setDefaultRate requires whenever Resource has an id. Only Item(0) is
    ''' read, and a Nothing or empty list returns API_INVALID_RESOURCE_ID.
    ''' </summary>
    Friend _oResourceRates As Albezo.CommonServices.Shared.NameValueLists.ResourceRatesNameValueList
    ''' <summary>
    ''' Passed to getCostRateByBillingType, where any value containing "D" selects daily rates and
    ''' anything else selects hourly rates.
    ''' </summary>
    Friend _EngBillingType As String
    ''' <summary>
    ''' Used only by setDefaultRate, as the fallback CostCurrency in its last branch and as text in
    ''' the unresolved-billing-code error.
    ''' </summary>
    Friend _EngBillingCurrency As String
    ''' <summary>
    ''' Set by setDefaultRate to the EffectiveDate of whichever rate list's first item it used.
    ''' </summary>
    Friend _dEffectiveDate As Date
    ''' <summary>
    ''' The base rate from which setDefaultRate derives NegotiatedRate. When it is 0, any assigned
    ''' discount is forced back to 0.
    ''' </summary>
    Friend _StandardRate As Decimal
    Friend _BillingOfficeId As String
    ''' <summary>
    ''' Read by setDefaultRate. A blank value makes a resource-based rate use only the resource's
    ''' rates; a non-blank value lets the billing office rates take part. It also appears in the
    ''' error message.
    ''' </summary>
    Friend _BillingRoleId As String
#Region "Properties"
    Public Property CreatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IEngBillingRateHistoryBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Signature)
            _CreatedBy = value
        End Set
    End Property
    Public Property Deleted() As Boolean Implements Base.BusinessBase.IEngBillingRateHistoryBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(value As Boolean)
            _Deleted = value
        End Set
    End Property
    Public ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity Implements Base.BusinessBase.IEngBillingRateHistoryBase.Entity
        Get
            Return _Entity
        End Get
    End Property
    Public ReadOnly Property mVersion() As String Implements Base.BusinessBase.IEngBillingRateHistoryBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property
    Public Property UpdatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IEngBillingRateHistoryBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Signature)
            _UpdatedBy = value
        End Set
    End Property
    Public Property BypassMetadataCheck As Base.UIBase.CPMetadataCheck Implements Base.BusinessBase.IEngBillingRateHistoryBase.BypassMetadataCheck
        Get
            Return _BypassMetadataCheck
        End Get
        Set(value As Base.UIBase.CPMetadataCheck)
            _BypassMetadataCheck = value
        End Set
    End Property
    ''' <summary>
    ''' Read from the property bag. Values reach it only through mCPVars.SetProperty("Engagement",
    ''' ...), as GetById does, because the setter stores nothing.
    ''' </summary>
    Public Property Engagement As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IEngBillingRateHistoryBase.Engagement
        Get
            Return CType(mCPVars.GetProperty("Engagement"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
        End Set
    End Property
    ''' <summary>
    ''' The key of this history entry. SetPropertiesByXML, GetById and a successful Add fill it, and
    ''' Exists or GetById overwrite it whenever they are called with a non-blank argument.
    ''' </summary>
    Public Property BillingRatesEffectiveDatesId As String Implements Base.BusinessBase.IEngBillingRateHistoryBase.BillingRatesEffectiveDatesId
        Get
            Return CStr(mCPVars.GetProperty("BillingRatesEffectiveDatesId"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("BillingRatesEffectiveDatesId", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' The key ApiEngagement matches this child against, in lower case like the XML ids it reads.
    ''' </summary>
    Friend ReadOnly Property Id() As String
        Get
            Return LCase(BillingRatesEffectiveDatesId)
        End Get
    End Property
    ''' <summary>
    ''' Chooses "Activated by" or "Deactivated by" in updateCommentHistory. Setting it to False
    ''' before Update triggers validateActiveStatus, and validateEffectiveDate treats only an active
    ''' new entry as a possible duplicate.
    ''' </summary>
    Public Property Active As Boolean Implements Base.BusinessBase.IEngBillingRateHistoryBase.Active
        Get
            Return CBool(mCPVars.GetProperty("Active"))
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("Active", DbType.Boolean, value)
        End Set
    End Property
    Public Property BillingCurrency As String Implements Base.BusinessBase.IEngBillingRateHistoryBase.BillingCurrency
        Get
            Return CStr(mCPVars.GetProperty("BillingCurrency"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("BillingCurrency", DbType.String, value)
        End Set
    End Property
    ''' <summary>
    ''' The setter stores nothing. Add and GetById write this value through mCPVars.SetProperty
    ''' instead.
    ''' </summary>
    Public Property BillingOfficeRateId As String Implements Base.BusinessBase.IEngBillingRateHistoryBase.BillingOfficeRateId
        Get
            Return CStr(mCPVars.GetProperty("BillingOfficeRateId"))
        End Get
        Set(value As String)
        End Set
    End Property
    ''' <summary>
    ''' The negotiated rate. Its setter stores nothing; Add copies it from the scratch
    ''' ApiEngBillingRate's NegotiatedRate, and GetById copies it from the record. validateMe
    ''' requires it to lie between 0 and CP_MAX_RATE inclusive.
    ''' </summary>
    Public Property BillingRate As Decimal Implements Base.BusinessBase.IEngBillingRateHistoryBase.BillingRate
        Get
            Return CDec(mCPVars.GetProperty("BillingRate"))
        End Get
        Set(value As Decimal)
        End Set
    End Property
    Public Property BillingRateId As String Implements Base.BusinessBase.IEngBillingRateHistoryBase.BillingRateId
        Get
            Return CStr(mCPVars.GetProperty("BillingRateId"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("BillingRateId", DbType.String, value)
        End Set
    End Property
    ''' <summary>
    ''' The setter stores nothing. Add fills it from the scratch ApiEngBillingRate's BillingRole id,
    ''' and GetById fills it from the record when the record has a value.
    ''' </summary>
    Public Property BillingRoleId As String Implements Base.BusinessBase.IEngBillingRateHistoryBase.BillingRoleId
        Get
            Return CStr(mCPVars.GetProperty("BillingRoleId"))
        End Get
        Set(value As String)
        End Set
    End Property
    ''' <summary>
    ''' Typed Object but holds text: entries built by updateCommentHistory as "action by user on
    ''' date|comment|older history", newest first. The setter stores nothing, so updates go through
    ''' mCPVars.SetProperty.
    ''' </summary>
    Public Property CommentHistory As Object Implements Base.BusinessBase.IEngBillingRateHistoryBase.CommentHistory
        Get
            Return mCPVars.GetProperty("CommentHistory")
        End Get
        Set(value As Object)
        End Set
    End Property
    ''' <summary>
    ''' The comment for this change. It is required when the engagement has its federal audit flag
    ''' set, and updateCommentHistory prepends it to CommentHistory.
    ''' </summary>
    Public Property Comments As String Implements Base.BusinessBase.IEngBillingRateHistoryBase.Comments
        Get
            Return CStr(mCPVars.GetProperty("Comments"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("Comments", DbType.String, value)
        End Set
    End Property
    Public Property CostCurrency As String Implements Base.BusinessBase.IEngBillingRateHistoryBase.CostCurrency
        Get
            Return CStr(mCPVars.GetProperty("CostCurrency"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("CostCurrency", DbType.String, value)
        End Set
    End Property
    ''' <summary>
    ''' The value -1 counts as "not given": setDefaultRate recomputes it, and
    ''' PopulateBillingRateHistory leaves the entity's cost rate untouched.
    ''' </summary>
    Public Property CostRate As Decimal Implements Base.BusinessBase.IEngBillingRateHistoryBase.CostRate
        Get
            Return CDec(mCPVars.GetProperty("CostRate"))
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("CostRate", DbType.Decimal, value)
        End Set
    End Property
    ''' <summary>
    ''' A percentage off the standard rate. validateMe accepts values from -CP_MAX_RATE to 100, and
    ''' -1 counts as "not given" in setDefaultRate and PopulateBillingRateHistory.
    ''' </summary>
    Public Property DiscountPercentage As Decimal Implements Base.BusinessBase.IEngBillingRateHistoryBase.DiscountPercentage
        Get
            Return CDec(mCPVars.GetProperty("DiscountPercentage"))
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("DiscountPercentage", DbType.Decimal, value)
        End Set
    End Property
    ''' <summary>
    ''' The overtime cost rate, checked against the same 0 to CP_MAX_RATE range as CostRate. The
    ''' value -1 counts as "not given".
    ''' </summary>
    Public Property OTCostRate As Decimal Implements Base.BusinessBase.IEngBillingRateHistoryBase.OTCostRate
        Get
            Return CDec(mCPVars.GetProperty("OTCostRate"))
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("OTCostRate", DbType.Decimal, value)
        End Set
    End Property
    ''' <summary>
    ''' validateMe sets it to Today when it was never assigned. PopulateBillingRateHistory skips
    ''' DateTime.MinValue, leaving the entity's default date in place.
    ''' </summary>
    Public Property EffectiveDate As Date Implements Base.BusinessBase.IEngBillingRateHistoryBase.EffectiveDate
        Get
            Return CDate(mCPVars.GetProperty("EffectiveDate"))
        End Get
        Set(value As Date)
            mCPVars.SetProperty("EffectiveDate", DbType.DateTime, value)
        End Set
    End Property
    ''' <summary>
    ''' Update falls back to the stored value when this is not assigned. Add and Update copy it onto
    ''' the parent billing rate entity only when it differs from the parent's current flag.
    ''' </summary>
    Public Property RequestOnly As Boolean Implements Base.BusinessBase.IEngBillingRateHistoryBase.RequestOnly
        Get
            Return CBool(mCPVars.GetProperty("RequestOnly"))
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("RequestOnly", DbType.Boolean, value)
        End Set
    End Property
    ''' <summary>
    ''' The setter stores nothing. initial seeds an empty Identity so the property is not Nothing
    ''' before a load, and Add, Update and GetById replace it through mCPVars.SetProperty.
    ''' </summary>
    Public Property Resource As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IEngBillingRateHistoryBase.Resource
        Get
            Return CType(mCPVars.GetProperty("Resource"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Called by the constructor, and again by SetPropertiesByXML when bNotInitialize is False. The
    ''' base setup runs first, then this class registers its metadata names and seeds Resource.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()

        ' Records this frame as the error source on the shared exception object. Every other
        ' method clones mCPEx, works on the clone and copies errors back to mCPEx in its Finally.
        mCPEx.SetSource(New StackFrame)

        setMetadataFields()

        mCPVars.SetProperty("Resource", New Albezo.CommonServices.DataTypes.Identity)
    End Sub

    ''' <summary>
    ''' Links each property name to the metadata field code that ApiMetadata.Validate checks. The BR
    ''' codes listed here are the same ones validateMetadata names in its Field IN filters, so
    ''' renaming one breaks that filter.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            .SetMetadata("BillingCurrency", "BRBillCurr")
            .SetMetadata("BillingRate", "BRNegRate")
            .SetMetadata("Comments", "BRComments")
            .SetMetadata("CostCurrency", "BRCostCurr")
            ' The four-argument form also supplies a lower-case name and a DbType for the decimal,
            ' date and object properties.
            .SetMetadata("CostRate", "BRCostRate", "costrate", DbType.Decimal)
            .SetMetadata("DiscountPercentage", "BRDiscount", "discountpercentage", DbType.Decimal)
            .SetMetadata("OTCostRate", "BROTCostRate", "otcostrate", DbType.Decimal)
            .SetMetadata("EffectiveDate", "BREffDate", "effectivedate", DbType.DateTime)
            .SetMetadata("RequestOnly", "BRRequestOnly")
            ' Engagement and Resource hold Identity objects rather than simple values, so they are
            ' registered as DbType.Object.
            .SetMetadata("Engagement", "Engagement", "engagement", DbType.Object)
            .SetMetadata("BillingRatesEffectiveDatesId", "BillingRatesEffectiveDatesId")
            .SetMetadata("Active", "Active")
            .SetMetadata("BillingOfficeRateId", "BillingOfficeRateId")
            .SetMetadata("BillingRateId", "BillingRateId")
            .SetMetadata("BillingRoleId", "BillingRoleId")
            .SetMetadata("CommentHistory", "CommentHistory")
            .SetMetadata("Resource", "Resource", "resource", DbType.Object)
        End With
    End Sub

    ''' <summary>
    ''' Prepends one entry to CommentHistory. For example, with Active True, Comments "rate agreed"
    ''' and a stored history "X", the result is "Activated by &lt;user&gt; on &lt;today&gt;|rate
    ''' agreed|X". Today is converted with the current culture's date format. Errors are only
    ''' logged, never returned.
    ''' </summary>
    Friend Sub updateCommentHistory(bNew As Boolean)
        Dim myError As ApiException = mCPEx.Clone()

        myError.SetSource(New StackFrame)

        Try
            Dim sCommentHistory As String
            ' Without a comment there is nothing to record, so CommentHistory is left exactly as
            ' it was.
            If Trim(Comments).Length = 0 Then
                Return
            End If
            ' bNew (used by Add), a missing history or a blank history all start from an empty
            ' string, so a new entry never inherits text from a stored entry.
            If bNew OrElse CommentHistory Is Nothing OrElse Trim(CType(CommentHistory, String)).Length = 0 Then
                mCPVars.SetProperty("CommentHistory", DbType.Object, "")
                sCommentHistory = ""
            Else
                sCommentHistory = CType(CommentHistory, String)
            End If

            ' The leading word comes from the Active value at the time of the call, not from
            ' whether Active changed.
            If Active Then
                mCPVars.SetProperty("CommentHistory", DbType.Object, "Activated by " & mCPCon.LoginUser.Name & " on " & Today & "|" & Comments & "|" & sCommentHistory)
            Else
                mCPVars.SetProperty("CommentHistory", DbType.Object, "Deactivated by " & mCPCon.LoginUser.Name & " on " & Today & "|" & Comments & "|" & sCommentHistory)
            End If
        Catch eX As Exception
            myError.CopyError(eX)
        Finally
            If myError.HasError Then myError.WriteLogs()
            myError = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Used by Update before deactivating an entry. It succeeds only if some other history row
    ''' under the same billing rate is active and took effect between 1 January 1900 and today.
    ''' Otherwise it returns API_ENGBILLRATE_ERROR_NO_ACTIVE_RATES, or API_UNKNOWN when no rows
    ''' could be read.
    ''' </summary>
    Private Function validateActiveStatus() As Integer
        Dim myError As ApiException = mCPEx.Clone()

        myError.SetSource(New StackFrame)

        Dim lRet As Integer = Base.BusinessBase.CPError.API_UNKNOWN        ' Default to exception
        Dim lIndex As Int16 = 0
        Dim dsBillingRateId As DataSet = Nothing

        Try
            ' Uses _objOriginal.BillingRateId, so this method requires Update to have loaded the
            ' original first.
            dsBillingRateId = GetByBillingRateId(_objOriginal.BillingRateId)

            If Not dsBillingRateId Is Nothing AndAlso dsBillingRateId.Tables.Count > 0 AndAlso dsBillingRateId.Tables(0).Rows.Count > 0 Then
                For lIndex = 0 To dsBillingRateId.Tables(0).Rows.Count - 1
                    ' And evaluates every operand, so each row's EffectiveDate is converted even
                    ' when the row is inactive. The id comparison is plain text, so it depends on
                    ' FormatGuid producing the same text form as BillingRatesEffectiveDatesId.
                    If dsBillingRateId.Tables(0).Rows(lIndex).Item("Active") _
                                 And CDate(dsBillingRateId.Tables(0).Rows(lIndex).Item("EffectiveDate")) >= CDate("1/1/1900") _
                                 And CDate(dsBillingRateId.Tables(0).Rows(lIndex).Item("EffectiveDate")) <= Today() _
                                 And COMUtility.FormatGuid(dsBillingRateId.Tables(0).Rows(lIndex).Item("BillingRatesEffectiveDatesId")) <> BillingRatesEffectiveDatesId Then
                        'new active rate
                        lRet = Base.BusinessBase.CPError.API_NO_ERROR
                        Exit For
                    End If
                Next
            Else
                ' GetByBillingRateId returns Nothing when nothing is found, so an empty history
                ' ends here with API_UNKNOWN.
                lRet = Base.BusinessBase.CPError.API_UNKNOWN
                myError.SetError(Base.BusinessBase.CPError.API_UNKNOWN, "GetByBillingRateId failed.", False)
                Return lRet
            End If

            ' The check compares with 0 directly. When no row qualified, lRet still holds its
            ' API_UNKNOWN default and is turned into the more specific no-active-rates code.
            If lRet <> 0 Then
                lRet = Base.BusinessBase.CPError.API_ENGBILLRATE_ERROR_NO_ACTIVE_RATES
            End If

        Catch ex As Exception
            myError.CopyError(ex)
        Finally
            If myError.HasError Then myError.WriteLogs()
            myError = Nothing
        End Try

        Return lRet
    End Function

    ''' <summary>
    ''' Used by validateMe on Add. It rejects the new entry with API_DATE_ALREADY_EXIST when it is
    ''' active and an active row under the same BillingRateId already has exactly the same
    ''' EffectiveDate. An inactive new entry never conflicts.
    ''' </summary>
    Private Function validateEffectiveDate() As Integer
        Dim myError As ApiException = mCPEx.Clone()

        myError.SetSource(New StackFrame)

        Try
            Dim lIndex As Int32

            ' This value is what the function returns if an exception stops it before a later
            ' assignment.
            validateEffectiveDate = Albezo.Base.BusinessBase.CPError.INVALID_ERROR_NUMBER

            Dim ds As DataSet = GetByBillingRateId(BillingRateId)
            ' When the billing rate has no history rows yet, GetByBillingRateId returns Nothing
            ' and this reports API_UNKNOWN, which validateMe then raises as an error.
            If ds Is Nothing OrElse ds.Tables(0).Rows.Count <= 0 Then
                validateEffectiveDate = Base.BusinessBase.CPError.API_UNKNOWN
                myError.SetError(Base.BusinessBase.CPError.API_UNKNOWN, "GetByBillingRateId failed.", False)
                Exit Function
            End If

            For lIndex = 0 To (ds.Tables(0).Rows.Count - 1)
                ' Dates are compared with =, so a stored date that carries a time of day does not
                ' match an EffectiveDate that holds only a date.
                If (ds.Tables(0).Rows(lIndex).Item("Active") _
                    And Active _
                    And CDate(ds.Tables(0).Rows(lIndex).Item("EffectiveDate")) = EffectiveDate _
                             ) Then
                    'same billing code record
                    validateEffectiveDate = Base.BusinessBase.CPError.API_DATE_ALREADY_EXIST
                    Exit Function
                End If
            Next
            validateEffectiveDate = Base.BusinessBase.CPError.API_NO_ERROR
        Catch ex As Exception
            myError.CopyError(ex)
        Finally
            If myError.HasError Then myError.WriteLogs()
            myError = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the local checks before any save and returns True only when there are no errors and no
    ''' warnings. Because the missing-date warning also makes it return False, an Add with no
    ''' EffectiveDate gets today's date but still fails validation.
    ''' </summary>
    Friend Function validateMe() As Boolean
        Dim myError As ApiException = mCPEx.Clone()

        myError.SetSource(New StackFrame)

        Try
            Dim lRet As Int32

            ' ValueAssigned separates "never set" from a stored default, so an explicitly supplied
            ' date is never replaced.
            If Not mCPVars("EffectiveDate").ValueAssigned Then
                EffectiveDate = Today()
                myError.SetWarnings(Base.BusinessBase.CPError.API_NO_EFF_DATE)
            End If

            'validate active effective date
            If _mAction = Base.BusinessBase.CPObjectAction.Add Then
                lRet = validateEffectiveDate()
            End If
            If lRet <> Base.BusinessBase.CPError.API_NO_ERROR Then
                myError.SetError(lRet, "[validateEffectiveDate]")
            End If

            ' The range is 0 to CP_MAX_RATE inclusive, so the -1 "not given" value fails here if
            ' it is still present when validation runs.
            If (BillingRate < 0 Or BillingRate > Base.BusinessBase.CPValues.CP_MAX_RATE) Then
                myError.SetError(Base.BusinessBase.CPError.API_INVALID_BILLING_RATE, "[BillingRate]")
            End If

            If (CostRate < 0 Or CostRate > Base.BusinessBase.CPValues.CP_MAX_RATE) Then
                myError.SetError(Base.BusinessBase.CPError.API_INVALID_COST_RATE, "[CostRate]")
            End If

            ' Negative discounts are accepted down to -CP_MAX_RATE. 100 is the largest value and
            ' makes NegotiatedRate 0 in setDefaultRate's formula.
            If (DiscountPercentage < -Base.BusinessBase.CPValues.CP_MAX_RATE Or DiscountPercentage > 100) Then
                myError.SetError(Base.BusinessBase.CPError.API_INVALID_DISCOUNT_PERCENTAGE, "[DiscountPercentage]")
            End If

            If (OTCostRate < 0 Or OTCostRate > Base.BusinessBase.CPValues.CP_MAX_RATE) Then
                myError.SetError(Base.BusinessBase.CPError.API_INVALID_COST_RATE, "[OTCostRate]", True)
            End If

            If myError.HasError() Or myError.Warnings.Count > 0 Then
                validateMe = False
            Else
                validateMe = True
            End If

        Catch ex As Exception
            validateMe = False
            myError.CopyError(ex)
        Finally
            If myError.HasError Then myError.WriteLogs()
            myError = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks ApiMetadata to check the bag's values against the metadata rules for this entity and
    ''' returns the failing fields as CPLogs. Add checks the nine BR fields; Modify checks only
    ''' comments and the request-only flag against _objOriginal's values. Any other action returns
    ''' an empty CPLogs. Add and Update treat any returned entry as a failure.
    ''' </summary>
    Private Function validateMetadata() As Albezo.CommonServices.DataTypes.CPLogs
        Dim myError As ApiException = mCPEx.Clone()

        myError.SetSource(New StackFrame)

        Dim mValidateLogs As New Albezo.CommonServices.DataTypes.CPLogs
        Dim lRet As Int32
        Dim sWhereClause As String
        Dim oMd As New ApiMetadata

        oMd.CPConnection = mCPCon

        Try
            If _mAction = Base.BusinessBase.CPObjectAction.Add Then
                ' The fragment is passed to oMd.Validate to limit which metadata fields are
                ' checked; the codes must match those registered in setMetadataFields.
                sWhereClause = " AND Field IN ('BRBillCurr','BRNegRate','BRComments','BRCostCurr','BRCostRate','BRDiscount','BROTCostRate','BREffDate','BRRequestOnly')"
                mValidateLogs = oMd.Validate(Albezo.CommonServices.Enumerations.CPEntity.EngHistoryRate, mCPVars, BypassMetadataCheck, _mAction, String.Empty, Nothing, sWhereClause)
            ElseIf _mAction = Base.BusinessBase.CPObjectAction.Modify Then
                If lRet = 0 Then
                    sWhereClause = " AND Field in('BRComments','BRRequestOnly')"
                    ' On Modify the original bag is passed as well, so the metadata layer can
                    ' compare new values with stored ones for this id.
                    mValidateLogs = oMd.Validate(Albezo.CommonServices.Enumerations.CPEntity.EngHistoryRate, mCPVars, BypassMetadataCheck, _mAction, BillingRatesEffectiveDatesId, _objOriginal.mCPVars, sWhereClause)
                Else
                    myError.SetLogs(Base.UIBase.CPLogLevelType.Warning, "Retrieve existing object failed.", "")
                    myError.CopyError(_objOriginal.CPException, False)
                End If
            End If

            ' A count of zero logs success. Otherwise a count line is logged and the failing
            ' entries are added to this clone's logs.
            If Not mValidateLogs Is Nothing Then
                Dim lCount As Integer = mValidateLogs.Count
                If lCount = 0 Then
                    myError.SetLogs(Base.UIBase.CPLogLevelType.Information, "Validate Metadata successfully.", "")
                Else
                    myError.SetLogs(Base.UIBase.CPLogLevelType.Information, lCount, "Total not valid fields:")
                    myError.Logs.Append(mValidateLogs)
                End If
            End If
        Catch ex As Exception
            myError.CopyError(ex, False)
        Finally
            oMd = Nothing

            ' Errors are copied to mCPEx only when present, but logs are written on every path,
            ' successful ones included.
            If myError.HasError Then
                mCPEx.CopyError(myError)
            End If
            myError.WriteLogs()
            myError = Nothing
        End Try

        Return mValidateLogs
    End Function
    ''' <summary>
    ''' Picks the daily figure when the billing type contains "D" and the hourly figure otherwise.
    ''' With the default binary comparison, "D" selects daily while "d", an empty string or Nothing
    ''' selects hourly.
    ''' </summary>
    Private Function getCostRateByBillingType(sBillingType As String, dDailyCostRate As Decimal, dHourlyCostRate As Decimal) As Decimal
        If InStr(sBillingType, "D") > 0 Then
            Return dDailyCostRate
        Else
            Return dHourlyCostRate
        End If
    End Function
    ''' <summary>
    ''' Fills any rate fields the caller left unset and derives NegotiatedRate. Fields count as
    ''' unset when never assigned, when they hold -1, or, for currencies, when Nothing. The rate
    ''' source depends on the resource, the billing role id, the available lists and
    ''' _bUseResourceCostRate. It returns API_NO_ERROR only when no error was recorded.
    ''' </summary>
    Friend Function setDefaultRate() As Integer
        Dim myError As ApiException = mCPEx.Clone()

        myError.SetSource(New StackFrame)

        ' Starts one below success, so any path that leaves before the final check returns a
        ' non-success code.
        setDefaultRate = Base.BusinessBase.CPError.API_NO_ERROR - 1

        Try

            ' With no resource (blank or the empty GUID), the engagement's billing office rates
            ' are the only source.
            If Trim(Resource.Id).Length = 0 OrElse Resource.Id = Base.BusinessBase.CPValues.EMPTY_GUID Then
                If _oBillingRates IsNot Nothing AndAlso _oBillingRates.Count > 0 Then
                    ' The standard rate goes into the property bag under "StandardRate", but the
                    ' NegotiatedRate formula below reads the _StandardRate field.
                    mCPVars.SetProperty("StandardRate", DbType.Decimal, getCostRateByBillingType(_EngBillingType, _oBillingRates.Item(0).Value.DailyBillRate, _oBillingRates.Item(0).Value.HourlyBillRate))
                    mCPVars.SetProperty("BillingOfficeRateId", DbType.String, _oBillingRates.Item(0).Value.BillingOfficeRateId.ToString)
                    If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                        BillingCurrency = _oBillingRates.Item(0).Value.BillingCurrency
                    End If
                    If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                        CostCurrency = _oBillingRates.Item(0).Value.BillingCurrency
                    End If
                    If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = -1 Then
                        ' Example: with an hourly type, an office hourly cost of 50 and a burden
                        ' of 1.2, CostRate becomes 60. OTCostRate is derived from the result on
                        ' the next step, so this order matters.
                        CostRate = getCostRateByBillingType(_EngBillingType, _oBillingRates.Item(0).Value.DailyCostRate, _oBillingRates.Item(0).Value.HourlyCostRate) * _dBurdenRate
                    End If
                    If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = -1 Then
                        OTCostRate = CostRate * _dOTPercentByHour
                    End If
                    ' Besides "not given", an assigned discount is also cleared when _StandardRate
                    ' is 0, so a zero base rate always has discount 0.
                    If Not mCPVars("DiscountPercentage").ValueAssigned OrElse DiscountPercentage = -1 _
                        OrElse (mCPVars("DiscountPercentage").ValueAssigned And _StandardRate = 0) Then  'rate stadard is set by engagemnt's billing code only, not by resource assigned
                        'keep discount percentage be 0 if rate is not assigned
                        DiscountPercentage = 0
                    End If
                    _dEffectiveDate = _oBillingRates.Item(0).Value.EffectiveDate
                    ' NegotiatedRate = _StandardRate × (100 − discount) / 100. For example, 200
                    ' with a 10 percent discount gives 180, and a discount of -5 gives 210.
                    mCPVars.SetProperty("NegotiatedRate", DbType.Decimal, _StandardRate * (100 - DiscountPercentage) / 100)
                Else
                    ' With no resource and no office rates there is nothing to price from. The
                    ' error lists the role, office and currency that were looked up, and Exit
                    ' Function still runs the Finally below.
                    setDefaultRate = Base.BusinessBase.CPError.API_CANNOT_RESOLVE_BILLING_CODE
                    myError.SetError(setDefaultRate, "[BillingRoleId:" & _BillingRoleId & "] [BillingOfficeId:" & _BillingOfficeId & "] [Engagement Currency:" & _EngBillingCurrency & "]")
                    Exit Function
                End If
            Else
                If _oResourceRates IsNot Nothing AndAlso _oResourceRates.Count > 0 Then
                    ' A blank billing role means a rate for the resource only, so only the
                    ' resource's rates are used.
                    If Trim(_BillingRoleId).Length = 0 Then  'Resource's rate
                        'User assigned rate 
                        If _bUseResourceCostRate Then
                            'assign rates
                            mCPVars.SetProperty("StandardRate", DbType.Decimal, getCostRateByBillingType(_EngBillingType, _oResourceRates.Item(0).Value.DailyBillRate, _oResourceRates.Item(0).Value.HourlyBillRate))
                            If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                                BillingCurrency = _oResourceRates.Item(0).Value.Currency
                            End If
                            If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                                CostCurrency = _oResourceRates.Item(0).Value.Currency
                            End If
                            If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = -1 Then
                                CostRate = getCostRateByBillingType(_EngBillingType, _oResourceRates.Item(0).Value.DailyCostRate, _oResourceRates.Item(0).Value.HourlyCostRate) * _dBurdenRate
                            End If
                            If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = -1 Then
                                ' With resource cost rates, overtime comes from the resource's own
                                ' overtime rate times the burden, not from the OT factor.
                                OTCostRate = _oResourceRates.Item(0).Value.OvertimeCostRate * _dBurdenRate
                            End If
                            If Not mCPVars("DiscountPercentage").ValueAssigned OrElse DiscountPercentage = -1 _
                                OrElse (mCPVars("DiscountPercentage").ValueAssigned And _StandardRate = 0) Then  'rate stadard is set by engagemnt's billing code only, not by resource assigned
                                'keep discount percentage be 0 if rate is not assigned
                                DiscountPercentage = 0
                            End If
                            _dEffectiveDate = _oResourceRates.Item(0).Value.EffectiveDate
                            mCPVars.SetProperty("NegotiatedRate", DbType.Decimal, _StandardRate * (100 - DiscountPercentage) / 100)

                        Else 'Still use engagemnt code rate
                            'polupate other default value based on engagement billing role and resource cost rate
                            mCPVars.SetProperty("StandardRate", DbType.Decimal, getCostRateByBillingType(_EngBillingType, _oResourceRates.Item(0).Value.DailyBillRate, _oResourceRates.Item(0).Value.HourlyBillRate))
                            If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                                BillingCurrency = _oResourceRates.Item(0).Value.Currency
                            End If
                            If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                                CostCurrency = _oResourceRates.Item(0).Value.Currency
                            End If
                            If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = -1 Then
                                ' When resource cost rates are not used and there is no role, cost
                                ' defaults to 0, so the derived OTCostRate is also 0.
                                CostRate = 0
                            End If
                            If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = -1 Then

                                OTCostRate = CostRate * _dOTPercentByHour
                            End If
                            If Not mCPVars("DiscountPercentage").ValueAssigned OrElse DiscountPercentage = -1 _
                                OrElse (mCPVars("DiscountPercentage").ValueAssigned And _StandardRate = 0) Then  'rate stadard is set by engagemnt's billing code only, not by resource assigned
                                'keep discount percentage be 0 if rate is not assigned
                                DiscountPercentage = 0
                            End If
                            _dEffectiveDate = _oResourceRates.Item(0).Value.EffectiveDate
                            mCPVars.SetProperty("NegotiatedRate", DbType.Decimal, _StandardRate * (100 - DiscountPercentage) / 100)
                        End If
                    ElseIf _oBillingRates IsNot Nothing AndAlso _oBillingRates.Count > 0 Then
                        'User and cost centre assigned rate
                        If _bUseResourceCostRate Then
                            'assign rates
                            mCPVars.SetProperty("StandardRate", DbType.Decimal, getCostRateByBillingType(_EngBillingType, _oResourceRates.Item(0).Value.DailyBillRate, _oResourceRates.Item(0).Value.HourlyBillRate))
                            If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                                BillingCurrency = _oResourceRates.Item(0).Value.Currency
                            End If
                            If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                                CostCurrency = _oResourceRates.Item(0).Value.Currency
                            End If
                            If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = -1 Then
                                CostRate = getCostRateByBillingType(_EngBillingType, _oResourceRates.Item(0).Value.DailyCostRate, _oResourceRates.Item(0).Value.HourlyCostRate) * _dBurdenRate
                            End If
                            If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = -1 Then
                                OTCostRate = _oResourceRates.Item(0).Value.OvertimeCostRate * _dBurdenRate
                            End If
                            If Not mCPVars("DiscountPercentage").ValueAssigned OrElse DiscountPercentage = -1 _
                                OrElse (mCPVars("DiscountPercentage").ValueAssigned And _StandardRate = 0) Then  'rate stadard is set by engagemnt's billing code only, not by resource assigned
                                'keep discount percentage be 0 if rate is not assigned
                                DiscountPercentage = 0
                            End If
                            _dEffectiveDate = _oResourceRates.Item(0).Value.EffectiveDate
                            mCPVars.SetProperty("NegotiatedRate", DbType.Decimal, _StandardRate * (100 - DiscountPercentage) / 100)
                        Else 'Still use engagemnt code rate
                            'polupate other default value based on engagement cost centre and resource cost rate
                            mCPVars.SetProperty("StandardRate", DbType.Decimal, getCostRateByBillingType(_EngBillingType, _oResourceRates.Item(0).Value.DailyBillRate, _oResourceRates.Item(0).Value.HourlyBillRate))
                            If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                                BillingCurrency = _oResourceRates.Item(0).Value.Currency
                            End If
                            If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                                ' Cost currency follows the office rate here because the cost rate
                                ' below is taken from the office list.
                                CostCurrency = _oBillingRates.Item(0).Value.BillingCurrency
                            End If
                            If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = -1 Then
                                CostRate = getCostRateByBillingType(_EngBillingType, _oBillingRates.Item(0).Value.DailyCostRate, _oBillingRates.Item(0).Value.HourlyCostRate) * _dBurdenRate
                            End If
                            If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = -1 Then
                                OTCostRate = CostRate * _dOTPercentByHour
                            End If
                            If Not mCPVars("DiscountPercentage").ValueAssigned OrElse DiscountPercentage = -1 _
                                OrElse (mCPVars("DiscountPercentage").ValueAssigned And _StandardRate = 0) Then  'rate stadard is set by engagemnt's billing code only, not by resource assigned
                                'keep discount percentage be 0 if rate is not assigned
                                DiscountPercentage = 0
                            End If
                            _dEffectiveDate = _oResourceRates.Item(0).Value.EffectiveDate
                            mCPVars.SetProperty("NegotiatedRate", DbType.Decimal, _StandardRate * (100 - DiscountPercentage) / 100)
                        End If
                    Else
                        'User assigned rate
                        If _bUseResourceCostRate Then
                            'assign rates
                            mCPVars.SetProperty("StandardRate", DbType.Decimal, getCostRateByBillingType(_EngBillingType, _oResourceRates.Item(0).Value.DailyBillRate, _oResourceRates.Item(0).Value.HourlyBillRate))
                            If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                                BillingCurrency = _oResourceRates.Item(0).Value.Currency
                            End If
                            If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                                CostCurrency = _oResourceRates.Item(0).Value.Currency
                            End If
                            If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = -1 Then
                                CostRate = getCostRateByBillingType(_EngBillingType, _oResourceRates.Item(0).Value.DailyCostRate, _oResourceRates.Item(0).Value.HourlyCostRate) * _dBurdenRate
                            End If
                            If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = -1 Then
                                OTCostRate = _oResourceRates.Item(0).Value.OvertimeCostRate * _dBurdenRate
                            End If
                            If Not mCPVars("DiscountPercentage").ValueAssigned OrElse DiscountPercentage = -1 _
                                OrElse (mCPVars("DiscountPercentage").ValueAssigned And _StandardRate = 0) Then  'rate stadard is set by engagemnt's billing code only, not by resource assigned
                                'keep discount percentage be 0 if rate is not assigned
                                DiscountPercentage = 0
                            End If
                            _dEffectiveDate = _oResourceRates.Item(0).Value.EffectiveDate
                            mCPVars.SetProperty("NegotiatedRate", DbType.Decimal, _StandardRate * (100 - DiscountPercentage) / 100)
                        Else
                            'Still use engagement code rate
                            'polupate other default value based on engagement cost centre and resource cost rate
                            mCPVars.SetProperty("StandardRate", DbType.Decimal, getCostRateByBillingType(_EngBillingType, _oResourceRates.Item(0).Value.DailyBillRate, _oResourceRates.Item(0).Value.HourlyBillRate))
                            If Not mCPVars("BillingCurrency").ValueAssigned OrElse BillingCurrency Is Nothing Then
                                BillingCurrency = _oResourceRates.Item(0).Value.Currency
                            End If
                            If Not mCPVars("CostCurrency").ValueAssigned OrElse CostCurrency Is Nothing Then
                                ' Here the cost currency falls back to the engagement's billing
                                ' currency, because no office rate list exists.
                                CostCurrency = _EngBillingCurrency
                            End If
                            If Not mCPVars("CostRate").ValueAssigned OrElse CostRate = -1 Then
                                CostRate = 0
                            End If
                            If Not mCPVars("OTCostRate").ValueAssigned OrElse OTCostRate = -1 Then

                                OTCostRate = CostRate * _dOTPercentByHour
                            End If
                            If Not mCPVars("DiscountPercentage").ValueAssigned OrElse DiscountPercentage = -1 _
                                OrElse (mCPVars("DiscountPercentage").ValueAssigned And _StandardRate = 0) Then  'rate stadard is set by engagemnt's billing code only, not by resource assigned
                                'keep discount percentage be 0 if rate is not assigned
                                DiscountPercentage = 0
                            End If
                            _dEffectiveDate = _oResourceRates.Item(0).Value.EffectiveDate
                            mCPVars.SetProperty("NegotiatedRate", DbType.Decimal, (_StandardRate * (100 - DiscountPercentage) / 100))
                        End If
                    End If

                Else
                    ' A resource without any resource rates cannot be priced, so the resource id
                    ' is reported.
                    setDefaultRate = Base.BusinessBase.CPError.API_INVALID_RESOURCE_ID
                    myError.SetError(setDefaultRate, "[" & Resource.Id & "]")
                    Exit Function
                End If
            End If

            If Not myError.HasError() Then
                setDefaultRate = Base.BusinessBase.CPError.API_NO_ERROR
            End If
        Catch ex As Exception
            myError.CopyError(ex, True)
        Finally
            ' The Finally copies the clone's errors on every path, including the early Exit
            ' Function exits above.
            mCPEx.CopyError(myError)
            myError.WriteLogs()
            myError = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every history row of an engagement as a DataSet with one table, or Nothing when
    ''' nothing is found or the lookup fails. BillingRateHistoryId is renamed to
    ''' BillingRatesEffectiveDatesId and RateStartDate to EffectiveDate, matching the property
    ''' names. Unlike GetByBillingRateId it also carries CreatedBy and UpdatedBy.
    ''' </summary>
    Friend Function GetByEngagementId(sEngagementId As String) As DataSet
        Dim myError As ApiException = mCPEx.Clone()

        myError.SetSource(New StackFrame)

        Dim ds As DataSet = Nothing
        Dim oNVList As Albezo.CommonServices.Shared.NameValueLists.EngagementBillingRateHistoryNameValueList
        Dim dtAll As Object = Nothing
        Dim dpaAll As New Csla.Data.ObjectAdapter
        Dim dsAll As New DataSet

        Try
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.Verbose, sEngagementId, "sEngagementId:")

            ' An invalid id records API_INVALID_ID. The New Guid call below needs a parseable id;
            ' otherwise the method ends in the Catch with Nothing.
            If Not COMUtility.IsValidId(sEngagementId) Then
                myError.SetError(Base.BusinessBase.CPError.API_INVALID_ID, "[sEngagementId]", True)
            End If

            validateConnection()

            oNVList = Albezo.CommonServices.Shared.NameValueLists.EngagementBillingRateHistoryNameValueList.GetBillingRateHistoryByEngagementId(New Guid(sEngagementId))

            ' And evaluates both sides, so a Nothing list throws on Count and ends in the Catch,
            ' which also yields Nothing.
            If Not oNVList Is Nothing And oNVList.Count > 0 Then
                dtAll = (From item In oNVList
                         Select item.Value.CustomerId, item.Value.EngagementId, item.Value.BillingRateId, BillingRatesEffectiveDatesId = item.Value.BillingRateHistoryId, item.Value.BillingRate, item.Value.BillingCurrency, item.Value.BillingOfficeRateId, item.Value.CostRate, item.Value.CostCurrency, item.Value.OTCostRate, item.Value.DiscountPercentage, EffectiveDate = item.Value.RateStartDate, item.Value.CommentHistory, item.Value.ResourceId, item.Value.ResourceCostRate, item.Value.ResourceCostCurrency, item.Value.ResourceOTCostRate, item.Value.RoleCostRate, item.Value.RoleCostCurrency, item.Value.RoleOTCostRate, item.Value.Active, item.Value.RequestOnly, item.Value.CreatedBy, item.Value.UpdatedBy, item.Value.BillingRoleId).ToList()

                ' Csla's ObjectAdapter turns the list of anonymous objects into a table whose
                ' columns are the selected names.
                dpaAll.Fill(dsAll, dtAll)
                ds = dsAll

            Else
                myError.SetError(Base.BusinessBase.CPError.API_NO_DATA_FOUND, "[GetByEngagementId]")
            End If

        Catch ex As Exception
            ds = Nothing
            myError.CopyError(ex)
        Finally
            mCPEx.CopyError(myError)
            myError.WriteLogs()
            myError = Nothing
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Turns the XML action value into a CPObjectAction. Numeric codes "1", "2", "3" and "9" mean
    ''' Add, Modify, Remove and Deactivate; text is matched without regard to case against the enum
    ''' names, so "MODIFY" gives Modify. Anything else records API_XML_INVALID_SWITCH_SETTING on a
    ''' local clone.
    ''' </summary>
    Private Function ConvertAction(oSwitchSetting As Object, bisInputNumeric As Boolean) As Base.BusinessBase.CPObjectAction
        Dim st As New StackFrame
        Dim theError As ApiException = mCPEx.Clone
        theError.SetSource(st)
        st = Nothing

        If bisInputNumeric Then
            Select Case CType(oSwitchSetting, String)
                Case "1"
                    Return Base.BusinessBase.CPObjectAction.Add
                Case "2"
                    Return Base.BusinessBase.CPObjectAction.Modify
                Case "3"
                    Return Base.BusinessBase.CPObjectAction.Remove
                Case "9"
                    Return Base.BusinessBase.CPObjectAction.Deactivate
                Case Else
                    theError.SetError(Base.BusinessBase.CPError.API_XML_INVALID_SWITCH_SETTING, "[Engagement Billing Rates History].", True)
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case Base.BusinessBase.CPObjectAction.Add.ToString.ToLower
                    Return Base.BusinessBase.CPObjectAction.Add
                Case Base.BusinessBase.CPObjectAction.Modify.ToString.ToLower
                    Return Base.BusinessBase.CPObjectAction.Modify
                Case Base.BusinessBase.CPObjectAction.Remove.ToString.ToLower
                    Return Base.BusinessBase.CPObjectAction.Remove
                Case Base.BusinessBase.CPObjectAction.Deactivate.ToString.ToLower
                    Return Base.BusinessBase.CPObjectAction.Deactivate
                Case Else
                    theError.SetError(Base.BusinessBase.CPError.API_XML_INVALID_SWITCH_SETTING, "[Engagement Billing Rates History].", True)
            End Select
        End If
    End Function

    ''' <summary>
    ''' Loads this object from one XML element whose child names are the lower-case property names,
    ''' optionally wrapped in &lt;root&gt;. The action is read first because the id rules depend on
    ''' it, then the id is checked, the generic property mapping runs, and the bypass flag and
    ''' nested currency ids are applied. It returns API_NO_ERROR, or an error code if the id is
    ''' invalid or missing.
    ''' </summary>
    Friend Function SetPropertiesByXML(sXML As String, Optional bNotInitialize As Boolean = True) As Integer
        Dim theErrors As ApiException = mCPEx.Clone
        Dim st As New StackFrame

        Dim xElem As Xml.Linq.XElement, sId As String = String.Empty
        Dim sVal As String
        Dim bisInputNumeric As Boolean
        Dim lRet As Integer = Albezo.Base.BusinessBase.CPError.API_UNKNOWN

        Try
            theErrors.SetSource(st)
            st = Nothing

            ' Only the exact tags <root> and </root> are removed. For example,
            ' "<root><x>…</x></root>" becomes "<x>…</x>", which must then be a single element
            ' holding the fields.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            xElem = Xml.Linq.XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' The default True keeps current values. Passing False reruns initial first.
            If Not bNotInitialize Then
                initial()
            End If

            If xElem.Element("action") IsNot Nothing Then
                sVal = String.Empty
                bisInputNumeric = True
                sVal = xElem.Element("action").Value
                If Not IsNumeric(sVal) Then bisInputNumeric = False
                ' _mAction is set here before the id is read, because the id rules below depend on
                ' the action.
                _mAction = ConvertAction(sVal, bisInputNumeric)
            End If

            If xElem.Element("billingrateseffectivedatesid") IsNot Nothing Then
                sId = xElem.Element("billingrateseffectivedatesid").Value
                ' For Modify or Remove, a blank id element falls back to the id already held, so a
                ' caller can load an entry first and then send changes without repeating its id.
                If Trim(sId).Length = 0 Then
                    If _mAction = Base.BusinessBase.CPObjectAction.Modify OrElse _mAction = Base.BusinessBase.CPObjectAction.Remove Then
                        If BillingRatesEffectiveDatesId IsNot Nothing Then
                            sId = BillingRatesEffectiveDatesId
                        End If
                    End If
                End If

                If sId.Length > 0 Then
                    If COMUtility.IsValidId(sId) Then
                        If _mAction = Base.BusinessBase.CPObjectAction.Modify OrElse _mAction = Base.BusinessBase.CPObjectAction.Remove Then
                            ' Modify and Remove need a stored row. Exists also assigns sId to
                            ' BillingRatesEffectiveDatesId as part of its check.
                            If Not Exists(sId) Then
                                theErrors.SetError(Base.BusinessBase.CPError.API_NO_DATA_FOUND, "Invalid BillingRatesEffectiveDatesId.", False)
                                SetPropertiesByXML = Albezo.Base.BusinessBase.CPError.API_NO_DATA_FOUND
                                Exit Function
                            End If
                        End If
                        BillingRatesEffectiveDatesId = sId
                    Else
                        theErrors.SetError(Base.BusinessBase.CPError.API_UNKNOWN, "Invalid BillingRatesEffectiveDatesId.", False)
                        SetPropertiesByXML = Albezo.Base.BusinessBase.CPError.API_UNKNOWN
                        Exit Function
                    End If
                End If
            End If

            ' The element is converted to an XmlNode so the base class's xmlNodeToEntity can map
            ' its children onto properties.
            xmlNodeToEntity(New Xml.XmlDocument().ReadNode(xElem.CreateReader), False)

            'Switch - Process Nodes: Bypass Metadata Check
            If xElem.Element("bypassmetadatacheck") IsNot Nothing Then
                sVal = String.Empty
                bisInputNumeric = True
                sVal = xElem.Element("bypassmetadatacheck").Value
                If Not IsNumeric(sVal) Then bisInputNumeric = False
                ' Without this element the flag is reset to None, so every XML load starts with
                ' full metadata checks.
                BypassMetadataCheck = BypassMetadataCheckConvert(sVal, bisInputNumeric)
            Else
                BypassMetadataCheck = Base.UIBase.CPMetadataCheck.None
            End If

            ' Currencies may arrive nested as <billingcurrency><id>…</id></billingcurrency>. When
            ' present, these override what the generic mapping set.
            If xElem.Element("billingcurrency") IsNot Nothing AndAlso xElem.Element("billingcurrency").Element("id") IsNot Nothing Then
                BillingCurrency = xElem.Element("billingcurrency").Element("id").Value
            End If


            If xElem.Element("costcurrency") IsNot Nothing AndAlso xElem.Element("costcurrency").Element("id") IsNot Nothing Then
                CostCurrency = xElem.Element("costcurrency").Element("id").Value
            End If

            If _mAction = Base.BusinessBase.CPObjectAction.Modify OrElse _mAction = Base.BusinessBase.CPObjectAction.Remove Then
                If Len(BillingRatesEffectiveDatesId) = 0 Then BillingRatesEffectiveDatesId = sId
            End If

            lRet = Albezo.Base.BusinessBase.CPError.API_NO_ERROR
        Catch ex As Exception
            theErrors.CopyError(ex)
        Finally
            ' Errors from the clone are copied into mCPEx, and mCPEx's logs are written on every
            ' path, including the early exits.
            mCPEx.CopyError(theErrors)
            mCPEx.WriteLogs()
            theErrors.Dispose()
            xElem = Nothing
        End Try
        Return lRet
    End Function
    ''' <summary>
    ''' Asks the engagement CheckCommand for the id of the history entry of a billing rate on a
    ''' given effective date. A return of "-11" becomes API_BILLING_RATE_ACCESS_DENIED and "-10"
    ''' becomes API_NO_DATA_FOUND; both, and any exception, give an empty string. It also sets
    ''' _mAction to Verify.
    ''' </summary>
    Friend Function getBillingRateHistoryId(sBillingRateId As String, dtEffectiveDate As Date) As String
        Dim st As New StackFrame
        Dim theError As ApiException = mCPEx.Clone
        Dim sResult As String = String.Empty
        Try
            theError.SetSource(st)
            st = Nothing

            Dim result As Albezo.BusinessServices.Engagement.CheckCommand

            _mAction = Base.BusinessBase.CPObjectAction.Verify
            theError.SetLogs(Base.UIBase.CPLogLevelType.Verbose, sBillingRateId, "sBillingRateId: ")
            theError.SetLogs(Base.UIBase.CPLogLevelType.Verbose, CType(dtEffectiveDate, String), "dtEffectiveDate: ")
            ' Len of a Date value is its storage size, not zero, so only an empty sBillingRateId
            ' stops the call here.
            If Len(sBillingRateId) = 0 OrElse Len(dtEffectiveDate) = 0 Then
                theError.SetError(Base.BusinessBase.CPError.API_INVALID_ID)
                getBillingRateHistoryId = sResult
                Exit Function
            End If
            validateConnection()

            If Len(sBillingRateId) = 0 Then
                Dim temp As New Guid
                sBillingRateId = temp.ToString
            End If

            ' A sBillingRateId that is not a parseable GUID makes New Guid throw; the Catch then
            ' returns an empty string with the error copied.
            result = Albezo.BusinessServices.Engagement.CheckCommand.GetBillingRateHistoryId(New Guid(sBillingRateId), dtEffectiveDate)
            sResult = result.ReturnString
            If sResult = "-11" Then
                sResult = String.Empty
                theError.SetError(Base.BusinessBase.CPError.API_BILLING_RATE_ACCESS_DENIED)
            ElseIf sResult = "-10" Then
                sResult = String.Empty
                theError.SetError(Base.BusinessBase.CPError.API_NO_DATA_FOUND, "The engagement billing rate history cannot be found.")
            End If
        Catch ex As Exception
            sResult = String.Empty
            theError.CopyError(ex, False)
        Finally
            mCPEx.CopyError(theError)

            mCPEx.WriteLogs()
            theError = Nothing
        End Try
        getBillingRateHistoryId = sResult
    End Function
    ''' <summary>
    ''' Converts the bypassmetadatacheck value: "1" or "bypassallcheck" skips all checks, "2" or the
    ''' BypassNegativeCheck name skips negative checks. Unlike ConvertAction, anything unrecognised
    ''' quietly becomes None.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(oSwitchSetting As Object, bisInputNumeric As Boolean) As Base.UIBase.CPMetadataCheck
        If bisInputNumeric Then
            Select Case CType(oSwitchSetting, String)
                Case "1"
                    Return Base.UIBase.CPMetadataCheck.BypassAllCheck
                Case "2"
                    Return Base.UIBase.CPMetadataCheck.BypassNegativeCheck

                Case Else
                    Return Base.UIBase.CPMetadataCheck.None
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case "bypassallcheck"
                    Return Base.UIBase.CPMetadataCheck.BypassAllCheck
                Case Base.UIBase.CPMetadataCheck.BypassNegativeCheck.ToString.ToLower
                    Return Base.UIBase.CPMetadataCheck.BypassNegativeCheck
                Case Else
                    Return Base.UIBase.CPMetadataCheck.None
            End Select
        End If
    End Function

#Region " Constructors "
    Public Sub New()
        MyBase.New()
        ' mCPEx must exist before initial runs, because initial calls mCPEx.SetSource.
        mCPEx = New ApiException
        initial()
    End Sub
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Creates a new history entry under BillingRateId. Its steps are: load the parent rate,
    ''' validate, compute defaults through a scratch ApiEngBillingRate, check metadata, lock the
    ''' engagement, add and save the entity, then unlock. sId may carry a wanted new id; on return
    ''' it holds the saved id, or an empty string on most failures. Early exits jump past the unlock
    ''' to Exit_Function, and the Finally still runs.
    ''' </summary>
    Public Function Add(Optional ByRef sId As String = "") As Integer Implements Base.BusinessBase.IEngBillingRateHistoryBase.Add
        Dim myError As ApiException = mCPEx.Clone()

        myError.SetSource(New StackFrame)

        Dim oApiEngBillingRate As ApiEngBillingRate
        Dim oCheckApiEngBillingRate As ApiEngBillingRate = Nothing
        Dim lRet As Int32 = Albezo.Base.BusinessBase.CPError.API_UNKNOWN
        Dim EngBillingRateEntityList As Albezo.BusinessServices.Engagement.BillingRateEntityList = Nothing
        Dim sLockUser As String = String.Empty
        Dim oApiEngagement As ApiEngagement = Nothing
        Dim sTempEngagementBillingRateID As String = String.Empty
        Dim engBillingRateEntity As Albezo.BusinessServices.Engagement.BillingRateEntity = Nothing

        _mAction = Base.BusinessBase.CPObjectAction.Add
        myError.SetLogs(Base.UIBase.CPLogLevelType.Verbose, sId, "sId:")
        Try

            ' BillingRateId must be set before calling, because everything else is looked up from
            ' the parent billing rate.
            If Not COMUtility.IsValidId(BillingRateId) Then
                lRet = Base.BusinessBase.CPError.API_BILLING_RATE_ID_IS_INVALID
                myError.SetError(lRet)
                GoTo Exit_Function
            End If

            InitializeGlobalContext()
            validateConnection()


            'Get engagement information based on billing rate id
            oCheckApiEngBillingRate = New ApiEngBillingRate
            oCheckApiEngBillingRate.CPConnection = mCPCon
            oCheckApiEngBillingRate.RateId = BillingRateId
            ' The parent rate supplies the engagement id, the federal audit flag, the request-only
            ' flag and the engagement context copied below.
            lRet = oCheckApiEngBillingRate.GetById()

            If lRet <> Albezo.Base.BusinessBase.CPError.API_NO_ERROR Then
                myError.SetError(lRet, "ApiEngBillingRate.GetById failed.", False)
                GoTo Exit_Function
            End If


            If Not validateMe() Then
                lRet = Albezo.Base.BusinessBase.CPError.API_VALIDATE_FAILED
                myError.SetError(Albezo.Base.BusinessBase.CPError.API_VALIDATE_FAILED, "Validation failed.", False)
                GoTo Exit_Function
            End If

            ' Engagements with the federal audit flag set require a comment on every new rate
            ' entry.
            If oCheckApiEngBillingRate._FederalAudit And Trim(Comments).Length = 0 Then
                lRet = Albezo.Base.BusinessBase.CPError.API_ENGBILLRATE_RATE_COMMENT_REQUIRED
                myError.SetError(lRet)
                GoTo Exit_Function
            End If

            'copy all values that are not exist in ApiEngBillingRateHistory
            oApiEngBillingRate = New ApiEngBillingRate
            oApiEngBillingRate.CPConnection = mCPCon
            With oApiEngBillingRate
                .Engagement.Id = oCheckApiEngBillingRate.Engagement.Id
                ._EngCustomerId = oCheckApiEngBillingRate._EngCustomerId
                ._EngBillingCurrency = oCheckApiEngBillingRate._EngBillingCurrency
                ._EngBillingType = oCheckApiEngBillingRate._EngBillingType
                ._EngCostCenterId = oCheckApiEngBillingRate._EngCostCenterId
                ._Overtime = oCheckApiEngBillingRate._Overtime
                ._OvertimePercentage = oCheckApiEngBillingRate._OvertimePercentage

                If Trim(oCheckApiEngBillingRate.Resource.Id).Length > 0 Then
                    .Resource.Id = oCheckApiEngBillingRate.Resource.Id
                End If
                If Trim(oCheckApiEngBillingRate.BillingRole.Id).Length > 0 Then
                    .BillingRole.Id = oCheckApiEngBillingRate.BillingRole.Id
                End If
                If Trim(oCheckApiEngBillingRate.BillingOffice.Id).Length > 0 Then
                    .BillingOffice.Id = oCheckApiEngBillingRate.BillingOffice.Id
                End If
                If Trim(oCheckApiEngBillingRate.BillingOfficeRateId).Length > 0 Then
                    .mCPVars.SetProperty("BillingOfficeRateId", DbType.String, oCheckApiEngBillingRate.BillingOfficeRateId)
                End If
                If mCPVars("BillingCurrency").ValueAssigned Then
                    .BillingCurrency = BillingCurrency
                End If
                If mCPVars("CostCurrency").ValueAssigned Then
                    .CostCurrency = CostCurrency
                End If
                If mCPVars("CostRate").ValueAssigned Then
                    .CostRate = CostRate
                End If
                If mCPVars("DiscountPercentage").ValueAssigned Then
                    .DiscountPercentage = DiscountPercentage
                End If
                If mCPVars("OTCostRate").ValueAssigned Then
                    .OTCostRate = OTCostRate
                End If
                .setDefaultRate()
            End With

            ' BillingRate, Resource, role and office rate are always taken from the computed rate.
            ' Currencies, costs and discount are copied only where the caller left them
            ' unassigned.
            mCPVars.SetProperty("BillingRate", DbType.Decimal, oApiEngBillingRate.NegotiatedRate)
            mCPVars.SetProperty("Resource", oApiEngBillingRate.Resource)
            mCPVars.SetProperty("BillingRoleId", DbType.String, oApiEngBillingRate.BillingRole.Id)
            mCPVars.SetProperty("BillingOfficeRateId", DbType.String, oApiEngBillingRate.BillingOfficeRateId)
            If Not mCPVars("BillingCurrency").ValueAssigned Then BillingCurrency = oApiEngBillingRate.BillingCurrency
            If Not mCPVars("CostCurrency").ValueAssigned Then CostCurrency = oApiEngBillingRate.CostCurrency
            If Not mCPVars("CostRate").ValueAssigned Then CostRate = oApiEngBillingRate.CostRate
            If Not mCPVars("DiscountPercentage").ValueAssigned Then DiscountPercentage = oApiEngBillingRate.DiscountPercentage
            If Not mCPVars("OTCostRate").ValueAssigned Then OTCostRate = oApiEngBillingRate.OTCostRate

            ' Metadata validation runs after the defaults are filled in, so derived values are
            ' checked too; any failing entry stops the add.
            If BypassMetadataCheck <> Base.UIBase.CPMetadataCheck.BypassAllCheck Then
                Dim mValidateLogs As Albezo.CommonServices.DataTypes.CPLogs = validateMetadata()
                If mValidateLogs.Count > 0 Then
                    Dim i As Int16

                    For i = 0 To mValidateLogs.Count - 1
                        myError.AddLog(mValidateLogs(i))
                    Next
                    myError.SetError(Base.BusinessBase.CPError.API_METADATA_VALIDATION_FAILED, mValidateLogs.Count & " items failed.", False)
                    lRet = Base.BusinessBase.CPError.API_METADATA_VALIDATION_FAILED
                    GoTo Exit_Function
                End If
            End If

            If _CreatedBy Is Nothing OrElse Not COMUtility.IsValidId(_CreatedBy.ActionPerson.Id) Then
                _CreatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If

            oApiEngagement = New ApiEngagement
            oApiEngagement.CPConnection = mCPCon
            ' LockEngagement returns the name of the lock holder. An empty result or the caller's
            ' own name means this call holds the lock; another name raises
            ' API_CANNOT_LOCK_ENGAGEMENT.
            sLockUser = oApiEngagement.LockEngagement(oCheckApiEngBillingRate.Engagement.Id, True)

            ' Lock engagement failed
            If Trim(sLockUser).Length > 0 AndAlso sLockUser <> mCPCon.LoginUser.Name Then
                myError.SetError(Base.BusinessBase.CPError.API_CANNOT_LOCK_ENGAGEMENT, "[" & sLockUser & "]", True)
            End If

            'get engagement by billing rate Id
            EngBillingRateEntityList = Albezo.BusinessServices.Engagement.BillingRateEntityList.GetBillingRates(New Guid(oCheckApiEngBillingRate.Engagement.Id))

            If Not EngBillingRateEntityList Is Nothing Then

                engBillingRateEntity = EngBillingRateEntityList.FindBillingRateItem(New Guid(COMUtility.ValidatedId(BillingRateId)))

                If Not engBillingRateEntity Is Nothing Then
                    ' A caller-supplied id must be a valid GUID that is not yet stored; otherwise
                    ' a fresh GUID is generated.
                    If Len(sId) > 0 Then
                        If Not COMUtility.IsValidId(sId) Then myError.SetError(Base.BusinessBase.CPError.API_INVALID_ID, "[sId]", True)
                        sTempEngagementBillingRateID = sId
                        If Exists(sId) Then
                            myError.SetError(Base.BusinessBase.CPError.API_INVALID_ID, "The Engagement Billing Rates Effective Dates Id already exists.", True)
                        End If
                    Else
                        sTempEngagementBillingRateID = Guid.NewGuid.ToString
                    End If

                    PopulateBillingRateHistory(engBillingRateEntity, sTempEngagementBillingRateID)

                    If RequestOnly <> oCheckApiEngBillingRate.RequestOnly Then
                        engBillingRateEntity.RequestOnly = RequestOnly
                    End If

                    ' The list saves only when IsSavable reports it can. Both the success and the
                    ' exception paths jump to Release_Engagement, so the engagement is unlocked
                    ' either way.
                    If EngBillingRateEntityList.IsSavable() Then
                        Try
                            EngBillingRateEntityList.Save()

                            BillingRatesEffectiveDatesId = sTempEngagementBillingRateID

                            lRet = Albezo.Base.BusinessBase.CPError.API_NO_ERROR
                            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.Success, "Successfully saved new engagement billing rate.")
                            GoTo Release_Engagement              ' Run through all activities
                        Catch ex As Exception
                            sTempEngagementBillingRateID = String.Empty
                            myError.CopyError(ex)
                            GoTo Release_Engagement
                        End Try
                    End If

                    ' Cannot Save the engBillingRate
                    lRet = Albezo.Base.BusinessBase.CPError.API_UNKNOWN
                    ' Reached when the list is not savable. The id is cleared, and execution then
                    ' falls through to the unlock below.
                    BillingRatesEffectiveDatesId = String.Empty
                    sTempEngagementBillingRateID = ""
                    Dim sMsg As New Text.StringBuilder
                    sMsg.AppendFormat("Add Engagement Billing Rate History failed")
                    myError.SetError(lRet, sMsg.ToString)
                End If
            End If

Release_Engagement:
            ' Unlock Engagement
            sLockUser = oApiEngagement.LockEngagement(oCheckApiEngBillingRate.Engagement.Id, False)

        Catch ex As Exception
            ' In the Catch, the unlock is attempted only when ApiEngagement reports that it holds
            ' the lock.
            If Not oApiEngagement Is Nothing AndAlso oApiEngagement.bRecordLocked Then
                sLockUser = oApiEngagement.LockEngagement(oCheckApiEngBillingRate.Engagement.Id, False)
            End If
            sId = ""
            sTempEngagementBillingRateID = ""
            myError.CopyError(ex)
        Finally
            ' The ByRef sId always gets the id that was saved, or an empty string.
            sId = sTempEngagementBillingRateID
            mCPEx.CopyError(myError)
            myError.WriteLogs()
            myError = Nothing
            oApiEngBillingRate = Nothing
            oApiEngagement = Nothing

        End Try

Exit_Function:

        Add = lRet
    End Function

    ''' <summary>
    ''' Populates the billing rate history.
    ''' </summary>
    ''' <param name="billingRate">The billing rate.</param>
    ''' <param name="sBillingRatesEffectiveDatesId">The s billing rates effective dates id.</param>
    Private Sub PopulateBillingRateHistory(ByRef billingRate As Albezo.BusinessServices.Engagement.BillingRateEntity, Optional ByVal sBillingRatesEffectiveDatesId As String = "")
        ' Open billing rate history
        Dim billingRateHistory As Albezo.BusinessServices.Engagement.BillingRateHistoryEntity = Nothing

        Dim st As New StackFrame
        Dim theError As ApiException = mCPEx.Clone
        theError.SetSource(st)
        st = Nothing

        'must use AddNew to create a new billingRateHistory item to get the default values
        If (_mAction = Base.BusinessBase.CPObjectAction.Add) Then
            billingRateHistory = billingRate.BillingRateHistory.NewItem()
            billingRateHistory.BillingRatesEffectiveDatesID = New Guid(sBillingRatesEffectiveDatesId)
        ElseIf (_mAction = Base.BusinessBase.CPObjectAction.Modify) Then
            'must use FindBillingRateHistoryItem to get existing item and make change
            If Not billingRate.BillingRateHistory Is Nothing Then
                billingRateHistory = billingRate.BillingRateHistory.FindBillingRateHistoryItem(New Guid(BillingRatesEffectiveDatesId))
            End If
        End If

        With billingRateHistory
            '' Purposely setting the user to external client so that
            '' a billing history record is forced.
            .ExternalClient = True
            ' Metadata rules were already applied by validateMetadata, so the entity's own
            ' metadata check is bypassed.
            .SetMetaDataCheck(CommonServices.BO.CPMetadataCheck.BypassAll)

            ' Add passes True so the stored history starts fresh; Modify prepends to whatever
            ' CommentHistory currently holds.
            If _mAction = Base.BusinessBase.CPObjectAction.Add Then
                Me.updateCommentHistory(True)
            Else
                Me.updateCommentHistory(False)
            End If

            .BillingCurrency = New CommonServices.BO.DataTypes.IdentityField(Of String)(BillingCurrency)
            .CostCurrency = New CommonServices.BO.DataTypes.IdentityField(Of String)(CostCurrency)

            'check if default negative value
            If CostRate <> -1 Then
                .CostRate = CostRate
            End If
            If DiscountPercentage <> -1 Then
                .Discount = DiscountPercentage
            End If
            If OTCostRate <> -1 Then
                .OTCostRate = OTCostRate
            End If

            .RequestOnly = RequestOnly
            .Active = Active

            ' The history text built above is copied to the entity last, after
            ' updateCommentHistory has run.
            .HistoryComments = CType(CommentHistory, String)

            If Me.BillingRate <> -1 Then
                .NegotiatedRate = Me.BillingRate
            End If
            If Not EffectiveDate = System.DateTime.MinValue Then
                .EffectiveDate = EffectiveDate
            End If

        End With
    End Sub

    ''' <summary>
    ''' Reports whether a row with this entry's id exists. A non-blank sId first replaces
    ''' BillingRatesEffectiveDatesId, so the call changes the object's key as a side effect. Any
    ''' exception returns False, with the error copied to mCPEx.
    ''' </summary>
    Public Function Exists(Optional ByVal sId As String = "") As Boolean Implements Base.BusinessBase.IEngBillingRateHistoryBase.Exists
        Dim myError As ApiException = mCPEx.Clone()

        myError.SetSource(New StackFrame)

        Try
            myError.SetLogs(Base.UIBase.CPLogLevelType.Verbose, sId, "sId:")

            If Trim(sId).Length > 0 Then BillingRatesEffectiveDatesId = sId
            If Not COMUtility.IsValidId(BillingRatesEffectiveDatesId) Then myError.SetError(Base.BusinessBase.CPError.API_INVALID_ID_EMPTY, , True)
            validateConnection()

            ' The id is bound as a GUID parameter rather than written into the text. The NOLOCK
            ' hint reads without taking shared locks, so it can see rows that are not yet
            ' committed.
            Dim sCmd As String = "SELECT 1 FROM BillingRatesEffectiveDates WITH (NOLOCK) WHERE BillingRatesEffectiveDatesId = ? ",
                oParam As New ArrayList

            oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingRatesEffectiveDatesId",
                DbType.Guid,
                COMUtility.String2Guid(BillingRatesEffectiveDatesId)
            ))

            Dim oApiLookup As New ApiLookup()

            oApiLookup.CPConnection = mCPCon
            Exists = oApiLookup.exists(sCmd, oParam)
            myError.SetLogs(Base.UIBase.CPLogLevelType.Information, CType(Exists, String))
            oParam = Nothing

        Catch ex As Exception
            Exists = False
            myError.CopyError(ex)
        Finally
            mCPEx.CopyError(myError)
            myError.WriteLogs()
            myError = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads one entry by id into this object and returns API_NO_ERROR, or API_NO_DATA_FOUND when
    ''' nothing is found. If an exception stops the load, it returns INVALID_ERROR_NUMBER. A
    ''' non-blank sId first replaces BillingRatesEffectiveDatesId. Only the first list item is used.
    ''' </summary>
    Public Function GetById(Optional ByVal sId As String = "") As Integer Implements Base.BusinessBase.IEngBillingRateHistoryBase.GetById
        Dim myError As ApiException = mCPEx.Clone()

        myError.SetSource(New StackFrame)

        Try
            Dim oNVList As Albezo.CommonServices.Shared.NameValueLists.EngagementBillingRateHistoryNameValueList

            GetById = Albezo.Base.BusinessBase.CPError.INVALID_ERROR_NUMBER

            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.Verbose, sId, "sId:")
            If Trim(sId).Length > 0 Then BillingRatesEffectiveDatesId = sId
            If Not COMUtility.IsValidId(BillingRatesEffectiveDatesId) Then myError.SetError(Base.BusinessBase.CPError.API_INVALID_ID_EMPTY, , True)

            InitializeGlobalContext()
            validateConnection()

            oNVList = Albezo.CommonServices.Shared.NameValueLists.EngagementBillingRateHistoryNameValueList.GetBillingRateHistory(New Guid(BillingRatesEffectiveDatesId))

            ' And evaluates both sides, so a Nothing list throws on Count and ends in the Catch.
            If Not oNVList Is Nothing And oNVList.Count > 0 Then
                _CustomerId = oNVList.Item(0).Value.CustomerId.ToString
                mCPVars.SetProperty("Engagement", New Albezo.CommonServices.DataTypes.Identity(oNVList.Item(0).Value.EngagementId.ToString, oNVList.Item(0).Value.EngagementName, oNVList.Item(0).Value.EngagementAltName))

                BillingRateId = oNVList.Item(0).Value.BillingRateId.ToString
                BillingRatesEffectiveDatesId = oNVList.Item(0).Value.BillingRateHistoryId.ToString
                ' Optional ids and values go through DBNull2Nothing, so database nulls leave those
                ' properties at their current values instead of storing DBNull.
                If COMUtility.DBNull2Nothing(oNVList.Item(0).Value.BillingOfficeRateId) IsNot Nothing Then
                    mCPVars.SetProperty("BillingOfficeRateId", DbType.String, COMUtility.ValidatedId(oNVList.Item(0).Value.BillingOfficeRateId.ToString))
                End If
                mCPVars.SetProperty("BillingRate", DbType.Decimal, COMUtility.DBNull2Nothing(oNVList.Item(0).Value.BillingRate))
                BillingCurrency = COMUtility.DBNull2Nothing(oNVList.Item(0).Value.BillingCurrency)
                CostRate = COMUtility.DBNull2Nothing(oNVList.Item(0).Value.CostRate)
                CostCurrency = COMUtility.DBNull2Nothing(oNVList.Item(0).Value.CostCurrency)
                OTCostRate = COMUtility.DBNull2Nothing(oNVList.Item(0).Value.OTCostRate)
                ' .Date drops the time part, so later equality checks in validateEffectiveDate
                ' compare whole dates.
                EffectiveDate = COMUtility.DBNull2Nothing(oNVList.Item(0).Value.RateStartDate.Date)
                mCPVars.SetProperty("CommentHistory", DbType.Object, oNVList.Item(0).Value.CommentHistory.ToString)
                If COMUtility.DBNull2Nothing(oNVList.Item(0).Value.ResourceId) IsNot Nothing Then
                    mCPVars.SetProperty("Resource", New Albezo.CommonServices.DataTypes.Identity(COMUtility.DBNull2Nothing(oNVList.Item(0).Value.ResourceId.ToString), oNVList.Item(0).Value.ResourceName.ToString, oNVList.Item(0).Value.ResourceAltName.ToString))
                End If
                Active = oNVList.Item(0).Value.Active
                RequestOnly = oNVList.Item(0).Value.RequestOnly
                If COMUtility.DBNull2Nothing(oNVList.Item(0).Value.BillingRoleId) IsNot Nothing Then
                    BillingRoleId = oNVList.Item(0).Value.BillingRoleId.ToString
                End If

                CreatedBy = New Albezo.CommonServices.DataTypes.Signature(COMUtility.ValidatedId(oNVList.Item(0).Value.CreatedBy.ToString, True), oNVList.Item(0).Value.CreatedByName, oNVList.Item(0).Value.CreatedByAltname, COMUtility.DBNull2Nothing(oNVList.Item(0).Value.CreatedOn.Date))
                UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(COMUtility.ValidatedId(oNVList.Item(0).Value.UpdatedBy.ToString, True), oNVList.Item(0).Value.UpdatedByName, oNVList.Item(0).Value.UpdatedByAltName, COMUtility.DBNull2Nothing(oNVList.Item(0).Value.CreatedOn.Date))
                ' A loaded object starts with full metadata checking, whatever a previous XML load
                ' set.
                BypassMetadataCheck = Base.UIBase.CPMetadataCheck.None

                GetById = Albezo.Base.BusinessBase.CPError.API_NO_ERROR
            Else
                GetById = Albezo.Base.BusinessBase.CPError.API_NO_DATA_FOUND
                myError.SetError(Base.BusinessBase.CPError.API_NO_DATA_FOUND, "No data found.")
            End If

        Catch ex As Exception
            myError.CopyError(ex)
        Finally
            mCPEx.CopyError(myError)
            myError.WriteLogs()
            myError = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves changes to an existing entry. It loads the stored copy into _objOriginal, fills
    ''' unassigned Active and RequestOnly from it, refuses a deactivation that leaves no other
    ''' active rate, and requires a comment under federal audit. It then rebuilds the comment
    ''' history, checks metadata, locks, updates the entity, saves and unlocks. The Finally always
    ''' clears _objOriginal.
    ''' </summary>
    Public Function Update() As Integer Implements Base.BusinessBase.IEngBillingRateHistoryBase.Update
        Dim myErrors As ApiException = mCPEx.Clone()
        Dim st As New StackFrame
        myErrors.SetSource(st)
        st = Nothing

        Dim ds As DataSet
        Dim lRet As Int32 = Albezo.Base.BusinessBase.CPError.API_UNKNOWN
        Dim EngBillingRateEntityList As Albezo.BusinessServices.Engagement.BillingRateEntityList = Nothing
        Dim sLockUser As String = String.Empty
        Dim oApiEngagement As ApiEngagement = Nothing
        Dim engBillingRateEntity As Albezo.BusinessServices.Engagement.BillingRateEntity = Nothing

        _mAction = Base.BusinessBase.CPObjectAction.Modify
        Try

            'verify id
            If Not COMUtility.IsValidId(BillingRatesEffectiveDatesId) Then
                lRet = Base.BusinessBase.CPError.API_INVALID_ID_EMPTY
                myErrors.SetError(lRet, , False)
                GoTo Exit_Function
            End If

            InitializeGlobalContext()
            validateConnection()

            _objOriginal = New ApiEngBillingRateHistory
            _objOriginal.CPConnection = mCPCon
            ' Resource always comes from the stored entry, because the Resource setter stores
            ' nothing.
            _objOriginal.GetById(BillingRatesEffectiveDatesId)
            mCPVars.SetProperty("Resource", _objOriginal.Resource)

            'If not modified, use original value any way
            If Not mCPVars("Active").ValueAssigned Then
                Active = _objOriginal.Active
            End If

            'validate active status
            If Active = False Then
                ' Only a deactivation is checked, so an entry cannot be switched off unless
                ' another active rate would remain.
                lRet = validateActiveStatus()
                If lRet <> 0 Then
                    myErrors.SetError(lRet)
                    GoTo Exit_Function
                End If
            End If

            'If not modified, use original value any way
            If Not mCPVars("RequestOnly").ValueAssigned Then
                RequestOnly = _objOriginal.RequestOnly
            End If

            Dim myApiEngBillingRateHistory As New ApiEngBillingRate
            myApiEngBillingRateHistory.CPConnection = mCPCon
            ' Engagement info gives the FedAudit flag; with no engagement row the update stops
            ' with API_UNKNOWN.
            ds = myApiEngBillingRateHistory.GetEngagementInfo(_objOriginal.Engagement.Id)

            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                If ds.Tables(0).Rows(0).Item("FedAudit") And Trim(Comments).Length = 0 Then
                    lRet = Albezo.Base.BusinessBase.CPError.API_ENGBILLRATE_RATE_COMMENT_REQUIRED
                    myErrors.SetError(lRet)
                    GoTo Exit_Function
                End If
            Else
                lRet = Albezo.Base.BusinessBase.CPError.API_UNKNOWN
                myErrors.SetError(lRet, "Failed to get Engagement Info.", False)
                GoTo Exit_Function
            End If


            ' The stored history is restored first, so the new comment is prepended to the saved
            ' text rather than to anything the caller set.
            mCPVars.SetProperty("CommentHistory", DbType.Object, _objOriginal.CommentHistory)
            If Trim(Comments).Length > 0 Then
                updateCommentHistory(False)
            End If

            If BypassMetadataCheck <> Base.UIBase.CPMetadataCheck.BypassAllCheck Then
                Dim mValidateLogs As Albezo.CommonServices.DataTypes.CPLogs = validateMetadata()
                If mValidateLogs.Count > 0 Then
                    Dim i As Int16

                    For i = 0 To mValidateLogs.Count - 1
                        myErrors.AddLog(mValidateLogs(i))
                    Next
                    lRet = Albezo.Base.BusinessBase.CPError.API_METADATA_VALIDATION_FAILED
                    myErrors.SetError(lRet, mValidateLogs.Count & " items failed.", False)
                    GoTo Exit_Function
                End If
            End If

            If _UpdatedBy Is Nothing OrElse Not COMUtility.IsValidId(_UpdatedBy.ActionPerson.Id) Then
                _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If

            oApiEngagement = New ApiEngagement
            oApiEngagement.CPConnection = mCPCon
            ' Same locking rule as Add: an empty result or the caller's own name means the lock is
            ' held.
            sLockUser = oApiEngagement.LockEngagement(_objOriginal.Engagement.Id, True)

            ' Lock engagement failed
            If Trim(sLockUser).Length > 0 AndAlso sLockUser <> mCPCon.LoginUser.Name Then
                myErrors.SetError(Base.BusinessBase.CPError.API_CANNOT_LOCK_ENGAGEMENT, "[" & sLockUser & "]", True)
            End If


            EngBillingRateEntityList = Albezo.BusinessServices.Engagement.BillingRateEntityList.GetBillingRates(New Guid(_objOriginal.Engagement.Id))

            If Not EngBillingRateEntityList Is Nothing Then

                engBillingRateEntity = EngBillingRateEntityList.FindBillingRateItem(New Guid(COMUtility.ValidatedId(BillingRateId)))

                If Not engBillingRateEntity Is Nothing Then
                    ' No id argument is passed; in Modify mode the existing history item is found
                    ' by BillingRatesEffectiveDatesId.
                    PopulateBillingRateHistory(engBillingRateEntity)

                    If RequestOnly <> _objOriginal.RequestOnly Then
                        engBillingRateEntity.RequestOnly = RequestOnly
                    End If

                    If EngBillingRateEntityList.IsSavable() Then
                        Try
                            EngBillingRateEntityList.Save()

                            lRet = Albezo.Base.BusinessBase.CPError.API_NO_ERROR
                            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.Success, "Successfully updated existing engagement billing rate.")
                            GoTo Release_Engagement              ' Run through all activities
                        Catch ex As Exception
                            myErrors.CopyError(ex)
                            GoTo Release_Engagement
                        End Try
                    End If

                    ' Cannot Save the engBillingRate
                    lRet = Albezo.Base.BusinessBase.CPError.API_UNKNOWN
                    ' Reached when the list is not savable. The key is cleared and execution falls
                    ' through to the unlock.
                    BillingRatesEffectiveDatesId = ""
                    Dim sMsg As New Text.StringBuilder
                    sMsg.AppendFormat("Update Engagement Billing Rate History failed")
                    myErrors.SetError(lRet, sMsg.ToString)
                End If
            End If

Release_Engagement:
            ' Unlock Engagement
            sLockUser = oApiEngagement.LockEngagement(_objOriginal.Engagement.Id, False)

        Catch ex As Exception
            If Not oApiEngagement Is Nothing AndAlso oApiEngagement.bRecordLocked Then
                sLockUser = oApiEngagement.LockEngagement(_objOriginal.Engagement.Id, False)
            End If
            myErrors.CopyError(ex)
        Finally

            'release objects
            mCPEx.CopyError(myErrors)
            myErrors.WriteLogs()
            myErrors = Nothing

            ' Dropping the original here means validateActiveStatus and the Modify branch of
            ' validateMetadata cannot be used again until the next Update.
            _objOriginal = Nothing


            oApiEngagement = Nothing
        End Try

Exit_Function:
        Update = lRet
    End Function

    ''' <summary>
    ''' Returns all history rows of one billing rate as a one-table DataSet, or Nothing when nothing
    ''' is found or the lookup fails. validateActiveStatus and validateEffectiveDate read its
    ''' Active, EffectiveDate and BillingRatesEffectiveDatesId columns, so those projected names
    ''' must be kept.
    ''' </summary>
    Public Function GetByBillingRateId(sBillingRateId As String) As DataSet
        Dim myError As ApiException = mCPEx.Clone()

        myError.SetSource(New StackFrame)

        Dim ds As DataSet = Nothing
        Dim oNVList As Albezo.CommonServices.Shared.NameValueLists.EngagementBillingRateHistoryNameValueList
        Dim dtAll As Object = Nothing
        Dim dpaAll As New Csla.Data.ObjectAdapter
        Dim dsAll As New DataSet

        Try
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.Verbose, sBillingRateId, "sBillingRateId:")

            If Not COMUtility.IsValidId(sBillingRateId) Then
                myError.SetError(Base.BusinessBase.CPError.API_INVALID_ID, "[sBillingRateId]", True)
            End If

            InitializeGlobalContext()
            validateConnection()

            oNVList = Albezo.CommonServices.Shared.NameValueLists.EngagementBillingRateHistoryNameValueList.GetBillingRateHistoryByBillingRateId(New Guid(sBillingRateId))

            ' As in GetByEngagementId, a Nothing list throws on Count and the Catch returns
            ' Nothing.
            If Not oNVList Is Nothing And oNVList.Count > 0 Then
                dtAll = (From item In oNVList
                         Select item.Value.CustomerId, item.Value.EngagementId, item.Value.BillingRateId, BillingRatesEffectiveDatesId = item.Value.BillingRateHistoryId, item.Value.BillingRate, item.Value.BillingCurrency, item.Value.BillingOfficeRateId, item.Value.CostRate, item.Value.CostCurrency, item.Value.OTCostRate, item.Value.DiscountPercentage, EffectiveDate = item.Value.RateStartDate, item.Value.CommentHistory, item.Value.ResourceId, item.Value.ResourceCostRate, item.Value.ResourceCostCurrency, item.Value.ResourceOTCostRate, item.Value.RoleCostRate, item.Value.RoleCostCurrency, item.Value.RoleOTCostRate, item.Value.Active, item.Value.RequestOnly, item.Value.BillingRoleId).ToList()

                dpaAll.Fill(dsAll, dtAll)
                ds = dsAll

            Else
                myError.SetError(Base.BusinessBase.CPError.API_NO_DATA_FOUND, "[GetByEngagementId]")
            End If

        Catch ex As Exception
            ds = Nothing
            myError.CopyError(ex)
        Finally
            mCPEx.CopyError(myError)
            myError.WriteLogs()
            myError = Nothing
        End Try
        Return ds
    End Function
#End Region
    ''' <summary>
    ''' After deserialization, missing signatures become empty Signature objects and Nothing strings
    ''' become empty strings, so later Trim and Length calls on these values do not meet Nothing.
    ''' </summary>
    <Runtime.Serialization.OnDeserialized()>
    Private Sub OnDeserialized(ByVal context As Runtime.Serialization.StreamingContext)
        If _CreatedBy Is Nothing Then
            _CreatedBy = New Albezo.CommonServices.DataTypes.Signature
        End If
        If _UpdatedBy Is Nothing Then
            _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature
        End If
        If BillingCurrency Is Nothing Then
            BillingCurrency = String.Empty
        End If
        If BillingOfficeRateId Is Nothing Then
            BillingOfficeRateId = String.Empty
        End If
        If BillingRateId Is Nothing Then
            BillingRateId = String.Empty
        End If
        If BillingRatesEffectiveDatesId Is Nothing Then
            BillingRatesEffectiveDatesId = String.Empty
        End If
        If BillingRoleId Is Nothing Then
            BillingRoleId = String.Empty
        End If
        If Comments Is Nothing Then
            Comments = String.Empty
        End If
        If CostCurrency Is Nothing Then
            CostCurrency = String.Empty
        End If
    End Sub
End Class
