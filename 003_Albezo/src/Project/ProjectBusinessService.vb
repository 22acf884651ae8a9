' Defines part of the Project class as a property bag: some properties read and write private
' fields directly, while most pass a string key from the P_ constants, plus a DbType on writes, to
' GetProjectProperty and SetProjectProperty. The constructors record the CPAction. The longer
' constructor also records a provider, a connection string and a command timeout, which the Db*
' properties then expose. Guid-typed properties map a Nothing result from GetProjectProperty to
' Guid.Empty. Scalar properties rely on Visual Basic's implicit conversion of whatever
' GetProjectProperty returns. Any code that reads or writes project values through the keyed path
' must use the same key constant for both the get and the set, or the two will not meet.
#Region " Imports "
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Albezo.Core.Caching
Imports Albezo.Core.Caching.CacheUtils
Imports Albezo.Core.Logging
Imports Albezo.CommonServices
Imports Albezo.BusinessServices
Imports Albezo.CommonServices.MemCache
Imports Albezo.CommonServices.Enumerations
Imports System.Threading.Thread
Imports Albezo.CommonServices.Extensions
#End Region

Namespace Project

    Partial Public Class Project

#Region " Private Variables "
        Private oHashProject As New Hashtable

        ''' <summary>
        ''' Key strings passed to GetProjectProperty and SetProjectProperty. Each property getter
        ''' and setter pair below uses one constant for both calls, so renaming a constant's value
        ''' changes the key under which that property is stored and read. The string is the key, not
        ''' the constant's name.
        ''' </summary>
        Private Const P_Name As String = "Name"
        Private Const P_AltName As String = "AlternateName"
        Private Const P_Description As String = "Description"
        Private Const P_UserDefinedProjectId As String = "UserDefinedProjectId"
        Private Const P_Billable As String = "Billable"
        Private Const P_AllowExpenseOveride As String = "AllowExpenseOveride"
        Private Const P_AvailToGuest As String = "AvailToGuest"
        Private Const P_ProjectPriority As String = "ProjectPriority"
        Private Const P_ProjectStatus As String = "ProjectStatus"
        Private Const P_PlannedStart As String = "PlannedStart"
        Private Const P_PlannedFinish As String = "PlannedFinish"
        Private Const P_PlannedHours As String = "PlannedHours"
        Private Const P_LabourBudget As String = "LabourBudget"
        Private Const P_ExpenseBudget As String = "ExpenseBudget"
        Private Const P_OtherExpenseBudget As String = "OtherExpenseBudget"
        Private Const P_FirstStatus As String = "FirstStatus"
        Private Const P_StatusFrequency As String = "StatusFrequency"
        Private Const P_DisplaymSP_WBS As String = "DisplaymSP_WBS"
        Private Const P_SubprojectOrder As String = "SubprojectOrder"
        Private Const P_AllowTransfer As String = "AllowTransfer"
        Private Const P_SecondLevelApproval As String = "SecondLevelApproval"
        Private Const P_AltSecondLevelApprovalId As String = "AltSecondLevelApprovalId"
        Private Const P_SecondLevelApprovalId As String = "SecondLevelApprovalId"
        Private Const P_CPProjectType As String = "CPProjectType"
        Private Const P_ProjectContactId As String = "ProjectContactId"
        Private Const P_BillingContactId As String = "BillingContactId"
        Private Const P_Currency As String = "Currency"
        ''' <summary>
        ''' The key string here is ProjectValue rather than Value, and the ProjectValue property
        ''' reads and writes through this key, so any code that looks values up by string must use
        ''' ProjectValue.
        ''' </summary>
        Private Const P_Value As String = "ProjectValue"
        Private Const P_LCID As String = "LCID"
        Private Const P_WorkPerformedFor As String = "WorkPerformedFor"
        Private Const P_OpportunityId As String = "OpportunityId"
        Private Const P_AllowTaskExpenses As String = "AllowTaskExpenses"
        Private Const P_ProjectAllocation As String = "ProjectAllocation"
        Private Const P_ProjectType As String = "ProjectType"
        Private Const P_RevAdj As String = "RevAdj"
        Private Const P_CoMgrAssignSumTask As String = "CoMgrAssignSumTask"
        Private Const P_CoMgrAddNewTask As String = "CoMgrAddNewTask"
        Private Const P_CoMgrDeleteTask As String = "CoMgrDeleteTask"
        Private Const P_SumMgrEditTask As String = "SumMgrEditTask"
        Private Const P_SumMgrAddNewTask As String = "SumMgrAddNewTask"
        Private Const P_SumMgrDeleteTask As String = "SumMgrDeleteTask"
        Private Const P_BaselineStart As String = "BaselineStart"
        Private Const P_BaselineFinish As String = "BaselineFinish"
        Private Const P_BaselineHours As String = "BaselineHours"
        Private Const P_MSP_AttachmentProject As String = "MSP_AttachmentProject"
        Private Const P_ProposedPhase As String = "ProposedPhase"
        Private Const P_CostCenterId As String = "CostCenterId"
        Private Const P_AllowCreateSubProject As String = "AllowCreateSubProject"
        Private Const P_DisplaySubProject As String = "DisplaySubProject"
        Private Const P_DisableRequestRestriction As String = "DisableRequestRestriction"
        Private Const P_AllowCoMgrSaveBaselines As String = "AllowCoMgrSaveBaselines"
        Private Const P_AllowSumMgrSaveBaselines As String = "AllowSumMgrSaveBaselines"

        ''' <summary>
        ''' String fields start as String.Empty, so their properties return an empty string rather
        ''' than Nothing until a caller assigns something else.
        ''' </summary>
        Private msUDF As String = String.Empty
        Private msRRUDF As String = String.Empty
        Private msProjectTeam As String = String.Empty
        Private msQualification As String = String.Empty
        Private msCustomerName As String = String.Empty
        Private msAltCusName As String = String.Empty
        Private msEngagementStatus As String = String.Empty
        Private msEngagementName As String = String.Empty
        Private msAltEngName As String = String.Empty
        Private msProjectStatus As String = String.Empty
        Private msProjectExpenseResources As String = String.Empty
        ''' <summary>
        ''' Boolean fields that are not initialised explicitly default to False, so their properties
        ''' report False until they are set.
        ''' </summary>
        Private mbTaskBillableChangedDate As Boolean
        ''' <summary>
        ''' Provider and connection string stay empty when the one-argument constructor is used;
        ''' only the four-argument constructor or the DbProvider and DbConnectionString setters fill
        ''' them.
        ''' </summary>
        Private msConnectionString As String = String.Empty
        Private msProvider As String = String.Empty
        ''' <summary>
        ''' Command timeout in whole units as parsed from a string; it is 0 until the four-argument
        ''' constructor or the DbCommandTimeout setter assigns it.
        ''' </summary>
        Private miCommandTimeout As Integer = 0
        Private miMSPS_PID As Integer
        Private mbAllowPrjMgrBillCont As Boolean
        Private mbAllowProjectOveride As Boolean
        Private mbLockedTasks As Boolean
        Private mObjectives As String = String.Empty
        Private mEditors As String = String.Empty
        Private mViewers As String = String.Empty
        Private mExpenseResources As String = String.Empty
        ''' <summary>
        ''' A Guid field defaults to Guid.Empty, so ManagerId reads as Guid.Empty until it is set.
        ''' </summary>
        Private mManagerId As Guid
        Private bMSP_AttachmentProject As Boolean
        Private msAssociateProducts As String = String.Empty
        Private msCostCenterName As String = String.Empty
        ''' <summary>
        ''' Write-only from outside through IgnoreProduct; nothing in this part of the class reads
        ''' it.
        ''' </summary>
        Private mIgnoreProduct As Boolean = False
        ''' <summary>
        ''' These four Update flags start False and are plain fields, independent of the keyed
        ''' values behind DisplaySubProject, IncludePlannedInRollup, InheritProjectManager and
        ''' AllowSBLWOUppTSK; setting a flag does not change the matching keyed value.
        ''' </summary>
        Private mbUpdateDisplaySubProject As Boolean = False
        Private mbUpdateIncludePlanned As Boolean = False
        Private mbUpdateInheritManager As Boolean = False
        Private mbUpdateAllowSBLWOUppTSK As Boolean = False

