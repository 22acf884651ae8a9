' Declares the engagement entity's extra settings and child collections and resets them to a known
' starting state. Scalar settings such as amount limits, warn and reject flags, invoice email
' defaults and account identities have no backing fields: each property reads and writes a named
' entry in the shared mCPVars store, and setMetadataFields registers those same names with a
' second name, a lowercase name and a DbType. Child lists and objects are held in private backing
' fields. initial runs the base initialization, replaces every list and child object with a new
' instance, registers the metadata, and then writes the AllWorkCodes and AllLocations flags and
' fresh Identity values through the store. deleteUDF removes the UDF data tied to EngagementId
' through ApiUDF, returns -1 on an exception, and merges any error into mCPEx.
Imports Albezo.Base.BusinessBase

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase

#Region "Fields"
    'Standard properties

    'Extra properties not provided in metadata

    'Lookup information

#End Region

#Region "New Fields"

    ''' <summary>
    ''' The string key "WarnFixedFeeAmount" is what links this getter, this setter and the
    ''' DbType.Boolean entry in setMetadataFields; renaming the property does not rename the key, so
    ''' all three must be kept in step by hand.
    ''' </summary>
    Public Property WarnFixedFeeAmount As Boolean Implements IEngagementBase.WarnFixedFeeAmount
        Get
            ' Returns whatever the "WarnFixedFeeAmount" entry of mCPVars currently holds, whether
            ' it was written through this setter or directly on the store.
            Return mCPVars.GetProperty("WarnFixedFeeAmount")
        End Get
        Set(value As Boolean)
            ' The explicit DbType.Boolean matches the metadata type; every scalar setter in this
            ' class passes the same two empty strings and a trailing False after the value.
            mCPVars.SetProperty("WarnFixedFeeAmount", DbType.Boolean, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Limit on the Additional Items Amount.
    ''' </summary>
    Public Property AdditionalItemsAmountLimit As Decimal? Implements IEngagementBase.AdditionalItemsAmountLimit
        Get
            ' Decimal? lets callers tell an unset limit (Nothing) from a limit of 0, which a plain
            ' Decimal could not represent.
            Return mCPVars.GetProperty("AdditionalItemsAmountLimit")
        End Get
        Set(value As Decimal?)
            ' The metadata for this key uses the second name "AddItemsAmountLimit", not the
            ' property name, so searches for the full name will not find that mapping.
            mCPVars.SetProperty("AdditionalItemsAmountLimit", DbType.Decimal, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Of the limit, reject and warn entries registered in setMetadataFields, only the fixed-fee
    ''' warn flag and this additional-items trio have typed properties in this region; the reject
    ''' flag's second name is "RejectAddItemsAmount".
    ''' </summary>
    Public Property RejectAdditionalItemsAmount As Boolean Implements IEngagementBase.RejectAdditionalItemsAmount
        Get
            ' Like the other Boolean getters, the result comes straight from the store entry for
            ' this exact key.
            Return mCPVars.GetProperty("RejectAdditionalItemsAmount")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("RejectAdditionalItemsAmount", DbType.Boolean, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Pairs with AdditionalItemsAmountLimit and RejectAdditionalItemsAmount; its metadata second
    ''' name is "WarnAddItemsAmount".
    ''' </summary>
    Public Property WarnAdditionalItemsAmount As Boolean Implements IEngagementBase.WarnAdditionalItemsAmount
        Get
            Return mCPVars.GetProperty("WarnAdditionalItemsAmount")
        End Get
        Set(value As Boolean)
            ' Written with DbType.Boolean to match the metadata registered under the same key.
            mCPVars.SetProperty("WarnAdditionalItemsAmount", DbType.Boolean, value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' Time account
    ''' </summary>
    Public Property TimeGLAId As Identity Implements IEngagementBase.TimeGLAId
        Get
            ' Identity-valued entries are read the same way as scalars; the metadata registered
            ' for "TimeGLAId" is DbType.Object with second name "InvoiceTimeGLAId".
            Return mCPVars.GetProperty("TimeGLAId")
        End Get
        Set(value As Identity)
            ' Identity setters use the shorter SetProperty overload with no DbType and no trailing
            ' flag, unlike the scalar setters above; initial writes a New Identity through here
            ' after the metadata is registered.
            mCPVars.SetProperty("TimeGLAId", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Request Time account
    ''' </summary>
    Public Property RequestTimeGLAId As Identity Implements IEngagementBase.RequestTimeGLAId
        Get
            ' Its metadata entry uses the second name "InvoiceRequestTimeGLAId".
            Return mCPVars.GetProperty("RequestTimeGLAId")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("RequestTimeGLAId", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Expense account
    ''' </summary>
    Public Property ExpenseGLAId As Identity Implements IEngagementBase.ExpenseGLAId
        Get
            ' Not the same entry as "ExpenseGLA", which setMetadataFields registers as
            ' DbType.String; this key holds an Identity registered as DbType.Object, so edits must
            ' not mix the two.
            Return mCPVars.GetProperty("ExpenseGLAId")
        End Get
        Set(value As Identity)
            ' initial assigns a New Identity through this setter, so the entry is written before
            ' any caller sets it.
            mCPVars.SetProperty("ExpenseGLAId", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Request Product account
    ''' </summary>
    Public Property RequestProductGLAId As Identity Implements IEngagementBase.RequestProductGLAId
        Get
            ' The metadata second name is shortened to "InvoiceReqProductGLAId" although the key
            ' keeps the full spelling.
            Return mCPVars.GetProperty("RequestProductGLAId")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("RequestProductGLAId", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Additional Items account
    ''' </summary>
    Public Property AdditionalItemsGLAId As Identity Implements IEngagementBase.AdditionalItemsGLAId
        Get
            ' The metadata second name is "InvoiceAddItemsGLAId"; the key here and in
            ' setMetadataFields must match exactly.
            Return mCPVars.GetProperty("AdditionalItemsGLAId")
        End Get
        Set(value As Identity)
            mCPVars.SetProperty("AdditionalItemsGLAId", value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' Default Invoice Email To
    ''' </summary>
    Public Property InvoiceEmailTo As String Implements IEngagementBase.InvoiceEmailTo
        Get
            ' The value is kept exactly as given; nothing in this accessor trims, validates or
            ' splits it into separate addresses.
            Return mCPVars.GetProperty("InvoiceEmailTo")
        End Get
        Set(value As String)
            ' The invoice email entries are registered with second names identical to their keys,
            ' unlike most of the account entries.
            mCPVars.SetProperty("InvoiceEmailTo", DbType.String, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Default Invoice Email Cc
    ''' </summary>
    Public Property InvoiceEmailCc As String Implements IEngagementBase.InvoiceEmailCc
        Get
            Return mCPVars.GetProperty("InvoiceEmailCc")
        End Get
        Set(value As String)
            ' Stored as DbType.String, the same type registered for this key in setMetadataFields.
            mCPVars.SetProperty("InvoiceEmailCc", DbType.String, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Default Invoice Email Subject
    ''' </summary>
    Public Property InvoiceEmailSubject As String Implements IEngagementBase.InvoiceEmailSubject
        Get
            Return mCPVars.GetProperty("InvoiceEmailSubject")
        End Get
        Set(value As String)
            ' Written with the same argument pattern as the other string settings so each is
            ' persisted with its registered type.
            mCPVars.SetProperty("InvoiceEmailSubject", DbType.String, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Default Invoice Email Comment
    ''' </summary>
    Public Property InvoiceEmailComment As String Implements IEngagementBase.InvoiceEmailComment
        Get
            Return mCPVars.GetProperty("InvoiceEmailComment")
        End Get
        Set(value As String)
            ' The last of the four invoice email entries; each one has its own store key and
            ' metadata line.
            mCPVars.SetProperty("InvoiceEmailComment", DbType.String, value, "", "", False)
        End Set
    End Property
#End Region

#Region "New Property Fields"
    ''' <summary>
    ''' List properties are backed by private fields, not mCPVars, so they have no metadata entry
    ''' and are not written through SetProperty.
    ''' </summary>
    Public Property EngProjectedResources As List(Of ApiEngProjectedResource)
        Get
            Return _engProjectedResources
        End Get
        Set(value As List(Of ApiEngProjectedResource))
            ' The setter stores the reference as given: the caller and the entity share the same
            ' list, and assigning Nothing replaces the empty list created by initial.
            _engProjectedResources = value
        End Set
    End Property

    ''' <summary>
    ''' initial assigns a new empty list here, so callers can Add items immediately after
    ''' initialization.
    ''' </summary>
    Public Property EngRequestSLAs As List(Of ApiEngRequestSLA)
        Get
            Return _engRequestSLAs
        End Get
        Set(value As List(Of ApiEngRequestSLA))
            _engRequestSLAs = value
        End Set
    End Property

    ''' <summary>
    ''' A single child object rather than a list; initial gives it a new ApiEngWorkLocation
    ''' instance.
    ''' </summary>
    Public Property EngWorkLocation As ApiEngWorkLocation
        Get
            Return _engWorkLocation
        End Get
        Set(value As ApiEngWorkLocation)
            _engWorkLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Work Code Object
    ''' </summary>
    Public Property EngWorkCode As ApiEngWorkCode
        Get
            Return _engWorkCode
        End Get
        Set(value As ApiEngWorkCode)
            ' Replacing the object discards the instance created by initial; nothing here copies
            ' values across.
            _engWorkCode = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by its own field; the three override lists further down are kept separately from
    ''' these rules.
    ''' </summary>
    Public Property EngSplitBillingRules As List(Of ApiEngSplitBillingRule)
        Get
            Return _engSplitBillingRules
        End Get
        Set(value As List(Of ApiEngSplitBillingRule))
            _engSplitBillingRules = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes only the backing field, with no change tracking or validation.
    ''' </summary>
    Public Property EngRequestProcessingRules As List(Of ApiEngRequestProcessingRule)
        Get
            Return _engRequestProcessingRules
        End Get
        Set(value As List(Of ApiEngRequestProcessingRule))
            _engRequestProcessingRules = value
        End Set
    End Property
    ' Revenue Recognition
    Public Property EngRevRec As ApiEngRevRec
        Get
            ' initial creates a new ApiEngRevRec instance, so this is set after initialization
            ' unless a caller assigns Nothing.
            Return _engRevRec
        End Get
        Set(value As ApiEngRevRec)
            _engRevRec = value
        End Set
    End Property

    ''' <summary>
    ''' Current rates live here; EngBillingRatesHistory holds its own separate list of
    ''' ApiEngBillingRateHistory items.
    ''' </summary>
    Public Property EngBillingRates As List(Of ApiEngBillingRate)
        Get
            Return _engBillingRates
        End Get
        Set(value As List(Of ApiEngBillingRate))
            _engBillingRates = value
        End Set
    End Property

    Public Property EngProducts As List(Of ApiEngProduct)
        Get
            Return _engProducts
        End Get
        Set(value As List(Of ApiEngProduct))
            _engProducts = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed fees and fixed fee items are held in two independent lists; nothing here links an item
    ''' to its fee.
    ''' </summary>
    Public Property EngFixedFees As List(Of ApiEngFixedFee)
        Get
            Return _engFixedFees
        End Get
        Set(value As List(Of ApiEngFixedFee))
            _engFixedFees = value
        End Set
    End Property

    Public Property EngFixedFeeItems As List(Of ApiEngFixedFeeItem)
        Get
            Return _engFixedFeeItems
        End Get
        Set(value As List(Of ApiEngFixedFeeItem))
            _engFixedFeeItems = value
        End Set
    End Property

    Public Property EngBillingRatesHistory As List(Of ApiEngBillingRateHistory)
        Get
            Return _engBillingRatesHistory
        End Get
        Set(value As List(Of ApiEngBillingRateHistory))
            _engBillingRatesHistory = value
        End Set
    End Property

    ''' <summary>
    ''' Each of the three override lists has its own element type and field, so product, fixed fee
    ''' and fixed fee item overrides are never mixed in one collection.
    ''' </summary>
    Public Property EngProductSplitBillOverrides As List(Of ApiEngProductSplitBillOverride)
        Get
            Return _EngProductSplitBillOverrides
        End Get
        Set(value As List(Of ApiEngProductSplitBillOverride))
            _EngProductSplitBillOverrides = value
        End Set
    End Property

    ''' <summary>
    ''' Holds ApiEngFixedFeeSplitBillOverride items; the FF prefix is used only in the property
    ''' name.
    ''' </summary>
    Public Property EngFFSplitBillOverrides As List(Of ApiEngFixedFeeSplitBillOverride)
        Get
            Return _EngFFSplitBillOverrides
        End Get
        Set(value As List(Of ApiEngFixedFeeSplitBillOverride))
            _EngFFSplitBillOverrides = value
        End Set
    End Property

    ''' <summary>
    ''' Holds ApiEngFixedFeeItemSplitBillOverride items in the same way as the two override lists
    ''' above.
    ''' </summary>
    Public Property EngFFISplitBillOverrides As List(Of ApiEngFixedFeeItemSplitBillOverride)
        Get
            Return _EngFFISplitBillOverrides
        End Get
        Set(value As List(Of ApiEngFixedFeeItemSplitBillOverride))
            _EngFFISplitBillOverrides = value
        End Set
    End Property
#End Region

#Region "Initialization"
    ''' <summary>
    ''' <para>
    ''' Initializes APIEntity
    ''' </para>
    ''' </summary>
    Protected Overrides Sub initial()
        ' Base initialization runs first, so any value the base sets for a member assigned below
        ' is overwritten by the derived default.
        MyBase.initial()
        ' A new ApiException replaces any earlier one, so errors recorded before re-initialization
        ' do not carry over; deleteUDF later clones this object for each call.
        mCPEx = New ApiException
        _sxmlUDF = String.Empty
        ' deleteUDF passes this value to ApiUDF as the EntityId.
        EngagementId = String.Empty

        'Standard metadata properties
        _CreatedBy = New Signature
        ' Both signatures get new instances so neither is left as Nothing after initialization.
        _UpdatedBy = New Signature

        'Extra properties not provided in metadata
        EngProjectedResources = New List(Of ApiEngProjectedResource)
        ' Every list starts as a new empty instance rather than Nothing, so callers can enumerate
        ' or Add without null checks.
        EngRequestSLAs = New List(Of ApiEngRequestSLA)

        EngSplitBillingRules = New List(Of ApiEngSplitBillingRule)
        EngRequestProcessingRules = New List(Of ApiEngRequestProcessingRule)
        EngBillingRates = New List(Of ApiEngBillingRate)

        EngProducts = New List(Of ApiEngProduct)
        EngFixedFees = New List(Of ApiEngFixedFee)
        EngFixedFeeItems = New List(Of ApiEngFixedFeeItem)
        EngBillingRatesHistory = New List(Of ApiEngBillingRateHistory)
        EngProductSplitBillOverrides = New List(Of ApiEngProductSplitBillOverride)
        EngFFSplitBillOverrides = New List(Of ApiEngFixedFeeSplitBillOverride)
        EngFFISplitBillOverrides = New List(Of ApiEngFixedFeeItemSplitBillOverride)

        ' Single child objects are created the same way as the lists, so their properties can be
        ' set right away.
        EngRevRec = New ApiEngRevRec
        EngWorkLocation = New ApiEngWorkLocation
        EngWorkCode = New ApiEngWorkCode

        'Lookup information
        _oLookup = New ApiLookup

        ' Metadata is registered before the SetProperty calls below and before the Identity
        ' properties are assigned, so each of those names already has its DbType and its second
        ' and lowercase names in mCPVars when first written.
        setMetadataFields()

        ' AllWorkCodes and AllLocations default to True; they have no entry in setMetadataFields
        ' and no typed property here, so they exist only as store entries written with an explicit
        ' DbType.Boolean.
        mCPVars.SetProperty("AllWorkCodes", DbType.Boolean, True, "", "", False)
        mCPVars.SetProperty("AllLocations", DbType.Boolean, True, "", "", False)
        ' Both strings start empty rather than Nothing.
        _DRGLTime = String.Empty
        _CRGLTime = String.Empty

        ' Each reference property gets a New Identity so none of them is left unset after
        ' initialization.
        AdditionalContact = New Identity
        AltExpenseApprover = New Identity
        AltTimeApprover = New Identity
        AssociatedEngagement = New Identity
        AssociatedWorkGroup = New Identity
        BillingOffice = New Identity
        BillToWorkLocation = New Identity
        BillToWorkLocationGroup = New Identity
        CostCenter = New Identity
        Customer = New Identity
        DefaultBillingRole = New Identity
        DelegateAltExpenseApprover = New Identity
        DelegateAltTimeApprover = New Identity
        DelegateExpenseApprover = New Identity
        DelegateTimeApprover = New Identity
        EngagementManager = New Identity
        ExpenseApprover = New Identity
        InternalContact = New Identity
        InvoiceFormat = New Identity
        LineOfBusiness = New Identity
        MainContact = New Identity
        Me.Opportunity = New Identity
        RemitToAddress = New Identity
        Request = New Identity
        SecondLevelApprover = New Identity
        SupportDesk = New Identity
        TimeApprover = New Identity
        WorkPerformedFor = New Identity
        ' These five assignments go through the setters above, which write each Identity into
        ' mCPVars with the overload that takes no DbType.
        TimeGLAId = New Identity
        RequestTimeGLAId = New Identity
        ExpenseGLAId = New Identity
        RequestProductGLAId = New Identity
        AdditionalItemsGLAId = New Identity

    End Sub

    ''' <summary>
    ''' Registers one metadata entry per key in mCPVars: the key used by GetProperty and
    ''' SetProperty, a second name that often differs (AdditionalContact maps to AddContact,
    ''' EngagementManager to Manager), the key in lowercase, and a DbType. Identity references use
    ''' DbType.Object, flags Boolean, amounts, percentages and limits Decimal.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            .SetMetadata("AdditionalContact", "AddContact", "additionalcontact", DbType.Object)
            .SetMetadata("AllowPrjMgrBillCont", "PMBillingContact", "allowprjmgrbillcont", DbType.Boolean)
            .SetMetadata("AllowProjectOverride", "AllowPMOver", "allowprojectoverride", DbType.Boolean)
            .SetMetadata("AlternateName", "AlternateName", "alternatename", DbType.String)
            .SetMetadata("AltExpenseApprover", "AltExpApp", "altexpenseapprover", DbType.Object)
            .SetMetadata("AltTimeApprover", "AltTimeApp", "alttimeapprover", DbType.Object)
            .SetMetadata("AssociatedEngagement", "AssociatedEng", "associatedengagement", DbType.Object)
            .SetMetadata("AssociatedWorkGroup", "AssociatedWG", "associatedworkgroup", DbType.Object)
            .SetMetadata("AuditDetail", "Updates", "auditdetail", DbType.String)
            .SetMetadata("AvailableToAll", "AvailableToAll", "availabletoall", DbType.Boolean)
            .SetMetadata("Billable", "Billable", "billable", DbType.Boolean)
            ' BillingAddress is the one Int32 entry; unlike the other address-like references it
            ' is not registered as DbType.Object.
            .SetMetadata("BillingAddress", "BillingAddress", "billingaddress", DbType.Int32)
            .SetMetadata("BillingCurrency", "Currency", "billingcurrency", DbType.String)
            .SetMetadata("BillingOffice", "BillingOffice", "billingoffice", DbType.Object)
            .SetMetadata("BillingType", "BillingType", "billingtype", DbType.String)
            .SetMetadata("BillToWorkLocation", "DefBillLoc", "billtoworklocation", DbType.Object)
            .SetMetadata("BillToWorkLocationGroup", "DefBillGrp", "billtoworklocationgroup", DbType.Object)
            .SetMetadata("ContractAmount", "ContractAmt", "contractamount", DbType.Decimal)
            .SetMetadata("ContractEndDate", "ContractEndDate", "contractenddate", DbType.DateTime)
            .SetMetadata("ContractNumber", "ContractNum", "contractnumber", DbType.String)
            .SetMetadata("ContractStartDate", "ContractStartDate", "contractstartdate", DbType.DateTime)
            .SetMetadata("ContractType", "ContractType", "contracttype", DbType.String)
            .SetMetadata("Customer", "Customer", "customer", DbType.Object)
            .SetMetadata("Description", "Description", "description", DbType.String)
            .SetMetadata("EnableBatchInvoice", "BatchInvoicing", "enablebatchinvoice", DbType.Boolean)
            .SetMetadata("EnableProjectTimeApproval", "PMTimeApp", "enableprojecttimeapproval", DbType.Boolean)
            .SetMetadata("EngagementId", "EngagementId", "engagementid", DbType.String)
            .SetMetadata("EngagementManager", "Manager", "engagementmanager", DbType.Object)
            .SetMetadata("EngagementStatus", "Status", "engagementstatus", DbType.String)
            .SetMetadata("ExpenseApprover", "ExpApp", "expenseapprover", DbType.Object)
            .SetMetadata("ExpenseBillingPercentage", "ExpBillingPer", "expensebillingpercentage", DbType.Decimal)
            .SetMetadata("ExpenseBillingType", "ExpBilling", "expensebillingtype", DbType.String)
            ' This String entry is unrelated to the ExpenseGLAId Object entry registered near the
            ' end; the two keys differ only by the Id suffix.
            .SetMetadata("ExpenseGLA", "ExpGLA", "expensegla", DbType.String)
            .SetMetadata("FederalAudit", "FedAudit", "federalaudit", DbType.Boolean)
            .SetMetadata("ForceFixedFeeSelection", "ForceFixedFeeSelection", "forcefixedfeeselection", DbType.Boolean)
            .SetMetadata("InternalContact", "IntContact", "internalcontact", DbType.Object)
            .SetMetadata("InvoiceComments", "DefInvoiceComments", "invoicecomments", DbType.String)
            .SetMetadata("InvoiceFormat", "InvoiceFormat", "invoiceformat", DbType.Object)
            ' The names cross over: InvoiceMaximum is the Boolean with second name
            ' EnforceInvoiceMax, while MaximumAmount is the Decimal with second name InvoiceMax,
            ' so a change to one must not be applied to the other by name alone.
            .SetMetadata("InvoiceMaximum", "EnforceInvoiceMax", "invoicemaximum", DbType.Boolean)
            .SetMetadata("LineOfBusiness", "LineOfBusiness", "lineofbusiness", DbType.Object)
            .SetMetadata("MainContact", "MainContact", "maincontact", DbType.Object)
            .SetMetadata("MaximumAmount", "InvoiceMax", "maximumamount", DbType.Decimal)
            .SetMetadata("Name", "Name", "name", DbType.String)
            .SetMetadata("Opportunity", "Opportunity", "opportunity", DbType.Object)
            .SetMetadata("OtherBillingInformation", "OtherInf", "otherbillinginformation", DbType.String)
            .SetMetadata("OverrideTaskRestriction", "TaskRestriction", "overridetaskrestriction", DbType.Boolean)
            .SetMetadata("PaymentTerms", "PaymentTerms", "paymentterms", DbType.String)
            .SetMetadata("PreventTaxChanges", "PreventTaxChanges", "preventtaxchanges", DbType.Boolean)
            .SetMetadata("RemitToAddress", "RemitToAddress", "remittoaddress", DbType.Object)
            .SetMetadata("RequestTimeCapital", "ReqTCapital", "requesttimecapital", DbType.Boolean)
            .SetMetadata("SecondLevelApprover", "SecondLevelApp", "secondlevelapprover", DbType.Object)
            .SetMetadata("SplitBilling", "SplitBilling", "splitbilling", DbType.Boolean)
            .SetMetadata("TaxOnRecordDate", "TaxOnRecordDate", "taxonrecorddate", DbType.Boolean)
            .SetMetadata("Template", "Template", "template", DbType.Boolean)
            .SetMetadata("TimeApprover", "TimeApp", "timeapprover", DbType.Object)
            .SetMetadata("UseTwoLevelApproval", "TwoLevelApp", "usetwolevelapproval", DbType.Boolean)
            .SetMetadata("UseTwoLevelOnContractOverage", "TwoLevelOnOverage", "usetwoleveloncontractoverage", DbType.Boolean)
            .SetMetadata("UseTwoLevelOnWOffs", "TwoLevelWriteOff", "usetwolevelonwoffs", DbType.Boolean)
            .SetMetadata("WorkPerformedFor", "WorkPerformedFor", "workperformedfor", DbType.Object)
            .SetMetadata("UseBODailyConversion", "UseBODailyConversion", "usebodailyconversion", DbType.Boolean)
            .SetMetadata("AllowEditToAll", "AllowEditToAll", "allowedittoall", DbType.Boolean)
            .SetMetadata("AuditEnabledDate", "AuditEnabledDate", "auditenableddate", DbType.DateTime)
            .SetMetadata("CostCenter", "CostCenter", "costcenter", DbType.Object)
            .SetMetadata("DelegateAltExpenseApprover", "DelegateAltExpenseApprover", "delegatealtexpenseapprover", DbType.Object)
            .SetMetadata("DelegateAltTimeApprover", "DelegateAltTimeApprover", "delegatealttimeapprover", DbType.Object)
            .SetMetadata("DelegateExpenseApprover", "DelegateExpenseApprover", "delegateexpenseapprover", DbType.Object)
            .SetMetadata("DelegateTimeApprover", "DelegateTimeApprover", "delegatetimeapprover", DbType.Object)
            .SetMetadata("EnableAutoUpdateCost", "EnableAutoUpdateCost", "enableautoupdatecost", DbType.Boolean)
            .SetMetadata("EnableAutoUpdateRate", "EnableAutoUpdateRate", "enableautoupdaterate", DbType.Boolean)
            .SetMetadata("ExpenseMinimum", "ExpenseMinimum", "expenseminimum", DbType.Decimal)
            .SetMetadata("Overtime", "Overtime", "overtime", DbType.Boolean)
            .SetMetadata("OvertimePercentage", "OvertimePercentage", "overtimepercentage", DbType.Decimal)
            .SetMetadata("RemoveAllFixedFee", "RemoveAllFixedFee", "removeallfixedfee", DbType.Boolean)
            .SetMetadata("RemoveAllProduct", "RemoveAllProduct", "removeallproduct", DbType.Boolean)
            .SetMetadata("SplitChangeDate", "SplitChangeDate", "splitchangedate", DbType.DateTime)
            .SetMetadata("SupportDesk", "SupportDesk", "supportdesk", DbType.Object)
            .SetMetadata("SupportDeskOverride", "SupportDeskOverride", "supportdeskoverride", DbType.Boolean)
            .SetMetadata("TimeApprovalDelegated", "TimeApprovalDelegated", "timeapprovaldelegated", DbType.Boolean)
            .SetMetadata("UserDefinedEngagementId", "UserDefinedEngagementId", "userdefinedengagementid", DbType.String)
            .SetMetadata("TaxOnSum", "TaxOnSum", "taxonsum", DbType.Boolean)
            .SetMetadata("GroupByProjectResourceAndRate", "GroupByProjectResource", "groupbyprojectresourceandrate", DbType.Boolean)
            ' From here each category registers three entries in a fixed pattern: a Decimal limit,
            ' then a Boolean reject flag, then a Boolean warn flag, each with a second name equal
            ' to its key.
            .SetMetadata("AllItemsAmountLimit", "AllItemsAmountLimit", "allitemsamountlimit", DbType.Decimal)
            .SetMetadata("RejectAllItemsAmount", "RejectAllItemsAmount", "rejectallitemsamount", DbType.Boolean)
            .SetMetadata("WarnAllItemsAmount", "WarnAllItemsAmount", "warnallitemsamount", DbType.Boolean)
            .SetMetadata("TimeAmountLimit", "TimeAmountLimit", "timeamountlimit", DbType.Decimal)
            .SetMetadata("RejectTimeAmount", "RejectTimeAmount", "rejecttimeamount", DbType.Boolean)
            .SetMetadata("WarnTimeAmount", "WarnTimeAmount", "warntimeamount", DbType.Boolean)
            .SetMetadata("TimeEffortLimit", "TimeEffortLimit", "timeeffortlimit", DbType.Decimal)
            .SetMetadata("RejectTimeEffort", "RejectTimeEffort", "rejecttimeeffort", DbType.Boolean)
            .SetMetadata("WarnTimeEffort", "WarnTimeEffort", "warntimeeffort", DbType.Boolean)
            .SetMetadata("RequestTimeAmountLimit", "RequestTimeAmountLimit", "requesttimeamountlimit", DbType.Decimal)
            .SetMetadata("RejectRequestTimeAmount", "RejectRequestTimeAmount", "rejectrequesttimeamount", DbType.Boolean)
            .SetMetadata("WarnRequestTimeAmount", "WarnRequestTimeAmount", "warnrequesttimeamount", DbType.Boolean)
            .SetMetadata("RequestTimeEffortLimit", "RequestTimeEffortLimit", "requesttimeeffortlimit", DbType.Decimal)
            .SetMetadata("RejectRequestTimeEffort", "RejectRequestTimeEffort", "rejectrequesttimeeffort", DbType.Boolean)
            .SetMetadata("WarnRequestTimeEffort", "WarnRequestTimeEffort", "warnrequesttimeeffort", DbType.Boolean)
            .SetMetadata("ProductAmountLimit", "ProductAmountLimit", "productamountlimit", DbType.Decimal)
            .SetMetadata("RejectProductAmount", "RejectProductAmount", "rejectproductamount", DbType.Boolean)
            .SetMetadata("WarnProductAmount", "WarnProductAmount", "warnproductamount", DbType.Boolean)
            .SetMetadata("ProductQuantityLimit", "ProductQuantityLimit", "productquantitylimit", DbType.Decimal)
            .SetMetadata("RejectProductQuantity", "RejectProductQuantity", "rejectproductquantity", DbType.Boolean)
            .SetMetadata("WarnProductQuantity", "WarnProductQuantity", "warnproductquantity", DbType.Boolean)
            .SetMetadata("ExpenseAmountLimit", "ExpenseAmountLimit", "expenseamountlimit", DbType.Decimal)
            .SetMetadata("RejectExpenseAmount", "RejectExpenseAmount", "rejectexpenseamount", DbType.Boolean)
            .SetMetadata("WarnExpenseAmount", "WarnExpenseAmount", "warnexpenseamount", DbType.Boolean)
            .SetMetadata("ExpenseQuantityLimit", "ExpenseQuantityLimit", "expensequantitylimit", DbType.Decimal)
            .SetMetadata("RejectExpenseQuantity", "RejectExpenseQuantity", "rejectexpensequantity", DbType.Boolean)
            .SetMetadata("WarnExpenseQuantity", "WarnExpenseQuantity", "warnexpensequantity", DbType.Boolean)
            .SetMetadata("FixedFeeAmountLimit", "FixedFeeAmountLimit", "fixedfeeamountlimit", DbType.Decimal)
            .SetMetadata("RejectFixedFeeAmount", "RejectFixedFeeAmount", "rejectfixedfeeamount", DbType.Boolean)
            .SetMetadata("WarnFixedFeeAmount", "WarnFixedFeeAmount", "warnfixedfeeamount", DbType.Boolean)
            ' This trio breaks the pattern above: its second names shorten Additional to Add,
            ' while the keys stay unshortened.
            .SetMetadata("AdditionalItemsAmountLimit", "AddItemsAmountLimit", "additionalitemsamountlimit", DbType.Decimal)
            .SetMetadata("RejectAdditionalItemsAmount", "RejectAddItemsAmount", "rejectadditionalitemsamount", DbType.Boolean)
            .SetMetadata("WarnAdditionalItemsAmount", "WarnAddItemsAmount", "warnadditionalitemsamount", DbType.Boolean)
            ' The five Identity keys get second names prefixed with Invoice, and some are
            ' shortened further; the keys must match the property accessors exactly.
            .SetMetadata("TimeGLAId", "InvoiceTimeGLAId", "timeglaid", DbType.Object)
            .SetMetadata("RequestTimeGLAId", "InvoiceRequestTimeGLAId", "requesttimeglaid", DbType.Object)
            .SetMetadata("ExpenseGLAId", "InvoiceExpenseGLAId", "expenseglaid", DbType.Object)
            .SetMetadata("RequestProductGLAId", "InvoiceReqProductGLAId", "requestproductglaid", DbType.Object)
            .SetMetadata("AdditionalItemsGLAId", "InvoiceAddItemsGLAId", "additionalitemsglaid", DbType.Object)
            ' The four invoice email keys reuse the key as their second name, unlike the account
            ' entries just above.
            .SetMetadata("InvoiceEmailTo", "InvoiceEmailTo", "invoiceemailto", DbType.String)
            .SetMetadata("InvoiceEmailCc", "InvoiceEmailCc", "invoiceemailcc", DbType.String)
            .SetMetadata("InvoiceEmailSubject", "InvoiceEmailSubject", "invoiceemailsubject", DbType.String)
            .SetMetadata("InvoiceEmailComment", "InvoiceEmailComment", "invoiceemailcomment", DbType.String)
        End With
    End Sub
#End Region

#Region "deletes"

#Region "Delete UDF"
    ''' <summary>
    ''' Deletes the UDF data for this engagement and returns what ApiUDF.Delete reports, or -1 if
    ''' anything throws. Errors gather in a clone of mCPEx and are copied back into mCPEx in the
    ''' Finally block, whether or not Delete throws.
    ''' </summary>
    Private Function deleteUDF() As Integer
        Dim cpLocalEx As ApiException = mCPEx.Clone
        ' The stack frame records this method as the source of any error copied into the local
        ' exception.
        cpLocalEx.SetSource(New System.Diagnostics.StackFrame)
        Dim iNumRecs As Integer

        Try
            Dim udf As New ApiUDF

            ' The entity, the id and the connection are all set before Delete runs, so the delete
            ' is scoped to this engagement and runs on this entity's connection.
            udf.Entity = Me.Entity
            udf.EntityId = EngagementId
            udf.CPConnection = mCPCon

            ' iNumRecs takes Delete's return value unchanged; no check here treats zero as a
            ' failure.
            iNumRecs = udf.Delete("")

        Catch ex As Exception
            ' The caught exception is copied into the local clone instead of being rethrown, so
            ' the caller sees the failure only through the return value and mCPEx.
            cpLocalEx.CopyError(ex, False)
            ' -1 marks an exception, apart from any count Delete returns.
            iNumRecs = -1
        Finally
            ' Runs on success as well as failure, so mCPEx receives the local exception's state
            ' after every call.
            mCPEx.CopyError(cpLocalEx, False)
            cpLocalEx = Nothing
        End Try

        Return iNumRecs
    End Function
#End Region

#End Region

End Class
