Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices
Imports System.Collections.Generic
Imports Albezo.Base.BusinessServices.Enumerations
Imports Albezo.Base.BusinessBase.ExchangeObject

Imports System.Data


<ClassInterface(ClassInterfaceType.AutoDual), Guid(ApiProject.ClassId)>
Partial Public Class ApiProject
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IProjectBase
    Implements Albezo.Base.BusinessBase.IProjectWorkCodeLocation


#Region "Constants"
    ''' <summary>
    ''' COM class GUID read by the Guid attribute. With AutoDual the class interface is exposed to
    ''' COM in member order, so changing this value, or reordering or removing public members,
    ''' breaks COM clients built against the existing layout.
    ''' </summary>
    Friend Const ClassId As String = "15743F65-6251-11D4-9F0F-00500412B210"
    ''' <summary>
    ''' Written with lower-case hex letters, unlike ClassId; GUID parsing ignores letter case, so
    ''' the two styles give the same GUID.
    ''' </summary>
    Friend Const InterfaceId As String = "C5A3A3DC-4F12-4e25-9DC4-437DE07F4177"
    ''' <summary>
    ''' The read-only Entity property returns this constant, so every ApiProject reports itself as
    ''' CPEntity.Project whatever its state.
    ''' </summary>
    Private Const _Entity As CPEntity = CPEntity.Project

    ''' <summary>
    ''' Fixed text returned unchanged by mVersion; nothing computes or overrides it.
    ''' </summary>
    Private Const _mVersion As String = "20.00"
    ''' <summary>
    ''' Create template: Tasks &gt; Task &gt; TaskAssignments &gt; Assignment nest under Project, so
    ''' one document carries a project with its tasks and their assignments. The doubled quotes in
    ''' iUpdate are VB string escapes and come out as single quote marks in the XML. The string
    ''' keeps a trailing space after &lt;/root&gt;.
    ''' </summary>
    Private Const _CreateByXMLTemplate As String = "<root><Project><Customer><id/><name/><alternatename/></Customer><Engagement><id/><name/><alternatename/></Engagement><ProjectId/><ProjectName/><AlternateName/><UserDefinedProjectId/><Description/><Billable/><Currency/><AllowExpenseOveride/><AllowNonProjectLocations/><AllowExpenseLocOverride/><AllLocations/><AllWorkCodes/><ProjectType/><CPProjectType><id/><name/><alternatename/></CPProjectType><ProjectStatus/><ProposedPhase/><AllowTransfer/><AvailToGuest/><CoMgrAddNewTask/><CoMgrAssignSumTask/><CoMgrDeleteTask/><SumMgrAddNewTask/><SumMgrDeleteTask/><SumMgrEditTask/><ExpenseBudget/><LabourBudget/><OtherExpenseBudget/><ProjectValue/><PlannedStart/><PlannedFinish/><PlannedHours/><FirstStatus/><StatusFrequency/><BillingContact><id/><name/><alternatename/></BillingContact><ProjectContact><id/><name/><alternatename/></ProjectContact><WorkPerformedFor><id/><name/><alternatename/></WorkPerformedFor><SecondLevelApproval/><SecondLevelApprover><id/><name/><alternatename/></SecondLevelApprover><AltSecondLevelApprover><id/><name/><alternatename/></AltSecondLevelApprover><AllowCreateSubProject/><DisplaySubProject/><IncludePlannedInRollup/><InheritProjectManager/><WorkLocationGroup><id/><name/><alternatename/></WorkLocationGroup><WorkLocation><id/><name/><alternatename/></WorkLocation><WorkCodeCategory><id/><name/><alternatename/></WorkCodeCategory><WorkCode><id/><name/><alternatename/></WorkCode><ProjectBillingOfficeId/><projectsplitbilloverrides><project><id /><name /><alternatename /></project><projectsplitbilloverride><splitengagementid /><customer><id /><name /><alternatename /><userdefinedid /></customer><maincontact><id /><name /><alternatename /><firstname /><lastname /><email1 /></maincontact><percentage /><createdbyid /><updatedbyid /></projectsplitbilloverride></projectsplitbilloverrides><iUpdate value=""1,2,9""/><BypassMetadataCheck/><udf><fields/></udf><Tasks><Task><TaskId/><TaskName/><Project><id/><name/><alternatename/></Project><Description/><BaselineStart/><BaselineFinish/><BaseLineHours/><PlannedStart/><PlannedFinish/><PlannedHours/><Billable/><FixedFee/><FixedFeeId/><Locked/><OpenTask/><Phase/><Capital/><BillingRole><id/><name/><alternatename/></BillingRole><Functions><id/><name/><alternatename/></Functions><Milestone/><Completed/><ParentTaskId/><RequestId/><AllowTALocOverride/><AllowTAWorkCodeOverride/><AffectUtilization/><UpdateAvailability/><StatusNotRequired/><WorkLocationGroup><id/><name/><alternatename/></WorkLocationGroup><WorkLocation><id/><name/><alternatename/></WorkLocation><WorkCodeCategory><id/><name/><alternatename/></WorkCodeCategory><WorkCode><id/><name/><alternatename/></WorkCode><ProductReadyToInvoice/><EngagementProducts><EngagementProduct><id /><name/><alternatename /></EngagementProduct></EngagementProducts><iUpdate value=""1,2,3,9""/><BypassMetadataCheck/><udf><fields/></udf><TaskAssignments><Assignment><TaskAssignmentId/><Task><id/><name/><alternatename/></Task><Resource><id/><name/><alternatename/></Resource><BillingRole><id/><name/><alternatename/></BillingRole><Functions><id/><name/><alternatename/></Functions><Locked/><SoftBooked/><ManagerComment/><PlannedStart/><PlannedFinish/><PlannedHours/><StatusNotRequired/><WorkLocationGroup><id/><name/><alternatename/></WorkLocationGroup><WorkLocation><id/><name/><alternatename/></WorkLocation><WorkCodeCategory><id/><name/><alternatename/></WorkCodeCategory><WorkCode><id/><name/><alternatename/></WorkCode><AllowTALocOverride/><AllowTAWorkCodeOverride/><iUpdate value=""1,2,3,9""/><BypassMetadataCheck/><udf><fields/></udf></Assignment></TaskAssignments></Task></Tasks></Project></root> "


    ''' <summary>
    ''' Project-only shape. Unlike the create template it has no Tasks, split-billing block,
    ''' budgets, ProposedPhase, AllowTransfer, AvailToGuest, CoMgr/SumMgr task flags,
    ''' AllLocations/AllWorkCodes or BypassMetadataCheck. It adds PPWorkspaceId and PPWorkspaceLink,
    ''' and leaves iUpdate and udf empty.
    ''' </summary>
    Private Const _ProjectXMLTemplate As String = "<root><Project><Customer><id/><name/><alternatename/></Customer><Engagement><id/><name/><alternatename/></Engagement><ProjectId/><ProjectName/><AlternateName/><UserDefinedProjectId/><Description/><Billable/><Currency/><AllowExpenseOveride/><ProjectType/><CPProjectType><id/><name/><alternatename/></CPProjectType><ProjectStatus/><PlannedStart/><PlannedFinish/><PlannedHours/><FirstStatus/><StatusFrequency/><BillingContact><id/><name/><alternatename/></BillingContact><ProjectContact><id/><name/><alternatename/></ProjectContact><WorkPerformedFor><id/><name/><alternatename/></WorkPerformedFor><SecondLevelApproval/><SecondLevelApprover><id/><name/><alternatename/></SecondLevelApprover><AltSecondLevelApprover><id/><name/><alternatename/></AltSecondLevelApprover><AllowCreateSubProject/><DisplaySubProject/><IncludePlannedInRollup/><InheritProjectManager/><WorkLocationGroup><id/><name/><alternatename/></WorkLocationGroup><WorkLocation><id/><name/><alternatename/></WorkLocation><WorkCodeCategory><id/><name/><alternatename/></WorkCodeCategory><WorkCode><id/><name/><alternatename/></WorkCode><ProjectBillingOfficeId/><PPWorkspaceId /><PPWorkspaceLink /><iUpdate/><udf/></Project></root>"
    ''' <summary>
    ''' As a Const, this True is fixed at compile time and substituted wherever it is referenced, so
    ''' no instance can change it at run time.
    ''' </summary>
    Private Const _ExternalClient As Boolean = True


