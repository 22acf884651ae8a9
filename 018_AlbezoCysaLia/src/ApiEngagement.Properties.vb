Option Strict On
Option Explicit On

Imports Albezo.Base.BusinessBase
Imports Albezo.Util.Xml
Imports Albezo.Core.Guid
Imports Albezo.Core.Xml
Imports Albezo.AlbezoSystem2
Imports System.EnterpriseServices

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase

#Region "Primitive Properties - LISTED ALPHBETICALLY"

    ''' <summary>
    ''' Every property in this region except ResourcesAllowedEdit, ResourcesAllowedView and sxmlUDF
    ''' reads and writes through mCPVars by key. The getter converts or casts the returned Object to
    ''' the property type.
    ''' </summary>
    Public Property MainContact() As Identity Implements IEngagementBase.MainContact
        Get
            ' DirectCast does no conversion. The value stored under this key must be an Identity
            ' or Nothing, or this getter throws InvalidCastException. The same rule holds for
            ' every Identity property in this class.
            Return DirectCast(mCPVars.GetProperty("MainContact"), Identity)
        End Get
        Set(ByVal Value As Identity)
            ' Identity setters use the four-argument SetProperty overload, which takes no DbType.
            ' The key string is the only link between getter, setter and mCPVars. Both must spell
            ' it the same way, and renaming the property leaves the key unchanged.
            mCPVars.SetProperty("MainContact", Value, "", "")
        End Set
    End Property
    Public Property MaximumAmount() As Decimal Implements IEngagementBase.MaximumAmount
        Get
            ' CDec turns a stored Nothing into 0, so this property reads an unset maximum and a
            ' zero maximum the same way. The *Limit properties below return Decimal? instead.
            Return CDec(mCPVars.GetProperty("MaximumAmount"))
        End Get
        Set(ByVal Value As Decimal)
            ' Value is a non-nullable Decimal, so this setter always passes a number and never
            ' Nothing. Once set through this property, the key cannot go back to its unset state
            ' through it.
            mCPVars.SetProperty("MaximumAmount", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' Name has no length, emptiness or format check in this class. An empty string and Nothing are
    ''' both passed to mCPVars as given.
    ''' </summary>
    Public Property Name() As String Implements IEngagementBase.Name
        Get
            ' CStr of a stored Nothing returns Nothing, not an empty string. A caller that reads
            ' Name before it is set must test for Nothing before using members such as Length.
            Return CStr(mCPVars.GetProperty("Name"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Name", DbType.String, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' Opportunity, like the other Identity properties here, is passed to mCPVars with no check on
    ''' its contents, unlike the id check in PaymentTerms.
    ''' </summary>
    Public Property Opportunity() As Identity Implements IEngagementBase.Opportunity
        Get
            Return DirectCast(mCPVars.GetProperty("Opportunity"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("Opportunity", Value, "", "")
        End Set
    End Property
    Public Property OtherBillingInformation() As String Implements IEngagementBase.OtherBillingInformation
        Get
            ' The CStr rule described for Name applies here too: an unset OtherBillingInformation
            ' reads as Nothing.
            Return CStr(mCPVars.GetProperty("OtherBillingInformation"))
        End Get
        Set(ByVal Value As String)
            ' Free text with no validation. Any string, including an empty one, is handed to
            ' mCPVars unchanged.
            mCPVars.SetProperty("OtherBillingInformation", DbType.String, Value, "", "", False)
        End Set
    End Property
    Public Property OverrideTaskRestriction() As Boolean Implements IEngagementBase.OverrideTaskRestriction
        Get
            ' CBool turns a stored Nothing into False, so every Boolean property in this class
            ' reads an unset key as False.
            Return CBool(mCPVars.GetProperty("OverrideTaskRestriction"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("OverrideTaskRestriction", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' Overtime and OvertimePercentage have no Implements clause. They can be reached through an
    ''' ApiEngagement reference but not through an IEngagementBase reference.
    ''' </summary>
    Public Property Overtime() As Boolean
        Get
            ' CBool also converts other stored types. A nonzero number reads as True, and a string
            ' that is not a Boolean literal throws InvalidCastException instead of reading as
            ' False.
            Return CBool(mCPVars.GetProperty("Overtime"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("Overtime", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' OvertimePercentage is not range-checked and is not tied to the Overtime flag. Any Decimal,
    ''' including a negative value or one above 100, is passed to mCPVars unchanged.
    ''' </summary>
    Public Property OvertimePercentage() As Decimal
        Get
            ' As with MaximumAmount, CDec reads an unset percentage as 0, the same as a stored
            ' zero.
            Return CDec(mCPVars.GetProperty("OvertimePercentage"))
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("OvertimePercentage", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' PaymentTerms is the only property in this region whose setter can refuse a value. Every
    ''' other setter here stores whatever it receives.
    ''' </summary>
    Public Property PaymentTerms() As String Implements IEngagementBase.PaymentTerms
        Get
            ' The setter below can store Nothing, and CStr then returns Nothing rather than an
            ' empty string.
            Return CStr(mCPVars.GetProperty("PaymentTerms"))
        End Get
        Set(ByVal Value As String)
            ' Nothing is tested first, so neither IsValidId nor Value.Length is ever reached with
            ' a null reference. Nothing and the empty string are both stored as given. Any other
            ' value must pass COMUtility.IsValidId(Value, True) to be stored.
            If Value Is Nothing OrElse COMUtility.IsValidId(Value, True) OrElse Value.Length = 0 Then
                ' Trace for an empty string: Value Is Nothing is False, so IsValidId("", True) is
                ' still called. If it returns False, Value.Length = 0 is True, so "" reaches this
                ' line whatever IsValidId decides.
                mCPVars.SetProperty("PaymentTerms", DbType.String, Value, "", "", False)
            Else
                ' A rejected value is not stored, and the previous PaymentTerms stays in place.
                ' The error goes to mCPEx with code -16, and the rejected text is appended after "
                ' [PaymentTerms]-> " so the failing input shows in the message.
                mCPEx.SetError(-16, " [PaymentTerms]-> " & Value, True, "")
            End If
        End Set
    End Property
    ''' <summary>
    ''' PreventTaxChanges is stored under its own key. Setting it does not change TaxOnRecordDate or
    ''' TaxOnSum, and they do not change it.
    ''' </summary>
    Public Property PreventTaxChanges() As Boolean Implements IEngagementBase.PreventTaxChanges
        Get
            Return CBool(mCPVars.GetProperty("PreventTaxChanges"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("PreventTaxChanges", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' RemitToAddress is stored apart from BillToWorkLocation and BillToWorkLocationGroup. Nothing
    ''' here checks that these point to related records.
    ''' </summary>
    Public Property RemitToAddress() As Identity Implements IEngagementBase.RemitToAddress
        Get
            Return DirectCast(mCPVars.GetProperty("RemitToAddress"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("RemitToAddress", Value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' Request accepts any Identity or Nothing. Passing Nothing stores Nothing, and the getter's
    ''' DirectCast then returns Nothing.
    ''' </summary>
    Public Property Request() As Identity Implements IEngagementBase.Request
        Get
            Return DirectCast(mCPVars.GetProperty("Request"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("Request", Value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' RequestTimeCapital is a separate key from the RequestTime limit properties further down.
    ''' Setting one does not affect the others.
    ''' </summary>
    Public Property RequestTimeCapital() As Boolean Implements IEngagementBase.RequestTimeCapital
        Get
            Return CBool(mCPVars.GetProperty("RequestTimeCapital"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RequestTimeCapital", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' This value is kept in a private field rather than in mCPVars, so it never goes through
    ''' SetProperty. The array reference itself is stored and returned. Later changes to the
    ''' elements of the caller's array therefore show up here, and the reverse is also true. It is
    ''' Nothing until set.
    ''' </summary>
    Public Property ResourcesAllowedEdit() As Identity() Implements IEngagementBase.ResourcesAllowedEdit
        Get
            ' Nothing and a zero-length array stay distinct here, because the getter returns
            ' whichever was last assigned.
            Return _arrResAllowedEdit
        End Get

        Set(ByVal Value As Identity())
            ' No copy is made and no element is checked. An array that contains Nothing entries is
            ' accepted as it is.
            _arrResAllowedEdit = Value
        End Set
    End Property
    ''' <summary>
    ''' Same handling as ResourcesAllowedEdit: field-backed, the array reference is shared with the
    ''' caller, and it is Nothing until set.
    ''' </summary>
    Public Property ResourcesAllowedView() As Identity() Implements IEngagementBase.ResourcesAllowedView
        Get
            ' This reads _arrResAllowdView, a field separate from _arrResAllowedEdit. Setting one
            ' list leaves the other unchanged.
            Return _arrResAllowdView
        End Get

        Set(ByVal Value As Identity())
            ' If the same array is assigned to both ResourcesAllowedView and ResourcesAllowedEdit,
            ' the two properties share one array object, so an element change made through one
            ' shows through the other.
            _arrResAllowdView = Value
        End Set
    End Property
    ''' <summary>
    ''' SecondLevelApprover is set independently of UseTwoLevelApproval. This setter does not
    ''' require the flag to be on, and the flag's setter does not require an approver.
    ''' </summary>
    Public Property SecondLevelApprover() As Identity Implements IEngagementBase.SecondLevelApprover
        Get
            Return DirectCast(mCPVars.GetProperty("SecondLevelApprover"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("SecondLevelApprover", Value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' SplitBilling and SplitChangeDate are separate keys. Turning split billing on does not set a
    ''' change date, which then reads as the Date default.
    ''' </summary>
    Public Property SplitBilling() As Boolean Implements IEngagementBase.SplitBilling
        Get
            Return CBool(mCPVars.GetProperty("SplitBilling"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("SplitBilling", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property SplitChangeDate() As Date Implements IEngagementBase.SplitChangeDate
        Get
            ' CDate turns a stored Nothing into the Date default value rather than failing.
            ' Callers therefore see that default for an unset split change date and cannot tell it
            ' apart from a deliberately stored default.
            Return CDate(mCPVars.GetProperty("SplitChangeDate"))
        End Get
        Set(ByVal Value As Date)
            ' Value is a non-nullable Date, so this setter always passes a date and can never
            ' clear the key back to Nothing.
            mCPVars.SetProperty("SplitChangeDate", DbType.DateTime, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' SupportDesk and SupportDeskOverride are independent. Setting the override flag does not
    ''' require a support desk, and setting a desk does not change the flag.
    ''' </summary>
    Public Property SupportDesk() As Identity Implements IEngagementBase.SupportDesk
        Get
            Return DirectCast(mCPVars.GetProperty("SupportDesk"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("SupportDesk", Value, "", "")
        End Set
    End Property
    Public Property SupportDeskOverride() As Boolean Implements IEngagementBase.SupportDeskOverride
        Get
            Return CBool(mCPVars.GetProperty("SupportDeskOverride"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("SupportDeskOverride", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' This is a field-backed string, not stored in mCPVars. It has no validation or conversion on
    ''' set, unlike PaymentTerms.
    ''' </summary>
    Public Property sxmlUDF() As String Implements IEngagementBase.sxmlUDF
        Get
            ' The getter does no conversion. It returns the exact string reference last assigned,
            ' or Nothing if it has never been set.
            Return _sxmlUDF
        End Get
        Set(ByVal Value As String)
            ' No check or parsing runs here. Any string, including an empty one or Nothing,
            ' replaces the previous value.
            _sxmlUDF = Value
        End Set
    End Property
    ''' <summary>
    ''' TaxOnRecordDate and TaxOnSum are separate Boolean keys. Nothing in these setters stops both
    ''' from being True at the same time.
    ''' </summary>
    Public Property TaxOnRecordDate() As Boolean Implements IEngagementBase.TaxOnRecordDate
        Get
            Return CBool(mCPVars.GetProperty("TaxOnRecordDate"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("TaxOnRecordDate", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' Template is only stored as a flag here. Setting it does not change any other property of the
    ''' engagement.
    ''' </summary>
    Public Property Template() As Boolean Implements IEngagementBase.Template
        Get
            Return CBool(mCPVars.GetProperty("Template"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("Template", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' TimeApprovalDelegated and TimeApprover are independent. Setting the flag to True does not
    ''' require a TimeApprover to be set.
    ''' </summary>
    Public Property TimeApprovalDelegated() As Boolean Implements IEngagementBase.TimeApprovalDelegated
        Get
            Return CBool(mCPVars.GetProperty("TimeApprovalDelegated"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("TimeApprovalDelegated", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property TimeApprover() As Identity Implements IEngagementBase.TimeApprover
        Get
            Return DirectCast(mCPVars.GetProperty("TimeApprover"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("TimeApprover", Value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' UserDefinedEngagementId is a free-text string kept apart from EngagementId. It is not run
    ''' through COMUtility.IsValidId the way PaymentTerms is.
    ''' </summary>
    Public Property UserDefinedEngagementId() As String Implements IEngagementBase.UserDefinedEngagementId
        Get
            Return CStr(mCPVars.GetProperty("UserDefinedEngagementId"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("UserDefinedEngagementId", DbType.String, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' UseTwoLevelApproval, UseTwoLevelOnContractOverage and UseTwoLevelOnWOffs are three separate
    ''' keys. Nothing here makes the last two depend on the first being True.
    ''' </summary>
    Public Property UseTwoLevelApproval() As Boolean Implements IEngagementBase.UseTwoLevelApproval
        Get
            Return CBool(mCPVars.GetProperty("UseTwoLevelApproval"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("UseTwoLevelApproval", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property UseTwoLevelOnContractOverage() As Boolean Implements IEngagementBase.UseTwoLevelOnContractOverage
        Get
            Return CBool(mCPVars.GetProperty("UseTwoLevelOnContractOverage"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("UseTwoLevelOnContractOverage", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property UseTwoLevelOnWOffs() As Boolean Implements IEngagementBase.UseTwoLevelOnWOffs
        Get
            Return CBool(mCPVars.GetProperty("UseTwoLevelOnWOffs"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("UseTwoLevelOnWOffs", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' BillToWorkLocation and BillToWorkLocationGroup are stored apart. This setter does not check
    ''' that the location belongs to the group.
    ''' </summary>
    Public Property BillToWorkLocation() As Identity Implements IEngagementBase.BillToWorkLocation
        Get
            Return DirectCast(mCPVars.GetProperty("BillToWorkLocation"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("BillToWorkLocation", Value, "", "")
        End Set
    End Property
    Public Property BillToWorkLocationGroup() As Identity Implements IEngagementBase.BillToWorkLocationGroup
        Get
            Return DirectCast(mCPVars.GetProperty("BillToWorkLocationGroup"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("BillToWorkLocationGroup", Value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' WorkPerformedFor follows the same Identity pattern: no validation on set, and DirectCast on
    ''' get.
    ''' </summary>
    Public Property WorkPerformedFor() As Identity Implements IEngagementBase.WorkPerformedFor
        Get
            Return DirectCast(mCPVars.GetProperty("WorkPerformedFor"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("WorkPerformedFor", Value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' Like Overtime, CostCenter has no Implements clause, so it is not part of the IEngagementBase
    ''' contract and is reachable only through this class.
    ''' </summary>
    Public Property CostCenter() As Identity
        Get
            Return DirectCast(mCPVars.GetProperty("CostCenter"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("CostCenter", Value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' This setter only stores the flag. No fixed fee is removed at the moment RemoveAllFixedFee is
    ''' set.
    ''' </summary>
    Public Property RemoveAllFixedFee() As Boolean Implements IEngagementBase.RemoveAllFixedFee
        Get
            Return CBool(mCPVars.GetProperty("RemoveAllFixedFee"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RemoveAllFixedFee", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Likewise, setting RemoveAllProduct stores a flag and does not touch any product list when it
    ''' is set.
    ''' </summary>
    Public Property RemoveAllProduct() As Boolean Implements IEngagementBase.RemoveAllProduct
        Get
            Return CBool(mCPVars.GetProperty("RemoveAllProduct"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RemoveAllProduct", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' UseBODailyConversion is stored as a plain flag under its own key, with no dependence on any
    ''' other property in this region.
    ''' </summary>
    Public Property UseBODailyConversion() As Boolean Implements IEngagementBase.UseBODailyConversion
        Get
            Return CBool(mCPVars.GetProperty("UseBODailyConversion"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("UseBODailyConversion", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' TaxOnSum can be True together with TaxOnRecordDate or PreventTaxChanges. These setters do
    ''' not relate the three.
    ''' </summary>
    Public Property TaxOnSum() As Boolean Implements IEngagementBase.TaxOnSum
        Get
            Return CBool(mCPVars.GetProperty("TaxOnSum"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("TaxOnSum", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' GroupByProjectResourceAndRate is a single flag. This setter does not check the project,
    ''' resource or rate data it names.
    ''' </summary>
    Public Property GroupByProjectResourceAndRate() As Boolean Implements IEngagementBase.GroupByProjectResourceAndRate
        Get
            Return CBool(mCPVars.GetProperty("GroupByProjectResourceAndRate"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("GroupByProjectResourceAndRate", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Example: after AllItemsAmountLimit = 0D, the getter returns HasValue True with value 0.
    ''' After AllItemsAmountLimit = Nothing, it returns HasValue False.
    ''' </summary>
    Public Property AllItemsAmountLimit() As Decimal? Implements IEngagementBase.AllItemsAmountLimit
        Get
            ' DirectCast to Decimal? lets a stored Nothing come back as a null limit instead of 0,
            ' so an unset limit stays distinct from a zero limit. The stored object must be
            ' Nothing or a boxed Decimal. A boxed Integer or Double would throw
            ' InvalidCastException here, because DirectCast does not convert numeric types.
            Return DirectCast(mCPVars.GetProperty("AllItemsAmountLimit"), Decimal?)
        End Get
        Set(ByVal Value As Decimal?)
            ' A Decimal? with no value boxes to Nothing when it is passed as Object. So clearing
            ' the limit stores Nothing, and the getter above returns that as a null limit. Every
            ' other *Limit property below follows the same get/set pattern.
            mCPVars.SetProperty("AllItemsAmountLimit", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' The Reject and Warn flags are separate keys. This class sets each one on its own and does
    ''' not relate them to each other or to the limit value.
    ''' </summary>
    Public Property RejectAllItemsAmount() As Boolean Implements IEngagementBase.RejectAllItemsAmount
        Get
            Return CBool(mCPVars.GetProperty("RejectAllItemsAmount"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RejectAllItemsAmount", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property WarnAllItemsAmount() As Boolean Implements IEngagementBase.WarnAllItemsAmount
        Get
            Return CBool(mCPVars.GetProperty("WarnAllItemsAmount"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("WarnAllItemsAmount", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' TimeAmountLimit follows the AllItemsAmountLimit pattern. The limit is not range-checked, so
    ''' a negative value is passed through unchanged.
    ''' </summary>
    Public Property TimeAmountLimit() As Decimal? Implements IEngagementBase.TimeAmountLimit
        Get
            Return DirectCast(mCPVars.GetProperty("TimeAmountLimit"), Decimal?)
        End Get
        Set(ByVal Value As Decimal?)
            mCPVars.SetProperty("TimeAmountLimit", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' RejectTimeAmount and WarnTimeAmount can both be True at once. Neither setter clears the
    ''' other, and neither reads TimeAmountLimit.
    ''' </summary>
    Public Property RejectTimeAmount() As Boolean Implements IEngagementBase.RejectTimeAmount
        Get
            Return CBool(mCPVars.GetProperty("RejectTimeAmount"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RejectTimeAmount", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property WarnTimeAmount() As Boolean Implements IEngagementBase.WarnTimeAmount
        Get
            Return CBool(mCPVars.GetProperty("WarnTimeAmount"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("WarnTimeAmount", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' TimeEffortLimit uses DbType.Decimal like the amount limits, so a fractional value such as
    ''' 7.5 is passed as given and is not rounded here.
    ''' </summary>
    Public Property TimeEffortLimit() As Decimal? Implements IEngagementBase.TimeEffortLimit
        Get
            Return DirectCast(mCPVars.GetProperty("TimeEffortLimit"), Decimal?)
        End Get
        Set(ByVal Value As Decimal?)
            mCPVars.SetProperty("TimeEffortLimit", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    Public Property RejectTimeEffort() As Boolean Implements IEngagementBase.RejectTimeEffort
        Get
            Return CBool(mCPVars.GetProperty("RejectTimeEffort"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RejectTimeEffort", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property WarnTimeEffort() As Boolean Implements IEngagementBase.WarnTimeEffort
        Get
            Return CBool(mCPVars.GetProperty("WarnTimeEffort"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("WarnTimeEffort", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' RequestTimeAmountLimit is a separate key from TimeAmountLimit. Setting one does not copy a
    ''' value into the other.
    ''' </summary>
    Public Property RequestTimeAmountLimit() As Decimal? Implements IEngagementBase.RequestTimeAmountLimit
        Get
            Return DirectCast(mCPVars.GetProperty("RequestTimeAmountLimit"), Decimal?)
        End Get
        Set(ByVal Value As Decimal?)
            mCPVars.SetProperty("RequestTimeAmountLimit", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    Public Property RejectRequestTimeAmount() As Boolean Implements IEngagementBase.RejectRequestTimeAmount
        Get
            Return CBool(mCPVars.GetProperty("RejectRequestTimeAmount"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RejectRequestTimeAmount", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property WarnRequestTimeAmount() As Boolean Implements IEngagementBase.WarnRequestTimeAmount
        Get
            Return CBool(mCPVars.GetProperty("WarnRequestTimeAmount"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("WarnRequestTimeAmount", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' RequestTimeEffortLimit is likewise independent of TimeEffortLimit, each with its own Reject
    ''' and Warn flags.
    ''' </summary>
    Public Property RequestTimeEffortLimit() As Decimal? Implements IEngagementBase.RequestTimeEffortLimit
        Get
            Return DirectCast(mCPVars.GetProperty("RequestTimeEffortLimit"), Decimal?)
        End Get
        Set(ByVal Value As Decimal?)
            mCPVars.SetProperty("RequestTimeEffortLimit", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    Public Property RejectRequestTimeEffort() As Boolean Implements IEngagementBase.RejectRequestTimeEffort
        Get
            Return CBool(mCPVars.GetProperty("RejectRequestTimeEffort"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RejectRequestTimeEffort", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property WarnRequestTimeEffort() As Boolean Implements IEngagementBase.WarnRequestTimeEffort
        Get
            Return CBool(mCPVars.GetProperty("WarnRequestTimeEffort"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("WarnRequestTimeEffort", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' ProductAmountLimit uses the same nullable get/set pattern. A stored Nothing reads back as no
    ''' limit rather than a zero limit.
    ''' </summary>
    Public Property ProductAmountLimit() As Decimal? Implements IEngagementBase.ProductAmountLimit
        Get
            Return DirectCast(mCPVars.GetProperty("ProductAmountLimit"), Decimal?)
        End Get
        Set(ByVal Value As Decimal?)
            mCPVars.SetProperty("ProductAmountLimit", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    Public Property RejectProductAmount() As Boolean Implements IEngagementBase.RejectProductAmount
        Get
            Return CBool(mCPVars.GetProperty("RejectProductAmount"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RejectProductAmount", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property WarnProductAmount() As Boolean Implements IEngagementBase.WarnProductAmount
        Get
            Return CBool(mCPVars.GetProperty("WarnProductAmount"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("WarnProductAmount", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' ProductQuantityLimit is stored with DbType.Decimal, so quantity limits may be fractional,
    ''' and no range check is applied here.
    ''' </summary>
    Public Property ProductQuantityLimit() As Decimal? Implements IEngagementBase.ProductQuantityLimit
        Get
            Return DirectCast(mCPVars.GetProperty("ProductQuantityLimit"), Decimal?)
        End Get
        Set(ByVal Value As Decimal?)
            mCPVars.SetProperty("ProductQuantityLimit", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    Public Property RejectProductQuantity() As Boolean Implements IEngagementBase.RejectProductQuantity
        Get
            Return CBool(mCPVars.GetProperty("RejectProductQuantity"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RejectProductQuantity", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property WarnProductQuantity() As Boolean Implements IEngagementBase.WarnProductQuantity
        Get
            Return CBool(mCPVars.GetProperty("WarnProductQuantity"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("WarnProductQuantity", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' ExpenseAmountLimit follows the same nullable pattern, with its own RejectExpenseAmount and
    ''' WarnExpenseAmount flags below.
    ''' </summary>
    Public Property ExpenseAmountLimit() As Decimal? Implements IEngagementBase.ExpenseAmountLimit
        Get
            Return DirectCast(mCPVars.GetProperty("ExpenseAmountLimit"), Decimal?)
        End Get
        Set(ByVal Value As Decimal?)
            mCPVars.SetProperty("ExpenseAmountLimit", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    Public Property RejectExpenseAmount() As Boolean Implements IEngagementBase.RejectExpenseAmount
        Get
            Return CBool(mCPVars.GetProperty("RejectExpenseAmount"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RejectExpenseAmount", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property WarnExpenseAmount() As Boolean Implements IEngagementBase.WarnExpenseAmount
        Get
            Return CBool(mCPVars.GetProperty("WarnExpenseAmount"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("WarnExpenseAmount", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' ExpenseQuantityLimit is a separate key from ExpenseAmountLimit. A quantity limit and an
    ''' amount limit can be set together or on their own.
    ''' </summary>
    Public Property ExpenseQuantityLimit() As Decimal? Implements IEngagementBase.ExpenseQuantityLimit
        Get
            Return DirectCast(mCPVars.GetProperty("ExpenseQuantityLimit"), Decimal?)
        End Get
        Set(ByVal Value As Decimal?)
            mCPVars.SetProperty("ExpenseQuantityLimit", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    Public Property RejectExpenseQuantity() As Boolean Implements IEngagementBase.RejectExpenseQuantity
        Get
            Return CBool(mCPVars.GetProperty("RejectExpenseQuantity"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RejectExpenseQuantity", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property WarnExpenseQuantity() As Boolean Implements IEngagementBase.WarnExpenseQuantity
        Get
            Return CBool(mCPVars.GetProperty("WarnExpenseQuantity"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("WarnExpenseQuantity", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' FixedFeeAmountLimit is read with DirectCast to Decimal?, so the stored object must be
    ''' Nothing or a boxed Decimal for the getter to succeed.
    ''' </summary>
    Public Property FixedFeeAmountLimit() As Decimal? Implements IEngagementBase.FixedFeeAmountLimit
        Get
            Return DirectCast(mCPVars.GetProperty("FixedFeeAmountLimit"), Decimal?)
        End Get
        Set(ByVal Value As Decimal?)
            mCPVars.SetProperty("FixedFeeAmountLimit", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' RejectFixedFeeAmount is stored on its own key. Setting it does not require
    ''' FixedFeeAmountLimit to have a value.
    ''' </summary>
    Public Property RejectFixedFeeAmount() As Boolean Implements IEngagementBase.RejectFixedFeeAmount
        Get
            Return CBool(mCPVars.GetProperty("RejectFixedFeeAmount"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RejectFixedFeeAmount", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

#End Region

End Class
