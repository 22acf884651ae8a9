Imports System.Data.SqlClient
Imports Albezo.Base.BusinessBase.ComHelpers
Imports Albezo.CommonServices.Utility
Imports Albezo.Base.BusinessBase.ServerConstants
Imports Albezo.Base.BusinessBase
Imports Albezo.ComponentConsts


<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Runtime.InteropServices.Guid("722101C1-7822-4782-9D19-7D804EE22C2D")>
Partial Public Class ApiEngagement
    Inherits CysaLia.APIEntityBase
    Implements Base.BusinessBase.IEngagementBase

#Region "Data"

    ''' <summary>
    ''' This string must match the Guid attribute on the class, since both name the same COM class.
    ''' Change both together or neither.
    ''' </summary>
    Friend Const ClassId As String = "722101C1-7822-4782-9D19-7D804EE22C2D"
    ''' <summary>
    ''' The Entity property returns this constant unchanged, so every instance reports
    ''' CPEntity.Engagement. Because it is a Const, the value is compiled into each use and cannot
    ''' differ between instances.
    ''' </summary>
    Private Const _Entity As Albezo.CommonServices.Enumerations.CPEntity = Albezo.CommonServices.Enumerations.CPEntity.Engagement
    ''' <summary>
    ''' The read-only mVersion property returns this text as it is. It is a string, so version
    ''' checks are text comparisons, in which "15.00" and "15.0" are not equal.
    ''' </summary>
    Private Const _mVersion As String = "15.00"
    '----- Constants 
    Private Const NullId_Value As String = "00000000-0000-0000-0000-000000000000"
    ''' <summary>
    ''' This has the same digits as NullId_Value but wrapped in braces, so as strings the two never
    ''' compare equal. Compare against the constant whose format matches the text being checked.
    ''' </summary>
    Private Const NullId As String = "{00000000-0000-0000-0000-000000000000}"
    Private Const _ExternalClient As Boolean = True

    '----- Member Variables 
    Private _CreatedBy As Signature
    ''' <summary>
    ''' UpdatedBy, like CreatedBy, is kept in its own field rather than in mCPVars. Setting it never
    ''' goes through SetProperty and carries no DbType, and it stays Nothing until assigned.
    ''' </summary>
    Private _UpdatedBy As Signature
    ''' <summary>
    ''' Backs the Deleted property. The setter stores any Boolean it is given without a check, and a
    ''' new instance starts at False.
    ''' </summary>
    Private _Deleted As Boolean
    Private _Action As CPObjectAction
    ''' <summary>
    ''' Dim at class level declares a Private field, the same as the Private lines around it.
    ''' </summary>
    Dim objOriginal As ApiEngagement
    ''' <summary>
    ''' The empty parentheses mean the array is Nothing, not zero-length, until it is assigned or
    ''' ReDim'd. Reading its Length before then throws.
    ''' </summary>
    Private _arrResAllowedEdit() As Identity
    ''' <summary>
    ''' Separate from _arrResAllowedEdit. Filling one array leaves the other as it was, so the edit
    ''' list and the view list must each be set.
    ''' </summary>
    Private _arrResAllowdView() As Identity

    ''' <summary>
    ''' These are typed as Object so they can hold Nothing. A Date field cannot hold Nothing and
    ''' would read as Date.MinValue instead.
    ''' </summary>
    Private _mSplitChangeDate As Object
    Private _mAuditEnabledDate As Object
    ''' <summary>
    ''' Boolean fields start at False, so each of these flags reads as unchanged until code assigns
    ''' it.
    ''' </summary>
    Private _bBillingOfficeChanged As Boolean
    Private _bSplitChanged As Boolean
    ''' <summary>
    ''' Unlike the Object-typed dates above, this Date field cannot hold Nothing. An unset value
    ''' reads as Date.MinValue, so a check for "never captured" has to test against that value. The
    ''' same holds for _mOldContractEndDate.
    ''' </summary>
    Private _mOldContractStartDate As Date
    Private _mOldContractEndDate As Date
    ''' <summary>
    ''' Decimal defaults to 0, so an amount that was never captured looks the same as a real zero
    ''' amount.
    ''' </summary>
    Private _mOldContractAmount As Decimal
    ''' <summary>
    ''' String fields like this start as Nothing, not as an empty string. VB's = operator treats
    ''' Nothing and "" as equal, but calling .Length on Nothing throws.
    ''' </summary>
    Private _mOldContractNumber As String
    Private _mOldContractType As String
    Private _mOldMainContactId As String
    ''' <summary>
    ''' Integer starts at 0, the same type as the BillingAddress property, so that property's value
    ''' fits here without conversion.
    ''' </summary>
    Private _mOldBillingAddress As Integer
    ''' <summary>
    ''' Starts at False, which cannot be told apart from a captured value that was False.
    ''' </summary>
    Private _mOldTaxOnRecordDate As Boolean
    Private _mOldCustomerId As String
    ''' <summary>
    ''' Starts as Nothing, so any code that builds or parses XML from this string has to handle that
    ''' case.
    ''' </summary>
    Private _sxmlUDF As String
    ''' <summary>
    ''' None of the property setters shown here write the Boolean fields from _CostCenterType
    ''' through _RRExpChg, so they keep False until something assigns them.
    ''' </summary>
    Private _CostCenterType As Boolean
    ''' <summary>
    ''' _DRGLTime and _CRGLTime are strings that are Nothing until assigned.
    ''' </summary>
    Private _DRGLTime As String
    Private _CRGLTime As String
    Private _RROn As Boolean
    Private _RRChg As Boolean
    Private _RRTimeChg As Boolean
    Private _RRExpChg As Boolean
    ''' <summary>
    ''' A reference that is Nothing until assigned, so calling a member on it first throws
    ''' NullReferenceException. The same holds for _oEngagement.
    ''' </summary>
    Private _oLookup As ApiLookup
    Private _oEngagement As Albezo.BusinessServices.Engagement.EngagementEntity

    'Eng Billing Rate array list
    Private _engBillingRates As System.Collections.Generic.List(Of CysaLia.ApiEngBillingRate)
    ''' <summary>
    ''' None of these lists is created at declaration. Each is Nothing until assigned and must be
    ''' created before Add is called on it.
    ''' </summary>
    Private _engBillingRatesHistory As System.Collections.Generic.List(Of CysaLia.ApiEngBillingRateHistory)
    Private _engFixedFees As System.Collections.Generic.List(Of CysaLia.ApiEngFixedFee)
    Private _engProducts As System.Collections.Generic.List(Of CysaLia.ApiEngProduct)
    Private _engProjectedResources As System.Collections.Generic.List(Of CysaLia.ApiEngProjectedResource)
    Private _engRequestSLAs As System.Collections.Generic.List(Of CysaLia.ApiEngRequestSLA)
    Private _engFixedFeeItems As System.Collections.Generic.List(Of CysaLia.ApiEngFixedFeeItem)
    Private _engSplitBillingRules As System.Collections.Generic.List(Of CysaLia.ApiEngSplitBillingRule)
    Private _engRequestProcessingRules As System.Collections.Generic.List(Of CysaLia.ApiEngRequestProcessingRule)
    Private _EngProductSplitBillOverrides As System.Collections.Generic.List(Of CysaLia.ApiEngProductSplitBillOverride)
    Private _EngFFSplitBillOverrides As System.Collections.Generic.List(Of CysaLia.ApiEngFixedFeeSplitBillOverride)
    Private _EngFFISplitBillOverrides As System.Collections.Generic.List(Of CysaLia.ApiEngFixedFeeItemSplitBillOverride)
    ''' <summary>
    ''' A single ApiEngWorkLocation reference, Nothing until assigned. Unlike the List fields above,
    ''' it holds at most one item.
    ''' </summary>
    Private _engWorkLocation As CysaLia.ApiEngWorkLocation
    Private _engWorkCode As CysaLia.ApiEngWorkCode
    ''' <summary>
    ''' Holds one rule apart from the _engSplitBillingRules list of the same type. Assigning this
    ''' field does not add the rule to that list, and adding to the list does not set this field.
    ''' </summary>
    Private _engSplitBillingRule As CysaLia.ApiEngSplitBillingRule
    ''' <summary>
    ''' Follows the same single-item pattern as _engSplitBillingRule and is separate from the
    ''' _engRequestProcessingRules list.
    ''' </summary>
    Private _engRequestProcessingRule As CysaLia.ApiEngRequestProcessingRule
    'Variables for Exists check and update

    ''' <summary>
    ''' A LINQ query assigned here is deferred and runs again on every enumeration. Call ToList
    ''' before removing the matched elements from their tree, or the removal changes what the query
    ''' yields partway through the loop.
    ''' </summary>
    Private delBRElementList As IEnumerable(Of XElement)
    Private delBRHElementList As IEnumerable(Of XElement)
    Private delFFElementList As IEnumerable(Of XElement)
    ''' <summary>
    ''' delFFIElementList and delFixedFeeItemsElementList are two separate fields of the same type.
    ''' A query stored in one is not visible through the other.
    ''' </summary>
    Private delFFIElementList As IEnumerable(Of XElement)
    Private delRPRElementList As IEnumerable(Of XElement)
    Private delSLAElementList As IEnumerable(Of XElement)
    Private delSBRElementList As IEnumerable(Of XElement)
    Private delPRElementList As IEnumerable(Of XElement)
    Private delPElementList As IEnumerable(Of XElement)
    Private delFixedFeeItemsElementList As IEnumerable(Of XElement)
    Private delFFSplitBillElementList As IEnumerable(Of XElement)
    Private delProSplitBillElementList As IEnumerable(Of XElement)
    Private delFFISplitBillElementList As IEnumerable(Of XElement)

    ''' <summary>
    ''' Friend keeps this field off the AutoDual COM interface, which is built from public members,
    ''' while other types in the same assembly can still read and write it directly. It starts as
    ''' Nothing.
    ''' </summary>
    Friend _lockedBy As String

#End Region

#Region " Properties "
    ''' <summary>
    ''' With ClassInterfaceType.AutoDual the COM interface is built from the public members in
    ''' declaration order. Inserting, removing or reordering properties shifts that layout for
    ''' early-bound clients.
    ''' </summary>
    Public Property AllLocations As Boolean Implements Base.BusinessBase.IEngagementBase.AllLocations
        Get
            ' The value from GetProperty is converted to the Boolean return type on the way out,
            ' and if it is Nothing, VB's conversion gives False. The other getters follow the same
            ' rule for their own types: 0 for Integer and Decimal, and Date.MinValue for Date.
            Return mCPVars.GetProperty("AllLocations")
        End Get
        Set(value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' The Implements clause makes this getter answer calls made through
    ''' IEngagementBase.AllWorkCodes as well. The key it reads is the literal "AllWorkCodes".
    ''' </summary>
    Public Property AllWorkCodes As Boolean Implements Base.BusinessBase.IEngagementBase.AllWorkCodes
        Get
            Return mCPVars.GetProperty("AllWorkCodes")
        End Get
        Set(value As Boolean)
        End Set
    End Property
    Public Property CreatedBy As Signature Implements IBusinessBase.CreatedBy
        Get
            ' Returns the field directly, so the caller gets whatever was last assigned, or
            ' Nothing if CreatedBy was never set.
            Return _CreatedBy
        End Get
        Set(value As Signature)
            ' VB names are case-insensitive, so Value here is the setter's value parameter.
            _CreatedBy = Value
        End Set
    End Property
    Public Property Deleted As Boolean Implements IBusinessPropertyBase.Deleted
        Get
            ' Reads the private field, not mCPVars, so Deleted is not one of the values held in
            ' that store.
            Return _Deleted
        End Get
        Set(value As Boolean)
            _Deleted = Value
        End Set
    End Property
    Public ReadOnly Property Entity As Albezo.CommonServices.Enumerations.CPEntity Implements IBusinessBase.Entity
        Get
            ' Always the Engagement value, because _Entity is a Const.
            Return _Entity
        End Get
    End Property
    Public ReadOnly Property mVersion As String Implements IBusinessBase.mVersion
        Get
            ' There is no setter, so callers cannot change the version text through this property.
            Return _mVersion
        End Get
    End Property
    Public Property UpdatedBy As Signature Implements IBusinessBase.UpdatedBy
        Get
            ' Returns Nothing until UpdatedBy has been assigned.
            Return _UpdatedBy
        End Get
        Set(value As Signature)
            _UpdatedBy = Value
        End Set
    End Property

    'Eng Custom Props 
    Public Property AdditionalContact As Identity Implements Base.BusinessBase.IEngagementBase.AdditionalContact
        Get
            ' Returns the Identity stored under "AdditionalContact". The key must stay the same as
            ' the one the setter writes.
            Return mCPVars.GetProperty("AdditionalContact")
        End Get
        Set(value As Identity)
            ' Identity values use the SetProperty overload that takes no DbType. The scalar
            ' properties pass an explicit DbType and a trailing False instead.
            mCPVars.SetProperty("AdditionalContact", Value, "", "")
        End Set
    End Property
    Public Property AllowEditToAll As Boolean Implements Base.BusinessBase.IEngagementBase.AllowEditToAll
        Get
            Return mCPVars.GetProperty("AllowEditToAll")
        End Get
        Set(value As Boolean)
            ' Each Boolean property is written with DbType.Boolean under a store key spelled
            ' exactly like the property name. The getter reads the same key, so both strings must
            ' change together.
            mCPVars.SetProperty("AllowEditToAll", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property AllowPrjMgrBillCont As Boolean Implements Base.BusinessBase.IEngagementBase.AllowPrjMgrBillCont
        Get
            Return mCPVars.GetProperty("AllowPrjMgrBillCont")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("AllowPrjMgrBillCont", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property AllowProjectOverride As Boolean Implements Base.BusinessBase.IEngagementBase.AllowProjectOverride
        Get
            Return mCPVars.GetProperty("AllowProjectOverride")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("AllowProjectOverride", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property AlternateName As String Implements Base.BusinessBase.IEngagementBase.AlternateName
        Get
            ' AlternateName goes straight to SetProperty, so Nothing, an empty string or any other
            ' text is stored as given. It gets no check like the one ContractType applies.
            Return mCPVars.GetProperty("AlternateName")
        End Get
        Set(value As String)
            mCPVars.SetProperty("AlternateName", DbType.String, Value, "", "", False)

        End Set
    End Property
    ''' <summary>
    ''' Each ...Delegated Boolean is stored apart from the matching approver Identities. Setting
    ''' AltExpenseApprovalDelegated neither sets nor clears AltExpenseApprover or
    ''' DelegateAltExpenseApprover.
    ''' </summary>
    Public Property AltExpenseApprovalDelegated As Boolean Implements Base.BusinessBase.IEngagementBase.AltExpenseApprovalDelegated
        Get
            Return mCPVars.GetProperty("AltExpenseApprovalDelegated")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("AltExpenseApprovalDelegated", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property AltExpenseApprover As Identity Implements Base.BusinessBase.IEngagementBase.AltExpenseApprover
        Get
            Return mCPVars.GetProperty("AltExpenseApprover")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("AltExpenseApprover", Value, "", "")
        End Set
    End Property
    Public Property AltTimeApprover As Identity Implements Base.BusinessBase.IEngagementBase.AltTimeApprover
        Get
            Return mCPVars.GetProperty("AltTimeApprover")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("AltTimeApprover", Value, "", "")
        End Set
    End Property
    Public Property AltTimeApproverDelegated As Boolean Implements Base.BusinessBase.IEngagementBase.AltTimeApproverDelegated
        Get
            Return mCPVars.GetProperty("AltTimeApproverDelegated")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("AltTimeApproverDelegated", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property AssociatedEngagement As Identity Implements Base.BusinessBase.IEngagementBase.AssociatedEngagement
        Get
            Return mCPVars.GetProperty("AssociatedEngagement")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("AssociatedEngagement", Value, "", "")
        End Set
    End Property
    Public Property AssociatedWorkGroup As Identity Implements Base.BusinessBase.IEngagementBase.AssociatedWorkGroup
        Get
            Return mCPVars.GetProperty("AssociatedWorkGroup")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("AssociatedWorkGroup", Value, "", "")
        End Set
    End Property
    Public Property AuditDetail As String Implements Base.BusinessBase.IEngagementBase.AuditDetail
        Get
            Return mCPVars.GetProperty("AuditDetail")
        End Get
        Set(value As String)
            mCPVars.SetProperty("AuditDetail", DbType.String, Value, "", "", False)

        End Set
    End Property
    ''' <summary>
    ''' This reads and writes the store entry "AuditEnabledDate". The _mAuditEnabledDate field is a
    ''' separate value and is not touched here.
    ''' </summary>
    Public Property AuditEnabledDate As Date Implements Base.BusinessBase.IEngagementBase.AuditEnabledDate
        Get
            Return mCPVars.GetProperty("AuditEnabledDate")
        End Get
        Set(value As Date)
            ' The value passed is always a real Date, because a Date parameter cannot be Nothing.
            ' An unset date therefore arrives here as Date.MinValue, not as an absent value.
            mCPVars.SetProperty("AuditEnabledDate", DbType.DateTime, Value, "", "", False)
        End Set
    End Property
    Public Property AvailableToAll As Boolean Implements Base.BusinessBase.IEngagementBase.AvailableToAll
        Get
            Return mCPVars.GetProperty("AvailableToAll")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("AvailableToAll", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' Billable is independent of BillingType and the other billing properties. No setter here
    ''' changes one of them when another is set.
    ''' </summary>
    Public Property Billable As Boolean Implements Base.BusinessBase.IEngagementBase.Billable
        Get
            Return mCPVars.GetProperty("Billable")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("Billable", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' Integer is 32-bit in VB, which matches the DbType.Int32 passed to the store.
    ''' </summary>
    Public Property BillingAddress As Integer Implements Base.BusinessBase.IEngagementBase.BillingAddress
        Get
            ' The stored value is converted to Integer on return, so a value outside the Int32
            ' range overflows here instead of being truncated.
            Return mCPVars.GetProperty("BillingAddress")
        End Get
        Set(value As Integer)
            mCPVars.SetProperty("BillingAddress", DbType.Int32, Value, "", "", False)
        End Set
    End Property
    Public Property BillingCurrency As String Implements Base.BusinessBase.IEngagementBase.BillingCurrency
        Get
            Return mCPVars.GetProperty("BillingCurrency")
        End Get
        Set(value As String)
            ' BillingCurrency is stored as free text, and this setter makes no length or format
            ' check.
            mCPVars.SetProperty("BillingCurrency", DbType.String, Value, "", "", False)
        End Set
    End Property
    Public Property BillingOffice As Identity Implements Base.BusinessBase.IEngagementBase.BillingOffice
        Get
            Return mCPVars.GetProperty("BillingOffice")
        End Get
        Set(value As Identity)
            ' Setting BillingOffice stores only the new Identity. The _bBillingOfficeChanged flag
            ' is not updated here.
            mCPVars.SetProperty("BillingOffice", Value, "", "")
        End Set
    End Property
    Public Property BillingType As String Implements Base.BusinessBase.IEngagementBase.BillingType
        Get
            Return mCPVars.GetProperty("BillingType")
        End Get
        Set(value As String)
            mCPVars.SetProperty("BillingType", DbType.String, Value, "", "", False)

        End Set
    End Property
    ''' <summary>
    ''' The Decimal property type is paired with DbType.Decimal, as it is for
    ''' ExpenseBillingPercentage and ExpenseMinimum.
    ''' </summary>
    Public Property ContractAmount As Decimal Implements Base.BusinessBase.IEngagementBase.ContractAmount
        Get
            Return mCPVars.GetProperty("ContractAmount")
        End Get
        Set(value As Decimal)
            ' Decimal keeps up to 28 significant digits, so an amount such as 1234.567 reaches
            ' SetProperty with all three decimal places.
            mCPVars.SetProperty("ContractAmount", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' VB Date is System.DateTime, hence DbType.DateTime. The same pairing holds for
    ''' ContractStartDate and AuditEnabledDate.
    ''' </summary>
    Public Property ContractEndDate As Date Implements Base.BusinessBase.IEngagementBase.ContractEndDate
        Get
            Return mCPVars.GetProperty("ContractEndDate")
        End Get
        Set(value As Date)
            ' Nothing here ties ContractEndDate to ContractStartDate, so this setter accepts an
            ' end date that is earlier than the start date.
            mCPVars.SetProperty("ContractEndDate", DbType.DateTime, Value, "", "", False)
        End Set
    End Property
    Public Property ContractNumber As String Implements Base.BusinessBase.IEngagementBase.ContractNumber
        Get
            Return mCPVars.GetProperty("ContractNumber")
        End Get
        Set(value As String)
            ' Stored as given. Unlike ContractType, ContractNumber is not passed through
            ' COMUtility.IsValidId.
            mCPVars.SetProperty("ContractNumber", DbType.String, Value, "", "", False)
        End Set
    End Property
    Public Property ContractStartDate As Date Implements Base.BusinessBase.IEngagementBase.ContractStartDate
        Get
            Return mCPVars.GetProperty("ContractStartDate")
        End Get
        Set(value As Date)
            mCPVars.SetProperty("ContractStartDate", DbType.DateTime, Value, "", "", False)
        End Set
    End Property
    Public Property ContractType As String Implements Base.BusinessBase.IEngagementBase.ContractType
        Get
            Return mCPVars.GetProperty("ContractType")
        End Get
        Set(value As String)

            ' Nothing and the empty string are accepted, as is any value COMUtility.IsValidId
            ' passes. The Nothing test must stay first: OrElse stops there, so neither IsValidId
            ' nor value.Length is evaluated on a null string. A non-null empty string still goes
            ' through IsValidId before its Length test lets it in.
            If value Is Nothing OrElse COMUtility.IsValidId(value, True) OrElse value.Length = 0 Then
                ' Value is the same parameter tested above, so Nothing is stored as Nothing and ""
                ' as an empty string; neither is turned into the other.
                mCPVars.SetProperty("ContractType", DbType.String, Value, "", "", False)
            Else
                ' A rejected value is not stored, so the earlier ContractType stays. Error -16 is
                ' raised through mCPEx with the rejected text appended, e.g. " [ContractType]->
                ' abc".
                mCPEx.SetError(-16, " [ContractType]-> " & value, True, "")
            End If
        End Set
    End Property
    Public Property Customer As Identity Implements Base.BusinessBase.IEngagementBase.Customer
        Get
            Return mCPVars.GetProperty("Customer")
        End Get
        Set(value As Identity)
            ' Stored without reference to _mOldCustomerId, and that field is not updated when
            ' Customer changes here.
            mCPVars.SetProperty("Customer", Value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' With no Implements clause, DefaultBillingRole can be reached on the class itself and its COM
    ''' interface but not through IEngagementBase. EnableAutoUpdateCost, EnableAutoUpdateRate and
    ''' ExpenseMinimum are the same.
    ''' </summary>
    Public Property DefaultBillingRole As Identity
        Get
            Return mCPVars.GetProperty("DefaultBillingRole")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("DefaultBillingRole", Value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' Each of the four Delegate...Approver properties uses its own key, so setting one leaves the
    ''' other three unchanged.
    ''' </summary>
    Public Property DelegateAltExpenseApprover As Identity Implements Base.BusinessBase.IEngagementBase.DelegateAltExpenseApprover
        Get
            Return mCPVars.GetProperty("DelegateAltExpenseApprover")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("DelegateAltExpenseApprover", Value, "", "")
        End Set
    End Property
    Public Property DelegateAltTimeApprover As Identity Implements Base.BusinessBase.IEngagementBase.DelegateAltTimeApprover
        Get
            Return mCPVars.GetProperty("DelegateAltTimeApprover")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("DelegateAltTimeApprover", Value, "", "")
        End Set
    End Property
    Public Property DelegateExpenseApprover As Identity Implements Base.BusinessBase.IEngagementBase.DelegateExpenseApprover
        Get
            Return mCPVars.GetProperty("DelegateExpenseApprover")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("DelegateExpenseApprover", Value, "", "")
        End Set
    End Property
    Public Property DelegateTimeApprover As Identity Implements Base.BusinessBase.IEngagementBase.DelegateTimeApprover
        Get
            Return mCPVars.GetProperty("DelegateTimeApprover")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("DelegateTimeApprover", Value, "", "")
        End Set
    End Property
    Public Property Description As String Implements Base.BusinessBase.IEngagementBase.Description
        Get
            Return mCPVars.GetProperty("Description")
        End Get
        Set(value As String)
            ' Description is passed to SetProperty with DbType.String and no check, so no length
            ' limit is enforced in this setter.
            mCPVars.SetProperty("Description", DbType.String, Value, "", "", False)
        End Set
    End Property
    Public Property EnableAutoUpdateCost As Boolean
        Get
            Return mCPVars.GetProperty("EnableAutoUpdateCost")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("EnableAutoUpdateCost", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property EnableAutoUpdateRate As Boolean
        Get
            Return mCPVars.GetProperty("EnableAutoUpdateRate")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("EnableAutoUpdateRate", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property EnableBatchInvoice As Boolean Implements Base.BusinessBase.IEngagementBase.EnableBatchInvoice
        Get
            Return mCPVars.GetProperty("EnableBatchInvoice")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("EnableBatchInvoice", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property EnableProjectTimeApproval As Boolean Implements Base.BusinessBase.IEngagementBase.EnableProjectTimeApproval
        Get
            Return mCPVars.GetProperty("EnableProjectTimeApproval")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("EnableProjectTimeApproval", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' EngagementId is stored as a String with no format test here, even though ContractType's
    ''' setter runs COMUtility.IsValidId on its value.
    ''' </summary>
    Public Property EngagementId As String Implements Base.BusinessBase.IEngagementBase.EngagementId
        Get
            Return mCPVars.GetProperty("EngagementId")
        End Get
        Set(value As String)
            mCPVars.SetProperty("EngagementId", DbType.String, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' EngagementManager uses the Identity overload, so no DbType is given for it.
    ''' </summary>
    Public Property EngagementManager As Identity Implements Base.BusinessBase.IEngagementBase.EngagementManager
        Get
            Return mCPVars.GetProperty("EngagementManager")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("EngagementManager", Value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' This setter accepts any text for EngagementStatus, including Nothing, and checks it against
    ''' no list of allowed values.
    ''' </summary>
    Public Property EngagementStatus As String Implements Base.BusinessBase.IEngagementBase.EngagementStatus
        Get
            Return mCPVars.GetProperty("EngagementStatus")
        End Get
        Set(value As String)
            mCPVars.SetProperty("EngagementStatus", DbType.String, Value, "", "", False)

        End Set
    End Property
    Public Property ExpenseApprovalDelegated As Boolean Implements Base.BusinessBase.IEngagementBase.ExpenseApprovalDelegated
        Get
            Return mCPVars.GetProperty("ExpenseApprovalDelegated")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("ExpenseApprovalDelegated", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property ExpenseApprover As Identity Implements Base.BusinessBase.IEngagementBase.ExpenseApprover
        Get
            Return mCPVars.GetProperty("ExpenseApprover")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("ExpenseApprover", Value, "", "")
        End Set
    End Property
    Public Property ExpenseBillingPercentage As Decimal Implements Base.BusinessBase.IEngagementBase.ExpenseBillingPercentage
        Get
            Return mCPVars.GetProperty("ExpenseBillingPercentage")
        End Get
        Set(value As Decimal)
            ' No range check is made here, so a value such as 150 or -5 reaches SetProperty
            ' unchanged.
            mCPVars.SetProperty("ExpenseBillingPercentage", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    Public Property ExpenseBillingType As String Implements Base.BusinessBase.IEngagementBase.ExpenseBillingType
        Get
            Return mCPVars.GetProperty("ExpenseBillingType")
        End Get
        Set(value As String)
            mCPVars.SetProperty("ExpenseBillingType", DbType.String, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' To this setter ExpenseGLA is free text, stored without any format check.
    ''' </summary>
    Public Property ExpenseGLA As String Implements Base.BusinessBase.IEngagementBase.ExpenseGLA
        Get
            Return mCPVars.GetProperty("ExpenseGLA")
        End Get
        Set(value As String)
            mCPVars.SetProperty("ExpenseGLA", DbType.String, Value, "", "", False)
        End Set
    End Property
    Public Property ExpenseMinimum As Decimal
        Get
            Return mCPVars.GetProperty("ExpenseMinimum")
        End Get
        Set(value As Decimal)
            ' Stored with DbType.Decimal and not compared with ExpenseBillingPercentage or any
            ' other field.
            mCPVars.SetProperty("ExpenseMinimum", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    Public Property FederalAudit As Boolean Implements Base.BusinessBase.IEngagementBase.FederalAudit
        Get
            Return mCPVars.GetProperty("FederalAudit")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("FederalAudit", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property ForceFixedFeeSelection As Boolean Implements Base.BusinessBase.IEngagementBase.ForceFixedFeeSelection
        Get
            Return mCPVars.GetProperty("ForceFixedFeeSelection")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("ForceFixedFeeSelection", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property InternalContact As Identity Implements Base.BusinessBase.IEngagementBase.InternalContact
        Get
            Return mCPVars.GetProperty("InternalContact")
        End Get
        Set(value As Identity)
            ' Lower-case value is the same parameter the other setters spell Value.
            mCPVars.SetProperty("InternalContact", value, "", "")
        End Set
    End Property
    Public Property InvoiceComments As String Implements Base.BusinessBase.IEngagementBase.InvoiceComments
        Get
            Return mCPVars.GetProperty("InvoiceComments")
        End Get
        Set(value As String)
            ' InvoiceComments accepts text of any length here, including Nothing.
            mCPVars.SetProperty("InvoiceComments", DbType.String, Value, "", "", False)
        End Set
    End Property
    Public Property InvoiceFormat As Identity Implements Base.BusinessBase.IEngagementBase.InvoiceFormat
        Get
            Return mCPVars.GetProperty("InvoiceFormat")
        End Get
        Set(value As Identity)
            ' Like the other Identity properties, InvoiceFormat is stored through the
            ' four-argument SetProperty overload.
            mCPVars.SetProperty("InvoiceFormat", Value, "", "")
        End Set
    End Property
    Public Property InvoiceMaximum As Boolean Implements Base.BusinessBase.IEngagementBase.InvoiceMaximum
        Get
            ' Although its name reads like an amount, this property is a Boolean flag and converts
            ' to False when the stored value is Nothing.
            Return mCPVars.GetProperty("InvoiceMaximum")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("InvoiceMaximum", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property LineOfBusiness As Identity Implements Base.BusinessBase.IEngagementBase.LineOfBusiness
        Get
            Return mCPVars.GetProperty("LineOfBusiness")
        End Get
        Set(value As Identity)
            ' LineOfBusiness is the last property here. A new public property added after it
            ' extends the AutoDual layout at the end instead of shifting the members above.
            mCPVars.SetProperty("LineOfBusiness", Value, "", "")
        End Set
    End Property

#End Region

End Class