#End Region

#Region "Member Variables"


    ''' <summary>
    ''' CreatedBy, UpdatedBy, Deleted and sxmlUDF live in plain fields, not in mCPVars, so they
    ''' never go through SetProperty and carry no DbType.
    ''' </summary>
    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature


    ''' <summary>
    ''' Backing store for UpdatedBy, read and written only through that property in this part of the
    ''' class.
    ''' </summary>
    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    ''' <summary>
    ''' Starts False on each new instance and changes only when the Deleted setter assigns it.
    ''' </summary>
    Private _Deleted As Boolean
    ''' <summary>
    ''' Holds user-defined-field XML as plain text; it stays Nothing until sxmlUDF is assigned.
    ''' </summary>
    Private _sxmlUDF As String
    ' Standard workflow change action is being processed
    Private _BypassWorkflow As Boolean
    ' Original workflow values if user/change actions need to be audited
    Private _dsOrigWorkflow As DataSet
    ' The original proposed phase whether status change audiing is required
    Private _origProposedPhase As String
    ' The total percentages in the split billing list, including those to be deleted
    Private _ProjectSplitBillOverrides As List(Of ApiProjectSplitBillOverride)
    ' Sent to sproc to determine whether or not to update the split billing overrides
    Private _bProLocationExists As Boolean
    ''' <summary>
    ''' Starts False, like _bProLocationExists, until some code assigns it.
    ''' </summary>
    Private _bProWorkCodeExists As Boolean
    ''' <summary>
    ''' Holds the zero value of CPObjectAction until assigned, as any enum field does.
    ''' </summary>
    Private _Action As CPObjectAction

    ''' <summary>
    ''' Nothing until assigned, so any member access on it before then raises
    ''' NullReferenceException.
    ''' </summary>
    Private _lookup As ApiLookup

