Imports Albezo.CommonServices
Imports System.Web
Imports System.Web.UI
Imports System.Web.Security.AntiXss
Imports Albezo.BasicServices
Imports System.ComponentModel.DataAnnotations
Imports Albezo.CommonServices.ExtensionMethods
Imports Albezo.Integrations.MicrosoftProject
Imports Albezo.CommonServices.EXOsSignalRHubHelper
Imports Albezo.UserInterfaceExtensions
Imports Albezo.Integrations.PrimavaraP6.PPProjects
Imports Albezo.Core.Services
Imports Albezo.Projects.Base
Imports Albezo.Projects.Base.[Operator]
Imports Albezo.Projects.[Operator]
Imports Albezo.Projects.Base.Requirement.Delivery.ProjectDeliveryRequirements
Imports Albezo.CommonServices.LocalizationUtility
Imports Albezo.Core.Services.Interfaces
Imports Albezo.Projects

Namespace Task
    Partial Public Class Task

        ''' <summary>
        ''' Both constructors assign this Public field, so a new Task has a Worklocations object
        ''' from the start. Outside code can still replace it, and the Db* setters below never touch
        ''' it.
        ''' </summary>
        Public oWorkLocations As Worklocations
        Private oCPStructure As CPStructure
        ''' <summary>
        ''' These values are plain fields, not entries in oHashTable. The keyed accessors and the
        ''' SetTaskProperty calls in this class never read or write them.
        ''' </summary>
        Private T_WBS As String
        Private P_ProjectName As String
        Private P_AlternateName As String
        Private P_ProjectType As String
        Private P_ProjectBillable As Boolean
        ''' <summary>
        ''' Date fields with no initialiser hold Date.MinValue until assigned. A test for "not yet
        ''' set" has to compare against that value, not against Nothing.
        ''' </summary>
        Private P_PlannedStart As Date
        Private P_PlannedFinish As Date
        Private E_Billable As Boolean
        Private E_BillingType As String
        Private E_DefaultBillingRole As String
        Private E_BillingOfficeId As String
        Private E_ForceFixedfeeSelection As Boolean
        Private E_AllowProjectOveride As Boolean
        Private PFO_FPBillingOfficeId As String
        ''' <summary>
        ''' These two are Strings, unlike the Date fields above. No parsing or range check happens
        ''' on them, and on a new instance they are Nothing.
        ''' </summary>
        Private FP_StartDate As String
        Private FP_EndDate As String
        Private E_SplitBilling As Boolean
        Private E_MainEngagementId As String
        Private P_FixedFeeText As String
        Private REQ_RequestNum As String
        Private REQ_RequestId As String
        Private T_AutoTask As Boolean
        ''' <summary>
        ''' Integer fields without an initialiser start at 0. A value of 0 here looks the same as
        ''' one that was never assigned.
        ''' </summary>
        Private T_MSPS As Integer
        Private T_UDFXml As String
        ''' <summary>
        ''' T_WriteHistory and T_ClearHistory are two separate Booleans, both False on a new
        ''' instance. Setting one leaves the other as it was.
        ''' </summary>
        Private T_WriteHistory As Boolean
        Private T_ClearHistory As Boolean
        Private T_AppliedDate As Date
        Private T_CurFPStartDate As String
        Private T_minTopPStartDate As String
        Private T_minTopCStartDate As String
        ''' <summary>
        ''' Both difference fields start at 0 on a new instance and are held outside oHashTable.
        ''' </summary>
        Private T_PlannedStartDiff As Integer
        Private T_PlannedfinishDiff As Integer
        Private T_IsPredecessorTask As Boolean

        ''' <summary>
        ''' Neither constructor assigns oUtility. It is Nothing on a new instance until a caller or
        ''' another member sets it.
        ''' </summary>
        Public oUtility As CommonServices.Utility
        Private Const msOBJECT_NAME As String = "Albezo.Task"
        ''' <summary>
        ''' This key is written and read through oHashTable the same way as the key constants below,
        ''' even though it is declared apart from them.
        ''' </summary>
        Private Const T_StatusNotRequired As String = "StatusNotRequired"
        ''' <summary>
        ''' The string value is the key in oHashTable, not the constant's name. TaskName is stored
        ''' under "Name" and PlannedFTEs under "PlannedFTE". Renaming a constant is harmless, but
        ''' editing its text moves the value to a new key that existing entries do not match.
        ''' </summary>
        Private Const T_TaskId As String = "TaskId"
        Private Const T_CustomerId As String = "CustomerId"
        Private Const T_CustomerName As String = "CustomerName"
        Private Const T_CustomerAltName As String = "CustomerAltName"
        Private Const T_EngagementId As String = "EngagementId"
        Private Const T_EngagementName As String = "EngagementName"
        Private Const T_EngagementAltName As String = "EngagementAltName"
        Private Const T_ProjectId As String = "ProjectId"
        ''' <summary>
        ''' Unlike the mixed-case keys around it, this key text is all upper case. Derived classes
        ''' that reach into oHashTable directly must use "WBSORDER" with exactly this spelling.
        ''' </summary>
        Private Const T_WBSOrder As String = "WBSORDER"
        Private Const T_TaskName As String = "Name"
        Private Const T_Description As String = "Description"
        Private Const T_OpenTask As String = "OpenTask"
        Private Const T_Billable As String = "Billable"
        Private Const T_AffectUtilization As String = "AffectUtilization"
        Private Const T_FixedFee As String = "FixedFee"
        Private Const T_PlannedStart As String = "PlannedStart"
        Private Const T_PlannedFinish As String = "PlannedFinish"
        Private Const T_PlannedHours As String = "PlannedHours"
        Private Const T_PlannedDays As String = "PlannedDays"
        Private Const T_PlannedFTEs As String = "PlannedFTE"
        ''' <summary>
        ''' The Assignment* keys are separate entries from PlannedHours, PlannedDays and PlannedFTE.
        ''' Storing a value under one does not change the matching planned entry.
        ''' </summary>
        Private Const T_AssignmentPlannedHours As String = "AssignmentPlannedHours"
        Private Const T_AssignmentPlannedDays As String = "AssignmentPlannedDays"
        ''' <summary>
        ''' As with PlannedFTEs, the constant name ends in "FTEs" but the stored key is singular.
        ''' BaseLineFTEs follows the same pattern and stores "BaseLineFTE".
        ''' </summary>
        Private Const T_AssignmentPlannedFTEs As String = "AssignmentPlannedFTE"
        Private Const T_Locked As String = "Locked"
        Private Const T_IncludeInRD As String = "IncludeInRD"
        Private Const T_FixedFeeId As String = "FixedFeeId"
        Private Const T_UpdateAvailability As String = "UpdateAvailability"
        Private Const T_ProductReadyToInvoice As String = "ProductReadyToInvoice"
        Private Const T_Capital As String = "Capital"
        Private Const T_Phase As String = "Phase"
        Private Const T_BaselineStart As String = "BaselineStart"
        Private Const T_BaselineFinish As String = "BaselineFinish"
        ''' <summary>
        ''' These keys spell "BaseLine" with a capital L, while BaselineStart and BaselineFinish use
        ''' "Baseline". Because matching is case-sensitive, code that reads the store directly must
        ''' copy each spelling exactly.
        ''' </summary>
        Private Const T_BaseLineHours As String = "BaseLineHours"
        Private Const T_BaseLineDays As String = "BaseLineDays"
        Private Const T_BaseLineFTEs As String = "BaseLineFTE"
        Private Const T_Milestone As String = "Milestone"
        Private Const T_Completed As String = "Completed"
        Private Const T_BillingRole As String = "BillingRole"
        Private Const T_FunctionId As String = "FunctionId"
        Private Const T_AllowTALocOverride As String = "AllowTALocOverride"
        Private Const T_AllowTAWorkCodeOverride As String = "AllowTAWorkCodeOverride"
        Private Const T_PredecessorTaskId As String = "PredecessorTaskId"
        Private Const T_LagDays As String = "LagDays"
        Private Const T_RestrictOpenTasks As String = "RestrictOpenTasks"
        Private Const T_IncludeChildWorkgroups As String = "IncludeChildWorkgroups"
        Private Const T_IncludePlannedInRollup As String = "IncludePlannedInRollup"
        ''' <summary>
        ''' TaskIdentity and TaskId are distinct keys. The store can therefore hold different values
        ''' under each for the same task.
        ''' </summary>
        Private Const T_TaskIdentity As String = "TaskIdentity"
        Private Const T_BillingRoleDescription As String = "BillingRoleDescription"
        Private Const T_FunctionName As String = "FunctionName"
        Private Const T_CreatedBy As String = "CreatedBy"
        Private Const T_CreatedByName As String = "CreatedByName"
        Private Const T_CreatedByAltName As String = "CreatedByAltName"
        Private Const T_CreatedOn As String = "CreatedOn"
        Private Const T_UpdatedBy As String = "UpdatedBy"
        Private Const T_UpdatedByName As String = "UpdatedByName"
        Private Const T_UpdatedByAltName As String = "UpdatedByAltName"
        Private Const T_UpdatedOn As String = "UpdatedOn"
        Private Const T_RestrictTimePlannedDates As String = "RestrictTimePlannedDates"
        Private Const T_RestrictTimePlannedEfforts As String = "RestrictTimePlannedEfforts"
        Private Const T_RestrictTaskAssignmentPlannedDates As String = "RestrictTaskAssignmentPlannedDates"
        Private Const T_RestrictTaskAssignmentPlannedEfforts As String = "RestrictTaskAssignmentPlannedEfforts"
        Private Const T_ServiceSchedulerEnabled As String = "ServiceSchedulerEnabled"
        Private Const T_PPActivityId As String = "PPActivityId"
        Private Const T_PPActivityLink As String = "PPActivityLink"
        Private Const T_PPActivityCompletionDate As String = "PPActivityCompletionDate"
        Private Const T_IsPPActivityComplete As String = "IsPPActivityComplete"
        Private Const T_ConversionToDay As String = "ConversionToDay"
        Private Const T_WorkingDays As String = "WorkingDays"
        Private Const T_Duration As String = "Duration"
        ''' <summary>
        ''' This constant is Public so other classes can compare against the same text. Any
        ''' comparison with it is an ordinary string comparison, so a value without the braces, or
        ''' in a different letter case, is a different string.
        ''' </summary>
        Public Const NULLID As String = "{00000000-0000-0000-0000-000000000000}"

        ''' <summary>
        ''' Both change flags start False explicitly, which is the same as the Boolean default. They
        ''' are plain fields, not oHashTable entries.
        ''' </summary>
        Private T_AssociateProductsChanged As Boolean = False
        Private T_TaskRestrictionChanged As Boolean = False
        ''' <summary>
        ''' This String has no initialiser, so it starts as Nothing, unlike T_CreateFrom and
        ''' T_PTaskId below. A test for empty text alone will miss a fresh instance.
        ''' </summary>
        Private T_AssociateProducts As String
        Private T_TaskFPCount As Integer
        Private T_MSP_TaskUniqueID As Integer
        Private T_IsTaskAprovedRequest As Boolean
        ''' <summary>
        ''' These start as String.Empty rather than Nothing. A check for Nothing on a fresh instance
        ''' is therefore False.
        ''' </summary>
        Private T_CreateFrom As String = String.Empty
        Private T_PTaskId As String = String.Empty
        ''' <summary>
        ''' No initialiser, so this String is Nothing on a new instance, in contrast to the two
        ''' String fields just above it.
        ''' </summary>
        Private T_CoMgrandSumMgrFlag As String
        ''' <summary>
        ''' Both are Integer fields and start at 0 on a new instance.
        ''' </summary>
        Private T_IsProjectManager As Integer
        Private T_UnAccessDependencyTask As Integer
        Private T_Level As Boolean
        Private T_InitialBillable As Boolean
        Private T_UpdateTaskDependency As Boolean
        ''' <summary>
        ''' These two Booleans start True, unlike every other Boolean field declared here. They are
        ''' independent of the "IncludeInRD" entry that T_IncludeInRD names in oHashTable.
        ''' </summary>
        Private T_TAIncludeInRD As Boolean = True
        Private T_TAExcludeInRD As Boolean = True
        ''' <summary>
        ''' Starting as empty text rather than Nothing means string methods called on sAction do not
        ''' throw before it is first assigned.
        ''' </summary>
        Private sAction As String = String.Empty
        ''' <summary>
        ''' Keyed store behind most accessors. A Hashtable with the default comparer matches string
        ''' keys exactly and case-sensitively, so "WBSORDER" and "WBSOrder" would be two separate
        ''' entries. It is Protected, so derived classes read and write the same store.
        ''' </summary>
        Protected oHashTable As New Hashtable
        ''' <summary>
        ''' These stay empty, and the timeout stays 0, until the second constructor or the Db*
        ''' properties assign them.
        ''' </summary>
        Private msProvider As String = String.Empty
        Private msConnectionString As String = String.Empty
        Private miCommandTimeout As Integer = 0
        ''' <summary>
        ''' The New initialiser gives every instance its own empty list. On a fresh Task,
        ''' EngagementProducts returns a list with Count 0 rather than Nothing.
        ''' </summary>
        Private _engagementProducts As New List(Of EngagementProduct)

        ''' <summary>
        ''' The getter returns the list itself, not a copy, so callers that add or remove items
        ''' change this task's product list directly. The setter replaces the reference and does not
        ''' check for Nothing, so a later read can return Nothing.
        ''' </summary>
        Public Property EngagementProducts() As List(Of EngagementProduct)
            Get
                Return _engagementProducts
            End Get
            Set(ByVal value As List(Of EngagementProduct))
                ' Only the reference is assigned, so the list is shared with the caller. Later
                ' changes the caller makes to that same list show up through this property.
                _engagementProducts = value
            End Set
        End Property


        ''' <summary>
        ''' This constructor leaves the connection settings empty and builds oWorkLocations without
        ''' them.
        ''' </summary>
        Public Sub New()
            ' Field initialisers such as oHashTable and _engagementProducts run right after
            ' MyBase.New and before the next line. Both therefore exist by the time oWorkLocations
            ' is built.
            MyBase.New()
            ' Worklocations is built with its own parameterless constructor. Whatever settings it
            ' holds come from that constructor, not from this task's empty provider and connection
            ' fields.
            oWorkLocations = New Worklocations
        End Sub

        ''' <summary>
        ''' The same provider, connection string and timeout go to both this object and
        ''' oWorkLocations, so the two start with matching settings.
        ''' </summary>
        Public Sub New(ByVal sProvider As String, ByVal sConnectionString As String, ByVal iCommandTimeout As Integer)
            MyBase.New()
            ' No check is made on these arguments. Nothing or empty text is stored as given and
            ' returned unchanged by the Db* getters.
            msProvider = sProvider
            msConnectionString = sConnectionString
            miCommandTimeout = iCommandTimeout
            ' The arguments, not the fields, are passed on, but both hold the same values at this
            ' point. This object and oWorkLocations agree until a Db* setter changes this object's
            ' copy.
            oWorkLocations = New Worklocations(sProvider, sConnectionString, iCommandTimeout)
        End Sub

        ''' <summary>
        ''' The setter changes only msProvider. oWorkLocations was built in the constructor and is
        ''' not updated here. The same holds for DbConnectionString and DbCommandTimeout.
        ''' </summary>
        Public Property DbProvider() As String
            Get
                ' Returns whatever was last assigned. A new instance from the parameterless
                ' constructor gives empty text here.
                Return msProvider
            End Get
            Set(ByVal value As String)
                msProvider = value
            End Set
        End Property

        ''' <summary>
        ''' Works like DbProvider: a stored string with no validation, and empty text until
        ''' something assigns it.
        ''' </summary>
        Public Property DbConnectionString() As String
            Get
                Return msConnectionString
            End Get
            Set(ByVal value As String)
                msConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' The timeout is stored exactly as given, with no range check. A Task built with the
        ''' parameterless constructor holds 0 here.
        ''' </summary>
        Public Property DbCommandTimeout() As Integer
            Get
                Return miCommandTimeout
            End Get
            Set(ByVal value As Integer)
                miCommandTimeout = value
            End Set
        End Property

        Public Property StatusNotRequired() As Boolean
            Get
                ' A missing key returns Nothing, which as a Boolean reads as False. Callers
                ' therefore cannot tell an unset flag from one set to False.
                If oHashTable.ContainsKey(T_StatusNotRequired) Then Return CType(oHashTable.Item(T_StatusNotRequired), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As Boolean)
                ' The DbType passed here goes into the store with the value, along with the key.
                ' Each setter pairs its key with the DbType that matches the property's type.
                SetTaskProperty(oHashTable, T_StatusNotRequired, DbType.Boolean, value)
            End Set
        End Property

        ''' <summary>
        ''' The getter depends on SetTaskProperty having stored a CPStructure under "TaskId". Before
        ''' any assignment, ContainsKey("TaskId") is False and the result is Nothing. After TaskId
        ''' is set, the getter returns the CPValue of the entry SetTaskProperty stored.
        ''' </summary>
        Public Property TaskId() As String
            Get
                ' For the String accessors an absent key returns Nothing. The entry under the key
                ' must be a CPStructure, or the CType throws InvalidCastException. CPValue is an
                ' Object, so the return depends on a conversion made at run time.
                If oHashTable.ContainsKey(T_TaskId) Then Return CType(oHashTable.Item(T_TaskId), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_TaskId, DbType.String, value)
            End Set
        End Property

        Public Property CustomerId() As String
            Get
                If oHashTable.ContainsKey(T_CustomerId) Then Return CType(oHashTable.Item(T_CustomerId), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_CustomerId, DbType.String, value)
            End Set
        End Property

        ''' <summary>
        ''' CustomerName and CustomerAltName use separate keys, so setting one leaves the other
        ''' absent or unchanged. The Engagement, CreatedBy and UpdatedBy name pairs behave the same
        ''' way.
        ''' </summary>
        Public Property CustomerName() As String
            Get
                If oHashTable.ContainsKey(T_CustomerName) Then Return CType(oHashTable.Item(T_CustomerName), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_CustomerName, DbType.String, value)
            End Set
        End Property

        Public Property CustomerAltName() As String
            Get
                If oHashTable.ContainsKey(T_CustomerAltName) Then Return CType(oHashTable.Item(T_CustomerAltName), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_CustomerAltName, DbType.String, value)
            End Set
        End Property

        Public Property EngagementId() As String
            Get
                If oHashTable.ContainsKey(T_EngagementId) Then Return CType(oHashTable.Item(T_EngagementId), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_EngagementId, DbType.String, value)
            End Set
        End Property

        Public Property EngagementName() As String
            Get
                If oHashTable.ContainsKey(T_EngagementName) Then Return CType(oHashTable.Item(T_EngagementName), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_EngagementName, DbType.String, value)
            End Set
        End Property

        Public Property EngagementAltName() As String
            Get
                If oHashTable.ContainsKey(T_EngagementAltName) Then Return CType(oHashTable.Item(T_EngagementAltName), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_EngagementAltName, DbType.String, value)
            End Set
        End Property

        ''' <summary>
        ''' ProjectId lives in oHashTable, while P_ProjectName and the other P_ project values are
        ''' plain fields. Assigning ProjectId fills none of them.
        ''' </summary>
        Public Property ProjectId() As String
            Get
                If oHashTable.ContainsKey(T_ProjectId) Then Return CType(oHashTable.Item(T_ProjectId), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_ProjectId, DbType.String, value)
            End Set
        End Property

        Public Property CreatedBy() As String
            Get
                If oHashTable.ContainsKey(T_CreatedBy) Then Return CType(oHashTable.Item(T_CreatedBy), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_CreatedBy, DbType.String, value)
            End Set
        End Property

        Public Property CreatedByName() As String
            Get
                If oHashTable.ContainsKey(T_CreatedByName) Then Return CType(oHashTable.Item(T_CreatedByName), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_CreatedByName, DbType.String, value)
            End Set
        End Property

        Public Property CreatedByAltName() As String
            Get
                If oHashTable.ContainsKey(T_CreatedByAltName) Then Return CType(oHashTable.Item(T_CreatedByAltName), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_CreatedByAltName, DbType.String, value)
            End Set
        End Property

        ''' <summary>
        ''' CreatedOn is held as a String with DbType.String. No date conversion or format check
        ''' happens here, so the stored text is exactly what the caller supplied. UpdatedOn behaves
        ''' the same way.
        ''' </summary>
        Public Property CreatedOn() As String
            Get
                If oHashTable.ContainsKey(T_CreatedOn) Then Return CType(oHashTable.Item(T_CreatedOn), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_CreatedOn, DbType.String, value)
            End Set
        End Property

        ''' <summary>
        ''' The Updated* properties mirror the Created* ones key for key. Each has its own entry, so
        ''' writing UpdatedBy never alters CreatedBy.
        ''' </summary>
        Public Property UpdatedBy() As String
            Get
                If oHashTable.ContainsKey(T_UpdatedBy) Then Return CType(oHashTable.Item(T_UpdatedBy), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_UpdatedBy, DbType.String, value)
            End Set
        End Property

        Public Property UpdatedByName() As String
            Get
                If oHashTable.ContainsKey(T_UpdatedByName) Then Return CType(oHashTable.Item(T_UpdatedByName), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_UpdatedByName, DbType.String, value)
            End Set
        End Property

        Public Property UpdatedByAltName() As String
            Get
                If oHashTable.ContainsKey(T_UpdatedByAltName) Then Return CType(oHashTable.Item(T_UpdatedByAltName), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_UpdatedByAltName, DbType.String, value)
            End Set
        End Property

        Public Property UpdatedOn() As String
            Get
                If oHashTable.ContainsKey(T_UpdatedOn) Then Return CType(oHashTable.Item(T_UpdatedOn), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_UpdatedOn, DbType.String, value)
            End Set
        End Property

        ''' <summary>
        ''' This property and the "Name" entry in oHashTable are the same value. A derived class
        ''' that writes oHashTable("Name") directly must store a CPStructure there, or this getter
        ''' fails on its cast.
        ''' </summary>
        Public Property TaskName() As String
            Get
                If oHashTable.ContainsKey(T_TaskName) Then Return CType(oHashTable.Item(T_TaskName), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_TaskName, DbType.String, value)
            End Set
        End Property

        Public Property Description() As String
            Get
                If oHashTable.ContainsKey(T_Description) Then Return CType(oHashTable.Item(T_Description), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_Description, DbType.String, value)
            End Set
        End Property

        ''' <summary>
        ''' FixedFeeId is a text entry separate from the Boolean FixedFee entry and from the plain
        ''' P_FixedFeeText field. Setting the id does not turn FixedFee on.
        ''' </summary>
        Public Property FixedFeeId() As String
            Get
                If oHashTable.ContainsKey(T_FixedFeeId) Then Return CType(oHashTable.Item(T_FixedFeeId), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_FixedFeeId, DbType.String, value)
            End Set
        End Property

        Public Property Phase() As String
            Get
                If oHashTable.ContainsKey(T_Phase) Then Return CType(oHashTable.Item(T_Phase), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_Phase, DbType.String, value)
            End Set
        End Property

        ''' <summary>
        ''' BillingRole and BillingRoleDescription are separate entries, and neither is linked to
        ''' the plain E_DefaultBillingRole field.
        ''' </summary>
        Public Property BillingRole() As String
            Get
                If oHashTable.ContainsKey(T_BillingRole) Then Return CType(oHashTable.Item(T_BillingRole), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_BillingRole, DbType.String, value)
            End Set
        End Property

        Public Property BillingRoleDescription() As String
            Get
                If oHashTable.ContainsKey(T_BillingRoleDescription) Then Return CType(oHashTable.Item(T_BillingRoleDescription), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_BillingRoleDescription, DbType.String, value)
            End Set
        End Property

        ''' <summary>
        ''' FunctionId and FunctionName are stored separately. Changing the id does not update or
        ''' clear the name.
        ''' </summary>
        Public Property FunctionId() As String
            Get
                If oHashTable.ContainsKey(T_FunctionId) Then Return CType(oHashTable.Item(T_FunctionId), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_FunctionId, DbType.String, value)
            End Set
        End Property

        Public Property FunctionName() As String
            Get
                If oHashTable.ContainsKey(T_FunctionName) Then Return CType(oHashTable.Item(T_FunctionName), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_FunctionName, DbType.String, value)
            End Set
        End Property

        ''' <summary>
        ''' This text id lives in oHashTable and is independent of the T_IsPredecessorTask field.
        ''' Setting a predecessor id does not set that flag.
        ''' </summary>
        Public Property PredecessorTaskId() As String
            Get
                If oHashTable.ContainsKey(T_PredecessorTaskId) Then Return CType(oHashTable.Item(T_PredecessorTaskId), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_PredecessorTaskId, DbType.String, value)
            End Set
        End Property

        ''' <summary>
        ''' Baseline dates are held as text, unlike the Date fields P_PlannedStart and
        ''' P_PlannedFinish. Any comparison or parsing has to happen outside these accessors.
        ''' </summary>
        Public Property BaselineStart() As String
            Get
                If oHashTable.ContainsKey(T_BaselineStart) Then Return CType(oHashTable.Item(T_BaselineStart), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_BaselineStart, DbType.String, value)
            End Set
        End Property

        Public Property BaselineFinish() As String
            Get
                If oHashTable.ContainsKey(T_BaselineFinish) Then Return CType(oHashTable.Item(T_BaselineFinish), CPStructure).CPValue Else Return Nothing
            End Get
            Set(ByVal value As String)
                SetTaskProperty(oHashTable, T_BaselineFinish, DbType.String, value)
            End Set
        End Property

        Public Property OpenTask() As Boolean
            Get
                ' With no Else branch, the getter falls through when the key is absent and returns
                ' the Boolean default, False. This gives the same result as StatusNotRequired's
                ' explicit Return Nothing.
                If oHashTable.ContainsKey(T_OpenTask) Then Return CType(oHashTable.Item(T_OpenTask), CPStructure).CPValue
            End Get
            Set(ByVal value As Boolean)
                SetTaskProperty(oHashTable, T_OpenTask, DbType.Boolean, value)
            End Set
        End Property

        Public Property Billable() As Boolean
            Get
                ' CPValue is an Object that is converted to Boolean at run time. A stored Boolean
                ' comes back unchanged, a stored Nothing becomes False, and text that cannot be
                ' converted raises InvalidCastException.
                If oHashTable.ContainsKey(T_Billable) Then Return CType(oHashTable.Item(T_Billable), CPStructure).CPValue
            End Get
            Set(ByVal value As Boolean)
                ' Only the keyed "Billable" entry is written here. InitialBillable, E_Billable and
                ' P_ProjectBillable keep their own values.
                SetTaskProperty(oHashTable, T_Billable, DbType.Boolean, value)
            End Set
        End Property

        ''' <summary>
        ''' Kept in a field, not in oHashTable, so it is independent of Billable. Setting Billable
        ''' never changes InitialBillable, and the reverse also holds.
        ''' </summary>
        Public Property InitialBillable() As Boolean
            Get
                Return (T_InitialBillable)
            End Get
            Set(ByVal value As Boolean)
                T_InitialBillable = value
            End Set
        End Property

        ''' <summary>
        ''' Same pattern as Billable. An absent key reads as False, and the stored entry carries
        ''' DbType.Boolean.
        ''' </summary>
        Public Property AffectUtilization() As Boolean
            Get
                If oHashTable.ContainsKey(T_AffectUtilization) Then Return CType(oHashTable.Item(T_AffectUtilization), CPStructure).CPValue
            End Get
            Set(ByVal value As Boolean)
                SetTaskProperty(oHashTable, T_AffectUtilization, DbType.Boolean, value)
            End Set
        End Property

        Public Property FixedFee() As Boolean
            Get
                If oHashTable.ContainsKey(T_FixedFee) Then Return CType(oHashTable.Item(T_FixedFee), CPStructure).CPValue
            End Get
            Set(ByVal value As Boolean)
                SetTaskProperty(oHashTable, T_FixedFee, DbType.Boolean, value)
            End Set
        End Property

        Public Property Locked() As Boolean
            Get
                ' Locked is only stored. None of these accessors consult it, so the other setters
                ' still write to oHashTable when it is True.
                If oHashTable.ContainsKey(T_Locked) Then Return CType(oHashTable.Item(T_Locked), CPStructure).CPValue
            End Get
            Set(ByVal value As Boolean)
                SetTaskProperty(oHashTable, T_Locked, DbType.Boolean, value)
            End Set
        End Property

        Public Property UpdateAvailability() As Boolean
            Get
                If oHashTable.ContainsKey(T_UpdateAvailability) Then Return CType(oHashTable.Item(T_UpdateAvailability), CPStructure).CPValue
            End Get
            Set(ByVal value As Boolean)
                SetTaskProperty(oHashTable, T_UpdateAvailability, DbType.Boolean, value)
            End Set
        End Property

        ''' <summary>
        ''' The explicit False matches the Boolean default. This field is not in oHashTable, so a
        ''' derived class inspecting the store sees only the "ProductReadyToInvoice" entry.
        ''' </summary>
        Private _isProductReadyToInvoice As Boolean = False

        ''' <summary>
        ''' This field-backed flag and ProductReadyToInvoice, which uses the keyed store, are
        ''' separate values. Setting one does not affect the other.
        ''' </summary>
        Public Property IsProductReadyToInvoice As Boolean
            Get
                Return _isProductReadyToInvoice
            End Get
            Set(ByVal value As Boolean)
                _isProductReadyToInvoice = value
            End Set
        End Property

        ''' <summary>
        ''' An absent key gives False here even when IsProductReadyToInvoice is True. Callers must
        ''' choose which of the two properties they read.
        ''' </summary>
        Public Property ProductReadyToInvoice() As Boolean
            Get
                If oHashTable.ContainsKey(T_ProductReadyToInvoice) Then Return CType(oHashTable.Item(T_ProductReadyToInvoice), CPStructure).CPValue
            End Get
            Set(ByVal value As Boolean)
                SetTaskProperty(oHashTable, T_ProductReadyToInvoice, DbType.Boolean, value)
            End Set
        End Property
    End Class

End Namespace