#End Region


        ''' <summary>
        ''' Shared helper that returns a fresh random Guid on every call, so two calls never hand
        ''' back the same value in practice, and it touches no instance state.
        ''' </summary>
        Public Shared Function GetGUID() As Guid
            Return System.Guid.NewGuid()
        End Function


#Region " Constructor "

        ''' <summary>
        ''' Lightweight constructor that stores only the CPAction; the provider, connection string
        ''' and timeout keep their defaults of empty, empty and 0 until set through the Db*
        ''' properties.
        ''' </summary>
        Public Sub New(ByVal icpAction As CPAction)
            MyBase.New()
            miCpAction = icpAction
        End Sub

        ''' <summary>
        ''' Full constructor that also captures data-access settings. The timeout arrives as a
        ''' string and is converted here, so a bad value fails at construction time rather than
        ''' later.
        ''' </summary>
        Public Sub New(ByVal icpAction As CPAction, ByVal sProvider As String, ByVal sConnectionString As String, ByVal sCommandTimeout As String)
            MyBase.New()
            msProvider = sProvider
            msConnectionString = sConnectionString
            ' CType from String to Integer parses the text as a number and rounds it with banker's
            ' rounding: "30" gives 30, "2.5" gives 2 and "3.5" gives 4, while non-numeric text
            ' such as "abc" throws an InvalidCastException before miCpAction is assigned.
            miCommandTimeout = CType(sCommandTimeout, Integer)
            miCpAction = icpAction
        End Sub

