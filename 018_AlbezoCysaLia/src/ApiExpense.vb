' Represents one expense entry exposed through the API and checks it before it is stored. Most
' properties hold no value of their own: they read and write named slots in the shared mCPVars
' store. initial registers those slots in setMetadataFields and then fills in defaults. The
' setters for quantity, unit price, billable, exchange rate and tax amount also raise a flag
' recording that the caller supplied the value. ValidateMe then walks the entry in a fixed order:
' ids, mandatory lookups, currency, amounts, exchange rate, audit rules, tax, task, metadata and
' user-defined fields. It gathers errors and warnings on a clone of mCPEx, which is merged back
' and logged when it finishes.
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessBase.ArrayLib
Imports Albezo.Base.UIBase.CPLogLevel
Imports Albezo.BusinessServices
Imports Albezo.BusinessServices.CurrencyFormatHelper
Imports Albezo.BusinessServices.Expense
Imports Albezo.CommonServices.Shared

Partial Public Class ApiExpense
    Inherits APIEntityBase
    Implements Base.BusinessBase.IExpenseBase

#Region " Private Member Declarations "
    ''' <summary>
    ''' Constant entity kind returned through IBusinessBase.Entity, the same for every instance.
    ''' </summary>
    Private Const _Entity As CPEntity = CPEntity.Expense
    ''' <summary>
    ''' Version string reported through IBusinessBase.mVersion; being a constant, every instance
    ''' reports the same value.
    ''' </summary>
    Private Const _mVersion As String = "15.00"
    Private Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"

    Private Const _ExternalClient As Boolean = True

    ''' <summary>
    ''' Shared keys for the expense fields: the same string names the mCPVars slot in the property
    ''' and the entry in setMetadataFields, which keeps both in step.
    ''' </summary>
    Private Const EXPDATE As String = "ExpenseDate"
    Private Const EXPCATEGORY As String = "Category"
    Private Const EXPTYPE As String = "ExpenseType"
    Private Const EXPBILLABLE As String = "Billable"
    Private Const EXPCURRENCY As String = "ExpenseCurrency"
    Private Const EXPQUANTITY As String = "Quantity"
    Private Const EXPUNITPRICE As String = "UnitPrice"
    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _Deleted As Boolean
    Private _Action As Base.BusinessBase.CPObjectAction
    Private _oMetaData As ApiMetadata
    Private _oExpense As Expense.ExpenseEntity
    Private _ohtOrgTrace As Hashtable
    Private _ohtNewTrace As Hashtable
    Private _ohtTraceCaption As Hashtable
    ''' <summary>
    ''' User-defined field XML, kept in a plain field rather than in mCPVars, so it is not among the
    ''' slots registered in setMetadataFields.
    ''' </summary>
    Private _sxmlUDF As String
#End Region

#Region " Shared Properties "
    Public Property CreatedBy As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IBusinessBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
            _CreatedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' Declared Private, so it can be reached only through the IBusinessPropertyBase interface, not
    ''' on an ApiExpense reference.
    ''' </summary>
    Private Property Deleted As Boolean Implements Base.BusinessBase.IBusinessPropertyBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(Value As Boolean)
            _Deleted = Value
        End Set
    End Property

    Public ReadOnly Property Entity As CPEntity Implements Base.BusinessBase.IBusinessBase.Entity
        Get
            Return _Entity
        End Get
    End Property

    Public ReadOnly Property mVersion As String Implements Base.BusinessBase.IBusinessBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    Public Property UpdatedBy As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IBusinessBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
            _UpdatedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter is empty, so assigning Customer has no effect; the only value set in this code is
    ''' the empty Identity that initial writes directly into mCPVars.
    ''' </summary>
    Public Property Customer As Identity Implements Base.BusinessBase.IExpenseBase.Customer
        Get
            Return mCPVars.GetProperty("Customer")
        End Get
        Set(Value As Identity)
        End Set
    End Property

    ''' <summary>
    ''' Read-only in practice, like Customer: the setter discards its value and initial seeds the
    ''' slot directly.
    ''' </summary>
    Public Property Engagement As Identity Implements Base.BusinessBase.IExpenseBase.Engagement
        Get
            Return mCPVars.GetProperty("Engagement")
        End Get
        Set(Value As Identity)
        End Set
    End Property

    Public Property Project As Identity Implements Base.BusinessBase.IExpenseBase.Project
        Get
            Return mCPVars.GetProperty("Project")
        End Get
        Set(Value As Identity)
            mCPVars.SetProperty("Project", Value)
        End Set
    End Property

    Public Property Resource As Identity Implements Base.BusinessBase.IExpenseBase.Resource
        Get
            Return mCPVars.GetProperty("Resource")
        End Get
        Set(Value As Identity)
            mCPVars.SetProperty("Resource", Value)
        End Set
    End Property

    Public Property AssociatedTask As Identity Implements Base.BusinessBase.IExpenseBase.AssociatedTask
        Get
            Return mCPVars.GetProperty("AssociatedTask")
        End Get
        Set(Value As Identity)
            mCPVars.SetProperty("AssociatedTask", Value)
        End Set
    End Property

    ''' <summary>
    ''' Raising _bBillableInput records that the caller set Billable, even when the new value equals
    ''' the old one.
    ''' </summary>
    Public Property Billable As Boolean Implements Base.BusinessBase.IExpenseBase.Billable
        Get
            Return mCPVars.GetProperty(EXPBILLABLE)
        End Get
        Set(Value As Boolean)
            _bBillableInput = True
            mCPVars.SetProperty(EXPBILLABLE, DbType.Boolean, Value)
        End Set
    End Property

    Public Property Category As Identity Implements Base.BusinessBase.IExpenseBase.Category
        Get
            Return mCPVars.GetProperty(EXPCATEGORY)
        End Get
        Set(Value As Identity)
            mCPVars.SetProperty(EXPCATEGORY, Value)
        End Set
    End Property

    Public Property Currency As Identity Implements Base.BusinessBase.IExpenseBase.Currency
        Get
            Return mCPVars.GetProperty("Currency")
        End Get
        Set(Value As Identity)
            mCPVars.SetProperty("Currency", Value)
        End Set
    End Property

    Public Property Description As String Implements Base.BusinessBase.IExpenseBase.Description
        Get
            Return mCPVars.GetProperty("Description")
        End Get
        Set(Value As String)
            mCPVars.SetProperty("Description", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' Editable starts True from initial and the setter ignores assignments; ValidateMe rejects a
    ''' change whose original entry reports False.
    ''' </summary>
    Public Property Editable As Boolean Implements Base.BusinessBase.IExpenseBase.Editable
        Get
            Return mCPVars.GetProperty("Editable")
        End Get
        Set(Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Setting this marks the rate as caller-supplied. ValidateMe keeps it when the expense
    ''' currency differs from the resource's base currency. When they match, it replaces it with a
    ''' looked-up rate and a warning.
    ''' </summary>
    Public Property ExchangeRate As Decimal Implements Base.BusinessBase.IExpenseBase.ExchangeRate
        Get
            Return mCPVars.GetProperty("ExchangeRate")
        End Get
        Set(Value As Decimal)
            _bExchangeRateUserInput = True
            mCPVars.SetProperty("ExchangeRate", DbType.Decimal, Value)
        End Set
    End Property

    Public Property ExpenseDate As Date Implements Base.BusinessBase.IExpenseBase.ExpenseDate
        Get
            Return mCPVars.GetProperty(EXPDATE)
        End Get
        Set(Value As Date)
            mCPVars.SetProperty(EXPDATE, DbType.Date, Value)
        End Set
    End Property

    Public Property ExpenseId As String Implements Base.BusinessBase.IExpenseBase.ExpenseId
        Get
            Return mCPVars.GetProperty("ExpenseId")
        End Get
        Set(Value As String)
            mCPVars.SetProperty("ExpenseId", DbType.String, Value)
        End Set
    End Property

    Public Property ExpenseType As Identity Implements Base.BusinessBase.IExpenseBase.ExpenseType
        Get
            Return mCPVars.GetProperty(EXPTYPE)
        End Get
        Set(Value As Identity)
            mCPVars.SetProperty(EXPTYPE, Value)
        End Set
    End Property

    Public Property FixedFee As Identity Implements Base.BusinessBase.IExpenseBase.FixedFee
        Get
            Return mCPVars.GetProperty("FixedFee")
        End Get
        Set(Value As Identity)
            mCPVars.SetProperty("FixedFee", Value)
        End Set
    End Property

    ''' <summary>
    ''' Quantity is a Double; ValidateMe rejects zero and anything beyond plus or minus 9999999.99,
    ''' so negative quantities are allowed.
    ''' </summary>
    Public Property Quantity As Double Implements Base.BusinessBase.IExpenseBase.Quantity
        Get
            Return mCPVars.GetProperty(EXPQUANTITY)
        End Get
        Set(Value As Double)
            _bQuantityInput = True
            mCPVars.SetProperty(EXPQUANTITY, DbType.Double, Value)
        End Set
    End Property

    ''' <summary>
    ''' Assignments are ignored; initial seeds this slot with an Identity built from an empty
    ''' string.
    ''' </summary>
    Public Property RecoverableTax As Identity Implements Base.BusinessBase.IExpenseBase.RecoverableTax
        Get
            Return mCPVars.GetProperty("RecoverableTax")
        End Get
        Set(Value As Identity)
        End Set
    End Property

    ''' <summary>
    ''' Assignments are ignored; the getter returns whatever the mCPVars slot holds.
    ''' </summary>
    Public Property SubmittedForApproval As Boolean Implements Base.BusinessBase.IExpenseBase.SubmittedForApproval
        Get
            Return mCPVars.GetProperty("SubmittedForApproval")
        End Get
        Set(Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' TaxAmount has only an XML tag in setMetadataFields, not a full metadata entry, and it is one
    ''' of the fields compared against the original under audit.
    ''' </summary>
    Public Property TaxAmount As Double Implements Base.BusinessBase.IExpenseBase.TaxAmount
        Get
            Return mCPVars.GetProperty("TaxAmount")
        End Get
        Set(Value As Double)
            mCPVars.SetProperty("TaxAmount", DbType.Double, Value)
            _bTaxAmountInput = True
        End Set
    End Property

    ''' <summary>
    ''' ValidateMe rejects zero and anything beyond plus or minus 99999999999.9999; the flag marks a
    ''' caller-supplied price.
    ''' </summary>
    Public Property UnitPrice As Double Implements Base.BusinessBase.IExpenseBase.UnitPrice
        Get
            Return mCPVars.GetProperty(EXPUNITPRICE)
        End Get
        Set(Value As Double)
            _bUnitPriceInput = True
            mCPVars.SetProperty(EXPUNITPRICE, DbType.Double, Value)
        End Set
    End Property

    Public Property WorkCodeCategory As Identity Implements Base.BusinessBase.IExpenseBase.WorkCodeCategory
        Get
            Return mCPVars.GetProperty("WorkCodeCategory")
        End Get
        Set(Value As Identity)
            mCPVars.SetProperty("WorkCodeCategory", Value)
        End Set
    End Property

    Public Property WorkCode As Identity Implements Base.BusinessBase.IExpenseBase.WorkCode
        Get
            Return mCPVars.GetProperty("WorkCode")
        End Get
        Set(Value As Identity)
            mCPVars.SetProperty("WorkCode", Value)
        End Set
    End Property

    Public Property WorkLocationGroup As Identity Implements Base.BusinessBase.IExpenseBase.WorkLocationGroup
        Get
            Return mCPVars.GetProperty("WorkLocationGroup")
        End Get
        Set(Value As Identity)
            mCPVars.SetProperty("WorkLocationGroup", Value)
        End Set
    End Property

    Public Property WorkLocation As Identity Implements Base.BusinessBase.IExpenseBase.WorkLocation
        Get
            Return mCPVars.GetProperty("WorkLocation")
        End Get
        Set(Value As Identity)
            mCPVars.SetProperty("WorkLocation", Value)
        End Set
    End Property

    ''' <summary>
    ''' Assignments are ignored; whether audit rules apply in ValidateMe depends on _bFedAudit after
    ''' IsFedAudit is called, not on this property.
    ''' </summary>
    Public Property FedAudit As Boolean Implements Base.BusinessBase.IExpenseBase.FedAudit
        Get
            Return mCPVars.GetProperty("FedAudit")
        End Get
        Set(Value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' Under audit, a non-blank ChangeReason lets an update change audited fields; if it is blank,
    ''' ValidateMe reports an error when any of them differ from the original.
    ''' </summary>
    Public Property ChangeReason As String Implements Base.BusinessBase.IExpenseBase.ChangeReason
        Get
            Return mCPVars.GetProperty("ChangeReason")
        End Get
        Set(value As String)
            mCPVars.SetProperty("ChangeReason", DbType.String, value)
        End Set
    End Property

    Public Property ReimbursableExpense As Boolean Implements Base.BusinessBase.IExpenseBase.ReimbursableExpense
        Get
            Return mCPVars.GetProperty("ReimbursableExpense")
        End Get
        Set(Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' One backing field serves both interfaces, so a value set through either is seen through the
    ''' other.
    ''' </summary>
    Public Property sxmlUDF As String Implements Base.BusinessBase.IBusinessUDF.sxmlUDF, Base.BusinessBase.IExpenseBase.sxmlUDF
        Get
            Return _sxmlUDF
        End Get
        Set(ByVal Value As String)
            _sxmlUDF = Value
        End Set
    End Property

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Prepares a fresh expense: the base initialisation runs first, then metadata is registered,
    ''' and only then are default values written.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        ' Tags the shared exception object with this method's stack frame as its source.
        mCPEx.SetSource(New StackFrame)

        setMetadataFields()

        ' Each link field starts as a new Identity through its own setter, so later code can read
        ' .Id on it without first checking for Nothing.
        Project = New Identity
        Resource = New Identity
        AssociatedTask = New Identity
        Category = New Identity
        Currency = New Identity
        ExpenseType = New Identity
        FixedFee = New Identity
        WorkCodeCategory = New Identity
        WorkCode = New Identity
        WorkLocationGroup = New Identity
        WorkLocation = New Identity

        ' The default date is today; ValidateMe treats Date.MinValue as missing, so an untouched
        ' entry passes that check.
        ExpenseDate = Today()

        ' These slots are written directly because their property setters ignore assignments.
        mCPVars.SetProperty("Customer", New Identity(""))
        mCPVars.SetProperty("Engagement", New Identity(""))
        mCPVars.SetProperty("RecoverableTax", New Identity(""))
        ' Editable defaults to True and ReimbursableExpense to False; ValidateMe refuses a change
        ' when the original's Editable is False.
        mCPVars.SetProperty("Editable", DbType.Boolean, True)
        mCPVars.SetProperty("ReimbursableExpense", DbType.Boolean, False)

    End Sub

    ''' <summary>
    ''' Registers each field with mCPVars. The first argument is the slot key used by the matching
    ''' property, followed by two further names and the DbType. Link fields use DbType.Object
    ''' because they hold Identity values.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            .SetMetadata("AssociatedTask", "AssociatedTaskId", "associatedtask", DbType.Object)
            .SetMetadata(EXPBILLABLE, EXPBILLABLE, "billable", DbType.Boolean)
            .SetMetadata(EXPCATEGORY, EXPCATEGORY, "category", DbType.Object)
            .SetMetadata("Currency", "Currency", "currency", DbType.Object)
            .SetMetadata("Description", "Description", "description", DbType.String)
            .SetMetadata(EXPDATE, "Date", "expensedate", DbType.Date)
            .SetMetadata("ExchangeRate", "ExchangeRate", "exchangerate", DbType.Decimal)
            .SetMetadata(EXPTYPE, "Type", "expensetype", DbType.Object)
            .SetMetadata("Project", "Project", "project", DbType.Object)
            .SetMetadata(EXPQUANTITY, "Qty", "quantity", DbType.Double)
            .SetMetadata(EXPUNITPRICE, EXPUNITPRICE, "unitprice", DbType.Double)
            .SetMetadata("WorkCodeCategory", "WorkCat", "workcodecategory", DbType.Object)
            .SetMetadata("WorkCode", "WorkCode", "workcode", DbType.Object)
            .SetMetadata("WorkLocationGroup", "WorkGrp", "worklocationgroup", DbType.Object)
            .SetMetadata("WorkLocation", "WorkLoc", "worklocation", DbType.Object)
            .SetMetadata("ChangeReason", "ChangeReason", "ChangeReason", DbType.String)

            ' ExpenseId and TaxAmount get only an XML tag here and no SetMetadata entry.
            .SetXMLTag("ExpenseId", "expenseid", DbType.Guid)
            .SetXMLTag("TaxAmount", "taxamount", DbType.Double)
        End With
    End Sub

    ''' <summary>
    ''' Checks the entry against objOriginal and the current action, correcting some fields in place
    ''' and recording warnings for the corrections. objOriginal may be Nothing, in which case every
    ''' comparison with the stored entry is skipped. Returns True unless an exception is thrown;
    ''' validation failures reach the caller only through the errors merged into mCPEx.
    ''' </summary>
    Private Function ValidateMe(objOriginal As ApiExpense) As Boolean
        ' Works on a clone so this run's errors and warnings are collected separately and merged
        ' into mCPEx once, in Finally.
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New StackFrame)
        Dim iErrors As Integer = 0
        Dim oCPLogs As Albezo.CommonServices.DataTypes.CPLogs
        Dim oApiLookup As New ApiLookup
        Dim bIsProjectValid As Boolean
        ' A value whose magnitude equals its limit passes. Quantity and unit price may be
        ' negative, but the exchange rate must be above zero and strictly below its limit.
        Const MAX_QUANTITY As Double = 9999999.99
        Const MAX_UNIT_PRICE As Double = 99999999999.9999
        Const MAX_EXCHANGE_RATE As Decimal = 99999999.99999999999D

        Try
            ApiEx.SetLogs(Informational, "Initial Data Validation")

            ' Initialize ApiLookup's object's cpconnection variable widly used in many subsequent calls.
            oApiLookup.CPConnection = mCPCon

            ' Any action other than Add needs a well-formed ExpenseId; an Add may arrive without
            ' one.
            If Not COMUtility.IsValidId(ExpenseId) AndAlso mAction <> CPObjectAction.Add Then ApiEx.SetError(SharedErrorCodes.INVALID_EXPENSE_ID)

            If objOriginal IsNot Nothing AndAlso Not (objOriginal.Editable) Then ApiEx.SetError(SharedErrorCodes.EXPENSE_ENTRY_CAN_NOT_BE_EDITED)

            ' -13 is logged with the field name appended in brackets; the same pattern reports
            ' each bad lookup id below.
            If Not COMUtility.IsValidId(Resource.Id) Then
                ApiEx.SetError(-13, " [Resource.Id]")
            Else
                ' When an original exists and the action is not Edit, a changed resource is put
                ' back to the original's, with a warning rather than an error; under Edit the new
                ' resource is kept.
                If objOriginal IsNot Nothing AndAlso (Not mAction = CPObjectAction.Edit And Not COMUtility.CompareGuid(objOriginal.Resource.Id, Resource.Id)) Then
                    Resource.Id = objOriginal.Resource.Id
                    ApiEx.SetWarnings(SharedWarningCodes.IMMUTABLE_FIELD_CANNOT_BE_CHANGED)
                End If
            End If

            'Validate ApiProject.
            bIsProjectValid = True
            ' Under Edit with an original, bIsProjectValid is True only when the project id
            ' matches the original's; in every other case it stays True. ValidateProject receives
            ' this flag.
            If objOriginal IsNot Nothing AndAlso mAction = CPObjectAction.Edit Then bIsProjectValid = COMUtility.CompareGuid(objOriginal.Project.Id, Project.Id)

            If Not COMUtility.IsValidId(Project.Id) Then
                ApiEx.SetError(SharedErrorCodes.PROJECT_ID_INVALID)
            Else
                ' Same rule as for the resource: outside Edit, a changed project is put back to
                ' the original's with a warning.
                If objOriginal IsNot Nothing AndAlso (Not mAction = CPObjectAction.Edit And Not COMUtility.CompareGuid(objOriginal.Project.Id, Project.Id)) Then
                    Project.Id = objOriginal.Project.Id
                    ApiEx.SetWarnings(SharedWarningCodes.PROJECT_HAS_CHANGED)
                End If
            End If

            ' A False result from ValidateProject is reported as a forbidden project change.
            If Not ValidateProject(bIsProjectValid) Then ApiEx.SetError(SharedErrorCodes.PROJECT_CANNOT_BE_CHANGED)

            ' *** Begin Mandatory Fields Validation
            If Trim(Category.Id).Length = 0 Then
                ApiEx.SetError(SharedErrorCodes.EXPENSE_CATEGORY_INVALID)
            Else
                ' An id must be well-formed and also found by validateIdExist in the named table
                ' and column. A blank id gets its own, more specific error instead.
                If Not COMUtility.IsValidId(Category.Id) OrElse Not oApiLookup.validateIdExist(Category.Id, "ExpenseCategory", "Id", CPEntity.Project) Then ApiEx.SetError(-13, " [Category.Id]")
            End If

            If Trim(ExpenseType.Id).Length = 0 Then
                ApiEx.SetError(SharedErrorCodes.EXPENSE_TYPE_INVALID)
            Else
                If Not COMUtility.IsValidId(ExpenseType.Id) OrElse Not oApiLookup.validateIdExist(ExpenseType.Id, EXPTYPE, "ExpenseTypeId", CPEntity.Project) Then ApiEx.SetError(-13, " [ExpenseType.Id]")
            End If

            If Trim(WorkLocationGroup.Id).Length = 0 Then
                ApiEx.SetError(SharedErrorCodes.EXPENSE_WORK_LOCATION_GROUP_INVALID)
            Else
                If Not COMUtility.IsValidId(WorkLocationGroup.Id) OrElse Not oApiLookup.validateIdExist(WorkLocationGroup.Id, "WorkLocationGroups", "WorkLocationGroupId", CPEntity.Project) Then
                    ApiEx.SetError(-13, " [WorkLocationGroup.Id]")
                Else
                    ' When location override is off, a valid group that differs from
                    ' sWorkLocationGroupId is replaced by it with a warning. The slot's assigned
                    ' mark is then set to False, as after every automatic substitution in this
                    ' method.
                    If bAllowExpenseLocOverride = False AndAlso Not COMUtility.CompareGuid(WorkLocationGroup.Id, sWorkLocationGroupId) Then
                        WorkLocationGroup.Id = sWorkLocationGroupId
                        mCPVars.SetValueAssigned("WorkLocationGroup", False)
                        ApiEx.SetWarnings(SharedWarningCodes.WORK_LOCATION_GROUP_ID_AUTOASSIGNED)
                    End If
                End If
            End If

            If Trim(WorkLocation.Id).Length = 0 Then
                ' Unlike the other mandatory fields, this error carries an explicit message.
                ApiEx.SetError(SharedErrorCodes.EXPENSE_WORK_LOCATION_INVALID, "The WorkLocation is required.")
            Else
                If Not COMUtility.IsValidId(WorkLocation.Id) OrElse Not oApiLookup.validateIdExist(WorkLocation.Id, "WorkLocations", "WorkLocationId", CPEntity.Project) Then
                    ApiEx.SetError(-13, " [WorkLocation.Id]")
                Else
                    ' Same override rule as for the group, using sWorkLocationId.
                    If bAllowExpenseLocOverride = False AndAlso Not COMUtility.CompareGuid(WorkLocation.Id, sWorkLocationId) Then
                        WorkLocation.Id = sWorkLocationId
                        mCPVars.SetValueAssigned("WorkLocation", False)
                        ApiEx.SetWarnings(SharedWarningCodes.WORK_LOCATION_ID_AUTOASSIGNED)
                    End If
                End If
            End If

            ' Set for the Expense
            _sBaseCurrency = CommonServices.Shared.ResourceInformation.GetResourceInformation(New Guid(Resource.Id), Nothing).BaseCurrency

            ' Runs after _sBaseCurrency has been read from the resource's information and before
            ' the currency default below. New Guid(Resource.Id) throws a FormatException for an id
            ' not in GUID form, which sends control to the Catch.
            ValidateAndSetDefaultValue(objOriginal)

            If Trim(Currency.Id).Length = 0 Then
                ' A blank currency defaults to the resource's base currency, and it is an error
                ' only when that is blank too. Example: base EUR and no Currency.Id gives
                ' Currency.Id = EUR, so the comparison below treats the expense as same-currency.
                If Trim(_sBaseCurrency).Length > 0 Then
                    Currency.Id = _sBaseCurrency
                    mCPVars.SetValueAssigned("Currency", False)
                Else
                    ApiEx.SetError(SharedErrorCodes.EXPENSE_CURRENCY_INVALID)
                End If
            Else
                If Not oApiLookup.validateIdExist(Currency.Id, "Currency", "Code", 16) Then ApiEx.SetError(-13, " [Currency.Id]")
            End If

            ' Date.MinValue counts as missing; any other value is turned into a string by Trim and
            ' checked with IsDate.
            If ExpenseDate = Date.MinValue Then
                ApiEx.SetError(SharedErrorCodes.EXPENSE_DATE_INVALID)
            Else
                If Not IsDate(Trim(ExpenseDate)) Then
                    ApiEx.SetError(SharedErrorCodes.EXPENSE_DATE_FORMAT)
                End If
            End If

            ' Zero is rejected before the range checks. Example: 3 and -3 pass, 0 fails, and
            ' 10000000 fails because it exceeds 9999999.99.
            If Quantity = 0 Then
                ApiEx.SetError(SharedErrorCodes.EXPENSE_QUANTITY_INVALID)
            ElseIf Quantity < -MAX_QUANTITY Then
                ApiEx.SetError(SharedErrorCodes.EXPENSE_QUANTITY_INVALID)
            ElseIf Quantity > MAX_QUANTITY Then
                ApiEx.SetError(SharedErrorCodes.EXPENSE_QUANTITY_INVALID)
            End If

            ' Same pattern as quantity with a larger limit: -250.5 passes, 0 fails, 100000000000
            ' fails.
            If UnitPrice = 0 Then
                ApiEx.SetError(SharedErrorCodes.EXPENSE_UNIT_PRICE_INVALID)
            ElseIf UnitPrice < -MAX_UNIT_PRICE Then
                ApiEx.SetError(SharedErrorCodes.EXPENSE_UNIT_PRICE_INVALID)
            ElseIf UnitPrice > MAX_UNIT_PRICE Then
                ApiEx.SetError(SharedErrorCodes.EXPENSE_UNIT_PRICE_INVALID)
            End If

            'Compare Base Currency and the Expense: Currency
            If _sBaseCurrency.ToLower <> Currency.Id.ToLower Then
                ' The comparison ignores case, so usd and USD count as the same currency and no
                ' conversion is used.
                _bUseExchangeRate = True
            Else
                _bUseExchangeRate = False
            End If

            ' Nothing for a Decimal is 0D; FindExchangeRate signals failure with -1.
            Dim m_ExchangeRate As Decimal = Nothing

            ' Foreign currency: a caller-supplied rate is kept as it is; otherwise the looked-up
            ' rate is stored.
            If _bUseExchangeRate Then
                If _bExchangeRateUserInput = False Then
                    m_ExchangeRate = FindExchangeRate()
                    If m_ExchangeRate = -1 Then
                        ApiEx.SetError(SharedErrorCodes.EXPENSE_INVALID_EXCHANGERATE)
                    Else
                        ExchangeRate = m_ExchangeRate
                        mCPVars.SetValueAssigned("ExchangeRate", False)
                    End If
                End If
            Else
                ' Same currency: the looked-up rate always replaces the current one, and a
                ' caller-supplied rate is discarded with a warning.
                m_ExchangeRate = FindExchangeRate()
                If m_ExchangeRate = -1 Then
                    ApiEx.SetError(SharedErrorCodes.EXPENSE_INVALID_EXCHANGERATE)
                Else
                    ExchangeRate = m_ExchangeRate
                    mCPVars.SetValueAssigned("ExchangeRate", False)
                End If

                If _bExchangeRateUserInput = True Then
                    ApiEx.SetWarnings(SharedWarningCodes.EXPENSE_EXCHANGERATE_IS_RESET_TO_DEFAULT_1)
                End If

            End If

            ' Checks whichever rate survived above, including a caller-supplied one. Zero, a
            ' negative rate, or any value at or above MAX_EXCHANGE_RATE is an error.
            If ExchangeRate <= 0 Then
                ApiEx.SetError(SharedErrorCodes.EXPENSE_EXCHANGE_RATE_OUT_OF_RANGE)
            ElseIf ExchangeRate >= MAX_EXCHANGE_RATE Then
                ApiEx.SetError(SharedErrorCodes.EXPENSE_EXCHANGE_RATE_OUT_OF_RANGE)
            End If

            'Verify whether FedAudit is turned on
            IsFedAudit()

            ' bFedChanges stays False unless an audited field differs from the original.
            Dim bFedChanges As Boolean = False
            ' Under audit a description is required for every entry, new or changed.
            If _bFedAudit Then

                If Trim(Description).Length = 0 Then
                    ApiEx.SetError(SharedErrorCodes.EXPENSE_DESCRIPTION_INVALID)
                End If

                If Not objOriginal Is Nothing Then

                    ' Only updates without a ChangeReason are compared, and the chain stops at the
                    ' first difference found.
                    If Trim(ChangeReason).Length = 0 Then

                        ' Values are compared by their ToString text, so for the date any change
                        ' to the time of day also counts as a change.
                        If Not ExpenseDate.ToString = objOriginal.ExpenseDate.ToString Then bFedChanges = True

                        If Not bFedChanges AndAlso Not Category.Id.ToString = objOriginal.Category.Id.ToString Then bFedChanges = True
                        If Not bFedChanges AndAlso Not ExpenseType.Id.ToString = objOriginal.ExpenseType.Id.ToString Then bFedChanges = True
                        If Not bFedChanges AndAlso Not Billable.ToString = objOriginal.Billable.ToString Then bFedChanges = True
                        If Not bFedChanges AndAlso Not Currency.Id.ToString = objOriginal.Currency.Id.ToString Then bFedChanges = True

                        If Not bFedChanges AndAlso Not Quantity.ToString = objOriginal.Quantity.ToString Then bFedChanges = True
                        If Not bFedChanges AndAlso Not UnitPrice.ToString = objOriginal.UnitPrice.ToString Then bFedChanges = True
                        If Not bFedChanges AndAlso Not Description.ToString = objOriginal.Description.ToString Then bFedChanges = True
                        If Not bFedChanges AndAlso Not TaxAmount.ToString = objOriginal.TaxAmount.ToString Then bFedChanges = True

                        ' One error is raised no matter how many fields changed.
                        If bFedChanges Then ApiEx.SetError(SharedErrorCodes.EXPENSE_CHANGE_REASON_INVALID)
                    End If
                End If
            End If

            ' Tax handling runs after the exchange rate is settled and after the audit comparison
            ' has used the caller's TaxAmount.
            ValidateAndSetExpenseTax(objOriginal)

            ' Task and fixed-fee checks run only when at least one of the two ids is non-blank.
            If Trim(AssociatedTask.Id).Length <> 0 Or Trim(FixedFee.Id).Length <> 0 Then
                ValidateTaskAndFixedFee()
            End If
            ' Begin Metadata validation
            If BypassMetadataCheck <> Base.UIBase.CPMetadataCheck.WithoutCheck Then
                oCPLogs = ValidateMetadata(objOriginal)
                If oCPLogs.Count > 0 Then
                    Dim index As Int16
                    For index = 0 To oCPLogs.Count - 1
                        ApiEx.AddLog(oCPLogs(index))
                    Next
                    ApiEx.SetError(SharedErrorCodes.INVALID_DATA_EXISTS, CStr(oCPLogs.Count) & " items failed.")
                End If
            End If
            ' validateUDF returns an error code, with 0 meaning no error; a nonzero code is
            ' recorded as one more error.
            iErrors = validateUDF()
            ' end metadata validation

            If iErrors <> 0 Then
                ApiEx.SetError(iErrors)
            End If

            ' Reached even when errors were recorded: True means only that no exception escaped,
            ' and failures travel through mCPEx.
            Return True

        Catch ex As Exception
            oApiLookup = Nothing
            ' The exception is copied into ApiEx and the function returns False; Finally still
            ' runs and merges it.
            ApiEx.CopyError(ex, True)
            Return False
        Finally
            oApiLookup = Nothing
            ' Runs on both paths: merges this run's results into mCPEx, writes the logs, then
            ' disposes the clone, which is not used afterwards.
            mCPEx.CopyError(ApiEx, False)
            mCPEx.WriteLogs()
            ApiEx.Dispose()
        End Try
    End Function
#End Region

End Class