#End Region

#Region "Declarations - Enums, Structures, Local Vars, Custom Events"


    ''' <summary>
    ''' Passes the Signature straight through to _CreatedBy with no check, so Nothing can be stored
    ''' and read back.
    ''' </summary>
    Public Property CreatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IProjectBase.CreatedBy
        Get
            ' Returns the field as held; nothing here fills it in on first read.
            Return _CreatedBy
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
            ' Overwrites any earlier signature with no record of the old value.
            _CreatedBy = Value
        End Set
    End Property


    ''' <summary>
    ''' The flag lives in _Deleted, so setting it changes only this field and leaves the mCPVars bag
    ''' untouched.
    ''' </summary>
    Public Property Deleted() As Boolean Implements Base.BusinessBase.IProjectBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal Value As Boolean)
            _Deleted = Value
        End Set
    End Property

    ''' <summary>
    ''' Always CPEntity.Project for this class; there is no setter.
    ''' </summary>
    Public ReadOnly Property Entity() As CPEntity Implements Base.BusinessBase.IProjectBase.Entity
        Get
            ' Ignores instance state, so the result is the same for every instance.
            Return _Entity
        End Get
    End Property


    ''' <summary>
    ''' Read-only, so the value cannot be changed per instance or through the interface.
    ''' </summary>
    Public ReadOnly Property mVersion() As String Implements Base.BusinessBase.IProjectBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    ''' <summary>
    ''' Mirrors CreatedBy: a direct pass-through to _UpdatedBy, separate from the mCPVars bag.
    ''' </summary>
    Public Property UpdatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IProjectBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
            _UpdatedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in mCPVars as DbType.Boolean and present at project level in both XML templates.
    ''' </summary>
    Public Property AllowExpenseOveride() As Boolean Implements IProjectBase.AllowExpenseOveride
        Get
            ' The key and the template element are both spelled "Overide"; renaming one without
            ' the other stops them matching.
            Return CType(mCPVars.GetProperty("AllowExpenseOveride"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            ' This key is distinct from AllowExpenseLocOverride, which uses the double-r spelling,
            ' so the two flags never share a value.
            mCPVars.SetProperty("AllowExpenseOveride", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' Present in the create template but not in the project template, so a project-template
    ''' document has no element for it.
    ''' </summary>
    Public Property AllowTransfer() As Boolean Implements IProjectBase.AllowTransfer
        Get
            ' If mCPVars returns Nothing, CType yields False, so an unset flag reads as not
            ' allowed.
            Return CType(mCPVars.GetProperty("AllowTransfer"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            ' Registered as DbType.Boolean; the Boolean parameter means only True or False can
            ' reach the bag.
            mCPVars.SetProperty("AllowTransfer", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' Stored as DbType.String and present as AlternateName in both templates; the lower-case
    ''' alternatename children of the Customer, Engagement and similar blocks are separate values.
    ''' </summary>
    Public Property AlternateName() As String Implements IProjectBase.AlternateName
        Get
            ' If mCPVars returns Nothing, CType keeps it Nothing, so an unset string does not read
            ' back as an empty string.
            Return CType(mCPVars.GetProperty("AlternateName"), String)
        End Get
        Set(ByVal Value As String)
            ' Nothing and an empty string are both passed on as given; nothing trims or normalises
            ' the text.
            mCPVars.SetProperty("AlternateName", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' Secondary approver beside SecondLevelApprover, under its own key; both templates give its
    ''' element id, name and alternatename children.
    ''' </summary>
    Public Property AltSecondLevelApprover() As Albezo.CommonServices.DataTypes.Identity Implements IProjectBase.AltSecondLevelApprover
        Get
            ' CType must convert the stored object to Identity, so a value under this key that
            ' does not convert makes the read raise InvalidCastException.
            Return CType(mCPVars.GetProperty("AltSecondLevelApprover"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            ' Identity values use the SetProperty overload without a DbType, unlike the scalar
            ' properties.
            mCPVars.SetProperty("AltSecondLevelApprover", Value)
        End Set
    End Property


    ''' <summary>
    ''' Create template only; the project template has no AvailToGuest element.
    ''' </summary>
    Public Property AvailToGuest() As Boolean Implements IProjectBase.AvailToGuest
        Get
            Return CType(mCPVars.GetProperty("AvailToGuest"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            ' Stored with DbType.Boolean, like the other flags.
            mCPVars.SetProperty("AvailToGuest", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' The Baseline values appear in the create template only under Task, never at project level,
    ''' and not in the project template at all.
    ''' </summary>
    Public Property BaselineFinish() As Date Implements IProjectBase.BaselineFinish
        Get
            ' If mCPVars returns Nothing, CType gives the default Date (its minimum value) rather
            ' than raising an error.
            Return CType(mCPVars.GetProperty("BaselineFinish"), Date)
        End Get
        Set(ByVal Value As Date)
            ' Registered as DbType.DateTime, so the time of day in Value is kept along with the
            ' date.
            mCPVars.SetProperty("BaselineFinish", DbType.DateTime, Value)
        End Set
    End Property

    ''' <summary>
    ''' A Task-level element in the create template, exposed here on the project through
    ''' IProjectBase.
    ''' </summary>
    Public Property BaseLineHours() As Double Implements IProjectBase.BaseLineHours
        Get
            ' The key is BaseLineHours with a capital L, matching the Task element in the create
            ' template, while BaselineStart and BaselineFinish use a lower-case l.
            Return CType(mCPVars.GetProperty("BaseLineHours"), Double)
        End Get
        Set(ByVal Value As Double)
            ' DbType.Double keeps fractional hours; 7.5 is stored as 7.5, not rounded to a whole
            ' hour.
            mCPVars.SetProperty("BaseLineHours", DbType.Double, Value)
        End Set
    End Property

    ''' <summary>
    ''' Paired with BaselineFinish under a separate key; nothing here checks that start comes before
    ''' finish.
    ''' </summary>
    Public Property BaselineStart() As Date Implements IProjectBase.BaselineStart
        Get
            ' Reads the same key the setter writes, so a value set and read back on one instance
            ' round-trips unchanged.
            Return CType(mCPVars.GetProperty("BaselineStart"), Date)
        End Get
        Set(ByVal Value As Date)
            ' DbType.DateTime, as for BaselineFinish.
            mCPVars.SetProperty("BaselineStart", DbType.DateTime, Value)
        End Set
    End Property


    ''' <summary>
    ''' At project level in both templates; the create template has a second Billable element under
    ''' Task.
    ''' </summary>
    Public Property Billable() As Boolean Implements IProjectBase.Billable
        Get
            Return CType(mCPVars.GetProperty("Billable"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            ' DbType.Boolean, the same as the other flags.
            mCPVars.SetProperty("Billable", DbType.Boolean, Value)
        End Set
    End Property


    ''' <summary>
    ''' Identity stored without a DbType; both templates carry a BillingContact block with id, name
    ''' and alternatename children.
    ''' </summary>
    Public Property BillingContact() As Albezo.CommonServices.DataTypes.Identity Implements IProjectBase.BillingContact
        Get
            Return CType(mCPVars.GetProperty("BillingContact"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("BillingContact", Value)
        End Set
    End Property


    ''' <summary>
    ''' CoMgrAddNewTask, CoMgrAssignSumTask and CoMgrDeleteTask appear only in the create template,
    ''' not in the project template.
    ''' </summary>
    Public Property CoMgrAddNewTask() As Boolean Implements IProjectBase.CoMgrAddNewTask
        Get
            Return CType(mCPVars.GetProperty("CoMgrAddNewTask"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("CoMgrAddNewTask", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' Each flag has its own mCPVars key, so setting one leaves the others unchanged.
    ''' </summary>
    Public Property CoMgrAssignSumTask() As Boolean Implements IProjectBase.CoMgrAssignSumTask
        Get
            Return CType(mCPVars.GetProperty("CoMgrAssignSumTask"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("CoMgrAssignSumTask", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' Last of the three CoMgr flags; an unset flag reads as False through CType.
    ''' </summary>
    Public Property CoMgrDeleteTask() As Boolean Implements IProjectBase.CoMgrDeleteTask
        Get
            Return CType(mCPVars.GetProperty("CoMgrDeleteTask"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("CoMgrDeleteTask", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' Identity counterpart of the string ProjectType; the two use separate keys, so setting one
    ''' does not update the other.
    ''' </summary>
    Public Property CPProjectType() As Albezo.CommonServices.DataTypes.Identity Implements IProjectBase.CPProjectType
        Get
            Return CType(mCPVars.GetProperty("CPProjectType"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("CPProjectType", Value)
        End Set
    End Property

    ''' <summary>
    ''' Stored with DbType.String; no currency format is enforced here, so any text is accepted.
    ''' </summary>
    Public Property Currency() As String Implements IProjectBase.Currency
        Get
            Return CType(mCPVars.GetProperty("Currency"), String)
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Currency", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' Identity for the customer; both templates open the Project element with a Customer block.
    ''' </summary>
    Public Property Customer() As Albezo.CommonServices.DataTypes.Identity Implements IProjectBase.Customer
        Get
            ' Returns whatever object was stored, with no lookup to fill in a missing name or id.
            Return CType(mCPVars.GetProperty("Customer"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Customer", Value)
        End Set
    End Property

    ''' <summary>
    ''' Free text stored with DbType.String; the create template also has a Description under Task,
    ''' which is a different element.
    ''' </summary>
    Public Property Description() As String Implements IProjectBase.Description
        Get
            Return CType(mCPVars.GetProperty("Description"), String)
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Description", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' Follows Customer in both templates, with the same id, name and alternatename children.
    ''' </summary>
    Public Property Engagement() As Albezo.CommonServices.DataTypes.Identity Implements IProjectBase.Engagement
        Get
            Return CType(mCPVars.GetProperty("Engagement"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Engagement", Value)
        End Set
    End Property

    ''' <summary>
    ''' Decimal keeps exact base-10 amounts, so a budget of 1234.56 is stored without binary
    ''' rounding; an unset budget reads as 0.
    ''' </summary>
    Public Property ExpenseBudget() As Decimal Implements IProjectBase.ExpenseBudget
        Get
            Return CType(mCPVars.GetProperty("ExpenseBudget"), Decimal)
        End Get
        Set(ByVal Value As Decimal)
            ' DbType.Decimal matches the Decimal parameter, so no conversion happens on the way
            ' in.
            mCPVars.SetProperty("ExpenseBudget", DbType.Decimal, Value)
        End Set
    End Property

    ''' <summary>
    ''' A single date held as DbType.DateTime and listed just before StatusFrequency in both
    ''' templates.
    ''' </summary>
    Public Property FirstStatus() As Date Implements IProjectBase.FirstStatus
        Get
            Return CType(mCPVars.GetProperty("FirstStatus"), Date)
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("FirstStatus", DbType.DateTime, Value)
        End Set
    End Property

    ''' <summary>
    ''' Create template only, as are ExpenseBudget, OtherExpenseBudget and ProjectValue.
    ''' </summary>
    Public Property LabourBudget() As Decimal Implements IProjectBase.LabourBudget
        Get
            Return CType(mCPVars.GetProperty("LabourBudget"), Decimal)
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("LabourBudget", DbType.Decimal, Value)
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so a caller can tell an absent value from 0.
    ''' </summary>
    Public Property MSP_ProjectId() As Nullable(Of Integer) Implements IProjectBase.MSP_ProjectId
        Get
            ' Unlike the other numeric properties, an absent value stays Nothing here instead of
            ' collapsing to 0.
            Return CType(mCPVars.GetProperty("MSP_ProjectId"), Nullable(Of Integer))
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            ' Registered as DbType.Int32; an empty Nullable boxes to Nothing, so SetProperty
            ' receives Nothing rather than 0.
            mCPVars.SetProperty("MSP_ProjectId", DbType.Int32, Value)
        End Set
    End Property


    ''' <summary>
    ''' The bag key is Name, while both templates call the element ProjectName.
    ''' </summary>
    Public Property Name() As String Implements Base.BusinessBase.IProjectBase.Name
        Get
            ' Reads the key Name, so code looking for a ProjectName key in mCPVars will not find
            ' this value.
            Return CType(mCPVars.GetProperty("Name"), String)
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Name", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' Third budget figure; the create template lists it after LabourBudget and before
    ''' ProjectValue.
    ''' </summary>
    Public Property OtherExpenseBudget() As Decimal Implements IProjectBase.OtherExpenseBudget
        Get
            Return CType(mCPVars.GetProperty("OtherExpenseBudget"), Decimal)
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("OtherExpenseBudget", DbType.Decimal, Value)
        End Set
    End Property

    ''' <summary>
    ''' Finish date stored as DbType.DateTime; no ordering against PlannedStart is checked here.
    ''' </summary>
    Public Property PlannedFinish() As Date Implements IProjectBase.PlannedFinish
        Get
            Return CType(mCPVars.GetProperty("PlannedFinish"), Date)
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("PlannedFinish", DbType.DateTime, Value)
        End Set
    End Property

    ''' <summary>
    ''' Double, so a value such as 12.25 hours is stored exactly; an unset value reads as 0.
    ''' </summary>
    Public Property PlannedHours() As Double Implements IProjectBase.PlannedHours
        Get
            Return CType(mCPVars.GetProperty("PlannedHours"), Double)
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("PlannedHours", DbType.Double, Value)
        End Set
    End Property

    ''' <summary>
    ''' Start date stored as DbType.DateTime; both templates list PlannedStart before PlannedFinish
    ''' and PlannedHours.
    ''' </summary>
    Public Property PlannedStart() As Date Implements IProjectBase.PlannedStart
        Get
            Return CType(mCPVars.GetProperty("PlannedStart"), Date)
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("PlannedStart", DbType.DateTime, Value)
        End Set
    End Property

    ''' <summary>
    ''' Identity stored without a DbType; in both templates its block sits between BillingContact
    ''' and WorkPerformedFor.
    ''' </summary>
    Public Property ProjectContact() As Albezo.CommonServices.DataTypes.Identity Implements IProjectBase.ProjectContact
        Get
            Return CType(mCPVars.GetProperty("ProjectContact"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("ProjectContact", Value)
        End Set
    End Property

    ''' <summary>
    ''' String identifier, first scalar after the Customer and Engagement blocks in both templates.
    ''' </summary>
    Public Property ProjectId() As String Implements Base.BusinessBase.IProjectBase.ProjectId
        Get
            ' Returns the stored text as is; no GUID parsing or formatting happens on read.
            Return CType(mCPVars.GetProperty("ProjectId"), String)
        End Get
        Set(ByVal Value As String)
            ' The value is kept as a string but registered with DbType.Guid, so it should hold
            ' GUID text. The getter casts back to String and returns whatever text was stored.
            mCPVars.SetProperty("ProjectId", DbType.Guid, Value)
        End Set
    End Property

    ''' <summary>
    ''' ProjectManager, ProjectPriority, SubProjectOrder and MSP_ProjectId are not in either XML
    ''' template.
    ''' </summary>
    Public Property ProjectManager() As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IProjectBase.ProjectManager
        Get
            ' Identity read through CType, like the other Identity properties.
            Return CType(mCPVars.GetProperty("ProjectManager"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("ProjectManager", Value)
        End Set
    End Property

    ''' <summary>
    ''' Double priority stored as DbType.Double; an unset value reads as 0, and no range is enforced
    ''' here.
    ''' </summary>
    Public Property ProjectPriority() As Double Implements IProjectBase.ProjectPriority
        Get
            Return CType(mCPVars.GetProperty("ProjectPriority"), Double)
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("ProjectPriority", DbType.Double, Value)
        End Set
    End Property

    ''' <summary>
    ''' Status held as plain text; no set of allowed values is enforced here.
    ''' </summary>
    Public Property ProjectStatus() As String Implements IProjectBase.ProjectStatus
        Get
            Return CType(mCPVars.GetProperty("ProjectStatus"), String)
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("ProjectStatus", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' String form of the type, kept beside the Identity CPProjectType under a different key.
    ''' </summary>
    Public Property ProjectType() As String Implements IProjectBase.ProjectType
        Get
            Return CType(mCPVars.GetProperty("ProjectType"), String)
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("ProjectType", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' Decimal stored as DbType.Decimal; create template only, listed after OtherExpenseBudget.
    ''' </summary>
    Public Property ProjectValue() As Decimal Implements IProjectBase.ProjectValue
        Get
            ' An unset value reads as 0, so a project with no value set and one set to 0 look
            ' alike here.
            Return CType(mCPVars.GetProperty("ProjectValue"), Decimal)
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("ProjectValue", DbType.Decimal, Value)
        End Set
    End Property

    ''' <summary>
    ''' Create template only; this setter writes mCPVars alone and does not touch
    ''' _origProposedPhase.
    ''' </summary>
    Public Property ProposedPhase() As String Implements IProjectBase.ProposedPhase
        Get
            Return CType(mCPVars.GetProperty("ProposedPhase"), String)
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("ProposedPhase", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' Boolean flag kept under its own key; setting it does not change SecondLevelApprover or
    ''' AltSecondLevelApprover.
    ''' </summary>
    Public Property SecondLevelApproval() As Boolean Implements IProjectBase.SecondLevelApproval
        Get
            Return CType(mCPVars.GetProperty("SecondLevelApproval"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("SecondLevelApproval", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' Identity stored without a DbType, listed between SecondLevelApproval and
    ''' AltSecondLevelApprover in both templates.
    ''' </summary>
    Public Property SecondLevelApprover() As Albezo.CommonServices.DataTypes.Identity Implements IProjectBase.SecondLevelApprover
        Get
            Return CType(mCPVars.GetProperty("SecondLevelApprover"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("SecondLevelApprover", Value)
        End Set
    End Property


    ''' <summary>
    ''' Short-typed count read back through CType.
    ''' </summary>
    Public Property StatusFrequency() As Short Implements IProjectBase.StatusFrequency
        Get
            ' An unset value reads as 0.
            Return CType(mCPVars.GetProperty("StatusFrequency"), Short)
        End Get
        Set(ByVal Value As Short)
            ' Short maps to DbType.Int16, so the frequency is limited to -32768 to 32767.
            mCPVars.SetProperty("StatusFrequency", DbType.Int16, Value)
        End Set
    End Property


    ''' <summary>
    ''' Integer order stored as DbType.Int32; an unset value reads as 0, and nothing here checks for
    ''' duplicates among sub-projects.
    ''' </summary>
    Public Property SubProjectOrder() As Integer Implements IProjectBase.SubProjectOrder
        Get
            Return CType(mCPVars.GetProperty("SubProjectOrder"), Integer)
        End Get
        Set(ByVal Value As Integer)
            mCPVars.SetProperty("SubProjectOrder", DbType.Int32, Value)
        End Set
    End Property


    ''' <summary>
    ''' SumMgrAddNewTask, SumMgrDeleteTask and SumMgrEditTask appear only in the create template,
    ''' after the CoMgr flags.
    ''' </summary>
    Public Property SumMgrAddNewTask() As Boolean Implements IProjectBase.SumMgrAddNewTask
        Get
            Return CType(mCPVars.GetProperty("SumMgrAddNewTask"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("SumMgrAddNewTask", DbType.Boolean, Value)
        End Set
    End Property


    ''' <summary>
    ''' An independent key; setting it does not touch the CoMgr flag with the same suffix.
    ''' </summary>
    Public Property SumMgrDeleteTask() As Boolean Implements IProjectBase.SumMgrDeleteTask
        Get
            Return CType(mCPVars.GetProperty("SumMgrDeleteTask"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("SumMgrDeleteTask", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' SumMgrEditTask has no CoMgr counterpart among these properties, while CoMgrAssignSumTask has
    ''' no SumMgr counterpart.
    ''' </summary>
    Public Property SumMgrEditTask() As Boolean Implements IProjectBase.SumMgrEditTask
        Get
            Return CType(mCPVars.GetProperty("SumMgrEditTask"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("SumMgrEditTask", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' Held as a raw string outside mCPVars; the templates carry user-defined fields in a separate
    ''' udf element.
    ''' </summary>
    Public Property sxmlUDF() As String Implements Base.BusinessBase.IProjectBase.sxmlUDF
        Get
            ' Returns the string as stored; nothing parses or checks the XML on get or set.
            Return _sxmlUDF
        End Get
        Set(ByVal Value As String)
            ' Replaces the whole string; no merge with earlier UDF content takes place.
            _sxmlUDF = Value
        End Set
    End Property

    ''' <summary>
    ''' User-facing identifier kept apart from ProjectId and registered as DbType.String rather than
    ''' Guid.
    ''' </summary>
    Public Property UserDefinedProjectId() As String Implements Base.BusinessBase.IProjectBase.UserDefinedProjectId
        Get
            Return CType(mCPVars.GetProperty("UserDefinedProjectId"), String)
        End Get
        Set(ByVal Value As String)
            ' Any text is accepted; uniqueness is not checked here.
            mCPVars.SetProperty("UserDefinedProjectId", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' Identity stored without a DbType; the last contact block before SecondLevelApproval in both
    ''' templates.
    ''' </summary>
    Public Property WorkPerformedFor() As Albezo.CommonServices.DataTypes.Identity Implements IProjectBase.WorkPerformedFor
        Get
            Return CType(mCPVars.GetProperty("WorkPerformedFor"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("WorkPerformedFor", Value)
        End Set
    End Property

    ''' <summary>
    ''' AllLocations, AllWorkCodes and WorkCode implement IProjectWorkCodeLocation.
    ''' WorkCodeCategory, AllowExpenseLocOverride and AllowNonProjectLocations do not, so they are
    ''' reachable only through ApiProject.
    ''' </summary>
    Public Property AllLocations() As Boolean Implements Base.BusinessBase.IProjectWorkCodeLocation.AllLocations
        Get
            ' Create template only; the project template has no AllLocations element.
            Return CType(mCPVars.GetProperty("AllLocations"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("AllLocations", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' Its Implements clause binds it to IProjectWorkCodeLocation.AllowExpenseLocOverride, so
    ''' callers holding that interface reach this property; it is in the create template only.
    ''' </summary>
    Public Property AllowExpenseLocOverride() As Boolean Implements IProjectWorkCodeLocation.AllowExpenseLocOverride
        Get
            Return CType(mCPVars.GetProperty("AllowExpenseLocOverride"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("AllowExpenseLocOverride", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' Likewise bound to IProjectWorkCodeLocation.AllowNonProjectLocations; the create template has
    ''' it and the project template does not.
    ''' </summary>
    Public Property AllowNonProjectLocations() As Boolean Implements IProjectWorkCodeLocation.AllowNonProjectLocations
        Get
            Return CType(mCPVars.GetProperty("AllowNonProjectLocations"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("AllowNonProjectLocations", DbType.Boolean, Value)
        End Set
    End Property


    ''' <summary>
    ''' Create template only, next to AllLocations; the two flags use separate keys.
    ''' </summary>
    Public Property AllWorkCodes() As Boolean Implements Base.BusinessBase.IProjectWorkCodeLocation.AllWorkCodes
        Get
            Return CType(mCPVars.GetProperty("AllWorkCodes"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("AllWorkCodes", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' Identity stored without a DbType; the create template has WorkCode blocks at the Project,
    ''' Task and Assignment levels.
    ''' </summary>
    Public Property WorkCode() As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IProjectWorkCodeLocation.WorkCode
        Get
            ' Reads only the project-level key; task and assignment WorkCode values are not held
            ' in this bag entry.
            Return CType(mCPVars.GetProperty("WorkCode"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("WorkCode", Value)
        End Set
    End Property

    ''' <summary>
    ''' Its Implements clause names IWorkCodeLocation rather than IProjectWorkCodeLocation, so it is
    ''' bound to that interface's member.
    ''' </summary>
    Public Property WorkCodeCategory() As Albezo.CommonServices.DataTypes.Identity Implements IWorkCodeLocation.WorkCodeCategory
        Get
            Return CType(mCPVars.GetProperty("WorkCodeCategory"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            ' Identity stored without a DbType; both templates place WorkCodeCategory just before
            ' WorkCode.
            mCPVars.SetProperty("WorkCodeCategory", Value)
        End Set
    End Property

#End Region

End Class