#End Region

#Region " Public Properties"

        ''' <summary>
        ''' Plain field-backed flag, separate from the MSP_AttachmentProject key constant; setting
        ''' this property does not call SetProjectProperty.
        ''' </summary>
        Public Property MSP_AttachmentProject() As Boolean
            Get
                Return bMSP_AttachmentProject
            End Get
            Set(ByVal Value As Boolean)
                bMSP_AttachmentProject = Value
            End Set
        End Property

        ''' <summary>
        ''' Field-backed Guid, so it returns Guid.Empty until assigned; it does not go through the
        ''' keyed store.
        ''' </summary>
        Public Property ManagerId() As Guid
            Get
                Return mManagerId
            End Get
            Set(ByVal Value As Guid)
                mManagerId = Value
            End Set
        End Property

        ''' <summary>
        ''' Exposes mExpenseResources, which is a different field from msProjectExpenseResources
        ''' declared above; the two are not kept in step by this code.
        ''' </summary>
        Public Property ExpenseResource() As String
            Get
                Return mExpenseResources
            End Get
            Set(ByVal Value As String)
                mExpenseResources = Value
            End Set
        End Property

        ''' <summary>
        ''' Viewers, Editors and Objectives are plain string wrappers that start as String.Empty and
        ''' store whatever is assigned without validation or trimming.
        ''' </summary>
        Public Property Viewers() As String
            Get
                Return mViewers
            End Get
            Set(ByVal Value As String)
                mViewers = Value
            End Set
        End Property

        Public Property Editors() As String
            Get
                Return mEditors
            End Get
            Set(ByVal Value As String)
                mEditors = Value
            End Set
        End Property

        Public Property Objectives() As String
            Get
                Return mObjectives
            End Get
            Set(ByVal Value As String)
                mObjectives = Value
            End Set
        End Property

        ''' <summary>
        ''' Simple Boolean wrapper, False until assigned.
        ''' </summary>
        Public Property LockedTasks() As Boolean
            Get
                Return mbLockedTasks
            End Get
            Set(ByVal Value As Boolean)
                mbLockedTasks = Value
            End Set
        End Property

        ''' <summary>
        ''' Despite its name, this is a Boolean flag, not a date; it stores True or False only.
        ''' </summary>
        Public Property TaskBillableChangedDate() As Boolean
            Get
                Return mbTaskBillableChangedDate
            End Get
            Set(ByVal Value As Boolean)
                mbTaskBillableChangedDate = Value
            End Set
        End Property

        Public Property ParentTaskTaskAssignmentId() As Guid
            Get
                Return msParentTaskAssignmentId
            End Get
            Set(ByVal Value As Guid)
                msParentTaskAssignmentId = Value
            End Set
        End Property

        Public Property AllowProjectOveride() As Boolean
            Get
                Return mbAllowProjectOveride
            End Get
            Set(ByVal Value As Boolean)
                mbAllowProjectOveride = Value
            End Set
        End Property

        Public Property AllowPrjMgrBillCont() As Boolean
            Get
                Return mbAllowPrjMgrBillCont
            End Get
            Set(ByVal Value As Boolean)
                mbAllowPrjMgrBillCont = Value
            End Set
        End Property

        ''' <summary>
        ''' Integer wrapper over miMSPS_PID; it defaults to 0 when never assigned.
        ''' </summary>
        Public Property MSP_ProjectId() As Integer
            Get
                Return miMSPS_PID
            End Get
            Set(ByVal Value As Integer)
                miMSPS_PID = Value
            End Set
        End Property

        Public Property Taxation() As CPTaxation
            Get
                Return moTaxation
            End Get
            Set(ByVal Value As CPTaxation)
                moTaxation = Value
            End Set
        End Property

        Public Property ProjectBillingOfficeId() As Guid
            Get
                Return msProjectBillingOfficeId
            End Get
            Set(ByVal Value As Guid)
                msProjectBillingOfficeId = Value
            End Set
        End Property

        Public Property RequestId() As Guid
            Get
                Return msRequestId
            End Get
            Set(ByVal Value As Guid)
                msRequestId = Value
            End Set
        End Property

        Public Property CustomerId() As Guid
            Get
                Return msCustomerId
            End Get
            Set(ByVal Value As Guid)
                msCustomerId = Value
            End Set
        End Property

        Public Property EngagementId() As Guid
            Get
                Return msEngagementId
            End Get
            Set(ByVal Value As Guid)
                msEngagementId = Value
            End Set
        End Property

        ''' <summary>
        ''' EngagementStatus, EngagementName and AltEngName are field-backed strings that start
        ''' empty and are not read from or written to the keyed store.
        ''' </summary>
        Public Property EngagementStatus() As String
            Get
                Return msEngagementStatus
            End Get
            Set(ByVal Value As String)
                msEngagementStatus = Value
            End Set
        End Property

        Public Property EngagementName() As String
            Get
                Return msEngagementName
            End Get
            Set(ByVal Value As String)
                msEngagementName = Value
            End Set
        End Property

        Public Property AltEngName() As String
            Get
                Return msAltEngName
            End Get
            Set(ByVal Value As String)
                msAltEngName = Value
            End Set
        End Property

        ''' <summary>
        ''' CustomerName and AltCusName hold text only; the matching CustomerId Guid is held
        ''' separately, and setting one does not update the other.
        ''' </summary>
        Public Property CustomerName() As String
            Get
                Return msCustomerName
            End Get
            Set(ByVal Value As String)
                msCustomerName = Value
            End Set
        End Property

        Public Property AltCusName() As String
            Get
                Return msAltCusName
            End Get
            Set(ByVal Value As String)
                msAltCusName = Value
            End Set
        End Property

        ''' <summary>
        ''' UDF and RRUDF are opaque strings here; the property passes them through unchanged.
        ''' </summary>
        Public Property UDF() As String
            Get
                Return msUDF
            End Get
            Set(ByVal Value As String)
                msUDF = Value
            End Set
        End Property

        Public Property RRUDF() As String
            Get
                Return msRRUDF
            End Get
            Set(ByVal Value As String)
                msRRUDF = Value
            End Set
        End Property

        Public Property ProjectTeam() As String
            Get
                Return msProjectTeam
            End Get
            Set(ByVal Value As String)
                msProjectTeam = Value
            End Set
        End Property

        Public Property Qualification() As String
            Get
                Return msQualification
            End Get
            Set(ByVal Value As String)
                msQualification = Value
            End Set
        End Property

        Public Property AssociateProducts() As String
            Get
                Return msAssociateProducts
            End Get
            Set(ByVal Value As String)
                msAssociateProducts = Value
            End Set
        End Property

        ''' <summary>
        ''' Write-only, so callers cannot read back what they set; the value lands in
        ''' mIgnoreProduct, which starts False.
        ''' </summary>
        Public WriteOnly Property IgnoreProduct() As Boolean
            Set(ByVal value As Boolean)
                mIgnoreProduct = value
            End Set
        End Property

        ''' <summary>
        ''' DbProvider and DbConnectionString expose the same fields the four-argument constructor
        ''' fills, so setting them afterwards replaces the constructor's values.
        ''' </summary>
        Public Property DbProvider() As String
            Get
                Return msProvider
            End Get
            Set(ByVal Value As String)
                msProvider = Value
            End Set
        End Property

        Public Property DbConnectionString() As String
            Get
                Return msConnectionString
            End Get
            Set(ByVal Value As String)
                msConnectionString = Value
            End Set
        End Property

        ''' <summary>
        ''' The timeout is stored as an Integer but exposed as a String. The getter formats it with
        ''' CStr, and the setter parses it with CType, so setting "2.5" and reading back returns
        ''' "2". A non-numeric string throws an InvalidCastException and leaves the old value in
        ''' place.
        ''' </summary>
        Public Property DbCommandTimeout() As String
            Get
                Return CStr(miCommandTimeout)
            End Get
            Set(ByVal Value As String)
                miCommandTimeout = CType(Value, Integer)
            End Set
        End Property

        ''' <summary>
        ''' UpdateDisplaySubProject and the three Update properties after it are plain Boolean
        ''' fields, False by default; they do not call SetProjectProperty.
        ''' </summary>
        Public Property UpdateDisplaySubProject() As Boolean
            Get
                Return mbUpdateDisplaySubProject
            End Get
            Set(ByVal value As Boolean)
                mbUpdateDisplaySubProject = value
            End Set
        End Property

        Public Property UpdateAllowSBLWOUppTSK() As Boolean
            Get
                Return mbUpdateAllowSBLWOUppTSK
            End Get
            Set(ByVal value As Boolean)
                mbUpdateAllowSBLWOUppTSK = value
            End Set
        End Property

        Public Property UpdateIncludePlanned() As Boolean
            Get
                Return mbUpdateIncludePlanned
            End Get
            Set(ByVal value As Boolean)
                mbUpdateIncludePlanned = value
            End Set
        End Property

        Public Property UpdateInheritManager() As Boolean
            Get
                Return mbUpdateInheritManager
            End Get
            Set(ByVal value As Boolean)
                mbUpdateInheritManager = value
            End Set
        End Property
