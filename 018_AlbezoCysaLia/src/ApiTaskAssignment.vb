' Loads, validates and saves one task assignment, which links a resource to a task, and exposes it
' to COM clients. Field values live in the inherited mCPVars store under string keys, and
' setMetadataFields registers those keys. GetById merges two lookups with PopulateAssignment's
' row, copies it in through AssignValues, then loads UDFs. Add, Update and Delete set mAction,
' validate, build the save XML in createSaveXMLStr, and pass it to saveAssignmentsByXML, which
' runs dependency/leveling validation under a process id before SaveAssignment, then save or
' delete UDFs. Each method works on a clone of mCPEx and copies it back, so callers read errors
' and warnings from mCPEx, while StatusTask recomputes hours, percent and actual finish and writes
' them through the legacy assignment interface.
Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports System.Data
Imports Albezo.Base.UIBase
Imports System.Diagnostics
Imports System.Xml


''' <summary>
''' Serializable, with a COM dual class interface whose GUID comes from ClassId; the OnDeserialized
''' handler at the end of the class refills values that can come back as Nothing after
''' deserialization.
''' </summary>
<Serializable(), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid(ApiTaskAssignment.ClassId)> _
Public Class ApiTaskAssignment
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.ITaskAssignmentBase
    Implements Albezo.Base.BusinessBase.IWorkCodeLocation

#Region "Constants"
    ''' <summary>
    ''' GUID string used by the Guid attribute on the class; changing it changes the COM class
    ''' identity that registered clients bind to.
    ''' </summary>
    Friend Const ClassId As String = "5C7365C7-94A4-11D4-ACDA-000102A0E425"
    Friend Const InterfaceId As String = "C32DF3F6-7E99-4E3F-93B7-18888052C216"
    ''' <summary>
    ''' XML layout for one assignment: each Identity-valued field has id, name and alternatename
    ''' children, and the trailing iUpdate and udf elements are among the sections
    ''' setPropertiesByXML scans for after xmlNodeToEntity has read the rest.
    ''' </summary>
    Private Const _TaskAssignmentXMLTemplate As String = "<root><Assignment><TaskAssignmentId/><Task><id/><name/><alternatename/></Task><Resource><id/><name/><alternatename/></Resource><BillingRole><id/><name/><alternatename/></BillingRole><Functions><id/><name/><alternatename/></Functions><Locked/><SoftBooked/><ManagerComment/><PlannedStart/><PlannedFinish/><PlannedHours/><StatusNotRequired/><ForecastStart/><ForecastFinish/><RemainingHours/><PercentComplete/><WorkLocationGroup><id/><name/><alternatename/></WorkLocationGroup><WorkLocation><id/><name/><alternatename/></WorkLocation><WorkCodeCategory><id/><name/><alternatename/></WorkCodeCategory><WorkCode><id/><name/><alternatename/></WorkCode><AllowTALocOverride/><AllowTAWorkCodeOverride/><iUpdate/><udf/></Assignment></root>"
    ''' <summary>
    ''' Entity kind reported by the Entity property and used by deleteUDF; the other UDF helpers
    ''' pass CPEntity.TaskAssignment directly, which is the same value.
    ''' </summary>
    Private Const _Entity As CPEntity = CPEntity.TaskAssignment
    ''' <summary>
    ''' Version string returned by mVersion for IBusinessBase.
    ''' </summary>
    Private Const _mVersion As String = "15.00"
#End Region

#Region "Properties"
    ''' <summary>
    ''' Kept as an auto-property outside mCPVars; initial gives it an empty Signature and
    ''' AssignValues replaces it only when the row's CreatedBy column is not null.
    ''' </summary>
    Public Property CreatedBy As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.CreatedBy

    ''' <summary>
    ''' Plain flag outside mCPVars; Delete sets its backing field to True only after both the
    ''' assignment removal and deleteUDF return 0.
    ''' </summary>
    Public Property Deleted As Boolean Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.Deleted
    Public ReadOnly Property Entity As Albezo.CommonServices.Enumerations.CPEntity Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.Entity
        Get
            Return _Entity
        End Get
    End Property


    Public ReadOnly Property mVersion As String Implements IBusinessBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property
    ''' <summary>
    ''' Handled like CreatedBy: an empty Signature from initial, replaced by AssignValues from the
    ''' UpdatedBy, UpdatedByName, UpdatedByAltName and UpdatedOn columns when UpdatedBy is not null.
    ''' </summary>
    Public Property UpdatedBy As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.UpdatedBy
    ''' <summary>
    ''' Like the other scalar properties, the value lives in mCPVars under a string key that must
    ''' match the key registered in setMetadataFields and the one createSaveXMLStr passes to
    ''' AppendXMLNode; the getter relies on implicit conversion of the stored value to Boolean.
    ''' </summary>
    Public Property AllowTALocOverride As Boolean Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.AllowTALocOverride
        Get
            Return mCPVars.GetProperty("AllowTALocOverride")
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("AllowTALocOverride", DbType.Boolean, Value, , , False)
        End Set
    End Property
    Public Property AllowTAWorkCodeOverride As Boolean Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.AllowTAWorkCodeOverride
        Get
            Return mCPVars.GetProperty("AllowTAWorkCodeOverride")
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("AllowTAWorkCodeOverride", DbType.Boolean, Value, , , False)
        End Set
    End Property
    ''' <summary>
    ''' Identity-valued fields are stored whole through the Identity overload of SetProperty and
    ''' read back with CType, so the stored object must be an Identity. initial puts an empty
    ''' Identity here so readers of BillingRole.Id get an object. createSaveXMLStr writes
    ''' BillingRole only when its Id passes IsValidId.
    ''' </summary>
    Public Property BillingRole As Albezo.CommonServices.DataTypes.Identity Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.BillingRole
        Get
            Return CType(mCPVars.GetProperty("BillingRole"), Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("BillingRole", value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' Same Identity pattern; the key Functions is paired with the name Function in
    ''' setMetadataFields and is written to the save XML as FunctionId.
    ''' </summary>
    Public Property Functions As Albezo.CommonServices.DataTypes.Identity Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.Functions
        Get
            Return CType(mCPVars.GetProperty("Functions"), Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Functions", value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' On Add, createSaveXMLStr turns this flag into IncludeInRD: Locked True writes 0, otherwise
    ''' 1.
    ''' </summary>
    Public Property Locked As Boolean Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.Locked
        Get
            Return mCPVars.GetProperty("Locked")
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("Locked", DbType.Boolean, Value, , , False)
        End Set
    End Property
    ''' <summary>
    ''' Registered in setMetadataFields with the name Comments instead of the key; AssignValues
    ''' fills it from the ManagerComment column and uses an empty value for null.
    ''' </summary>
    Public Property ManagerComment As String Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.ManagerComment
        Get
            Return mCPVars.GetProperty("ManagerComment")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("ManagerComment", DbType.String, Value, , , False)
        End Set
    End Property
    ''' <summary>
    ''' validateMe requires a non-empty value (-423) and rejects a PlannedStart later than it with
    ''' -442; on Add it also seeds ForecastFinish in the save XML.
    ''' </summary>
    Public Property PlannedFinish As Date Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.PlannedFinish
        Get
            Return mCPVars.GetProperty("PlannedFinish")
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("PlannedFinish", DbType.DateTime, Value, , , False)
        End Set
    End Property
    ''' <summary>
    ''' validateMe rejects stored values above 99999.999 with -458; on Add the same number is copied
    ''' into RemainingHours in the save XML.
    ''' </summary>
    Public Property PlannedHours As Double Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.PlannedHours
        Get
            Return mCPVars.GetProperty("PlannedHours")
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("PlannedHours", DbType.Double, Value, , , False)
        End Set
    End Property
    ''' <summary>
    ''' Required by validateMe (-425 when empty); on Add it also seeds ForecastStart in the save
    ''' XML.
    ''' </summary>
    Public Property PlannedStart As Date Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.PlannedStart
        Get
            Return mCPVars.GetProperty("PlannedStart")
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("PlannedStart", DbType.DateTime, Value, , , False)
        End Set
    End Property
    ''' <summary>
    ''' Required by validateMe (-465). checkResourceAvailable, createSaveXMLStr and its workgroup
    ''' lookup all read Resource.Id. Add proceeds only if this resource has no live assignment on
    ''' the same task.
    ''' </summary>
    Public Property Resource As Albezo.CommonServices.DataTypes.Identity Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.Resource
        Get
            Return CType(mCPVars.GetProperty("Resource"), Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Resource", value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' validateMe raises -469 when mCPVars holds no value for this key, so callers must set it
    ''' explicitly, even to False.
    ''' </summary>
    Public Property SoftBooked As Boolean Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.SoftBooked
        Get
            Return mCPVars.GetProperty("SoftBooked")
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("SoftBooked", DbType.Boolean, Value, , , False)
        End Set
    End Property
    ''' <summary>
    ''' Auto-property backed by _sxmlUDF, which initial, setPropertiesByXML, GetUDF and the UDF save
    ''' and validate helpers read or write directly; Add rewrites it through
    ''' COMUtility.AddActionForUDF before saving.
    ''' </summary>
    Public Property sxmlUDF As String Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.sxmlUDF
    ''' <summary>
    ''' Required by validateMe (-466); createSaveXMLStr and createValidationStr load the task by
    ''' this id, and saveAssignmentsByXML passes it to SaveAssignment.
    ''' </summary>
    Public Property Task As Albezo.CommonServices.DataTypes.Identity Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.Task
        Get
            Return CType(mCPVars.GetProperty("Task"), Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Task", value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' Exposed as a string but stored with DbType.Guid. initial sets it empty, and Add fills it
    ''' with a new GUID when the caller supplies none. GetById, Delete and GetBaselineHistory
    ''' overwrite it with any non-empty argument.
    ''' </summary>
    Public Property TaskAssignmentId As String Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.TaskAssignmentId
        Get
            Return mCPVars.GetProperty("TaskAssignmentId")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("TaskAssignmentId", DbType.Guid, Value, , , False)
        End Set
    End Property
    ''' <summary>
    ''' createSaveXMLStr forces this to True, with warning -470, when the task's project type is SN.
    ''' </summary>
    Public Property StatusNotRequired As Boolean Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.StatusNotRequired
        Get
            Return mCPVars.GetProperty("StatusNotRequired")
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("StatusNotRequired", DbType.Boolean, Value, , , False)
        End Set
    End Property
    ''' <summary>
    ''' The four work code and location Identity fields are required by validateMe only for Add and
    ''' Change with validation enabled (-1100 to -1103); each is written to the save XML only when
    ''' its Id passes IsValidId.
    ''' </summary>
    Public Property WorkCode As Albezo.CommonServices.DataTypes.Identity Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.WorkCode
        Get
            Return CType(mCPVars.GetProperty("WorkCode"), Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("WorkCode", value, "", "")
        End Set
    End Property

    Public Property WorkCodeCategory As Albezo.CommonServices.DataTypes.Identity Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.WorkCodeCategory
        Get
            Return CType(mCPVars.GetProperty("WorkCodeCategory"), Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("WorkCodeCategory", value, "", "")
        End Set
    End Property

    Public Property WorkLocation As Albezo.CommonServices.DataTypes.Identity Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.WorkLocation
        Get
            Return CType(mCPVars.GetProperty("WorkLocation"), Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("WorkLocation", value, "", "")
        End Set
    End Property


    Public Property WorkLocationGroup As Albezo.CommonServices.DataTypes.Identity Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.WorkLocationGroup
        Get
            Return CType(mCPVars.GetProperty("WorkLocationGroup"), Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("WorkLocationGroup", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Stored RemainingHours, read by createSaveXMLStr for a Change and written back unchanged into
    ''' the save XML, so an update does not send the RemainingHours property.
    ''' </summary>
    Private _RemainingHours As Double
    ''' <summary>
    ''' Filled by AssignValues and, for a Change, by createSaveXMLStr from the database; written as
    ''' IncludeInRD 1 or 0 in the Change save XML.
    ''' </summary>
    Private _IncludeInRD As Boolean
    ''' <summary>
    ''' Save XML built by createSaveXMLStr and consumed by saveAssignmentsByXML; Add, Update and
    ''' Delete set it immediately before each save.
    ''' </summary>
    Private _sxmlAssignments As String
    ''' <summary>
    ''' Passed to SaveAssignment as its third argument; this class never assigns it, so here it
    ''' holds False.
    ''' </summary>
    Private _TaskCompleted As Boolean
    ''' <summary>
    ''' GUID string created for each dependency/leveling validation; the same id keys the temporary
    ''' data that cleanTempData removes and is passed to SaveAssignment.
    ''' </summary>
    Friend _ProcessId As String
    ''' <summary>
    ''' True once validateDependency has passed; reset to False after each save unless _bIsBatch is
    ''' set.
    ''' </summary>
    Friend mValidated As Boolean
    ''' <summary>
    ''' When True, saveAssignmentsByXML keeps mValidated and the temporary data between saves, so
    ''' validation runs once per object.
    ''' </summary>
    Friend _bIsBatch As Boolean = False
    ''' <summary>
    ''' Copied onto the ApiTask before validateDependency runs.
    ''' </summary>
    Private _IgnoreWarning As Boolean

    Public Property IgnoreWarning As Boolean
        Get
            Return _IgnoreWarning
        End Get
        Set(value As Boolean)
            _IgnoreWarning = value
        End Set
    End Property

    ''' <summary>
    ''' ForecastFinish, ForecastStart, RemainingHours and PercentComplete are registered with
    ''' SetXMLTag rather than SetMetadata; on Add the save XML derives the forecast values from the
    ''' planned ones instead of reading these properties.
    ''' </summary>
    Public Property ForecastFinish As Date Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.ForecastFinish
        Get
            Return mCPVars.GetProperty("ForecastFinish")
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("ForecastFinish", DbType.DateTime, Value, , , False)
        End Set
    End Property
    Public Property RemainingHours As Double Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.RemainingHours
        Get
            Return mCPVars.GetProperty("RemainingHours")
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("RemainingHours", DbType.Double, Value, , , False)
        End Set
    End Property
    Public Property ForecastStart As Date Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.ForecastStart
        Get
            Return mCPVars.GetProperty("ForecastStart")
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("ForecastStart", DbType.DateTime, Value, , , False)
        End Set
    End Property
    Public Property PercentComplete As Double Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.PercentComplete
        Get
            Return mCPVars.GetProperty("PercentComplete")
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("PercentComplete", DbType.Double, Value, , , False)
        End Set
    End Property
    ''' <summary>
    ''' The Baseline fields have no entry in setMetadataFields; GetById fills them through
    ''' AssignValues from the TaskAssignment lookup, and no save path in this class writes them.
    ''' </summary>
    Public Property BaselineFinish As Date Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.BaselineFinish
        Get
            Return mCPVars.GetProperty("BaselineFinish")
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("BaselineFinish", DbType.DateTime, Value, , , False)
        End Set
    End Property
    Public Property BaselineHours As Double Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.BaselineHours
        Get
            Return mCPVars.GetProperty("BaselineHours")
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("BaselineHours", DbType.Double, Value, , , False)
        End Set
    End Property
    Public Property BaselineStart As Date Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.BaselineStart
        Get
            Return mCPVars.GetProperty("BaselineStart")
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("BaselineStart", DbType.DateTime, Value, , , False)
        End Set
    End Property
    ''' <summary>
    ''' Filled by GetById from the baseline resource id plus the name and alternate name looked up
    ''' in Resources; left as the empty Identity from initial when the id column is null.
    ''' </summary>
    Public Property BaselineResourceAssigned As Albezo.CommonServices.DataTypes.Identity Implements Albezo.Base.BusinessBase.ITaskAssignmentBase.BaselineResourceAssigned
        Get
            Return CType(mCPVars.GetProperty("BaselineResourceAssigned"), Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("BaselineResourceAssigned", value, "", "")
        End Set
    End Property

#End Region

#Region "Methods"

    '***************************************************
    ' Purpose: Initial Albezo variables and other private data.
    ' Parameters:
    ' Returns: (none)
    ' 
    '***************************************************
    Protected Overrides Sub initial()
        ' Base initialisation runs first, before this method writes any property into mCPVars.
        MyBase.initial()
        ' Fresh exception holder; every method clones it into a local _ApiException and copies the
        ' result back, so callers read outcomes from this one object.
        mCPEx = New ApiException
        Me.CreatedBy = New Signature
        Me.UpdatedBy = New Signature
        ' UDF and assignment XML start as empty strings, which interSaveUDF and validateUDF pass
        ' on as they are.
        _sxmlUDF = String.Empty
        ' An empty id makes Add generate a new GUID.
        TaskAssignmentId = String.Empty
        _sxmlAssignments = String.Empty

        ' Metadata is registered before the Identity properties are given empty objects below.
        setMetadataFields()

        ' Every Identity property gets an empty Identity, so code that reads .Id, as validateMe
        ' and createSaveXMLStr do, does not find Nothing on a fresh object.
        Me.BillingRole = New Albezo.CommonServices.DataTypes.Identity
        Me.Functions = New Albezo.CommonServices.DataTypes.Identity
        Me.Resource = New Albezo.CommonServices.DataTypes.Identity
        Me.Task = New Albezo.CommonServices.DataTypes.Identity
        Me.WorkCode = New Albezo.CommonServices.DataTypes.Identity
        Me.WorkCodeCategory = New Albezo.CommonServices.DataTypes.Identity
        Me.WorkLocation = New Albezo.CommonServices.DataTypes.Identity
        Me.WorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity
        Me.BaselineResourceAssigned = New Albezo.CommonServices.DataTypes.Identity
    End Sub

    '===================================================
    ' Purpose: Sets metadata for CP fields.
    ' Parameters:
    ' Returns: (None)
    ' 
    '===================================================
    Private Sub setMetadataFields()
        ' Each SetMetadata call pairs a property key with a second name, an XML tag and a DbType.
        ' The second name differs from the key for several fields, for example ManagerComment with
        ' Comments and PlannedHours with PlannedHrs. The key must match the one the property
        ' accessors use.
        With mCPVars
            .SetMetadata("AllowTALocOverride", "AllowTALocOverride", "AllowTALocOverride", DbType.Boolean)
            .SetMetadata("AllowTAWorkCodeOverride", "AllowTAWorkCodeOverride", "AllowTAWorkCodeOverride", DbType.Boolean)
            ' Identity-valued fields are registered as DbType.Object.
            .SetMetadata("BillingRole", "BillingRole", "BillingRole", DbType.Object)
            .SetMetadata("ManagerComment", "Comments", "ManagerComment", DbType.String)
            .SetMetadata("WorkCodeCategory", "DefWorkCat", "WorkCodeCategory", DbType.Object)
            .SetMetadata("WorkCode", "DefWorkCode", "WorkCode", DbType.Object)
            .SetMetadata("WorkLocationGroup", "DefWorkGrp", "WorkLocationGroup", DbType.Object)
            .SetMetadata("WorkLocation", "DefWorkLoc", "WorkLocation", DbType.Object)
            .SetMetadata("Functions", "Function", "Functions", DbType.Object)
            .SetMetadata("Locked", "Locked", "Locked", DbType.Boolean)
            .SetMetadata("PlannedFinish", "PlannedFinish", "PlannedFinish", DbType.DateTime)
            .SetMetadata("PlannedHours", "PlannedHrs", "PlannedHours", DbType.Double)
            .SetMetadata("PlannedStart", "PlannedStart", "PlannedStart", DbType.DateTime)
            .SetMetadata("Resource", "Resource", "Resource", DbType.Object)
            .SetMetadata("SoftBooked", "SoftBooked", "SoftBooked", DbType.Boolean)
            .SetMetadata("StatusNotRequired", "StatusNotRequired", "StatusNotRequired", DbType.Boolean)
            ' The id, Task and the forecast fields get only an XML tag and type through SetXMLTag,
            ' with no second name.
            .SetXMLTag("TaskAssignmentId", "TaskAssignmentId", DbType.Guid)

            .SetXMLTag("Task", "Task", DbType.Object)
            .SetXMLTag("ForecastFinish", "ForecastFinish", DbType.DateTime)
            .SetXMLTag("ForecastStart", "ForecastStart", DbType.DateTime)
            .SetXMLTag("RemainingHours", "RemainingHours", DbType.Double)
            .SetXMLTag("PercentComplete", "PercentComplete", DbType.Double)
        End With
    End Sub

#Region "Shared Time Entry Methods"
    '***************************************************
    ' Purpose: This function updates,inserts,deletes assignments for a task defined by sxmlAssignments.
    ' Parameters:  (None)
    ' Returns: (0 - success, negative numbers - failures) 
    ' 
    '***************************************************
    Private Function saveAssignmentsByXML() As Integer
        ' Default 0; set to -14 when validation fails, to SaveAssignment's result minus one after
        ' a save, or to -1 on an exception.
        Dim bRet As Integer
        Dim bValidate As Boolean
        ' Local copy of mCPEx; its errors and logs are copied back in the Finally.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim oAssignment As Albezo.Task.Assignment
        ' The ApiTask runs validateDependency and cleanTempData on the same connection.
        Dim oApiTask As ApiTask = New ApiTask
        oApiTask.CPConnection = Me.mCPCon
        ' Type key ASG is passed to both validateDependency and cleanTempData, so the two calls
        ' address the same temporary data.
        Dim sTask As String = "ASG"

        Try
            ' In batch mode, dependency and leveling validation runs once per object. After it
            ' passes, mValidated stays True, so later saves skip it and reuse the _ProcessId it created.
            If Not mValidated Then
                ' A new process id for each validation ties the temporary data to this run.
                _ProcessId = Guid.NewGuid.ToString
                ' Validation works from the smaller XML built by createValidationStr, not from
                ' _sxmlAssignments.
                Dim validationStr As String = createValidationStr()
                Try
                    oApiTask.IgnoreWarning = Me.IgnoreWarning
                    bValidate = oApiTask.validateDependency(_ProcessId, sTask, validationStr)
                    If bValidate Then
                        mValidated = True
                        _ApiException.SetLogs(CPLogLevelType.Info, "The Dependency/Leveling validation passed.")
                    End If

                Catch ex As Exception
                    ' An exception during validation is handled as a failed validation.
                    bValidate = False
                    _ApiException.CopyError(ex, False)
                Finally
                    ' Both a False result and an exception end here: -14 is returned and the
                    ' temporary data for this process id is removed at once.
                    If Not bValidate Then
                        bRet = -14
                        _ApiException.SetError(-14, "The Dependency/Leveling validation failed.", False)
                        oApiTask.cleanTempData(_ProcessId, sTask)
                    End If
                End Try
            End If

            ' The save only runs once validation passed, either in this call or, in batch mode, in
            ' an earlier one.
            If mValidated Then
                ' Built from the connection's provider string, connection string and command
                ' timeout.
                oAssignment = New Albezo.Task.Assignment(Me.mCPCon.ServerSettings.ProviderString, Me.mCPCon.ConnectionString, Me.mCPCon.ServerSettings.CommandTimeOut)
                oAssignment.AssignmentXml = _sxmlAssignments
                If oAssignment IsNot Nothing Then
                    ' SaveAssignment's result is shifted down by one: a result of 1 becomes 0
                    ' (success), 0 becomes -1, and lower values stay negative.
                    bRet = oAssignment.SaveAssignment(Me.Task.Id, Me.mCPCon.AlbezoUserId, _TaskCompleted, True, _ProcessId, Guid.Empty) - 1
                End If
            End If

        Catch ex As Exception
            ' Any exception outside the validation block returns -1.
            bRet = -1
            _ApiException.CopyError(ex, True)
        Finally
            ' In batch mode the temporary data for _ProcessId is kept after the save. Outside
            ' batch mode it is removed here whatever the outcome, and the next save validates again.
            If Not _bIsBatch Then
                oApiTask.cleanTempData(_ProcessId, sTask)
                mValidated = False
            End If
            oApiTask = Nothing

            ' Errors are copied to mCPEx every time, but logs are written only when this call
            ' recorded an error.
            mCPEx.CopyError(_ApiException)
            If _ApiException.HasError Then
                _ApiException.WriteLogs()
            End If
            _ApiException.Dispose()
        End Try

        Return bRet
    End Function

#End Region

    '***************************************************
    ' Purpose: This function saves UDF for an assignment.
    ' Parameters: 
    ' Returns: (0 - success, negative numbers - failures)
    ' 
    '***************************************************
    Private Function interSaveUDF(Optional ByVal sUDF As String = "", Optional ByVal bValidate As Boolean = False) As Integer
        ' Returns ApiUDF.Save's result, or -1 on an exception. Add and Update call it with the
        ' defaults (stored UDF XML, no validation). SaveUDF passes its argument with validation
        ' on.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim bRet As Integer

        Try
            ' An empty argument falls back to the stored _sxmlUDF, so an empty string is never
            ' passed through to Save.
            If sUDF = String.Empty Then
                sUDF = _sxmlUDF
            End If

            'save udf
            Dim oUDF As New ApiUDF
            ' The UDF record is keyed by entity kind and TaskAssignmentId, so the id must be final
            ' before this runs; Add calls it only after the assignment save succeeded.
            oUDF.Entity = CPEntity.TaskAssignment
            oUDF.EntityId = Me.TaskAssignmentId
            oUDF.CPConnection = mCPCon
            oUDF.sxmlUDFFields = sUDF
            ' bValidate goes straight to ApiUDF.Save.
            bRet = oUDF.Save(bValidate)
            oUDF.Dispose()
            oUDF = Nothing

        Catch ex As Exception
            _ApiException.CopyError(ex)
            bRet = -1
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.Dispose()
        End Try

        Return bRet
    End Function

    '***************************************************
    ' Purpose: This function deletes UDF for an assignment.
    ' Parameters: 
    ' Returns: (0 - success, negative numbers - failures)
    ' 
    '***************************************************
    Private Function deleteUDF() As Integer
        ' Removes the UDF values for this TaskAssignmentId through ApiUDF.Delete and returns its
        ' result, or -1 on an exception; Delete calls it only after the assignment itself was
        ' removed.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim bRet As Integer

        Try
            'Delete udf
            Dim oUDF As New ApiUDF
            oUDF.Entity = Me.Entity
            oUDF.EntityId = Me.TaskAssignmentId
            oUDF.CPConnection = Me.mCPCon
            bRet = oUDF.Delete()
            oUDF.Dispose()
            oUDF = Nothing

        Catch ex As Exception
            _ApiException.CopyError(ex)
            bRet = -1
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.Dispose()
        End Try

        Return bRet
    End Function

    '***************************************************
    ' Purpose: Sets properties for CP variables from XML.
    ' Parameters: (String, the xml that define property values) 
    ' Returns: (Integer, 0 - success, other values - failures) 
    ' 
    '===================================================
    Friend Function setPropertiesByXML(ByVal sXML As String) As Integer
        ' Returns -7 when nothing is read, -15 when the Assignment node lacked one or more of the
        ' udf, iUpdate and BypassMetadataCheck sections, and 0 otherwise.
        Dim bRet As Integer
        Dim _ApiException As ApiException = mCPEx.Clone()
        _ApiException.SetSource(New StackFrame)

        ' -7 remains the result for an empty string, a missing or childless Assignment node, or an
        ' exception before the counting below, including the one a Nothing argument raises on
        ' Length.
        bRet = -7

        Try
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sXML, "sXML:")

            If sXML.Length > 0 Then
                Dim _XMLDOM As New XmlDocument
                _XMLDOM.LoadXml(sXML)
                ' The XPath //Assignment takes the first Assignment element at any depth, which is
                ' root/Assignment in the template layout.
                Dim oNode As XmlNode = _XMLDOM.SelectSingleNode("//Assignment")
                If Not oNode Is Nothing AndAlso oNode.HasChildNodes Then
                    ' xmlNodeToEntity fills the properties before the loop, so TaskAssignmentId
                    ' from the XML is already set when the udf section is converted.
                    xmlNodeToEntity(oNode) 'set properties from xml
                    ' Action and UDF are reset so values from an earlier call do not survive XML
                    ' that lacks these sections.
                    mAction = CPObjectAction.Unknown
                    _sxmlUDF = String.Empty
                    Dim i As Integer
                    ' iCount records which sections were seen: a udf with a non-empty result adds
                    ' 10, iUpdate adds 1 and BypassMetadataCheck adds 100, so all three give 111.
                    Dim iCount As Integer = 0
                    For i = 0 To oNode.ChildNodes.Count - 1
                        If oNode.ChildNodes(i).Name = "udf" Then
                            ' SetUDFByXMLNode builds the UDF XML for this entity and id; an empty
                            ' result does not count as a udf section.
                            _sxmlUDF = ApiUDF.SetUDFByXMLNode(oNode.ChildNodes(i), "TaskAssignment", TaskAssignmentId)
                            If _sxmlUDF.Length > 0 Then
                                iCount += 10
                            End If
                        End If

                        If oNode.ChildNodes(i).Name = "iUpdate" Then
                            ' Input codes 1, 2 and 3 mean Add, Change and Remove;
                            ' createValidationStr and createSaveXMLStr write iUpdate with a
                            ' different numbering (0 Add, 1 Change, 2 Remove, 3 other).
                            Select Case oNode.ChildNodes(i).InnerText
                                Case "1"
                                    mAction = CPObjectAction.Add
                                Case "2"
                                    mAction = CPObjectAction.Change
                                Case "3"
                                    mAction = CPObjectAction.Remove
                                Case Else
                                    mAction = CPObjectAction.Unknown
                            End Select
                            _ApiException.SetLogs(CPLogLevelType.Info, mAction, "Action for the taskassignment:")
                            iCount += 1
                        End If

                        If oNode.ChildNodes(i).Name = "BypassMetadataCheck" Then
                            ' 1 selects NoDefaultValues, 2 UseDefaultValues, and anything else a
                            ' full metadata check.
                            Select Case oNode.ChildNodes(i).InnerText
                                Case "1"
                                    BypassMetadataCheck = CPMetadataCheck.NoDefaultValues
                                Case "2"
                                    BypassMetadataCheck = CPMetadataCheck.UseDefaultValues
                                Case Else
                                    BypassMetadataCheck = CPMetadataCheck.DoMetadataCheck
                            End Select
                            _ApiException.SetLogs(CPLogLevelType.Info, BypassMetadataCheck, "MetadataCheck for the taskassignment:")
                            iCount += 100
                        End If

                        'all sections existed. go to next step
                        If iCount > 110 Then
                            ' Only a total above 110 stops the scan early, which with one of each
                            ' section means 111.
                            Exit For
                        End If

                    Next

                    ' Each listed partial total returns -15 with a warning naming the missing
                    ' sections; for example udf plus iUpdate gives 11 and the BypassMetadataCheck
                    ' warning. A total of 111, or any total not listed, reaches the Else and
                    ' returns 0.
                    bRet = -15
                    If iCount = 0 Then 'XML does not have UDF, BypassMetadataCheck and iUpdate information, just going to add the object
                        _ApiException.SetWarnings("UDF, BypassMetadataCheck and iUpdate sections were not found.")
                    ElseIf iCount = 1 Then 'XML does not have UDF and BypassMetadataCheck information, just going to add the object
                        _ApiException.SetWarnings("UDF and BypassMetadataCheck sections were not found.")
                    ElseIf iCount = 10 Then 'XML does not have iUpdate and BypassMetadataCheck information, just going to add the object
                        _ApiException.SetWarnings("iUpdate and BypassMetadataCheck sections were not found.")
                    ElseIf iCount = 100 Then 'XML does not have UDF and iUpdate information, just going to add the object
                        _ApiException.SetWarnings("UDF and iUpdate sections were not found.")
                    ElseIf iCount = 11 Then 'XML does not have BypassMetadataCheck information, just going to add the object
                        _ApiException.SetWarnings("BypassMetadataCheck section was not found.")
                    ElseIf iCount = 101 Then 'XML does not have UDF information, just going to add the object
                        _ApiException.SetWarnings("UDF section was not found.")
                    ElseIf iCount = 110 Then 'XML does not have iUpdate information, just going to add the object
                        _ApiException.SetWarnings("iUpdate section was not found.")
                    Else
                        bRet = 0
                    End If


                End If

            End If

        Catch ex As Exception
            _ApiException.CopyError(ex, True)
        End Try

        ' Unlike most methods here, logs are written whatever the outcome.
        mCPEx.CopyError(_ApiException)
        _ApiException.WriteLogs()
        _ApiException.Dispose()
        Return bRet
    End Function

    '***************************************************
    ' Purpose: Fill class variables based on the dataset.
    ' Parameters: (DataSet) 
    ' Returns: (none) 
    ' 
    '===================================================
    Private Sub AssignValues(ByVal ds As DataSet, ByVal taskId As String)
        ' Every row of the first table is copied in turn, so with several rows the last one wins;
        ' a Nothing dataset or one with no tables leaves the object unchanged.
        If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
            For iRow As Integer = 0 To ds.Tables(0).Rows.Count - 1
                Dim dr As DataRow = ds.Tables.Item(0).Rows(iRow)

                ' taskId comes from GetById's lookup, while the task name comes from the row.
                If COMUtility.DBNull2Nothing(taskId) IsNot Nothing Then
                    Me.Task = New Identity(taskId, dr("TaskName"))
                End If
                ' The id is taken from the row rather than kept from the caller.
                Me.TaskAssignmentId = COMUtility.DBNull2Empty(dr("TaskAssignmentID"), DbType.String)
                ' Identity fields are replaced only when the id column is not null; otherwise they
                ' keep their current value, which on a new object is the empty Identity from
                ' initial. Column names such as AlternamteName must match what PopulateAssignment
                ' returns.
                If COMUtility.DBNull2Nothing(dr("ResourceId")) IsNot Nothing Then
                    Me.Resource = New Identity(dr("ResourceId").ToString, dr("Name"), dr("AlternamteName"))
                End If
                If COMUtility.DBNull2Nothing(dr("BillingRole")) IsNot Nothing Then
                    Me.BillingRole = New Identity(dr("BillingRole").ToString, dr("BillingRoleName"))
                End If
                If COMUtility.DBNull2Nothing(dr("Functionid")) IsNot Nothing Then
                    Me.Functions = New Identity(dr("Functionid").ToString, dr("FDescr"))
                End If
                ' Boolean fields are assigned only when the column is not null, so a null leaves
                ' any value already in mCPVars.
                If Not IsDBNull(dr("Locked")) Then
                    Me.Locked = dr("Locked")
                End If
                If Not IsDBNull(dr("SoftBooked")) Then
                    Me.SoftBooked = dr("SoftBooked")
                End If
                ' Dates and numbers go through DBNull2Empty, so a null becomes that helper's empty
                ' value for the type rather than leaving the old value.
                Me.PlannedStart = COMUtility.DBNull2Empty(dr("PlannedStart"), DbType.DateTime)
                Me.PlannedFinish = COMUtility.DBNull2Empty(dr("PlannedFinish"), DbType.DateTime)
                Me.PlannedHours = COMUtility.DBNull2Empty(dr("PlannedHours"), DbType.Double)
                Me.ForecastStart = COMUtility.DBNull2Empty(dr("ForecastStart"), DbType.DateTime)
                Me.ForecastFinish = COMUtility.DBNull2Empty(dr("ForecastFinish"), DbType.DateTime)
                Me.RemainingHours = COMUtility.DBNull2Empty(dr("RemainingHours"), DbType.Double)
                Me.PercentComplete = COMUtility.DBNull2Empty(dr("PercentComplete"), DbType.Double)
                ' Baseline and forecast values come from the string columns GetById added and are
                ' converted here by DBNull2Empty.
                Me.BaselineStart = COMUtility.DBNull2Empty(dr("BaselineStart"), DbType.DateTime)
                Me.BaselineFinish = COMUtility.DBNull2Empty(dr("BaselineFinish"), DbType.DateTime)
                Me.BaselineHours = COMUtility.DBNull2Empty(dr("BaselineHours"), DbType.Double)
                If COMUtility.DBNull2Nothing(dr("BaselineResourceAssignedId")) IsNot Nothing Then
                    Me.BaselineResourceAssigned = New Identity(dr("BaselineResourceAssignedId").ToString, dr("BaselineResourceAssignedName"), dr("BaselineResourceAssignedAltName"))
                End If

                Me.ManagerComment = COMUtility.DBNull2Empty(dr("ManagerComment"), DbType.String)
                If Not IsDBNull(dr("AllowTALocOverride")) Then
                    Me.AllowTALocOverride = dr("AllowTALocOverride")
                End If
                If Not IsDBNull(dr("AllowTAWorkCodeOverride")) Then
                    Me.AllowTAWorkCodeOverride = dr("AllowTAWorkCodeOverride")
                End If
                If Not IsDBNull(dr("StatusNotRequired")) Then
                    Me.StatusNotRequired = dr("StatusNotRequired")
                End If
                If COMUtility.DBNull2Nothing(dr("WorkLocationGroupID")) IsNot Nothing Then
                    Me.WorkLocationGroup = New Identity(dr("WorkLocationGroupID").ToString, dr("WorkLocationGroup"))
                End If
                If COMUtility.DBNull2Nothing(dr("WorkLocationID")) IsNot Nothing Then
                    Me.WorkLocation = New Identity(dr("WorkLocationID").ToString, dr("WorkLocation"))
                End If
                If COMUtility.DBNull2Nothing(dr("WorkCodeCategoryID")) IsNot Nothing Then
                    Me.WorkCodeCategory = New Identity(dr("WorkCodeCategoryID").ToString, dr("WorkCodeCategory"))
                End If
                If COMUtility.DBNull2Nothing(dr("WorkCodeID")) IsNot Nothing Then
                    Me.WorkCode = New Identity(dr("WorkCodeID").ToString, dr("WorkCode"))
                End If
                If COMUtility.DBNull2Nothing(dr("CreatedBy")) IsNot Nothing Then
                    ' Signatures combine id, name, alternate name and timestamp columns; they are
                    ' replaced only when the id column is not null.
                    Me.CreatedBy = New Signature(dr("CreatedBy").ToString, dr("CreatedByName"), dr("CreatedByAltName"), dr("CreatedOn"))
                End If
                If COMUtility.DBNull2Nothing(dr("UpdatedBy")) IsNot Nothing Then
                    Me.UpdatedBy = New Signature(dr("UpdatedBy").ToString, dr("UpdatedByName"), dr("UpdatedByAltName"), dr("UpdatedOn"))
                End If

                ' IncludeInRD has no property; it only feeds the private field that
                ' createSaveXMLStr uses.
                If Not IsDBNull(dr("IncludeInRD")) Then
                    _IncludeInRD = dr("IncludeInRD")
                End If
            Next
        End If
    End Sub

    '***************************************************
    ' Purpose: Validate property values for add/change.
    ' Parameters: (none) 
    ' Returns: (Boolean) 
    ' 
    '===================================================
    Friend Function validateMe(Optional ByVal validationType As CPValidationType = CPValidationType.All) As Boolean
        ' Returns True when the Try runs to its end and False when it ends in the Catch; codes
        ' recorded here are copied to mCPEx only when the local holder has an error.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim bRet As Boolean
        Dim CPLogsForMetaData As CPLogs

        Try
            ' Required fields and their codes: id -460, resource -465, task -466, PlannedStart
            ' -425, PlannedFinish -423.
            If Not COMUtility.IsValidId(TaskAssignmentId) Then
                _ApiException.SetError(-460, String.Empty, True)
            End If
            If Not COMUtility.IsValidId(Resource.Id) Then
                _ApiException.SetError(-465, String.Empty, True)
            End If
            If Not COMUtility.IsValidId(Me.Task.Id) Then
                _ApiException.SetError(-466, String.Empty, True)
            End If
            If COMUtility.Empty2Nothing(PlannedStart, DbType.DateTime) Is Nothing Then
                _ApiException.SetError(-425, String.Empty, True)
            End If
            If COMUtility.Empty2Nothing(PlannedFinish, DbType.DateTime) Is Nothing Then
                _ApiException.SetError(-423, String.Empty, True)
            End If
            ' Both values are Date properties, so the range check -442 applies whenever they are
            ' read; for example, a start on the 10th with a finish on the 5th fails.
            If IsDate(PlannedStart) And IsDate(PlannedFinish) Then
                If PlannedStart > PlannedFinish Then
                    _ApiException.SetError(-442, String.Empty, True)
                End If
            End If
            ' -458 needs a stored PlannedHours above 99999.999; 99999.999 itself passes.
            If mCPVars.HasValue("PlannedHours") And PlannedHours > 99999.999 Then
                _ApiException.SetError(-458, String.Empty, True)
            End If
            If Not mCPVars.HasValue("SoftBooked") Then
                _ApiException.SetError(-469, String.Empty, True)
            End If

            ' Work codes and locations are checked only for Add and Change, and only when
            ' validation is not None; other actions skip everything in this block.
            If validationType <> CPValidationType.None And (mAction = CPObjectAction.Add Or mAction = CPObjectAction.Change) Then
                If Not COMUtility.IsValidId(WorkCodeCategory.Id) Then
                    _ApiException.SetError(-1100, String.Empty, True)
                End If
                If Not COMUtility.IsValidId(WorkCode.Id) Then
                    _ApiException.SetError(-1101, String.Empty, True)
                End If
                If Not COMUtility.IsValidId(WorkLocationGroup.Id) Then
                    _ApiException.SetError(-1102, String.Empty, True)
                End If
                If Not COMUtility.IsValidId(WorkLocation.Id) Then
                    _ApiException.SetError(-1103, String.Empty, True)
                End If
                'validate metadata
                If validationType >= CPValidationType.Metadata AndAlso BypassMetadataCheck <> CPMetadataCheck.NoDefaultValues Then
                    ' Metadata validation needs a validationType at or above Metadata in the enum
                    ' order and is skipped when BypassMetadataCheck is NoDefaultValues; each
                    ' returned log is added before -89 is recorded.
                    CPLogsForMetaData = validateMetadata()
                    If CPLogsForMetaData.Count > 0 Then
                        Dim j As Short
                        For j = 0 To CPLogsForMetaData.Count - 1
                            _ApiException.AddLog(CPLogsForMetaData(j))
                        Next
                        _ApiException.SetError(-89, String.Empty, True)
                    End If
                End If 'Metadata validation
                'validate udf
                If validationType = CPValidationType.All Then
                    ' UDFs are validated only for validationType All, the default; any nonzero
                    ' result is recorded with that code.
                    Dim bRetUDF As Integer = validateUDF()
                    If bRetUDF <> 0 Then
                        _ApiException.SetError(bRetUDF, "Validate UDF failed.", True)
                    End If
                End If
            End If

            bRet = True
        Catch ex As Exception
            bRet = False
            _ApiException.CopyError(ex)

        Finally
            If _ApiException.HasError Then
                mCPEx.CopyError(_ApiException)
                _ApiException.WriteLogs()
            End If
            _ApiException.Dispose()
        End Try

        Return bRet
    End Function

    '***************************************************
    ' Purpose: Validate metadata for add/change.
    ' Parameters: (None)
    ' Returns: (cplogs: Validation failures)
    '
    '***************************************************
    Private Function validateMetadata() As CPLogs
        ' Returns the invalid-field logs from ApiMetadata.Validate; an empty list means either no
        ' failures or an action that is neither Add nor Change.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim oCPLogs As New CPLogs
        Dim bRet As Integer
        Dim oApiMetadata As ApiMetadata = New ApiMetadata
        Dim old As ApiTaskAssignment
        oApiMetadata.CPConnection = Me.mCPCon

        Try
            ' Add validates the new values on their own.
            If Me.mAction = CPObjectAction.Add Then
                oCPLogs = oApiMetadata.Validate(CPEntity.TaskAssignment, Me.mCPVars, Me.BypassMetadataCheck, Me.mAction)
            ElseIf Me.mAction = CPObjectAction.Change Then
                old = New ApiTaskAssignment
                old.CPConnection = Me.mCPCon
                bRet = old.GetById(Me.TaskAssignmentId)
                If bRet = 0 Then
                    oCPLogs = oApiMetadata.Validate(CPEntity.TaskAssignment, Me.mCPVars, Me.BypassMetadataCheck, Me.mAction, Me.TaskAssignmentId, old.mCPVars)
                Else
                    ' When the old record cannot be loaded, only this log entry is written and the
                    ' empty list is returned, so validateMe records no -89 for it.
                    _ApiException.SetLogs(CPLogLevelType.ErrorInfo, "Retrieve existing object failed.")
                End If
            End If

            ' bRet stays 0 for Add, so the summary log is written both for Add and for a Change
            ' whose old record loaded.
            If bRet = 0 Then
                If oCPLogs.Count = 0 Then
                    _ApiException.SetLogs(CPLogLevelType.Pass, "Validate Metadata successfully.")
                Else
                    _ApiException.SetLogs(CPLogLevelType.Pass, oCPLogs.Count, "Total not valid fields:")
                End If
            End If

        Catch ex As Exception
            _ApiException.CopyError(ex)
        Finally
            old = Nothing
            oApiMetadata = Nothing
            If _ApiException.HasError Then
                mCPEx.CopyError(_ApiException, True)
                _ApiException.WriteLogs()
            End If
            _ApiException.Dispose()
        End Try

        Return oCPLogs
    End Function

    '***************************************************
    ' Purpose: This function validates udf for an assigment
    ' Parameters: 
    ' Returns: (0 - success, negative numbers - failures)
    ' 
    '***************************************************
    Private Function validateUDF() As Integer
        ' Starts at -9 and returns ApiUDF.Validate's result, or -1 on an exception; validateMe
        ' records any nonzero value as an error.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim bRet As Integer = -9

        Try
            ' validate udf
            Dim oUDF As New ApiUDF
            oUDF.Entity = CPEntity.TaskAssignment
            oUDF.EntityId = Me.TaskAssignmentId
            oUDF.CPConnection = Me.mCPCon
            ' Validates the stored _sxmlUDF using the object's metadata check mode.
            oUDF.sxmlUDF = Me._sxmlUDF
            oUDF.MetadataCheck = Me.BypassMetadataCheck
            bRet = oUDF.Validate()
            oUDF.Dispose()
            oUDF = Nothing
        Catch ex As Exception
            bRet = -1
            _ApiException.CopyError(ex, True)
        End Try

        _ApiException.Dispose()
        Return bRet

    End Function

    ''' <summary>
    ''' Builds the XML handed to validateDependency: task name, project id, a Completed flag of 1 or
    ''' 0, task, assignment and resource ids, planned hours and dates, SoftBooked and iUpdate.
    ''' Returns an empty string when an exception occurs.
    ''' </summary>
    Private Function createValidationStr() As String

        Dim _ApiException As ApiException = mCPEx.Clone()
        _ApiException.SetSource(New StackFrame)
        Dim _XMLAssignment As String = String.Empty
        Try
            Dim sTaskId As String = Me.Task.Id
            'create new xml string by task
            If sTaskId.Length = 0 Then
                _ApiException.SetError(-7, "TaskId is not existed.", True)
            End If
            ' The task is loaded here to get its name, project and completed state.
            Dim oTask As ApiTask = New ApiTask
            oTask.CPConnection = Me.mCPCon

            Dim lReturn As Integer
            lReturn = oTask.GetById(sTaskId)
            If lReturn <> 0 Then
                _ApiException.SetError(lReturn, "Get Task info failed.", True)
            End If
            Dim xmlDoc As XmlDocument = New XmlDocument
            ' Values are added as children of the single Assignment element.
            xmlDoc.LoadXml("<root><Assignment/></root>")

            COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "TaskName", oTask.Name)
            COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "ProjectId", oTask.Project.Id)
            COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "Completed", IIf(oTask.Completed = True, "1", "0"))
            COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "TaskId", sTaskId)

            ' AppendXMLNode copies the named value from mCPVars, while XMLSetChildValue writes the
            ' literal value given.
            Me.mCPVars.AppendXMLNode(xmlDoc, "TaskAssignmentId", "Assignment") 'append xml node
            COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "ResourceId", Me.Resource.Id)
            Me.mCPVars.AppendXMLNode(xmlDoc, "PlannedHours", "Assignment") 'append xml node.
            Me.mCPVars.AppendXMLNode(xmlDoc, "PlannedStart", "Assignment")
            Me.mCPVars.AppendXMLNode(xmlDoc, "PlannedFinish", "Assignment")
            Me.mCPVars.AppendXMLNode(xmlDoc, "SoftBooked", "Assignment")

            Dim iUpdate As Integer
            ' Output numbering: Add 0, Change 1, Remove 2, anything else 3; for example Update
            ' produces iUpdate 1.
            Select Case mAction
                Case CPObjectAction.Add
                    iUpdate = 0
                Case CPObjectAction.Change
                    iUpdate = 1
                Case CPObjectAction.Remove
                    iUpdate = 2
                Case Else
                    iUpdate = 3
            End Select

            COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "iUpdate", iUpdate.ToString)
            _XMLAssignment = xmlDoc.OuterXml
            _ApiException.SetLogs(CPLogLevelType.Pass, _XMLAssignment)
        Catch ex As Exception
            _ApiException.CopyError(ex, True)
        Finally
            If _ApiException.HasError Then
                mCPEx.CopyError(_ApiException)
                _ApiException.WriteLogs()
            End If
            _ApiException.Dispose()
        End Try

        Return _XMLAssignment
    End Function

    '***************************************************
    ' Purpose: Create XML template for save.
    ' Parameters: (None)
    ' Returns: (String: XML template)
    ' 
    '***************************************************
    Private Function createSaveXMLStr() As String
        ' Builds the XML that saveAssignmentsByXML sends to SaveAssignment. It loads the task for
        ' its customer, engagement and project ids and finds the resource's current workgroups.
        ' For a Change it also reads stored values that must not be overwritten. Returns an empty
        ' string when an exception occurs.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim xmlDoc As XmlDocument
        Dim sCustomerId, sEngagementId, sProjectId, sResourceId, sGlobalWorkgroupId, sWorkgroupId As String
        Dim oReader As DataSet
        Dim psSql As String
        Dim paramArrayList As ArrayList
        Dim xmlString As String = String.Empty

        Try
            If Len(Me.Task.Id) = 0 Then
                _ApiException.SetError(-7, "TaskId is not existed.", True)
            End If
            Dim sTaskId As String = Me.Task.Id
            'get task info
            Dim oTask As ApiTask = New ApiTask
            oTask.CPConnection = Me.mCPCon
            Dim lReturn As Integer
            ' The task load supplies the customer, engagement and project ids written near the end
            ' of the XML.
            lReturn = oTask.GetById(sTaskId)
            If lReturn <> 0 Then
                _ApiException.SetError(lReturn, "Get Task info failed.", True)
            End If
            'set customer, engagement and project id
            sCustomerId = oTask.Customer.Id
            sEngagementId = oTask.Engagement.Id
            sProjectId = oTask.Project.Id

            ' All three ids must be valid, else -9.
            If Not COMUtility.IsValidId(sCustomerId) Or Not COMUtility.IsValidId(sEngagementId) Or Not COMUtility.IsValidId(sProjectId) Then
                _ApiException.SetError(-9, "CustomerId/EngagementId/ProjectId is not valid.", True)
            End If

            ' Projects of type SN force StatusNotRequired to True and record warning -470; Add and
            ' Update then return -15 when mCPEx carries warnings after the save.
            If oTask.getProjectType(sProjectId) = "SN" AndAlso Me.StatusNotRequired = False Then
                Me.StatusNotRequired = True
                _ApiException.SetWarnings(-470, "")
            End If

            sResourceId = Me.Resource.Id
            If Not sResourceId.Length > 0 OrElse Not COMUtility.IsValidId(sResourceId) Then
                _ApiException.SetError(-7, "ResourceId does not exist.", True)
            End If

            Dim oLookup As New ApiLookup
            Dim paramterArrayList As New ArrayList
            oLookup.CPConnection = Me.mCPCon
            ' Only non-historical WorkgroupMember rows for the resource are read, with single
            ' quotes doubled inside the filter string; the first row supplies the global workgroup
            ' and the workgroup.
            oReader = oLookup.GetLookupFields("WorkgroupMember", "GlobalWorkgroupId", "WorkgroupId", "", "ResourceId='" & sResourceId.Replace("'", "''") & "' And Historical=0")
            If oReader Is Nothing OrElse oReader.Tables.Count = 0 OrElse oReader.Tables(0).Rows.Count = 0 Then
                _ApiException.SetError(-7, "Get Resource GlobalWorkgroup/Workgroup info failed.", True)
            End If

            sGlobalWorkgroupId = oReader.Tables(0).Rows(0)("GlobalWorkgroupId").ToString
            sWorkgroupId = oReader.Tables(0).Rows(0)("WorkgroupId").ToString

            If oReader IsNot Nothing Then
                oReader.Dispose()
            End If

            If Not COMUtility.IsValidId(sGlobalWorkgroupId) Or Not COMUtility.IsValidId(sWorkgroupId) Then
                _ApiException.SetError(-9, "GlobalWorkgroupId/WorkgroupId is not valid.", True)
            End If

            ' For a Change, the stored RemainingHours (0 when null) and IncludeInRD are read from
            ' the live row and reused below, so an update keeps them.
            If Me.mAction = CPObjectAction.Change Then
                paramArrayList = New ArrayList()
                psSql = "SELECT ISNULL(RemainingHours,0) RemainingHours, IncludeInRD " & _
                        "FROM dbo.TaskAssignment WITH (NOLOCK) " & _
                        "WHERE Deleted=0 AND TaskAssignmentId=?"
                paramArrayList.Add(New CPDBParameter("@TaskAssignmentId", DbType.Guid, COMUtility.String2Guid(Me.TaskAssignmentId, False)))
                oReader = oLookup.executeDataSet(psSql, paramArrayList, CommandType.Text)
                If oReader Is Nothing OrElse oReader.Tables.Count = 0 OrElse oReader.Tables(0).Rows.Count = 0 Then
                    _ApiException.SetError(-7, "Get RemainingHours failed.", True)
                Else
                    _RemainingHours = CType(oReader.Tables(0).Rows(0)("RemainingHours"), Double)
                    _IncludeInRD = CType(oReader.Tables(0).Rows(0)("IncludeInRD"), Boolean)
                End If

            End If

            ' The XML starts as root/Assignment, and every value is added as a child of
            ' Assignment.
            xmlDoc = New XmlDocument
            xmlDoc.LoadXml("<root><Assignment/></root>")

            Me.mCPVars.AppendXMLNode(xmlDoc, "TaskAssignmentId", "Assignment") 'append xml node
            COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "TaskId", Me.Task.Id)
            COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "ResourceId", Me.Resource.Id)

            ' Optional ids are written only when they pass IsValidId with its second argument
            ' True.
            If COMUtility.IsValidId(Me.BillingRole.Id, True) Then
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "BillingRole", Me.BillingRole.Id)
            End If
            If COMUtility.IsValidId(Me.Functions.Id, True) Then
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "FunctionId", Me.Functions.Id)

            End If
            ' These values come from mCPVars under their registered keys.
            Me.mCPVars.AppendXMLNode(xmlDoc, "Locked", "Assignment")
            Me.mCPVars.AppendXMLNode(xmlDoc, "SoftBooked", "Assignment") 'append xml node.
            Me.mCPVars.AppendXMLNode(xmlDoc, "ManagerComment", "Assignment")
            Me.mCPVars.AppendXMLNode(xmlDoc, "PlannedHours", "Assignment") 'append xml node.
            Me.mCPVars.AppendXMLNode(xmlDoc, "AllowTALocOverride", "Assignment")
            Me.mCPVars.AppendXMLNode(xmlDoc, "AllowTAWorkCodeOverride", "Assignment")
            Me.mCPVars.AppendXMLNode(xmlDoc, "PlannedStart", "Assignment") 'append xml node.
            Me.mCPVars.AppendXMLNode(xmlDoc, "PlannedFinish", "Assignment") 'append xml node.
            Me.mCPVars.AppendXMLNode(xmlDoc, "StatusNotRequired", "Assignment") 'append xml node

            If COMUtility.IsValidId(Me.WorkLocationGroup.Id, True) Then
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "WorkLocationGroupID", Me.WorkLocationGroup.Id)
            End If
            If COMUtility.IsValidId(Me.WorkLocation.Id, True) Then
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "WorkLocationID", Me.WorkLocation.Id)
            End If

            If COMUtility.IsValidId(Me.WorkCodeCategory.Id, True) Then
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "WorkCodeCategoryID", Me.WorkCodeCategory.Id)
            End If
            If COMUtility.IsValidId(Me.WorkCode.Id, True) Then
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "WorkCodeID", Me.WorkCode.Id)
            End If

            ' Same numbering as createValidationStr: Add 0, Change 1, Remove 2, other 3.
            Dim iUpdate As Integer
            Select Case mAction
                Case CPObjectAction.Add
                    iUpdate = 0
                Case CPObjectAction.Change
                    iUpdate = 1
                Case CPObjectAction.Remove
                    iUpdate = 2
                Case Else
                    iUpdate = 3
            End Select
            COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "iUpdate", iUpdate.ToString)

            If COMUtility.IsValidId(sCustomerId, True) Then
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "CustomerId", sCustomerId)
            End If
            If COMUtility.IsValidId(sEngagementId, True) Then
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "EngagementId", sEngagementId)
            End If
            If COMUtility.IsValidId(sProjectId, True) Then
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "ProjectId", sProjectId)
            End If
            COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "ResourceId", sResourceId)
            If COMUtility.IsValidId(sGlobalWorkgroupId, True) Then
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "GlobalWorkgroupId", sGlobalWorkgroupId)
            End If
            If COMUtility.IsValidId(sWorkgroupId, True) Then
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "WorkgroupId", sWorkgroupId)
            End If

            ' A new assignment starts with its forecast equal to its plan; for example,
            ' PlannedHours 40 writes RemainingHours 40. The values are converted with ToString,
            ' which uses the current culture.
            If Me.mAction = CPObjectAction.Add Then
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "ForecastStart", Me.PlannedStart.ToString)
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "ForecastFinish", Me.PlannedFinish.ToString)
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "RemainingHours", Me.PlannedHours.ToString)
                ' IncludeInRD is the inverse of Locked on Add: a locked assignment gets 0.
                If Me.Locked = True Then
                    COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "IncludeInRD", 0)
                Else
                    COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "IncludeInRD", 1)
                End If
            ElseIf Me.mAction = CPObjectAction.Change Then
                ' Change writes back the values read from the database above; Remove writes
                ' neither.
                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "RemainingHours", _RemainingHours)

                COMUtility.XMLSetChildValue(xmlDoc, "Assignment", "IncludeInRD", IIf(_IncludeInRD = True, 1, 0))
            End If

            If oReader IsNot Nothing Then
                oReader.Dispose()
            End If

            ' The XML is taken as a string before the document is cleared.
            xmlString = xmlDoc.OuterXml
            xmlDoc.RemoveAll()
            xmlDoc = Nothing

        Catch ex As Exception
            _ApiException.CopyError(ex, True)
        End Try

        ' Errors and logs are handed on whatever the outcome.
        mCPEx.CopyError(_ApiException)
        _ApiException.WriteLogs()
        _ApiException.Dispose()

        Return xmlString
    End Function

    '***************************************************
    ' Purpose: This function checks if there is another time assignment for the same TaskId and ResourceId
    ' Parameters: (None) 
    ' Returns: (Boolean)
    ' 
    '***************************************************
    Friend Function checkResourceAvailable() As Boolean
        ' Returns True when no non-deleted assignment exists for the same task and resource; Add
        ' refuses with -462 on False, and an exception also yields False.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim bRet As Boolean

        Try
            Dim sSQLStmt As String
            Dim paramArrayList As New ArrayList
            sSQLStmt = "SELECT 1 FROM TaskAssignment WITH (NOLOCK)  WHERE Deleted=0 AND TaskId=? AND ResourceId=?"

            paramArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(Me.Task.Id, True)))
            paramArrayList.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(Me.Resource.Id, True)))
            Dim _ApiLookup As New ApiLookup
            _ApiLookup.CPConnection = Me.mCPCon

            ' The result is the negation of exists, so a found row means the resource is not
            ' available.
            bRet = Not _ApiLookup.exists(sSQLStmt, paramArrayList)
            _ApiException.SetLogs(CPLogLevelType.Pass, bRet)
            paramArrayList = Nothing
            _ApiLookup.Dispose()

        Catch ex As Exception
            bRet = False
            _ApiException.CopyError(ex, True)
        Finally
            If _ApiException.HasError Then
                mCPEx.CopyError(_ApiException)
                _ApiException.WriteLogs()
            End If
            _ApiException.Dispose()
        End Try

        Return bRet

    End Function

    Private Function canDelete() As Boolean
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim bRet As Boolean
        Dim oDBAccess As DBAccess = Nothing

        Try
            Dim paramArrayList As New ArrayList()
            ' Opens its own DBAccess with the SqlClient provider on the connection string;
            ' ReleaseObjects in the Finally frees it.
            oDBAccess = New DBAccess(Me.mCPCon.ConnectionString, "SqlClient")
            paramArrayList.Add(New CPDBParameter("@TaskAssignmentId", DbType.Guid, COMUtility.String2Guid(Me.TaskAssignmentId, True)))
            paramArrayList.Add(New CPDBParameter("@Deleted", DbType.Int16, 0, ParameterDirection.Output)) 'return all logs for this transaction
            Dim hsTable As Hashtable = oDBAccess.ExecuteSPWithOutputValue("CheckDeleteAssignment", paramArrayList, CommandType.StoredProcedure)

            If Not hsTable Is Nothing Then
                If CShort(hsTable.Item("@Deleted")) = 0 Then
                    bRet = True
                Else
                    bRet = False
                End If
            Else
                bRet = False
            End If
            _ApiException.SetLogs(CPLogLevelType.Pass, checkResourceAvailable)

            paramArrayList = Nothing

        Catch ex As Exception
            bRet = False
            _ApiException.CopyError(ex, True)
        Finally
            If _ApiException.HasError Then
                mCPEx.CopyError(_ApiException)
                _ApiException.WriteLogs()
            End If
            _ApiException.Dispose()
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
            End If
        End Try

        Return bRet
    End Function

    Friend Function canDelete(ByVal sTaskId As String) As Boolean
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim bRet As Boolean
        Dim oDBAccess As DBAccess = Nothing
        _ApiException.SetLogs(CPLogLevelType.Debuginfo, sTaskId, "[TaskId]")
        Try
            ' An invalid task id is recorded as -7.
            If Not COMUtility.IsValidId(sTaskId) Then
                _ApiException.SetError(-7, "[TaskId]", True)
            End If

            Dim paramArrayList As New ArrayList()
            oDBAccess = New DBAccess(Me.mCPCon.ConnectionString, "SqlClient")
            paramArrayList.Add(New CPDBParameter("@AssignmentORTask", DbType.Boolean, True))
            paramArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(sTaskId, True)))
            paramArrayList.Add(New CPDBParameter("@Deleted", DbType.Int16, 0, ParameterDirection.Output))
            Dim hsTable As Hashtable = oDBAccess.ExecuteSPWithOutputValue("CheckDeleteAssignment", paramArrayList, CommandType.StoredProcedure)

            If Not hsTable Is Nothing Then
                If CShort(hsTable.Item("@Deleted")) = 0 Then
                    bRet = True
                Else
                    bRet = False
                End If
            Else
                bRet = False
            End If
            _ApiException.SetLogs(CPLogLevelType.Pass, checkResourceAvailable)

            paramArrayList = Nothing

        Catch ex As Exception
            bRet = False
            _ApiException.CopyError(ex, True)
        Finally
            If _ApiException.HasError Then
                mCPEx.CopyError(_ApiException)
                _ApiException.WriteLogs()
            End If
            _ApiException.Dispose()
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
            End If
        End Try

        Return bRet


    End Function

    '***************************************************
    ' Purpose: This function validate the assignment status.
    ' Parameters: 
    ' Returns: (Integer: lReturn - success, negative numbers - failures)
    '***************************************************
    Private Function ValidateAssignmentStatus(ByVal sFStart As Date, ByVal sFFinish As Date, ByVal actStart As Date, ByVal rHours As Double, ByVal sTaskStatus As String) As Integer
        ' Checks status values in a fixed order and keeps the code of the last failing check,
        ' returning 0 when all pass; for example, rHours -1 with finish before start returns -482,
        ' not -481.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim lReturn As Integer = 0 'success

        Try
            ' Remaining hours must lie between 0 and 99999.999 inclusive.
            If rHours < 0 Or rHours > 99999.999 Then
                lReturn = -481
            End If
            If sFFinish < sFStart Then
                lReturn = -482
            End If
            ' When StatusTask found no ActualStart, actStart holds the default Date of 1 January
            ' 0001, so -483 cannot occur.
            If sFFinish < actStart Then
                lReturn = -483
            End If
            ' A task already marked C may not keep remaining hours above 0.
            If sTaskStatus = "C" And rHours > 0 Then
                lReturn = -484
            End If

        Catch ex As Exception
            _ApiException.CopyError(ex)
            lReturn = -1
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.Dispose()
        End Try

        Return lReturn
    End Function

    '***************************************************
    ' Purpose: This function check if the resource is project maanger or project comanager.
    ' Parameters: 
    ' Returns: (boolean: true - resource is project manager or project co manager, false - resource is not project manager and neither comanager))
    ' 
    '***************************************************
    Private Function isResProjectManger(ByVal sProjectId As String, ByVal sResourceId As String) As Boolean
        ' True when the resource is listed for the project in ManageMember or, failing that, in
        ' ProjectCoManageMember; no row in either, or an exception, gives False.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim bRet As Boolean
        Dim psSql As String
        Dim oDBAccess As DBAccess = Nothing
        Dim paramArrayList As New ArrayList

        Try
            oDBAccess = New DBAccess(mCPCon.ConnectionString, "SqlClient")

            'Is Manager?
            psSql = "SELECT projectId FROM ManageMember WHERE projectId = ? and resourceId = ?"

            paramArrayList.Add(New CPDBParameter("@ProjectId", DbType.Guid, COMUtility.String2Guid(sProjectId)))
            paramArrayList.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(sResourceId)))

            Dim oReader As DataSet = oDBAccess.ExecuteDataSet(psSql, paramArrayList, CommandType.Text, MissingSchemaAction.Add, 0)
            If oReader Is Nothing OrElse oReader.Tables.Count = 0 OrElse oReader.Tables(0).Rows.Count = 0 Then
                'check comanager
                psSql = "SELECT projectId FROM ProjectCoManageMember WHERE projectId = ? and resourceId = ?"

                ' The co-manager query reuses the same parameter list.
                oReader = oDBAccess.ExecuteDataSet(psSql, paramArrayList, CommandType.Text, MissingSchemaAction.Add, 0)

                If oReader Is Nothing OrElse oReader.Tables.Count = 0 OrElse oReader.Tables(0).Rows.Count = 0 Then
                    bRet = False
                Else
                    bRet = True
                End If
            Else
                bRet = True
            End If
        Catch ex As Exception
            _ApiException.CopyError(ex)
            bRet = False
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.Dispose()
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
            End If
            paramArrayList = Nothing
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' True when TaskAssignment holds any row for the task and resource; this query has no Deleted
    ''' filter, so deleted assignments also count. An exception gives False.
    ''' </summary>
    Private Function isResAssignedTask(ByVal sTaskId As String, ByVal sResourceId As String) As Boolean
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim bRet As Boolean
        Dim psSql As String
        Dim oDBAccess As DBAccess = Nothing
        Dim paramArrayList As New ArrayList

        Try
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sTaskId, "Task Id:")
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sResourceId, "Resource Id:")
            oDBAccess = New DBAccess(mCPCon.ConnectionString, "SqlClient")

            psSql = "SELECT taskid FROM TaskAssignment where ResourceId = ? AND Taskid = ?"

            paramArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(sTaskId)))
            paramArrayList.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(sResourceId)))

            Dim oReader As DataSet = oDBAccess.ExecuteDataSet(psSql, paramArrayList, CommandType.Text, MissingSchemaAction.Add, 0)
            If oReader Is Nothing OrElse oReader.Tables.Count = 0 OrElse oReader.Tables(0).Rows.Count = 0 Then
                bRet = False
            Else
                bRet = True
            End If
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, bRet, "bRet:")
        Catch ex As Exception
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, ex.Message, "Exception Message:")
            _ApiException.CopyError(ex)
            bRet = False
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.Dispose()
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
            End If
            paramArrayList = Nothing
        End Try

        Return bRet
    End Function

    '***************************************************
    ' Purpose: Initial Albezo variables and other private data.
    ' Parameters:
    ' Returns: (none)
    ' 
    '***************************************************
    Public Sub New()
        ' Base construction runs first, then initial sets up mCPEx, default values, metadata and
        ' empty Identity objects.
        MyBase.New()
        Call initial()
    End Sub

    '***************************************************
    ' Purpose: Add/insert time assignment.
    ' Parameters: (ByRef sId: return new assignmnet id)
    ' Returns: (Integer: lReturn - success, negative numbers - failures)
    ' 
    '***************************************************
    Public Overrides Function Add(Optional ByRef sId As String = "") As Integer
        ' Stays -1 when validateMe returns False or an exception occurs; after a save it carries
        ' the save or UDF result, or -15 for a success with warnings.
        Dim bRet As Integer = -1
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        _ApiException.SetLogs(CPLogLevelType.Debuginfo, sId, "sId:")

        Try
            'validation
            If Len(sId) > 0 Then 'if passed
                ' A supplied id must be a valid GUID and becomes the new assignment's id;
                ' otherwise a fresh GUID is generated.
                If Not COMUtility.IsValidId(sId) Then
                    _ApiException.SetError(-7, "[sId]", True)
                End If
                TaskAssignmentId = sId
            Else
                TaskAssignmentId = COMUtility.Guid2String(System.Guid.NewGuid)
            End If

            validateConnection()

            ' An id already used by a live assignment is rejected.
            If Exists() Then
                _ApiException.SetError(-7, "The TaskAssignmentId is already existed.", True)
            End If

            ' The action must be Add before validateMe, because its work-code checks, metadata
            ' validation and createSaveXMLStr all branch on it.
            mAction = CPObjectAction.Add

            ' A non-empty UDF XML is rewritten by AddActionForUDF before it is saved.
            If sxmlUDF <> "" Then
                sxmlUDF = COMUtility.AddActionForUDF(sxmlUDF, mCPEx)
            End If
            ' Order: validate fields, check the resource has no live assignment on the task, build
            ' the save XML, run validation plus save, then save UDFs.
            If validateMe() Then
                If checkResourceAvailable() Then
                    _sxmlAssignments = createSaveXMLStr()
                    bRet = saveAssignmentsByXML()

                    ' The caller's sId is cleared before the result is known and set again only
                    ' when the assignment save returned 0.
                    sId = String.Empty
                    If bRet = 0 Then
                        sId = TaskAssignmentId 'store new assignment
                        bRet = interSaveUDF() 'sxmlUDF with ADD will flag Albezo to insert
                        If bRet = 0 Then
                            _ApiException.SetLogs(CPLogLevelType.Pass, sId, "Add TaskAssignment for Resource[" & Resource.Id & "] successfully, new TaskAssignmentId:")
                        Else
                            ' The assignment row stays inserted even when the UDF save fails; the
                            ' UDF code is returned.
                            _ApiException.SetError(bRet, "Save UDF failed.", False)
                            _ApiException.SetLogs(CPLogLevelType.ErrorInfo, "TaskAssignment for Resource[" & Resource.Id & "] has been inserted, but save UDF failed.")
                        End If
                        ' A successful add still returns -15 when mCPEx holds warnings, such as
                        ' the -470 warning from createSaveXMLStr.
                        If bRet = 0 AndAlso mCPEx.Warnings.Count > 0 Then
                            bRet = -15
                            _ApiException.SetWarnings(bRet, " TaskAssignment has been added with warning. Check warning messages in the previous log entries.")
                        End If
                    End If
                Else
                    ' Another live assignment for this task and resource exists.
                    _ApiException.SetError(-462, "ResourceId:[" & Resource.Id & "]", False)
                End If
            End If

        Catch ex As Exception
            ' An exception clears sId, so the caller does not receive an id for a failed add.
            sId = String.Empty
            _ApiException.CopyError(ex, True)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        Return bRet
    End Function

    '***************************************************
    ' Purpose: Delete time assignment and its UDF.
    ' Parameters: (String: sId : pssibly id)
    ' Returns: (Integer: lReturn - success, negative numbers - failures)
    ' 
    '***************************************************
    Public Overrides Function Delete(Optional ByVal sId As String = "") As Integer
        ' Checks in order: a valid id (-7), an existing record (-10) and CheckDeleteAssignment
        ' (-461). It then loads the record, saves it with the Remove action and deletes its UDFs.
        Dim bRet As Integer = -1
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        Try
            ' A non-empty argument replaces TaskAssignmentId for the rest of the call.
            If Len(sId) > 0 Then
                TaskAssignmentId = sId
            End If
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, TaskAssignmentId, "TaskAssignmentId:")
            If Not COMUtility.IsValidId(TaskAssignmentId) Then
                bRet = -7
                _ApiException.SetError(bRet, "[TaskAssignmentId]:", False)
            Else
                validateConnection()
                If Not Exists() Then
                    bRet = -10
                    _ApiException.SetError(bRet, "The TaskAssignment does not exist.", False)
                Else
                    If Not canDelete() Then
                        bRet = -461
                        _ApiException.SetError(bRet, "[TaskAssignmentId]:" & TaskAssignmentId, False)
                    Else
                        ' GetById loads Task and Resource, which createSaveXMLStr needs; it also
                        ' resets mAction to None, so Remove must be set after it.
                        bRet = GetById()
                        If bRet = 0 Then
                            mAction = CPObjectAction.Remove
                            _sxmlAssignments = createSaveXMLStr()
                            ' The assignment is removed through the save XML with iUpdate 2, not
                            ' by a direct delete.
                            bRet = saveAssignmentsByXML()
                            If bRet = 0 Then
                                ' UDFs are deleted only after the assignment removal succeeded; a
                                ' UDF failure returns its code while the assignment stays removed.
                                bRet = deleteUDF()
                                If bRet = 0 Then
                                    _Deleted = True
                                Else
                                    _ApiException.SetError(bRet, "Delete UDF failed.", False)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            bRet = -1
            _ApiException.CopyError(ex, True)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        Return bRet
    End Function

    '***************************************************
    ' Purpose: Check if an assignment exists.
    ' Parameters: (String: Id)
    ' Returns: (Boolean: lReturn - true: exists, false: not exists)
    ' 
    '***************************************************
    Public Overrides Function Exists(Optional ByVal sId As String = "") As Boolean
        ' True when a non-deleted TaskAssignment row has the id; an empty argument checks the
        ' current TaskAssignmentId, and an exception gives False.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim bRet As Boolean
        Dim sSQLStmt As String
        Dim paramArrayList As ArrayList

        If sId.Length = 0 Then
            sId = TaskAssignmentId
        End If
        _ApiException.SetLogs(CPLogLevelType.Debuginfo, sId, "sId:")

        Try
            If Not COMUtility.IsValidId(sId) Then
                _ApiException.SetError(-7, "[sId]", True)
            End If
            validateConnection()

            paramArrayList = New ArrayList
            sSQLStmt = "SELECT 1 FROM TaskAssignment WITH (NOLOCK)  WHERE Deleted=0 AND TaskAssignmentId=?"
            paramArrayList.Add(New CPDBParameter("@TaskAssignmentId", DbType.Guid, COMUtility.String2Guid(sId, True)))

            Dim _ApiLookup As New ApiLookup
            _ApiLookup.CPConnection = Me.mCPCon
            bRet = _ApiLookup.exists(sSQLStmt, paramArrayList)
            _ApiException.SetLogs(CPLogLevelType.Pass, bRet)
            paramArrayList = Nothing
            _ApiLookup.Dispose()

        Catch ex As Exception
            bRet = False
            _ApiException.CopyError(ex, True)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        Return bRet
    End Function

    '***************************************************
    ' Purpose: Load assignment properties based on the XML template.
    ' Parameters: (sId: Primary key Id)
    ' Returns: (Integer: bRet - success, negative numbers - failures)
    ' 
    '===================================================
    Public Overrides Function GetById(Optional ByVal sId As String = "") As Integer
        ' Loads the assignment in three steps. A TaskAssignment lookup gives the task id, forecast
        ' and baseline values, and a Resources lookup gives the baseline resource's names.
        ' PopulateAssignment supplies the remaining fields. The merged row goes through
        ' AssignValues, then GetUDF. Returns 0, -10 when the record does not exist, -77 when mCPEx
        ' has an error after GetUDF, or -1 on an exception.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim DS As DataSet = New DataSet()
        Dim oReader As DataSet = New DataSet
        Dim DS2 As DataSet = New DataSet

        If Len(sId) > 0 Then
            TaskAssignmentId = sId
        End If
        _ApiException.SetLogs(CPLogLevelType.Debuginfo, TaskAssignmentId, "TaskAssignmentId:")

        Try
            If Not COMUtility.IsValidId(TaskAssignmentId) Then
                _ApiException.SetError(-7, "TaskAssignmentId:", True)
            End If
            validateConnection()
            ' Exit Try still runs the Finally, which copies the error and disposes the datasets.
            If Not Exists() Then
                GetById = -10
                _ApiException.SetError(-10, "The TaskAssignment does not exist.", False)
                Exit Try
            End If

            ' Loading resets the action to None, so callers that save afterwards must set their
            ' action later.
            mAction = CPObjectAction.None

            Dim sTaskId As String = String.Empty
            Dim sBline_ResourceID As String = String.Empty
            Dim sBline_ResourceIDName As String = String.Empty
            Dim sBline_ResourceIDAltName As String = String.Empty
            Dim oApiLookup As ApiLookup

            oApiLookup = New ApiLookup
            oApiLookup.CPConnection = Me.mCPCon
            ' Column order matters: index 0 is TaskId, 1 to 7 are the forecast, remaining, percent
            ' and baseline values, and 8 is the baseline resource id, all read by position below.
            DS = oApiLookup.GetLookupFields("TaskAssignment", "TaskId, ForecastStart, ForecastFinish, RemainingHours, PercentComplete, BaselineStart, BaselineFinish, BaselineHours, BaselineResourceAssigned AS BaselineResourceAssignedId", "", "", "Deleted=0 AND TaskAssignmentId='" & TaskAssignmentId.Replace("'", "''") & "'")
            ' Exactly one row is expected; otherwise sTaskId stays empty and -7 is recorded.
            If Not DS Is Nothing AndAlso DS.Tables.Count > 0 AndAlso DS.Tables(0).Rows.Count = 1 Then
                sTaskId = DS.Tables(0).Rows(0)(0).ToString()
            End If
            If sTaskId.Length = 0 Then
                _ApiException.SetError(-7, "TaskId is not found from the TaskAssignmentId.", True)
            End If

            If Not DS Is Nothing Then
                DS.Dispose()
            End If

            sBline_ResourceID = DS.Tables(0).Rows(0)(8).ToString()
            If sBline_ResourceID <> "" Then

                ' Name and alternate name are taken by position from the Resources row, and only
                ' when exactly one row matches.
                oReader = oApiLookup.GetLookupFields("Resources", "Name AS BaselineResourceAssignedName", "AlternateName AS BaselineResourceAssignedAltName", "", "Resourceid='" & DS.Tables(0).Rows(0)(8).ToString & "'")
                If Not oReader Is Nothing AndAlso oReader.Tables.Count > 0 AndAlso oReader.Tables(0).Rows.Count = 1 Then
                    sBline_ResourceIDName = oReader.Tables(0).Rows(0)(0).ToString()
                    sBline_ResourceIDAltName = oReader.Tables(0).Rows(0)(1).ToString()
                End If

                If Not oReader Is Nothing Then
                    DS.Dispose()
                End If
            End If

            Dim oAssignment As Albezo.Task.Assignment = New Albezo.Task.Assignment(Me.mCPCon.ServerSettings.ProviderString, Me.mCPCon.ConnectionString, Me.mCPCon.ServerSettings.CommandTimeOut)
            ' PopulateAssignment is filtered by task and assignment id with the other two filters
            ' empty; its first row is the one extended below.
            DS2 = oAssignment.PopulateAssignment(sTaskId, String.Empty, String.Empty, TaskAssignmentId)
            ' Columns added by name alone are String columns, so the values copied into them are
            ' held as text until AssignValues converts them.
            DS2.Tables(0).Columns.Add("ForecastStart")
            DS2.Tables(0).Columns.Add("ForecastFinish")
            DS2.Tables(0).Columns.Add("RemainingHours")
            DS2.Tables(0).Columns.Add("PercentComplete")
            DS2.Tables(0).Columns.Add("BaselineStart")
            DS2.Tables(0).Columns.Add("BaselineFinish")
            DS2.Tables(0).Columns.Add("BaselineHours")

            DS2.Tables(0).Columns.Add("BaselineResourceAssignedId")
            DS2.Tables(0).Columns.Add("BaselineResourceAssignedName")
            DS2.Tables(0).Columns.Add("BaselineResourceAssignedAltName")

            'add forecastStart and finish column data and datatype, so that can be converted to xml data.
            DS2.Tables(0).Rows(0).Item("ForecastStart") = DS.Tables(0).Rows(0)(1)
            DS2.Tables(0).Rows(0).Item("ForecastFinish") = DS.Tables(0).Rows(0)(2)
            DS2.Tables(0).Rows(0).Item("RemainingHours") = DS.Tables(0).Rows(0)(3)
            DS2.Tables(0).Rows(0).Item("PercentComplete") = DS.Tables(0).Rows(0)(4)

            DS2.Tables(0).Rows(0).Item("BaselineStart") = DS.Tables(0).Rows(0)(5)
            DS2.Tables(0).Rows(0).Item("BaselineFinish") = DS.Tables(0).Rows(0)(6)
            DS2.Tables(0).Rows(0).Item("BaselineHours") = DS.Tables(0).Rows(0)(7)
            DS2.Tables(0).Rows(0).Item("BaselineResourceAssignedId") = sBline_ResourceID
            DS2.Tables(0).Rows(0).Item("BaselineResourceAssignedName") = sBline_ResourceIDName
            DS2.Tables(0).Rows(0).Item("BaselineResourceAssignedAltName") = sBline_ResourceIDAltName

            ' sTaskId from the lookup is passed separately because AssignValues builds Task from
            ' it and the row's TaskName.
            AssignValues(DS2, sTaskId)
            'populate UDF
            GetUDF()
            ' GetUDF fills _sxmlUDF as a side effect, so a later Update re-saves the loaded UDF
            ' values unless they are changed; success is judged from mCPEx, which by now includes
            ' any error from GetUDF.
            If mCPEx.HasError Then
                _ApiException.SetLogs(CPLogLevelType.Info, "Get UDF failed.")
                GetById = -77
                _ApiException.SetError(-77, "", False)
            Else
                GetById = 0
                _ApiException.SetLogs(CPLogLevelType.Info, "Get TaskAssignment successfully.")
            End If

            oApiLookup.Dispose()

        Catch ex As Exception
            GetById = -1
            _ApiException.CopyError(ex, True)

        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()


            If Not DS Is Nothing Then
                DS.Dispose()
            End If
            If Not DS2 Is Nothing Then
                DS2.Dispose()
            End If
            If Not oReader Is Nothing Then
                oReader.Dispose()
            End If
        End Try

    End Function

    '***************************************************
    ' Purpose: Gets a list of values from ApiLookup.
    ' Parameters: (Return count of results specified)
    ' Returns: (Dataset: 0 - success, negative numbers - failures)
    ' 
    '***************************************************
    Public Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet
        ' Returns assignments joined to their non-deleted tasks and resources, sorted by task name
        ' and then resource name; returns Nothing on a lookup error or an exception.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        _ApiException.SetLogs(CPLogLevelType.Debuginfo, iRetRows, "iRetRows:")
        GetList = Nothing

        Try
            Dim sSQLStmt As String
            ' Any iRetRows of 0 or more adds TOP n, so 0 returns no rows; the default -1 returns
            ' all rows.
            If iRetRows > -1 Then
                sSQLStmt = "SELECT TOP " & iRetRows & " ta.TaskId, t.Name As TaskName, ta.ResourceId, r.Name As ResourceName, ta.TaskAssignmentId " & _
                    "FROM TaskAssignment ta WITH (NOLOCK)  INNER JOIN Tasks t WITH (NOLOCK)  ON t.TaskId=ta.TaskId AND t.Deleted=0 " & _
                    "INNER JOIN Resources r WITH (NOLOCK)  ON r.ResourceId=ta.ResourceId AND r.Deleted=0 " & _
                    "WHERE r.Deleted=0 " & _
                    "ORDER BY TaskName, ResourceName"
            Else
                sSQLStmt = "SELECT ta.TaskId, t.Name As TaskName, ta.ResourceId, r.Name As ResourceName, ta.TaskAssignmentId " & _
                    "FROM TaskAssignment ta WITH (NOLOCK)  INNER JOIN Tasks t WITH (NOLOCK)  ON t.TaskId=ta.TaskId AND t.Deleted=0 " & _
                    "INNER JOIN Resources r WITH (NOLOCK)  ON r.ResourceId=ta.ResourceId AND r.Deleted=0 " & _
                    "WHERE r.Deleted=0 " & _
                    "ORDER BY TaskName, ResourceName"
            End If

            validateConnection()
            Dim _ApiLookup As ApiLookup = New ApiLookup()
            _ApiLookup.CPConnection = Me.mCPCon
            GetList = _ApiLookup.executeDataSet(sSQLStmt, Nothing, CommandType.Text)
            ' An error held by the lookup object replaces the result with Nothing.
            If _ApiLookup.CPException.HasError Then
                _ApiException.CopyError(_ApiLookup.CPException, False)
                GetList = Nothing
            End If
            _ApiLookup.Dispose()

        Catch ex As Exception
            GetList = Nothing
            _ApiException.CopyError(ex, True)

        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

    End Function

    '***************************************************
    ' Purpose: Save to database for changes.
    ' Parameters: (None)
    ' Returns: (0 - success, negative numbers - failures)
    ' 
    '***************************************************
    Public Overrides Function Update() As Integer
        ' Saves changes to an existing assignment. It sets the Change action, checks that the
        ' assignment exists (-10), validates, builds the save XML, runs validation plus save and
        ' re-saves UDFs. Unlike Add, it does not check for another assignment on the same task and
        ' resource.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim bRet As Integer = -1

        Try
            ' Set first, because validateMe, validateMetadata and createSaveXMLStr all branch on
            ' the action.
            mAction = CPObjectAction.Change
            validateConnection()
            If Not Exists() Then
                bRet = -10
                _ApiException.SetError(bRet, "The TaskAssignment does not exist.", False)
                ' Returning inside the Try still runs the Finally.
                Return bRet
            End If
            If validateMe() Then
                _sxmlAssignments = createSaveXMLStr()
                bRet = saveAssignmentsByXML()

                If bRet = 0 Then
                    ' The UDF save uses the stored _sxmlUDF, such as the values GetById loaded.
                    bRet = interSaveUDF()

                    If bRet = 0 Then
                        _ApiException.SetLogs(CPLogLevelType.Info, "Update TaskAssignment success.")
                    Else
                        _ApiException.SetError(bRet, "Save UDF failed.", False)
                        _ApiException.SetLogs(CPLogLevelType.ErrorInfo, "TaskAssignment has been updated, but save UDF failed.")
                    End If
                End If
                ' Warnings such as -470 turn a success into -15.
                If bRet = 0 AndAlso mCPEx.Warnings.Count > 0 Then
                    bRet = -15
                    _ApiException.SetWarnings(bRet, " TaskAssignment has been updated with warning. Check warning messages in the previous log entries.")
                End If
            ElseIf mCPEx.HasError Then
                bRet = mCPEx.Number
            End If
        Catch ex As Exception
            _ApiException.CopyError(ex, True)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        Return bRet
    End Function

    '***************************************************
    ' Purpose: Retrieve udf.
    ' Parameters: (CPUDFReturnType)
    ' Returns: (String: udf)
    ' 
    '***************************************************
    Public Function GetUDF(Optional ByVal retOption As CPUDFReturnType = CPUDFReturnType.Values) As String
        ' Reads UDF values for this assignment in the format given by retOption (values by
        ' default) and stores the result in _sxmlUDF; returns an empty string on an exception.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        GetUDF = String.Empty

        Try
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, retOption, "retOption:")
            Dim oUDF As New ApiUDF
            oUDF.Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment
            ' Without an id, EntityId is left unset.
            If Len(TaskAssignmentId) > 0 Then
                oUDF.EntityId = TaskAssignmentId
            End If
            oUDF.CPConnection = Me.mCPCon
            GetUDF = oUDF.GetUDF(retOption)
            ' This cached copy is what interSaveUDF and validateUDF use next.
            _sxmlUDF = GetUDF
            oUDF.Dispose()
            oUDF = Nothing

        Catch ex As Exception
            GetUDF = String.Empty
            _ApiException.CopyError(ex)

        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try
    End Function

    '***************************************************
    ' Purpose: Insert/update UDF.
    ' Parameters: (String: sUDF)
    ' Returns: (0 - success, negative numbers - failures)
    ' 
    '***************************************************
    Public Function SaveUDF(Optional ByVal sUDF As String = "") As Integer
        ' Public entry that checks the connection and then saves UDFs with validation on; an empty
        ' sUDF saves the stored _sxmlUDF instead.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        Dim retValue As Integer

        Try
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sUDF, "[sUDF]:")
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, "TaskAssignment", "[Entity]:")
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, Me.TaskAssignmentId, "[EntityId]:")
            validateConnection()

            retValue = interSaveUDF(sUDF, True)

        Catch ex As Exception
            _ApiException.CopyError(ex)
            retValue = -1
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        SaveUDF = retValue
    End Function

    '***************************************************
    ' Purpose: Retrieve UDF code options from systemSetting/UDFCodes.
    ' Parameters: (sCodeName: name of the UDF, searchString filter)
    ' Returns: (String: Udf code options for lookup dropdown)
    ' 
    '***************************************************
    Public Function GetUDFCodeOptions(ByVal codeName As String, Optional ByVal searchString As String = "") As String
        ' Returns the code options for one UDF from ApiUDF.GetCodeOptions, filtered by
        ' searchString, and passes the current UDF XML along when one is set; returns an empty
        ' string on an exception.
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)
        GetUDFCodeOptions = String.Empty

        Try
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, codeName, "codeName:")
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, searchString, "searchString:")
            Dim oUDF As New ApiUDF
            oUDF.Entity = CPEntity.TaskAssignment
            oUDF.EntityId = TaskAssignmentId
            oUDF.CPConnection = Me.mCPCon
            If Len(sxmlUDF) > 0 Then
                oUDF.sxmlUDF = sxmlUDF
            End If
            GetUDFCodeOptions = oUDF.GetCodeOptions(codeName, "", searchString)
            oUDF.Dispose()
            oUDF = Nothing

        Catch ex As Exception
            GetUDFCodeOptions = String.Empty
            _ApiException.CopyError(ex, True)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try
    End Function

    '***************************************************
    ' Purpose: Get baseline history for TaskassignmentBaseLine table and return proper value for dropdown type.
    ' Parameters: (TaskassignmentId)
    ' Returns: (Dataset: 0 - success, negative numbers - failures)
    ' 
    '***************************************************
    Public Function GetBaselineHistory(ByVal sTaskassignmentId As String) As DataSet
        ' Returns every DS_TaskAssignmentBaseline row for the assignment, newest CreatedOn first,
        ' or Nothing on a lookup error or an exception; a non-empty argument also replaces
        ' TaskAssignmentId.
        Dim retResource As DataSet
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        Try
            If Len(sTaskassignmentId) > 0 Then
                TaskAssignmentId = sTaskassignmentId
            End If
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sTaskassignmentId, "TaskassignmentId:")
            ' The argument itself is checked, so an empty argument is recorded as -7 even when
            ' TaskAssignmentId is already set.
            If Not COMUtility.IsValidId(sTaskassignmentId) Then
                _ApiException.SetError(-7, "[TaskassignmentId]", True)
            End If

            Dim sSQLStmt As String = "SELECT * FROM DS_TaskAssignmentBaseline WHERE TaskassignmentId=? ORDER BY CreatedOn desc"

            validateConnection()

            Dim paramterArrayList As New ArrayList
            ' The query parameter uses the property, which equals the argument whenever the
            ' argument was non-empty.
            paramterArrayList.Add(New CPDBParameter("@TaskassignmentId", DbType.Guid, COMUtility.String2Guid(Me.TaskAssignmentId, True)))
            Dim _ApiLookup As ApiLookup = New ApiLookup
            _ApiLookup.CPConnection = Me.mCPCon
            retResource = _ApiLookup.executeDataSet(sSQLStmt, paramterArrayList, CommandType.Text)
            If _ApiLookup.CPException.HasError Then
                _ApiException.CopyError(_ApiLookup.CPException, False)
                retResource = Nothing
            End If

            _ApiLookup.Dispose()

        Catch ex As Exception
            retResource = Nothing
            _ApiException.CopyError(ex, True)

        Finally
            If _ApiException.HasError Then
                mCPEx.CopyError(_ApiException)
                _ApiException.WriteLogs()
            End If
            _ApiException.Dispose()
        End Try

        Return retResource
    End Function

    '*************************************************************************************************
    ' Purpose:		This function returns a TaskAssignmentId based on the specified UDF value. 
    ' Parameters:   (ByVal sUDFField As String, ByVal sUDFValue As String)
    ' Returns:	    (String) If UDF based lookupid is available in CP then this function will return 
    '               that corbresponding lookupid else it return null or an empty string
    '**************************************************************************************************
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As String
        ' Finds a TaskAssignmentId by UDF field name and value through ApiLookup; both arguments
        ' are required (-7), and a lookup error or an exception returns an empty string.
        Dim _ApiException As ApiException = mCPEx.Clone
        Dim _ApiLookup As New ApiLookup
        Dim sId As String = String.Empty
        Dim reader As New DataSet

        Try
            _ApiException.SetSource(New StackFrame)
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sUDFField, "sUDFField: ")
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sUDFValue, "sUDFValue: ")
            If Len(sUDFField) = 0 Or Len(sUDFValue) = 0 Then
                _ApiException.SetError(-7, "", True)
            End If
            _ApiLookup.CPConnection = Me.mCPCon
            sId = _ApiLookup.GetIdByUDFText(CPEntity.TaskAssignment, sUDFField, sUDFValue)
            If _ApiLookup.CPException.HasError Then
                _ApiException.CopyError(_ApiLookup.CPException, False)
                sId = ""
            End If
        Catch ex As Exception
            sId = ""
            _ApiException.CopyError(ex, True)
        Finally
            mCPEx.CopyError(_ApiException)
            mCPEx.WriteLogs()
            _ApiException.Dispose()
            _ApiLookup = Nothing
        End Try
        Return sId
    End Function

    '***************************************************
    ' Purpose: Updates the ForecastStart, ForecastFinish, RemainingHours, PercentComplete values in the TaskAssignment table.
    '          If the PercentComplete and RemainingHours parameters are null or 0, they will be ignored.
    '          When the statused field is true, it begins updating the status of the assignment.
    '          When RemainingHours is 0 or the PercentComplete is 100, the task is automtically complete.
    ' Parameters: (ByVal sTaskAssignmentId As String, ByVal dtFStart As Date, ByVal dtFFinish As Date, ByVal dRemainingHours As Double, ByVal dPercentComplete As Double, Optional ByVal sRcomment As String = "", Optional ByVal sMgrcomment As String = "")
    ' Returns: (Boolean)
    '***************************************************
    Public Function StatusTask(ByVal sTaskAssignmentId As String, ByVal dtFStart As Date, ByVal dtFFinish As Date, Optional ByVal dRemainingHours As Double = -1, Optional ByVal dPercentComplete As Double = -1, Optional ByVal sRcomment As String = "", Optional ByVal sMgrcomment As String = "") As Boolean

        'status resource	
        Dim _StoredProcError As Integer
        ' Returns True only when the caller may status the assignment, the values pass
        ' ValidateAssignmentStatus and the update call has been made; every other path leaves the
        ' default False, with the error in mCPEx.
        Dim _ApiException As ApiException = mCPEx.Clone
        Dim dt As Albezo.LegacyInterface.Task.Assignment
        Dim sConnection As String
        Dim ds As DataSet
        Dim dsTimeEntries As DataSet
        Dim bIsResAssigned As Boolean
        Dim lIsResProjManger As Boolean
        Dim sSQLExec As String
        Dim paramTaskIdArrayList As New ArrayList
        Dim paramAssidArrayList As New ArrayList
        Dim paramArrayList As New ArrayList
        Dim paramAssignArrayList As New ArrayList
        Dim oDBAccess As DBAccess = Nothing
        Dim sCheck_End As String = String.Empty
        Dim sTaskStat As String = String.Empty
        Dim sActFinish As Date
        Dim sActStart As Date
        Dim bact As Boolean
        Dim dActualHours As Double
        Dim bUpdate As Integer
        Dim bComplete As Integer

        Dim sGlobalWorkgroupId As String = String.Empty
        Dim sWorkgroupId As String = String.Empty
        Dim sTaskId As String = String.Empty
        Dim sProjectId As String = String.Empty
        Dim sResourceId As String = String.Empty

        Try
            _ApiException.SetSource(New StackFrame)
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sTaskAssignmentId, "TaskAssignmentId:")
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, dRemainingHours, "RemainingHours:")
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, dtFStart, "ForecastStart:")
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, dtFFinish, "ForecastFinish:")
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, dPercentComplete, "PercentComplete:")
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sRcomment, "Resource Comment:")
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sMgrcomment, "Manager Comment:")
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, Me.mCPCon.AlbezoUserId, "Logged in UserId:")

            'can't use validateConnection() here.
            If Me.mCPCon.Connected = False Then
                ' Without a connection, the method stops with -25 and returns False.
                _ApiException.SetError(-25, "No connection to the database.", False)
                Exit Try
            End If


            ' An id is required, and at least one of remaining hours and percent complete must be
            ' given. The -1 defaults mark a value as not given, so omitting both gives -7.
            If sTaskAssignmentId.Length = 0 Or (dRemainingHours < 0 And dPercentComplete < 0) Then
                _ApiException.SetError(-7, "", False)
                Exit Try
            End If

            ' Its own DBAccess on the connection string runs the queries and CompleteTasks;
            ' ReleaseObjects in the Finally frees it.
            oDBAccess = New DBAccess(Me.mCPCon.ConnectionString, "SqlClient")

            ' Completion is decided from the values exactly as passed: remaining hours of exactly
            ' 0 or percent of exactly 100.
            If dRemainingHours = 0 Or dPercentComplete = 100 Then sCheck_End = "C"

            ' The first read finds who the assignment belongs to, along with its project and task.
            sSQLExec = "SELECT ResourceId, ProjectId, TaskId FROM TaskAssignment WHERE TaskAssignmentId = ?"
            paramAssidArrayList.Add(New CPDBParameter("@TaskAssignmentId", DbType.Guid, COMUtility.String2Guid(sTaskAssignmentId)))

            ds = oDBAccess.ExecuteDataSet(sSQLExec, paramAssidArrayList, CommandType.Text, MissingSchemaAction.Add, 0)
            If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
                _ApiException.SetError(-7, "Get Assignment fields failed.  Make sure the resource has this assignment", True)
            Else
                If Not IsDBNull(ds.Tables(0).Rows(0).Item("ResourceId")) Then
                    sResourceId = COMUtility.Guid2String(ds.Tables(0).Rows(0).Item("ResourceId"))
                End If
                If Not IsDBNull(ds.Tables(0).Rows(0).Item("ProjectId")) Then
                    sProjectId = COMUtility.Guid2String(ds.Tables(0).Rows(0).Item("ProjectId"))
                End If
                If Not IsDBNull(ds.Tables(0).Rows(0).Item("TaskId")) Then
                    sTaskId = COMUtility.Guid2String(ds.Tables(0).Rows(0).Item("TaskId"))
                End If
            End If

            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sResourceId, "ResourceId of Assignment:")
            ' The two ids are compared as strings, so the stored ResourceId after Guid2String and
            ' AlbezoUserId must be formatted the same way for the resource to be recognised as
            ' the assignee.
            If sResourceId.CompareTo(Me.mCPCon.AlbezoUserId) = 0 Then
                bIsResAssigned = True
            Else
                bIsResAssigned = False
            End If
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, bIsResAssigned, "Resource Assigned:")

            ' The manager check uses the logged-in user, not the assignment's resource.
            lIsResProjManger = isResProjectManger(sProjectId, Me.mCPCon.AlbezoUserId)
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, lIsResProjManger, "Resource Manager:")

            ' Only the assigned resource or a project manager or co-manager may status; anyone
            ' else gets -485.
            If bIsResAssigned Or lIsResProjManger Then

                ' get assignment info including actualhours
                sSQLExec = "SELECT ActualHours, PlannedHours, TaskStatus, TaskId, " & _
                           "GlobalWorkgroupId, WorkgroupId, ResourceId, ProjectId, ActualStart, ActualFinish, ForecastFinish " & _
                           "FROM TaskAssignment WHERE TaskAssignmentId = ? AND ResourceId = ?"

                ' The second read fetches the hours, status, workgroup ids and dates needed below,
                ' restricted to the resource found above.
                paramAssignArrayList.Add(New CPDBParameter("@TaskAssignmentId", DbType.Guid, COMUtility.String2Guid(sTaskAssignmentId)))
                paramAssignArrayList.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(sResourceId)))
                dsTimeEntries = oDBAccess.ExecuteDataSet(sSQLExec, paramAssignArrayList, CommandType.Text, MissingSchemaAction.Add, 0)

                If dsTimeEntries Is Nothing OrElse dsTimeEntries.Tables.Count = 0 OrElse dsTimeEntries.Tables(0).Rows.Count = 0 Then
                    _ApiException.SetError(-7, "Get Assignment fields failed.  Make sure the resource has this assignment", True)
                    Exit Try
                Else
                    ' An ActualStart value sets bact, which selects the branches that leave
                    ' ActualStart alone when updating.
                    If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("TaskStatus")) Then
                        sTaskStat = dsTimeEntries.Tables(0).Rows(0).Item("TaskStatus")
                    End If
                    If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("ActualStart")) Then
                        bact = True
                        sActStart = COMUtility.DBNull2Empty(dsTimeEntries.Tables(0).Rows(0).Item("ActualStart"), DbType.DateTime)
                    End If
                    If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("ActualHours")) Then
                        dActualHours = COMUtility.DBNull2Empty(dsTimeEntries.Tables(0).Rows(0).Item("ActualHours"), DbType.Double)
                    Else
                        dActualHours = 0
                    End If
                End If

                ' Auto-calculate % complete
                If dPercentComplete < 0 OrElse (dRemainingHours >= 0 AndAlso dPercentComplete >= 0) Then
                    ' Percent complete is recomputed when it was not given or when both values
                    ' were given, as ActualHours / (ActualHours + RemainingHours) * 100; for
                    ' example, 30 actual and 10 remaining give 75. A given percent survives only
                    ' when remaining hours were omitted, and null actual hours or a zero total
                    ' give 0.
                    If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("ActualHours")) AndAlso dActualHours + dRemainingHours > 0 Then
                        dPercentComplete = (dActualHours / (dActualHours + dRemainingHours)) * 100
                    Else
                        dPercentComplete = 0
                    End If
                End If

                ' Auto-calculate remaining hours
                If dRemainingHours < 0 Then
                    ' Remaining hours are derived only when they were omitted, which means the
                    ' caller gave a percent.
                    Dim dNewActHrs As Double = 0
                    Dim dNewRemHrs As Double = 0
                    Dim dPlannedHours As Double = 0
                    If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("PlannedHours")) Then
                        dPlannedHours = COMUtility.DBNull2Empty(dsTimeEntries.Tables(0).Rows(0).Item("PlannedHours"), DbType.Double)
                    End If

                    ' A percent of 100 or more is clamped to 100 with 0 remaining. sCheck_End was
                    ' already set from the exact value 100, so 120 is clamped but does not mark
                    ' completion.
                    If dPercentComplete >= 100 Then
                        dPercentComplete = 100
                        dRemainingHours = 0
                    ElseIf dPercentComplete > 0 Then
                        ' Calculate remaining hours based on % completion

                        If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("ActualHours")) Then
                            dNewActHrs = COMUtility.DBNull2Empty(dsTimeEntries.Tables(0).Rows(0).Item("ActualHours"), DbType.Double)

                            ' With actual hours, remaining = actual / percent * (100 - percent);
                            ' for example, 30 actual at 60% gives 30 / 60 * 40 = 20.
                            If dNewActHrs > 0 Then
                                ' Calculate remaining hours based on actual hours
                                Dim dEst As Double = dNewActHrs / dPercentComplete
                                Dim dNewEst As Double = 100 - dPercentComplete
                                dRemainingHours = dEst * dNewEst
                            Else
                                ' Without actual hours, remaining = planned * (1 - percent / 100);
                                ' for example, 50 planned at 60% gives 20.
                                dRemainingHours = dPlannedHours * (1 - dPercentComplete / 100)
                            End If
                        Else
                            dRemainingHours = dPlannedHours * (1 - dPercentComplete / 100)
                        End If
                    Else
                        ' A percent of 0 keeps the full planned hours as remaining.
                        dRemainingHours = dPlannedHours * (1 - dPercentComplete / 100)
                    End If
                End If

                'Stop team status from modifying forecast finish date
                If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("ForecastFinish")) Then
                    If dtFFinish = COMUtility.DBNull2Empty(dsTimeEntries.Tables(0).Rows(0).Item("ForecastFinish"), DbType.DateTime) Then dtFFinish = COMUtility.DBNull2Empty(dsTimeEntries.Tables(0).Rows(0).Item("ForecastFinish"), DbType.DateTime)
                End If

                ' The ids are refreshed from the second read and feed UpdateAssignment and
                ' CompleteTasks.
                If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("GlobalWorkgroupId")) Then
                    sGlobalWorkgroupId = COMUtility.Guid2String(dsTimeEntries.Tables(0).Rows(0).Item("GlobalWorkgroupId"))
                End If
                If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("WorkgroupId")) Then
                    sWorkgroupId = COMUtility.Guid2String(dsTimeEntries.Tables(0).Rows(0).Item("WorkgroupId"))
                End If
                If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("TaskId")) Then
                    sTaskId = COMUtility.Guid2String(dsTimeEntries.Tables(0).Rows(0).Item("TaskId"))
                End If
                If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("ProjectId")) Then
                    sProjectId = COMUtility.Guid2String(dsTimeEntries.Tables(0).Rows(0).Item("ProjectId"))
                End If
                If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("ResourceId")) Then
                    sResourceId = COMUtility.Guid2String(dsTimeEntries.Tables(0).Rows(0).Item("ResourceId"))
                End If

                ' The legacy assignment interface takes the ADO connection string rather than the
                ' DBAccess object.
                sConnection = Me.mCPCon.ServerSettings.ADOConnectionString

                'Auto-calculate actual finish date
                Dim dt_DFrame As DataSet
                ' Time entries for the task and resource are read newest first, so the first row
                ' holds the latest date.
                sSQLExec = "SELECT timedate FROM Time WHERE TaskId = ? AND ResourceId = ? ORDER BY timedate desc"
                paramTaskIdArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(sTaskId)))
                paramTaskIdArrayList.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(sResourceId)))

                dt_DFrame = oDBAccess.ExecuteDataSet(sSQLExec, paramTaskIdArrayList, CommandType.Text, MissingSchemaAction.Add, 0)
                ' Without time entries, an actual finish is set only when a stored ForecastFinish
                ' exists. An unchanged or future forecast finish gives today, and an earlier one
                ' is used as is. Otherwise sActFinish keeps the default Date.
                If dt_DFrame Is Nothing OrElse dt_DFrame.Tables.Count = 0 OrElse dt_DFrame.Tables(0).Rows.Count = 0 Then
                    If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("ForecastFinish")) Then
                        If dtFFinish = COMUtility.DBNull2Empty(dsTimeEntries.Tables(0).Rows(0).Item("ForecastFinish"), DbType.DateTime) Then
                            sActFinish = Date.Today
                        ElseIf dtFFinish > Date.Today Then
                            sActFinish = Date.Today
                        Else
                            sActFinish = dtFFinish
                        End If
                    End If
                Else
                    If Not IsDBNull(dt_DFrame.Tables(0).Rows(0).Item("timedate")) Then
                        ' With time entries, the latest entry date becomes the actual finish.
                        sActFinish = COMUtility.DBNull2Empty(dt_DFrame.Tables(0).Rows(0).Item("timedate"), DbType.DateTime)
                    End If
                End If

                'If task is being completed then set dates to max(today, forecast finish date)
                If sCheck_End = "C" Then
                    ' When completing and the given forecast finish equals the stored one, the
                    ' actual finish becomes the earlier of that date and today, replacing any date
                    ' taken from time entries. For example, a forecast finish of the 15th statused
                    ' on the 10th gives the 10th.
                    If Not IsDBNull(dsTimeEntries.Tables(0).Rows(0).Item("ForecastFinish")) Then
                        If dtFFinish = COMUtility.DBNull2Empty(dsTimeEntries.Tables(0).Rows(0).Item("ForecastFinish"), DbType.DateTime) Then
                            If dtFFinish > Date.Today Then
                                sActFinish = Date.Today
                            Else
                                sActFinish = dtFFinish
                            End If
                        End If
                    End If
                End If

                ' Debug logs of the values about to be sent.
                _ApiException.SetLogs(CPLogLevelType.Debuginfo, sCheck_End, "JRT - Tstat")
                _ApiException.SetLogs(CPLogLevelType.Debuginfo, dPercentComplete, "JRT - Percent Complete")
                _ApiException.SetLogs(CPLogLevelType.Debuginfo, sTaskStat, "JRT - Task Status")
                _ApiException.SetLogs(CPLogLevelType.Debuginfo, sTaskId, "JRT - Task Id")
                _ApiException.SetLogs(CPLogLevelType.Debuginfo, sGlobalWorkgroupId, "JRT - Global Workgroup Id")
                _ApiException.SetLogs(CPLogLevelType.Debuginfo, sWorkgroupId, "JRT - Workgroup Id")
                _ApiException.SetLogs(CPLogLevelType.Debuginfo, Me.mCPCon.AlbezoUserId, "JRT - UpdatedBy")
                _ApiException.SetLogs(CPLogLevelType.Debuginfo, sResourceId, "JRT - ResourceId")
                _ApiException.SetLogs(CPLogLevelType.Debuginfo, sProjectId, "JRT - ProjectId")
                _ApiException.SetLogs(CPLogLevelType.Debuginfo, sActFinish, "JRT - Actual Finish")
                _ApiException.SetLogs(CPLogLevelType.Debuginfo, dActualHours, "JRT - Actual Hours")

                'validate
                _StoredProcError = ValidateAssignmentStatus(dtFStart, dtFFinish, sActStart, dRemainingHours, sTaskStat)
                ' Only 0 passes, since ValidateAssignmentStatus returns either 0 or a negative
                ' code.
                If _StoredProcError >= 0 Then
                    ' Each UpdateAssignment call sends rows of four strings: field name, field
                    ' type, output type and value. The branches differ only in which rows they
                    ' send.
                    dt = New Albezo.LegacyInterface.Task.Assignment
                    ' With an ActualStart, completing sends TaskStatus C, ActualFinish and
                    ' ForecastFinish but no ForecastStart. Not completing sends hours, percent,
                    ' comments, status flags and both forecast dates. Managers also send
                    ' ManagerComment in every branch.
                    If bact Then
                        If sCheck_End = "C" Then
                            If lIsResProjManger Then
                                ' Values are turned into text with CStr, which follows the current
                                ' culture for numbers and dates.
                                bUpdate = dt.UpdateAssignment(sConnection, sTaskId, sGlobalWorkgroupId, sWorkgroupId, sResourceId, Me.mCPCon.AlbezoUserId,
                                    {New String() {"RemainingHours", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dRemainingHours)},
                                    New String() {"PercentComplete", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dPercentComplete)},
                                    New String() {"ResourceComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sRcomment},
                                    New String() {"Statused", CStr(CPFieldType.cpboolean), "0", CStr(True)},
                                    New String() {"StatusDate", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(Date.Today)},
                                    New String() {"TaskStatus", CStr(CPFieldType.cpstring), CStr(CPFieldType.cpstring), "C"},
                                    New String() {"ActualFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(sActFinish)},
                                 New String() {"ManagerComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sMgrcomment},
                                New String() {"ForecastFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFFinish)}})


                            Else
                                bUpdate = dt.UpdateAssignment(sConnection, sTaskId, sGlobalWorkgroupId, sWorkgroupId, sResourceId, Me.mCPCon.AlbezoUserId,
                                    {New String() {"RemainingHours", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dRemainingHours)},
                                     New String() {"PercentComplete", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dPercentComplete)},
                                     New String() {"ResourceComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sRcomment},
                                     New String() {"Statused", CStr(CPFieldType.cpboolean), "0", CStr(True)},
                                     New String() {"StatusDate", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(Date.Today)},
                                     New String() {"TaskStatus", CStr(CPFieldType.cpstring), CStr(CPFieldType.cpstring), "C"},
                                     New String() {"ActualFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(sActFinish)},
                                     New String() {"ForecastFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFFinish)}})

                            End If

                            ' CompleteTasks runs only when the resource, task and project ids are
                            ' all known. @UpdatedBy is built with New Guid from AlbezoUserId,
                            ' which throws for a non-GUID string and lands in the Catch.
                            If Len(sResourceId) > 0 And Len(sTaskId) > 0 And Len(sProjectId) > 0 Then
                                paramArrayList.Add(New CPDBParameter("@ProjectId", DbType.Guid, COMUtility.String2Guid(sProjectId), ParameterDirection.Input))
                                paramArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(sTaskId), ParameterDirection.Input))
                                paramArrayList.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(sResourceId), ParameterDirection.Input))
                                paramArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, New System.Guid(Me.mCPCon.AlbezoUserId), ParameterDirection.Input))
                                bComplete = oDBAccess.ExecuteNonQuery("CompleteTasks", paramArrayList, CommandType.StoredProcedure, 0)
                                _ApiException.SetLogs(CPLogLevelType.Debuginfo, bComplete, "JRT - Ret from CompleteTasks")
                            End If
                        Else
                            If lIsResProjManger Then
                                bUpdate = dt.UpdateAssignment(sConnection, sTaskId, sGlobalWorkgroupId, sWorkgroupId, sResourceId, Me.mCPCon.AlbezoUserId, {
                                    New String() {"RemainingHours", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dRemainingHours)},
                                    New String() {"PercentComplete", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dPercentComplete)},
                                    New String() {"ResourceComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sRcomment},
                                    New String() {"Statused", CStr(CPFieldType.cpboolean), "0", CStr(True)},
                                    New String() {"StatusDate", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(Date.Today)},
                                    New String() {"ManagerComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sMgrcomment},
                                    New String() {"ForecastStart", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFStart)},
                                    New String() {"ForecastFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFFinish)}})
                            Else
                                bUpdate = dt.UpdateAssignment(sConnection, sTaskId, sGlobalWorkgroupId, sWorkgroupId, sResourceId, Me.mCPCon.AlbezoUserId,
                                    {New String() {"RemainingHours", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dRemainingHours)},
                                     New String() {"PercentComplete", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dPercentComplete)},
                                     New String() {"ResourceComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sRcomment},
                                     New String() {"Statused", CStr(CPFieldType.cpboolean), "0", CStr(True)},
                                     New String() {"StatusDate", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(Date.Today)},
                                     New String() {"ForecastStart", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFStart)},
                                     New String() {"ForecastFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFFinish)}})
                            End If
                        End If
                    Else
                        ' Without an ActualStart, completing sets both ActualStart and
                        ' ActualFinish to sActFinish; when no actual hours are recorded, it also
                        ' writes ActualHours 0.
                        If sCheck_End = "C" Then
                            If dActualHours <> 0 Then
                                If lIsResProjManger Then
                                    bUpdate = dt.UpdateAssignment(sConnection, sTaskId, sGlobalWorkgroupId, sWorkgroupId, sResourceId, Me.mCPCon.AlbezoUserId,
                                        {New String() {"RemainingHours", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dRemainingHours)},
                                    New String() {"PercentComplete", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dPercentComplete)},
                                    New String() {"ResourceComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sRcomment},
                                    New String() {"Statused", CStr(CPFieldType.cpboolean), "0", CStr(True)},
                                    New String() {"StatusDate", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(Date.Today)},
                                    New String() {"TaskStatus", CStr(CPFieldType.cpstring), CStr(CPFieldType.cpstring), "C"},
                                    New String() {"ActualStart", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(sActFinish)},
                              New String() {"ActualFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(sActFinish)},
                              New String() {"ManagerComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sMgrcomment},
                              New String() {"ForecastStart", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFStart)},
                              New String() {"ForecastFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFFinish)}})

                                Else
                                    bUpdate = dt.UpdateAssignment(sConnection, sTaskId, sGlobalWorkgroupId, sWorkgroupId, sResourceId, Me.mCPCon.AlbezoUserId,
                                        {New String() {"RemainingHours", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dRemainingHours)},
                                     New String() {"PercentComplete", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dPercentComplete)},
                                     New String() {"ResourceComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sRcomment},
                                     New String() {"Statused", CStr(CPFieldType.cpboolean), "0", CStr(True)},
                                     New String() {"StatusDate", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(Date.Today)},
                                     New String() {"TaskStatus", CStr(CPFieldType.cpstring), CStr(CPFieldType.cpstring), "C"},
                                     New String() {"ActualStart", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(sActFinish)},
                                     New String() {"ActualFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(sActFinish)},
                                     New String() {"ForecastStart", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFStart)},
                                     New String() {"ForecastFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFFinish)}})

                                End If

                            Else
                                If lIsResProjManger Then
                                    bUpdate = dt.UpdateAssignment(sConnection, sTaskId, sGlobalWorkgroupId, sWorkgroupId, sResourceId, Me.mCPCon.AlbezoUserId,
                                        {New String() {"RemainingHours", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dRemainingHours)},
                                    New String() {"PercentComplete", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dPercentComplete)},
                                    New String() {"ResourceComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sRcomment},
                                    New String() {"Statused", CStr(CPFieldType.cpboolean), "0", CStr(True)},
                                    New String() {"StatusDate", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(Date.Today)},
                                    New String() {"TaskStatus", CStr(CPFieldType.cpstring), CStr(CPFieldType.cpstring), "C"},
                                    New String() {"ActualStart", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(sActFinish)},
                              New String() {"ActualFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(sActFinish)},
                              New String() {"ActualHours", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(0)},
                              New String() {"ManagerComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sMgrcomment},
                              New String() {"ForecastStart", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFStart)},
                              New String() {"ForecastFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFFinish)}})

                                Else
                                    bUpdate = dt.UpdateAssignment(sConnection, sTaskId, sGlobalWorkgroupId, sWorkgroupId, sResourceId, Me.mCPCon.AlbezoUserId,
                                        {New String() {"RemainingHours", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dRemainingHours)},
                                     New String() {"PercentComplete", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dPercentComplete)},
                                     New String() {"ResourceComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sRcomment},
                                     New String() {"Statused", CStr(CPFieldType.cpboolean), "0", CStr(True)},
                                     New String() {"StatusDate", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(Date.Today)},
                                     New String() {"TaskStatus", CStr(CPFieldType.cpstring), CStr(CPFieldType.cpstring), "C"},
                                     New String() {"ActualStart", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(sActFinish)},
                                     New String() {"ActualFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(sActFinish)},
                                     New String() {"ActualHours", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(0)},
                                     New String() {"ForecastStart", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFStart)},
                                     New String() {"ForecastFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFFinish)}})

                                End If

                            End If


                            ' Same completion call as in the ActualStart branch, under the same
                            ' condition that all three ids are known.
                            If Len(sResourceId) > 0 And Len(sTaskId) > 0 And Len(sProjectId) > 0 Then
                                paramArrayList.Add(New CPDBParameter("@ProjectId", DbType.Guid, COMUtility.String2Guid(sProjectId), ParameterDirection.Input))
                                paramArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(sTaskId), ParameterDirection.Input))
                                paramArrayList.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(sResourceId), ParameterDirection.Input))
                                paramArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, New System.Guid(Me.mCPCon.AlbezoUserId), ParameterDirection.Input))
                                bComplete = oDBAccess.ExecuteNonQuery("CompleteTasks", paramArrayList, CommandType.StoredProcedure, 0)
                                _ApiException.SetLogs(CPLogLevelType.Debuginfo, bComplete, "JRT - Ret from CompleteTasks")
                            End If

                        Else
                            ' Not completing without an ActualStart sends the same rows as the
                            ' non-completing ActualStart branch above.
                            If lIsResProjManger Then
                                bUpdate = dt.UpdateAssignment(sConnection, sTaskId, sGlobalWorkgroupId, sWorkgroupId, sResourceId, Me.mCPCon.AlbezoUserId, {
                                    New String() {"RemainingHours", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dRemainingHours)},
                                    New String() {"PercentComplete", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dPercentComplete)},
                                    New String() {"ResourceComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sRcomment},
                                    New String() {"Statused", CStr(CPFieldType.cpboolean), "0", CStr(True)},
                                    New String() {"StatusDate", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(Date.Today)},
                                    New String() {"ManagerComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sMgrcomment},
                                    New String() {"ForecastStart", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFStart)},
                                    New String() {"ForecastFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFFinish)}})
                            Else
                                bUpdate = dt.UpdateAssignment(sConnection, sTaskId, sGlobalWorkgroupId, sWorkgroupId, sResourceId, Me.mCPCon.AlbezoUserId, {
                                    New String() {"RemainingHours", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dRemainingHours)},
                                    New String() {"PercentComplete", CStr(CPFieldType.cpnumber), CStr(CPFieldOutputType.cpdefaultedit), CStr(dPercentComplete)},
                                    New String() {"ResourceComment", CStr(CPFieldType.cpstring), CStr(CPFieldOutputType.cpstring), sRcomment},
                                    New String() {"Statused", CStr(CPFieldType.cpboolean), "0", CStr(True)},
                                    New String() {"StatusDate", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(Date.Today)},
                                    New String() {"ForecastStart", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFStart)},
                                    New String() {"ForecastFinish", CStr(CPFieldType.cpdate), CStr(CPFieldOutputType.cpdate), CStr(dtFFinish)}})

                            End If

                        End If
                    End If

                    ' bUpdate is only logged; True is returned once an update call has been made.
                    _ApiException.SetLogs(CPLogLevelType.Debuginfo, bUpdate, "JRT - bUpdate")
                    StatusTask = True

                Else
                    ' The code of the last failing status check becomes the error.
                    _ApiException.SetError(_StoredProcError, String.Empty, True)
                End If
            Else
                _ApiException.SetError(-485, String.Empty, True)
            End If

        Catch ex As Exception
            _ApiException.CopyError(ex, True)

        Finally
            ' Errors are copied to mCPEx and its logs are written whatever the outcome.
            mCPEx.CopyError(_ApiException)
            mCPEx.WriteLogs()
            _ApiException.Dispose()
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
            End If
            paramArrayList = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs after deserialization and replaces Nothing with an empty Signature or empty string for
    ''' fields that code here uses as objects or strings, such as TaskAssignmentId.Replace in
    ''' GetById; Identity fields are not restored here.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()> _
   Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        If CreatedBy Is Nothing Then CreatedBy = New Signature
        If UpdatedBy Is Nothing Then UpdatedBy = New Signature
        If ManagerComment Is Nothing Then ManagerComment = String.Empty
        If sxmlUDF Is Nothing Then sxmlUDF = String.Empty
        If TaskAssignmentId Is Nothing Then TaskAssignmentId = String.Empty
    End Sub

#End Region

End Class