#End Region


#Region " Properties "

        ''' <summary>
        ''' Reads and writes through the keyed store under the Name key, tagging the write as
        ''' DbType.String; the getter returns whatever GetProjectProperty yields for that key,
        ''' converted to String.
        ''' </summary>
        Public Property Name() As String
            Get
                Return GetProjectProperty(P_Name)
            End Get
            Set(ByVal Value As String)
                SetProjectProperty(P_Name, DbType.String, Value)
            End Set
        End Property

        ''' <summary>
        ''' Same keyed pattern as Name, with the AlternateName key.
        ''' </summary>
        Public Property AlternateName() As String
            Get
                Return GetProjectProperty(P_AltName)
            End Get
            Set(ByVal Value As String)
                SetProjectProperty(P_AltName, DbType.String, Value)
            End Set
        End Property

        Public Property Description() As String
            Get
                Return GetProjectProperty(P_Description)
            End Get
            Set(ByVal Value As String)
                SetProjectProperty(P_Description, DbType.String, Value)
            End Set
        End Property

        ''' <summary>
        ''' The user-facing identifier is stored as a string under its own key, separate from any
        ''' Guid identifier of the project.
        ''' </summary>
        Public Property UserDefinedProjectId() As String
            Get
                Return GetProjectProperty(P_UserDefinedProjectId)
            End Get
            Set(ByVal Value As String)
                SetProjectProperty(P_UserDefinedProjectId, DbType.String, Value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike the keyed properties around it, ProjectStatus reads and writes the
        ''' msProjectStatus field, so it does not pass through SetProjectProperty even though a
        ''' ProjectStatus key string is declared above.
        ''' </summary>
        Public Property ProjectStatus() As String
            Get
                Return msProjectStatus
            End Get
            Set(ByVal Value As String)
                msProjectStatus = Value
            End Set
        End Property

        ''' <summary>
        ''' Currency is held as a string key value tagged DbType.String, not as a numeric code.
        ''' </summary>
        Public Property Currency() As String
            Get
                Return GetProjectProperty(P_Currency)
            End Get
            Set(ByVal Value As String)
                SetProjectProperty(P_Currency, DbType.String, Value)
            End Set
        End Property

        ''' <summary>
        ''' ProjectType is a string value, while CPProjectType further down is a separate Guid-typed
        ''' value under a different key; the two are not linked here.
        ''' </summary>
        Public Property ProjectType() As String
            Get
                Return GetProjectProperty(P_ProjectType)
            End Get
            Set(ByVal Value As String)
                SetProjectProperty(P_ProjectType, DbType.String, Value)
            End Set
        End Property

        ''' <summary>
        ''' The Boolean getters return GetProjectProperty's result and rely on Visual Basic's
        ''' implicit conversion to Boolean, so the result depends on what was stored under the key;
        ''' the setters always tag the write as DbType.Boolean.
        ''' </summary>
        Public Property Billable() As Boolean
            Get
                Return GetProjectProperty(P_Billable)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_Billable, DbType.Boolean, Value)
            End Set
        End Property

        Public Property AllowExpenseOveride() As Boolean
            Get
                Return GetProjectProperty(P_AllowExpenseOveride)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_AllowExpenseOveride, DbType.Boolean, Value)
            End Set
        End Property

        Public Property AvailToGuest() As Boolean
            Get
                Return GetProjectProperty(P_AvailToGuest)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_AvailToGuest, DbType.Boolean, Value)
            End Set
        End Property

        Public Property DisplaymSP_WBS() As Boolean
            Get
                Return GetProjectProperty(P_DisplaymSP_WBS)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_DisplaymSP_WBS, DbType.Boolean, Value)
            End Set
        End Property

        Public Property AllowTransfer() As Boolean
            Get
                Return GetProjectProperty(P_AllowTransfer)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_AllowTransfer, DbType.Boolean, Value)
            End Set
        End Property

        Public Property SecondLevelApproval() As Boolean
            Get
                Return GetProjectProperty(P_SecondLevelApproval)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_SecondLevelApproval, DbType.Boolean, Value)
            End Set
        End Property

        Public Property AllowTaskExpenses() As Boolean
            Get
                Return GetProjectProperty(P_AllowTaskExpenses)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_AllowTaskExpenses, DbType.Boolean, Value)
            End Set
        End Property

        Public Property ProjectAllocation() As Boolean
            Get
                Return GetProjectProperty(P_ProjectAllocation)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_ProjectAllocation, DbType.Boolean, Value)
            End Set
        End Property

        ''' <summary>
        ''' Decimal-typed keyed value; the setter tags it DbType.Decimal, and the getter relies on
        ''' implicit conversion back to Decimal.
        ''' </summary>
        Public Property ProjectPriority() As Decimal
            Get
                Return GetProjectProperty(P_ProjectPriority)
            End Get
            Set(ByVal Value As Decimal)
                SetProjectProperty(P_ProjectPriority, DbType.Decimal, Value)
            End Set
        End Property

        ''' <summary>
        ''' Date properties are written with DbType.DateTime, which carries both date and time, so a
        ''' time component set here is kept rather than truncated.
        ''' </summary>
        Public Property PlannedStart() As Date
            Get
                Return GetProjectProperty(P_PlannedStart)
            End Get
            Set(ByVal Value As Date)
                SetProjectProperty(P_PlannedStart, DbType.DateTime, Value)
            End Set
        End Property

        ''' <summary>
        ''' FirstStatus is a Date stored under its own key, following the same DbType.DateTime
        ''' pattern as the planned dates.
        ''' </summary>
        Public Property FirstStatus() As Date
            Get
                Return GetProjectProperty(P_FirstStatus)
            End Get
            Set(ByVal Value As Date)
                SetProjectProperty(P_FirstStatus, DbType.DateTime, Value)
            End Set
        End Property

        ''' <summary>
        ''' Uses the P_Value constant, whose key string is ProjectValue.
        ''' </summary>
        Public Property ProjectValue() As Decimal
            Get
                Return GetProjectProperty(P_Value)
            End Get
            Set(ByVal Value As Decimal)
                SetProjectProperty(P_Value, DbType.Decimal, Value)
            End Set
        End Property

        Public Property PlannedHours() As Decimal
            Get
                Return GetProjectProperty(P_PlannedHours)
            End Get
            Set(ByVal Value As Decimal)
                SetProjectProperty(P_PlannedHours, DbType.Decimal, Value)
            End Set
        End Property

        Public Property PlannedFinish() As Date
            Get
                Return GetProjectProperty(P_PlannedFinish)
            End Get
            Set(ByVal Value As Date)
                SetProjectProperty(P_PlannedFinish, DbType.DateTime, Value)
            End Set
        End Property

        ''' <summary>
        ''' LabourBudget, ExpenseBudget and OtherExpenseBudget are three independent Decimal keys;
        ''' no total is derived from them in this code.
        ''' </summary>
        Public Property LabourBudget() As Decimal
            Get
                Return GetProjectProperty(P_LabourBudget)
            End Get
            Set(ByVal Value As Decimal)
                SetProjectProperty(P_LabourBudget, DbType.Decimal, Value)
            End Set
        End Property

        Public Property ExpenseBudget() As Decimal
            Get
                Return GetProjectProperty(P_ExpenseBudget)
            End Get
            Set(ByVal Value As Decimal)
                SetProjectProperty(P_ExpenseBudget, DbType.Decimal, Value)
            End Set
        End Property

        Public Property OtherExpenseBudget() As Decimal
            Get
                Return GetProjectProperty(P_OtherExpenseBudget)
            End Get
            Set(ByVal Value As Decimal)
                SetProjectProperty(P_OtherExpenseBudget, DbType.Decimal, Value)
            End Set
        End Property

        ''' <summary>
        ''' Short-valued keys are written as DbType.Int16, so the setter only accepts values from
        ''' -32768 to 32767 by its Short parameter type.
        ''' </summary>
        Public Property StatusFrequency() As Short
            Get
                Return GetProjectProperty(P_StatusFrequency)
            End Get
            Set(ByVal Value As Short)
                SetProjectProperty(P_StatusFrequency, DbType.Int16, Value)
            End Set
        End Property

        Public Property SubprojectOrder() As Short
            Get
                Return GetProjectProperty(P_SubprojectOrder)
            End Get
            Set(ByVal Value As Short)
                SetProjectProperty(P_SubprojectOrder, DbType.Int16, Value)
            End Set
        End Property

        ''' <summary>
        ''' LCID is held as a Short here, so any value above 32767 cannot be passed in through this
        ''' property.
        ''' </summary>
        Public Property LCID() As Short
            Get
                Return GetProjectProperty(P_LCID)
            End Get
            Set(ByVal Value As Short)
                SetProjectProperty(P_LCID, DbType.Int16, Value)
            End Set
        End Property

        ''' <summary>
        ''' Guid getters first fetch the raw value as Object, so a missing value can be told apart
        ''' from a stored Guid before any conversion happens.
        ''' </summary>
        Public Property SecondLevelApprovalId() As Guid
            Get
                Dim s As Object
                s = GetProjectProperty(P_SecondLevelApprovalId)
                ' When the store has nothing for the key, Return Nothing in a Guid-returning
                ' getter yields Guid.Empty, so callers see Guid.Empty for "not set" rather than an
                ' exception.
                If (s Is Nothing) Then
                    Return Nothing
                End If
                ' CType on a boxed Guid unboxes it; if something other than a Guid was stored
                ' under this key, this line throws an InvalidCastException.
                Return CType(s, Guid)
            End Get
            Set(ByVal Value As Guid)
                SetProjectProperty(P_SecondLevelApprovalId, DbType.Guid, Value)
            End Set
        End Property ' SecondLevelApprovalId

        ''' <summary>
        ''' Same Nothing-to-Guid.Empty pattern as SecondLevelApprovalId, but under the separate
        ''' AltSecondLevelApprovalId key.
        ''' </summary>
        Public Property AltSecondLevelApprovalId() As Guid
            Get
                Dim s As Object
                s = GetProjectProperty(P_AltSecondLevelApprovalId)
                If (s Is Nothing) Then
                    Return Nothing
                End If
                Return CType(s, Guid)
            End Get
            Set(ByVal Value As Guid)
                SetProjectProperty(P_AltSecondLevelApprovalId, DbType.Guid, Value)
            End Set
        End Property ' AltSecondLevelApprovalId

        ''' <summary>
        ''' A Guid-typed project type under the CPProjectType key, distinct from the string
        ''' ProjectType property.
        ''' </summary>
        Public Property CPProjectType() As Guid
            Get
                Dim s As Object
                s = GetProjectProperty(P_CPProjectType)
                If (s Is Nothing) Then
                    Return Nothing
                End If
                Return CType(s, Guid)
            End Get
            Set(ByVal Value As Guid)
                SetProjectProperty(P_CPProjectType, DbType.Guid, Value)
            End Set
        End Property

        ''' <summary>
        ''' ProjectContactId and BillingContactId each follow the Guid pattern, so an unset contact
        ''' reads as Guid.Empty.
        ''' </summary>
        Public Property ProjectContactId() As Guid
            Get
                Dim s As Object
                s = GetProjectProperty(P_ProjectContactId)
                If (s Is Nothing) Then
                    Return Nothing
                End If
                Return CType(s, Guid)
            End Get
            Set(ByVal Value As Guid)
                SetProjectProperty(P_ProjectContactId, DbType.Guid, Value)
            End Set
        End Property

        Public Property BillingContactId() As Guid
            Get
                Dim s As Object
                s = GetProjectProperty(P_BillingContactId)
                If (s Is Nothing) Then
                    Return Nothing
                End If
                Return CType(s, Guid)
            End Get
            Set(ByVal Value As Guid)
                SetProjectProperty(P_BillingContactId, DbType.Guid, Value)
            End Set
        End Property

        ''' <summary>
        ''' WorkPerformedFor, OpportunityId and ProposedPhase all return Guid.Empty when their key
        ''' holds Nothing and throw an InvalidCastException if a non-Guid value is stored.
        ''' </summary>
        Public Property WorkPerformedFor() As Guid
            Get
                Dim s As Object
                s = GetProjectProperty(P_WorkPerformedFor)
                If (s Is Nothing) Then
                    Return Nothing
                End If
                Return CType(s, Guid)
            End Get
            Set(ByVal Value As Guid)
                SetProjectProperty(P_WorkPerformedFor, DbType.Guid, Value)
            End Set
        End Property

        Public Property OpportunityId() As Guid
            Get
                Dim s As Object
                s = GetProjectProperty(P_OpportunityId)
                If (s Is Nothing) Then
                    Return Nothing
                End If
                Return CType(s, Guid)
            End Get
            Set(ByVal Value As Guid)
                SetProjectProperty(P_OpportunityId, DbType.Guid, Value)
            End Set
        End Property

        Public Property ProposedPhase() As Guid
            Get
                Dim s As Object
                s = GetProjectProperty(P_ProposedPhase)
                If (s Is Nothing) Then
                    Return Nothing
                End If
                Return CType(s, Guid)
            End Get
            Set(ByVal Value As Guid)
                SetProjectProperty(P_ProposedPhase, DbType.Guid, Value)
            End Set
        End Property

        ''' <summary>
        ''' Private, so only code inside the Project class can read or set RevAdj; it still goes
        ''' through the same keyed store with DbType.Decimal.
        ''' </summary>
        Private Property RevAdj() As Decimal
            Get
                Return GetProjectProperty(P_RevAdj)
            End Get
            Set(ByVal Value As Decimal)
                SetProjectProperty(P_RevAdj, DbType.Decimal, Value)
            End Set
        End Property

        ''' <summary>
        ''' The CoMgr and SumMgr flags are six independent Boolean keys; setting one does not imply
        ''' or clear any other.
        ''' </summary>
        Public Property CoMgrAssignSumTask() As Boolean
            Get
                Return GetProjectProperty(P_CoMgrAssignSumTask)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_CoMgrAssignSumTask, DbType.Boolean, Value)
            End Set
        End Property

        Public Property CoMgrAddNewTask() As Boolean
            Get
                Return GetProjectProperty(P_CoMgrAddNewTask)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_CoMgrAddNewTask, DbType.Boolean, Value)
            End Set
        End Property

        Public Property CoMgrDeleteTask() As Boolean
            Get
                Return GetProjectProperty(P_CoMgrDeleteTask)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_CoMgrDeleteTask, DbType.Boolean, Value)
            End Set
        End Property

        Public Property SumMgrEditTask() As Boolean
            Get
                Return GetProjectProperty(P_SumMgrEditTask)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_SumMgrEditTask, DbType.Boolean, Value)
            End Set
        End Property

        Public Property SumMgrAddNewTask() As Boolean
            Get
                Return GetProjectProperty(P_SumMgrAddNewTask)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_SumMgrAddNewTask, DbType.Boolean, Value)
            End Set
        End Property

        Public Property SumMgrDeleteTask() As Boolean
            Get
                Return GetProjectProperty(P_SumMgrDeleteTask)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_SumMgrDeleteTask, DbType.Boolean, Value)
            End Set
        End Property

        ''' <summary>
        ''' BaselineStart and BaselineFinish mirror PlannedStart and PlannedFinish but use their own
        ''' keys, so updating planned dates leaves baselines untouched.
        ''' </summary>
        Public Property BaselineStart() As Date
            Get
                Return GetProjectProperty(P_BaselineStart)
            End Get
            Set(ByVal Value As Date)
                SetProjectProperty(P_BaselineStart, DbType.DateTime, Value)
            End Set
        End Property

        Public Property BaselineFinish() As Date
            Get
                Return GetProjectProperty(P_BaselineFinish)
            End Get
            Set(ByVal Value As Date)
                SetProjectProperty(P_BaselineFinish, DbType.DateTime, Value)
            End Set
        End Property

        ''' <summary>
        ''' BaselineHours is a Double written as DbType.Double, whereas PlannedHours is a Decimal,
        ''' so code copying between them goes through a numeric conversion that can lose decimal
        ''' precision.
        ''' </summary>
        Public Property BaselineHours() As Double
            Get
                Return GetProjectProperty(P_BaselineHours)
            End Get
            Set(ByVal Value As Double)
                SetProjectProperty(P_BaselineHours, DbType.Double, Value)
            End Set
        End Property

        ''' <summary>
        ''' CostCenterId is a Guid under its own key, with an unset value read as Guid.Empty; the
        ''' readable name sits in the separate CostCenterName field.
        ''' </summary>
        Public Property CostCenterId() As Guid
            Get
                Dim s As Object
                s = GetProjectProperty(P_CostCenterId)
                If (s Is Nothing) Then
                    Return Nothing
                End If
                Return CType(s, Guid)
            End Get
            Set(ByVal Value As Guid)
                SetProjectProperty(P_CostCenterId, DbType.Guid, Value)
            End Set
        End Property

        ''' <summary>
        ''' Field-backed and not tied to CostCenterId; setting the Id does not refresh the name.
        ''' </summary>
        Public Property CostCenterName() As String
            Get
                Return msCostCenterName
            End Get
            Set(ByVal Value As String)
                msCostCenterName = Value
            End Set
        End Property

        Public Property AllowCreateSubProject() As Boolean
            Get
                Return GetProjectProperty(P_AllowCreateSubProject)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_AllowCreateSubProject, DbType.Boolean, Value)
            End Set
        End Property

        ''' <summary>
        ''' The keyed DisplaySubProject value is separate from the UpdateDisplaySubProject field
        ''' flag; each must be set on its own.
        ''' </summary>
        Public Property DisplaySubProject() As Boolean
            Get
                Return GetProjectProperty(P_DisplaySubProject)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_DisplaySubProject, DbType.Boolean, Value)
            End Set
        End Property

        ''' <summary>
        ''' IncludePlannedInRollup and InheritProjectManager go through the keyed store with
        ''' DbType.Boolean, independently of the UpdateIncludePlanned and UpdateInheritManager field
        ''' flags.
        ''' </summary>
        Public Property IncludePlannedInRollup() As Boolean
            Get
                Return GetProjectProperty(P_IncludePlannedInRollup)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_IncludePlannedInRollup, DbType.Boolean, Value)
            End Set
        End Property

        Public Property InheritProjectManager() As Boolean
            Get
                Return GetProjectProperty(P_InheritProjectManager)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_InheritProjectManager, DbType.Boolean, Value)
            End Set
        End Property

        Public Property DisableRequestRestriction() As Boolean
            Get
                Return GetProjectProperty(P_DisableRequestRestriction)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_DisableRequestRestriction, DbType.Boolean, Value)
            End Set
        End Property

        Public Property AllowCoMgrSaveBaselines() As Boolean
            Get
                Return GetProjectProperty(P_AllowCoMgrSaveBaselines)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_AllowCoMgrSaveBaselines, DbType.Boolean, Value)
            End Set
        End Property

        ''' <summary>
        ''' AllowSBLWOUppTSK is a keyed Boolean and is separate from the UpdateAllowSBLWOUppTSK
        ''' field flag.
        ''' </summary>
        Public Property AllowSBLWOUppTSK() As Boolean
            Get
                Return GetProjectProperty(P_AllowSBLWOUppTSK)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_AllowSBLWOUppTSK, DbType.Boolean, Value)
            End Set
        End Property

        ''' <summary>
        ''' The final keyed Boolean follows the same pattern as AllowCoMgrSaveBaselines, with its
        ''' own key, so each manager role's baseline permission is stored and read independently.
        ''' </summary>
        Public Property AllowSumMgrSaveBaselines() As Boolean
            Get
                Return GetProjectProperty(P_AllowSumMgrSaveBaselines)
            End Get
            Set(ByVal Value As Boolean)
                SetProjectProperty(P_AllowSumMgrSaveBaselines, DbType.Boolean, Value)
            End Set
        End Property
#End Region


    End Class

End Namespace
