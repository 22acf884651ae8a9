Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports System.Data
Imports Albezo.Base.UIBase
Imports System.Diagnostics
Imports System.Xml

''' <summary>
''' One task of a project, as the task web service, ApiProject's batch save (the Tasks section of a
''' project's XML, with the task assignments under each task) and ApiTaskAssignment (dependency and
''' leveling validation, the task's project, customer and engagement) use it. Its values live in the
''' property bag under the XML tags of the project template's Task element; the task itself is read
''' and written by the task business object (Albezo.Task.Task).
''' </summary>
<Serializable(), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid(ApiTask.ClassId)> _
Public Class ApiTask
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.ITaskBase

#Region "Constants"
    ''' <summary>
    ''' Bound to the class by the Guid attribute above, together with the AutoDual class interface,
    ''' so COM clients find the class by this value; changing it changes that identity.
    ''' </summary>
    Friend Const ClassId As String = "3F0C6B0E-2A57-4C0B-9D0F-6B3E2C41A7D5"
    ''' <summary>
    ''' Returned by the Entity property; validateMe passes CPEntity.Task to the metadata check
    ''' directly instead of reading this constant.
    ''' </summary>
    Private Const _Entity As CPEntity = CPEntity.Task
    ''' <summary>
    ''' Returned unchanged by the mVersion property that ITaskBase requires.
    ''' </summary>
    Private Const _mVersion As String = "15.00"
    ' The type under which the task business object keeps a task's validation and leveling data.
    Private Const _TaskType As String = "TSK"
#End Region

#Region "Members"
    ''' <summary>
    ''' assignValues replaces this only when the loaded task has a parseable CreatedOn; otherwise
    ''' the empty Signature made in initial stays.
    ''' </summary>
    Private _CreatedBy As Signature
    Private _UpdatedBy As Signature
    ''' <summary>
    ''' Set to True only by a Delete whose DeleteTask call returned 0; nothing in this class sets it
    ''' back to False.
    ''' </summary>
    Private _Deleted As Boolean
    ''' <summary>
    ''' operateBatchXML copies this flag to each child ApiTask and ApiTaskAssignment it creates, and
    ''' with it a -15 result from a child counts as success.
    ''' </summary>
    Private _IgnoreWarning As Boolean
    ''' <summary>
    ''' Kept outside the property bag, so metadata validation of mCPVars never sees the UDF XML;
    ''' setPropertiesByXML fills it from the udf element and populateTask sends it only when it is
    ''' not empty.
    ''' </summary>
    Private _sxmlUDF As String
    Private _ActualStart As DateTime
    Private _ActualFinish As DateTime
    Private _ActualHours As Double
    Private _ProcessId As String
#End Region

#Region "Properties"
    Public Property CreatedBy As Signature Implements ITaskBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal value As Signature)
            _CreatedBy = value
        End Set
    End Property

    Public Property UpdatedBy As Signature Implements ITaskBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal value As Signature)
            _UpdatedBy = value
        End Set
    End Property

    Public Property Deleted As Boolean Implements ITaskBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal value As Boolean)
            _Deleted = value
        End Set
    End Property

    Public ReadOnly Property Entity As CPEntity Implements ITaskBase.Entity
        Get
            Return _Entity
        End Get
    End Property

    Public ReadOnly Property mVersion As String Implements ITaskBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    ''' <summary>
    ''' A batch save or a task assignment validation goes on past warnings when this is set.
    ''' </summary>
    Public Property IgnoreWarning As Boolean
        Get
            Return _IgnoreWarning
        End Get
        Set(ByVal value As Boolean)
            _IgnoreWarning = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a string. Add replaces an empty value with a new GUID string, and Exists, GetById,
    ''' Delete, GetBaselineHistory and SaveBaseline fall back to it when they get no id.
    ''' </summary>
    Public Property TaskId As String Implements ITaskBase.TaskId
        Get
            Return CStr(mCPVars.GetProperty("TaskId"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("TaskId", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' setMetadataFields registers it under the element TaskName, so a Task element supplies it as
    ''' TaskName, not Name. validateMe rejects a value that is empty after trimming.
    ''' </summary>
    Public Property Name As String Implements ITaskBase.Name
        Get
            Return CStr(mCPVars.GetProperty("Name"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("Name", DbType.String, value)
        End Set
    End Property

    Public Property Description As String Implements ITaskBase.Description
        Get
            Return CStr(mCPVars.GetProperty("Description"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("Description", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' validateMe requires a valid Id here. operateBatchXML fills it with the batch's project id
    ''' only when the Task element left the Id empty, and populateTask sends only the Id.
    ''' </summary>
    Public Property Project As Identity Implements ITaskBase.Project
        Get
            Return CType(mCPVars.GetProperty("Project"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("Project", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' The customer and engagement of the task's project (read with the task).
    ''' </summary>
    Public Property Customer As Identity
        Get
            Return CType(mCPVars.GetProperty("Customer"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("Customer", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Filled only by assignValues from the loaded task; populateTask passes neither this nor
    ''' Customer to the task business object.
    ''' </summary>
    Public Property Engagement As Identity
        Get
            Return CType(mCPVars.GetProperty("Engagement"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("Engagement", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' populateTask sends BillingRole.Id only when it is non-empty, so the empty Identity from
    ''' initial does not replace the stored billing role.
    ''' </summary>
    Public Property BillingRole As Identity Implements ITaskBase.BillingRole
        Get
            Return CType(mCPVars.GetProperty("BillingRole"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("BillingRole", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Registered with the metadata field name Function while the property and the XML element are
    ''' Functions; populateTask sends its Id as FunctionId only when non-empty.
    ''' </summary>
    Public Property Functions As Identity Implements ITaskBase.Functions
        Get
            Return CType(mCPVars.GetProperty("Functions"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("Functions", value, "", "")
        End Set
    End Property

    Public Property WorkLocationGroup As Identity
        Get
            Return CType(mCPVars.GetProperty("WorkLocationGroup"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("WorkLocationGroup", value, "", "")
        End Set
    End Property

    Public Property WorkLocation As Identity
        Get
            Return CType(mCPVars.GetProperty("WorkLocation"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("WorkLocation", value, "", "")
        End Set
    End Property

    Public Property WorkCodeCategory As Identity
        Get
            Return CType(mCPVars.GetProperty("WorkCodeCategory"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("WorkCodeCategory", value, "", "")
        End Set
    End Property

    Public Property WorkCode As Identity
        Get
            Return CType(mCPVars.GetProperty("WorkCode"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("WorkCode", value, "", "")
        End Set
    End Property

    Public ReadOnly Property ActualStart As DateTime Implements ITaskBase.ActualStart
        Get
            Return _ActualStart
        End Get
    End Property

    Public ReadOnly Property ActualFinish As DateTime Implements ITaskBase.ActualFinish
        Get
            Return _ActualFinish
        End Get
    End Property

    Public ReadOnly Property ActualHours As Double Implements ITaskBase.ActualHours
        Get
            Return _ActualHours
        End Get
    End Property

    ''' <summary>
    ''' validateMe compares the planned dates only when both have a value in mCPVars, and
    ''' populateTask sends each only when set, so an unset date is never read through this getter on
    ''' those paths.
    ''' </summary>
    Public Property PlannedStart As DateTime Implements ITaskBase.PlannedStart
        Get
            Return CDate(mCPVars.GetProperty("PlannedStart"))
        End Get
        Set(ByVal value As DateTime)
            mCPVars.SetProperty("PlannedStart", DbType.DateTime, value)
        End Set
    End Property

    Public Property PlannedFinish As DateTime Implements ITaskBase.PlannedFinish
        Get
            Return CDate(mCPVars.GetProperty("PlannedFinish"))
        End Get
        Set(ByVal value As DateTime)
            mCPVars.SetProperty("PlannedFinish", DbType.DateTime, value)
        End Set
    End Property

    ''' <summary>
    ''' validateMe accepts 0 to 99999.999 inclusive when a value is set; for example 99999.999
    ''' passes and 100000 fails with -16.
    ''' </summary>
    Public Property PlannedHours As Double Implements ITaskBase.PlannedHours
        Get
            Return CDbl(mCPVars.GetProperty("PlannedHours"))
        End Get
        Set(ByVal value As Double)
            mCPVars.SetProperty("PlannedHours", DbType.Double, value)
        End Set
    End Property

    ''' <summary>
    ''' Like each Boolean flag here, populateTask copies it only when mCPVars has a value for it, so
    ''' on Update an omitted flag keeps the stored task's setting.
    ''' </summary>
    Public Property Billable As Boolean Implements ITaskBase.Billable
        Get
            Return CBool(mCPVars.GetProperty("Billable"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("Billable", DbType.Boolean, value)
        End Set
    End Property

    ''' <summary>
    ''' The task business object holds baseline dates as strings: populateTask sends CStr of this
    ''' value, and assignValues sets it back only when the string parses as a date.
    ''' </summary>
    Public Property BaselineStart As DateTime Implements ITaskBase.BaselineStart
        Get
            Return CDate(mCPVars.GetProperty("BaselineStart"))
        End Get
        Set(ByVal value As DateTime)
            mCPVars.SetProperty("BaselineStart", DbType.DateTime, value)
        End Set
    End Property

    Public Property BaselineFinish As DateTime Implements ITaskBase.BaselineFinish
        Get
            Return CDate(mCPVars.GetProperty("BaselineFinish"))
        End Get
        Set(ByVal value As DateTime)
            mCPVars.SetProperty("BaselineFinish", DbType.DateTime, value)
        End Set
    End Property

    Public Property BaseLineHours As Double Implements ITaskBase.BaseLineHours
        Get
            Return CDbl(mCPVars.GetProperty("BaseLineHours"))
        End Get
        Set(ByVal value As Double)
            mCPVars.SetProperty("BaseLineHours", DbType.Double, value)
        End Set
    End Property

    Public Property BaselineId As String Implements ITaskBase.BaselineId
        Get
            Return CStr(mCPVars.GetProperty("BaselineId"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("BaselineId", DbType.String, value)
        End Set
    End Property

    Public Property AffectUtilization As Boolean Implements ITaskBase.AffectUtilization
        Get
            Return CBool(mCPVars.GetProperty("AffectUtilization"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("AffectUtilization", DbType.Boolean, value)
        End Set
    End Property

    ''' <summary>
    ''' Has no mapping in setMetadataFields; assignValues fills it from the loaded task and
    ''' populateTask sends it back when set.
    ''' </summary>
    Public Property WBS As String Implements ITaskBase.WBS
        Get
            Return CStr(mCPVars.GetProperty("WBS"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("WBS", DbType.String, value)
        End Set
    End Property

    Public Property WBSOrder As Integer Implements ITaskBase.WBSOrder
        Get
            Return CInt(mCPVars.GetProperty("WBSOrder"))
        End Get
        Set(ByVal value As Integer)
            mCPVars.SetProperty("WBSOrder", DbType.Int32, value)
        End Set
    End Property

    Public Property OpenTask As Boolean Implements ITaskBase.OpenTask
        Get
            Return CBool(mCPVars.GetProperty("OpenTask"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("OpenTask", DbType.Boolean, value)
        End Set
    End Property

    Public Property Locked As Boolean Implements ITaskBase.Locked
        Get
            Return CBool(mCPVars.GetProperty("Locked"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("Locked", DbType.Boolean, value)
        End Set
    End Property

    Public Property Capital As Boolean Implements ITaskBase.Capital
        Get
            Return CBool(mCPVars.GetProperty("Capital"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("Capital", DbType.Boolean, value)
        End Set
    End Property

    Public Property AllowTALocOverride As Boolean Implements ITaskBase.AllowTALocOverride
        Get
            Return CBool(mCPVars.GetProperty("AllowTALocOverride"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("AllowTALocOverride", DbType.Boolean, value)
        End Set
    End Property

    Public Property AllowTAWorkCodeOverride As Boolean Implements ITaskBase.AllowTAWorkCodeOverride
        Get
            Return CBool(mCPVars.GetProperty("AllowTAWorkCodeOverride"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("AllowTAWorkCodeOverride", DbType.Boolean, value)
        End Set
    End Property

    Public Property Milestone As Boolean Implements ITaskBase.Milestone
        Get
            Return CBool(mCPVars.GetProperty("Milestone"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("Milestone", DbType.Boolean, value)
        End Set
    End Property

    Public Property Completed As Boolean Implements ITaskBase.Completed
        Get
            Return CBool(mCPVars.GetProperty("Completed"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("Completed", DbType.Boolean, value)
        End Set
    End Property

    Public Property Phase As String Implements ITaskBase.Phase
        Get
            Return CStr(mCPVars.GetProperty("Phase"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("Phase", DbType.String, value)
        End Set
    End Property

    Public Property FixedFee As Boolean Implements ITaskBase.FixedFee
        Get
            Return CBool(mCPVars.GetProperty("FixedFee"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("FixedFee", DbType.Boolean, value)
        End Set
    End Property

    Public Property FixedFeeId As String Implements ITaskBase.FixedFeeId
        Get
            Return CStr(mCPVars.GetProperty("FixedFeeId"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("FixedFeeId", DbType.String, value)
        End Set
    End Property

    Public Property MSP_TaskUniqueId As Integer Implements ITaskBase.MSP_TaskUniqueId
        Get
            Return CInt(mCPVars.GetProperty("MSP_TaskUniqueId"))
        End Get
        Set(ByVal value As Integer)
            mCPVars.SetProperty("MSP_TaskUniqueId", DbType.Int32, value)
        End Set
    End Property

    Public Property UpdateAvailability As Boolean Implements ITaskBase.UpdateAvailability
        Get
            Return CBool(mCPVars.GetProperty("UpdateAvailability"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("UpdateAvailability", DbType.Boolean, value)
        End Set
    End Property

    ''' <summary>
    ''' Sent to the task business object as PTaskId and read back from PTaskId by assignValues.
    ''' </summary>
    Public Property ParentTaskId As String Implements ITaskBase.ParentTaskId
        Get
            Return CStr(mCPVars.GetProperty("ParentTaskId"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("ParentTaskId", DbType.String, value)
        End Set
    End Property

    Public Property StatusNotRequired As Boolean Implements ITaskBase.StatusNotRequired
        Get
            Return CBool(mCPVars.GetProperty("StatusNotRequired"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("StatusNotRequired", DbType.Boolean, value)
        End Set
    End Property

    Public Property RequestId As String Implements ITaskBase.RequestId
        Get
            Return CStr(mCPVars.GetProperty("RequestId"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("RequestId", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' Backed by the _sxmlUDF field rather than mCPVars; inside SaveUDF the parameter of the same
    ''' name shadows this property.
    ''' </summary>
    Public Property sxmlUDF As String Implements ITaskBase.sxmlUDF
        Get
            Return _sxmlUDF
        End Get
        Set(ByVal value As String)
            _sxmlUDF = value
        End Set
    End Property

    Public Property ProductReadyToInvoice As Boolean Implements ITaskBase.ProductReadyToInvoice
        Get
            Return CBool(mCPVars.GetProperty("ProductReadyToInvoice"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("ProductReadyToInvoice", DbType.Boolean, value)
        End Set
    End Property

    Public Property PPActivityId As String Implements ITaskBase.PPActivityId
        Get
            Return CStr(mCPVars.GetProperty("PPActivityId"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("PPActivityId", DbType.String, value)
        End Set
    End Property

    Public Property PPActivityLink As String Implements ITaskBase.PPActivityLink
        Get
            Return CStr(mCPVars.GetProperty("PPActivityLink"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("PPActivityLink", DbType.String, value)
        End Set
    End Property

    Public Property IsPPActivityComplete As Boolean Implements ITaskBase.IsPPActivityComplete
        Get
            Return CBool(mCPVars.GetProperty("IsPPActivityComplete"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("IsPPActivityComplete", DbType.Boolean, value)
        End Set
    End Property

    ''' <summary>
    ''' Nullable, unlike the other dates: the CType in the getter turns a Nothing in the bag into
    ''' Nothing rather than a default date. setMetadataFields registers no mapping for it.
    ''' </summary>
    Public Property PPActivityCompletionDate As Nullable(Of DateTime) Implements ITaskBase.PPActivityCompletionDate
        Get
            Return CType(mCPVars.GetProperty("PPActivityCompletionDate"), Nullable(Of DateTime))
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            mCPVars.SetProperty("PPActivityCompletionDate", DbType.DateTime, value, "", "", True)
        End Set
    End Property
#End Region

#Region "Initialization"
    ''' <summary>
    ''' Calls the overridden initial, so the metadata mappings and the empty Identity defaults exist
    ''' before any property is used.
    ''' </summary>
    Public Sub New()
        initial()
    End Sub

    Protected Overrides Sub initial()
        MyBase.initial()
        ' A new ApiException becomes mCPEx; each method below clones it, works on the clone and
        ' copies the clone back, so this object's errors and warnings gather here.
        mCPEx = New ApiException
        _CreatedBy = New Signature
        _UpdatedBy = New Signature
        _sxmlUDF = String.Empty
        _ProcessId = String.Empty

        ' Registers the mappings before the first property is assigned below.
        setMetadataFields()

        ' Each Identity property starts as an empty Identity, so the .Id reads in validateMe,
        ' populateTask and operateBatchXML work on a new object before anything is loaded.
        TaskId = String.Empty
        Project = New Identity
        Customer = New Identity
        Engagement = New Identity
        BillingRole = New Identity
        Functions = New Identity
        WorkLocationGroup = New Identity
        WorkLocation = New Identity
        WorkCodeCategory = New Identity
        WorkCode = New Identity
    End Sub

    ''' <summary>
    ''' Maps each property to its metadata field and to its element of the project template's Task
    ''' section (the task's name is TaskName there).
    ''' </summary>
    Private Sub setMetadataFields()
        ' Each call gives the property name, the metadata field name, the Task element name and
        ' the type. WBS, WBSOrder, MSP_TaskUniqueId, BaselineId and the PPActivity values get no
        ' mapping here.
        With mCPVars
            .SetMetadata("TaskId", "TaskId", "TaskId", DbType.String)
            ' The element is TaskName while the property is Name.
            .SetMetadata("Name", "Name", "TaskName", DbType.String)
            .SetMetadata("Description", "Description", "Description", DbType.String)
            .SetMetadata("Project", "Project", "Project", DbType.Object)
            .SetMetadata("Customer", "Customer", "Customer", DbType.Object)
            .SetMetadata("Engagement", "Engagement", "Engagement", DbType.Object)
            .SetMetadata("BillingRole", "BillingRole", "BillingRole", DbType.Object)
            ' The metadata field is Function while the property and the element are Functions.
            .SetMetadata("Functions", "Function", "Functions", DbType.Object)
            .SetMetadata("WorkLocationGroup", "WorkLocationGroup", "WorkLocationGroup", DbType.Object)
            .SetMetadata("WorkLocation", "WorkLocation", "WorkLocation", DbType.Object)
            .SetMetadata("WorkCodeCategory", "WorkCodeCategory", "WorkCodeCategory", DbType.Object)
            .SetMetadata("WorkCode", "WorkCode", "WorkCode", DbType.Object)
            .SetMetadata("PlannedStart", "PlannedStart", "PlannedStart", DbType.DateTime)
            .SetMetadata("PlannedFinish", "PlannedFinish", "PlannedFinish", DbType.DateTime)
            .SetMetadata("PlannedHours", "PlannedHours", "PlannedHours", DbType.Double)
            .SetMetadata("Billable", "Billable", "Billable", DbType.Boolean)
            .SetMetadata("BaselineStart", "BaselineStart", "BaselineStart", DbType.DateTime)
            .SetMetadata("BaselineFinish", "BaselineFinish", "BaselineFinish", DbType.DateTime)
            .SetMetadata("BaseLineHours", "BaseLineHours", "BaseLineHours", DbType.Double)
            .SetMetadata("AffectUtilization", "AffectUtilization", "AffectUtilization", DbType.Boolean)
            .SetMetadata("OpenTask", "OpenTask", "OpenTask", DbType.Boolean)
            .SetMetadata("Locked", "Locked", "Locked", DbType.Boolean)
            .SetMetadata("Capital", "Capital", "Capital", DbType.Boolean)
            .SetMetadata("AllowTALocOverride", "AllowTALocOverride", "AllowTALocOverride", DbType.Boolean)
            .SetMetadata("AllowTAWorkCodeOverride", "AllowTAWorkCodeOverride", "AllowTAWorkCodeOverride", DbType.Boolean)
            .SetMetadata("Milestone", "Milestone", "Milestone", DbType.Boolean)
            .SetMetadata("Completed", "Completed", "Completed", DbType.Boolean)
            .SetMetadata("Phase", "Phase", "Phase", DbType.String)
            .SetMetadata("FixedFee", "FixedFee", "FixedFee", DbType.Boolean)
            .SetMetadata("FixedFeeId", "FixedFeeId", "FixedFeeId", DbType.String)
            .SetMetadata("UpdateAvailability", "UpdateAvailability", "UpdateAvailability", DbType.Boolean)
            .SetMetadata("ParentTaskId", "ParentTaskId", "ParentTaskId", DbType.String)
            .SetMetadata("StatusNotRequired", "StatusNotRequired", "StatusNotRequired", DbType.Boolean)
            .SetMetadata("RequestId", "RequestId", "RequestId", DbType.String)
            .SetMetadata("ProductReadyToInvoice", "ProductReadyToInvoice", "ProductReadyToInvoice", DbType.Boolean)
        End With
    End Sub

    <System.Runtime.Serialization.OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Deserialization does not run the constructor, so fields absent from the stream would
        ' stay Nothing; these lines restore the defaults initial gives.
        If _CreatedBy Is Nothing Then _CreatedBy = New Signature
        If _UpdatedBy Is Nothing Then _UpdatedBy = New Signature
        If _sxmlUDF Is Nothing Then _sxmlUDF = String.Empty
    End Sub
#End Region

#Region "XML"
    ''' <summary>
    ''' Loads a Task element (the project XML's Tasks section, or UpdateByXML's document): its fields
    ''' through the property metadata, its iUpdate code (1 add, 2 change, 3 remove), udf section and
    ''' BypassMetadataCheck setting (1 skips the metadata check, as for the task assignments).
    ''' Returns 0, -7 when the XML has no Task
    ''' element with children, -9 when it cannot be read.
    ''' </summary>
    Friend Function setPropertiesByXML(ByVal sXML As String) As Integer
        ' Stays -7 when sXML is empty or holds no Task element with children, and no error is
        ' recorded in that case.
        Dim iRet As Integer = -7
        Dim _ApiException As ApiException = mCPEx.Clone()
        _ApiException.SetSource(New StackFrame)

        Try
            If sXML.Length > 0 Then
                Dim oDoc As New XmlDocument
                ' Malformed XML throws here, and the Catch returns -9.
                oDoc.LoadXml(sXML)
                ' Only the exact casings Task and task are tried, anywhere in the document; the
                ' first match is used.
                Dim oNode As XmlNode = oDoc.SelectSingleNode("//Task")
                If oNode Is Nothing Then oNode = oDoc.SelectSingleNode("//task")
                If Not oNode Is Nothing AndAlso oNode.HasChildNodes Then
                    ' The base class fills mCPVars from the element's children through the
                    ' mappings in setMetadataFields, before the loop below reads the special
                    ' elements.
                    xmlNodeToEntity(oNode)
                    ' Reset so that an element without iUpdate, or with a value other than 1, 2 or
                    ' 3, leaves Unknown; operateBatchXML then saves nothing for that task but
                    ' still processes its assignments.
                    mAction = CPObjectAction.Unknown
                    For Each oChild As XmlNode In oNode.ChildNodes
                        ' Child names are compared in lower case, so iUpdate, IUPDATE and iupdate
                        ' all match.
                        Select Case oChild.Name.ToLower
                            Case "udf"
                                ' TaskId here is whatever xmlNodeToEntity read from the element,
                                ' which may still be empty for a task being added.
                                _sxmlUDF = ApiUDF.SetUDFByXMLNode(oChild, "Task", TaskId)
                            Case "iupdate"
                                Select Case oChild.InnerText
                                    Case "1"
                                        mAction = CPObjectAction.Add
                                    Case "2"
                                        mAction = CPObjectAction.Change
                                    Case "3"
                                        mAction = CPObjectAction.Remove
                                End Select
                            Case "bypassmetadatacheck"
                                ' An element here overrides the setting the caller copied in
                                ' before this call; for example operateBatchXML passes its own
                                ' setting, and a child value of 1 replaces it with
                                ' NoDefaultValues, which makes validateMe skip the metadata check.
                                Select Case oChild.InnerText
                                    Case "1"
                                        BypassMetadataCheck = CPMetadataCheck.NoDefaultValues
                                    Case "2"
                                        BypassMetadataCheck = CPMetadataCheck.UseDefaultValues
                                    ' Any other text, an empty element included, selects
                                    ' DoMetadataCheck.
                                    Case Else
                                        BypassMetadataCheck = CPMetadataCheck.DoMetadataCheck
                                End Select
                        End Select
                    Next
                    iRet = 0
                End If
            End If
        Catch ex As Exception
            ' Any exception, from LoadXml or xmlNodeToEntity, becomes -9; it is copied to mCPEx
            ' but not written to the logs here.
            iRet = -9
            _ApiException.CopyError(ex, False)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.Dispose()
        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' Applies the Tasks section of a project's XML to the project sProjectId: each Task element is
    ''' added, changed or removed as its iUpdate says, then the Assignment elements under it through
    ''' ApiTaskAssignment. The dependency and leveling data of the whole batch is cleared at the end.
    ''' Returns 0; the first failure's number otherwise (a save with warnings, -15, goes on only with
    ''' IgnoreWarning).
    ''' </summary>
    Friend Function operateBatchXML(ByVal sXML As String, ByVal sProjectId As String) As Integer
        ' Stays 0 when the document has no Tasks/Task element with children.
        Dim iRet As Integer = 0
        Dim _ApiException As ApiException = mCPEx.Clone()
        _ApiException.SetSource(New StackFrame)
        ' Process ids gathered from each assignment, whether it succeeded or not, so Finally can
        ' clear their validation data.
        Dim lstProcessIds As New List(Of String)

        Try
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sProjectId, "sProjectId:")
            validateConnection()

            Dim oDoc As New XmlDocument
            ' Malformed XML throws, and the Catch turns it into -1.
            oDoc.LoadXml(sXML)

            ' Matches only Task elements directly under a Tasks element, with exactly these
            ' casings.
            For Each oTaskNode As XmlNode In oDoc.SelectNodes("//Tasks/Task")
                If Not oTaskNode.HasChildNodes Then Continue For

                ' A new ApiTask per element keeps one task's values, action and errors from
                ' carrying into the next.
                Dim oTask As New ApiTask
                oTask.CPConnection = mCPCon
                oTask.IgnoreWarning = IgnoreWarning
                ' setPropertiesByXML may replace this with the element's own BypassMetadataCheck.
                oTask.BypassMetadataCheck = BypassMetadataCheck
                ' OuterXml includes the element itself, which is what the //Task search in
                ' setPropertiesByXML needs.
                iRet = oTask.setPropertiesByXML(oTaskNode.OuterXml)
                ' A Project given in the Task element wins over sProjectId.
                If iRet = 0 AndAlso String.IsNullOrEmpty(oTask.Project.Id) Then oTask.Project = New Identity(sProjectId)

                If iRet = 0 Then
                    ' Passed ByRef to Add: when the element gave no TaskId, Add writes the
                    ' generated id back here, and the assignments below are linked to it.
                    Dim sTaskId As String = oTask.TaskId
                    ' Unknown matches no case, so iRet stays 0 and the assignments still run.
                    Select Case oTask.mAction
                        Case CPObjectAction.Add
                            iRet = oTask.Add(sTaskId)
                        Case CPObjectAction.Change
                            iRet = oTask.Update()
                        Case CPObjectAction.Remove
                            iRet = oTask.Delete(sTaskId)
                    End Select
                    ' The child's messages are copied whatever the result, so its warnings reach
                    ' this object's log too.
                    _ApiException.CopyError(oTask.CPException, False)

                    ' A -15 with IgnoreWarning counts as success; without IgnoreWarning the
                    ' assignments are skipped and the check below ends the batch with -15.
                    If iRet = 0 OrElse (iRet = -15 AndAlso IgnoreWarning) Then
                        iRet = 0
                        ' Relative path: only the Assignment elements under this task's own
                        ' TaskAssignments element.
                        For Each oAssignmentNode As XmlNode In oTaskNode.SelectNodes("TaskAssignments/Assignment")
                            If Not oAssignmentNode.HasChildNodes Then Continue For

                            Dim oAssignment As New ApiTaskAssignment
                            oAssignment.CPConnection = mCPCon
                            oAssignment.IgnoreWarning = IgnoreWarning
                            oAssignment._bIsBatch = True
                            iRet = oAssignment.setPropertiesByXML(oAssignmentNode.OuterXml)
                            If iRet = 0 Then
                                ' An assignment without a Task id gets the parent's id, which for
                                ' an added task is the id Add generated.
                                If String.IsNullOrEmpty(oAssignment.Task.Id) Then oAssignment.Task = New Identity(sTaskId)
                                Dim sAssignmentId As String = oAssignment.TaskAssignmentId
                                Select Case oAssignment.mAction
                                    Case CPObjectAction.Add
                                        iRet = oAssignment.Add(sAssignmentId)
                                    Case CPObjectAction.Change
                                        iRet = oAssignment.Update()
                                    Case CPObjectAction.Remove
                                        iRet = oAssignment.Delete(sAssignmentId)
                                End Select
                            End If
                            ' Recorded before the result is checked, so data left by a failed
                            ' assignment is cleared as well.
                            If Not String.IsNullOrEmpty(oAssignment._ProcessId) Then lstProcessIds.Add(oAssignment._ProcessId)
                            _ApiException.CopyError(oAssignment.CPException, False)
                            If iRet = -15 AndAlso IgnoreWarning Then iRet = 0
                            ' The first failing assignment stops the rest of this task's
                            ' assignments and, through the check below, every later task.
                            If iRet <> 0 Then Exit For
                        Next
                    End If
                End If

                ' Tasks and assignments saved before this point stay saved; nothing here undoes
                ' them.
                If iRet <> 0 Then
                    _ApiException.SetError(iRet, "Save Task/TaskAssignment failed.", False)
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' A code already set by a failed save is kept; otherwise an exception gives -1.
            If iRet = 0 Then iRet = -1
            _ApiException.CopyError(ex, False)
        Finally
            ' Runs on success and failure alike, clearing each gathered process id as type ASG.
            For Each sProcessId As String In lstProcessIds
                cleanTempData(sProcessId, "ASG")
            Next
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        Return iRet
    End Function
#End Region

#Region "Validation"
    ''' <summary>
    ''' Dependency and resource leveling validation of the changes in sValidationXML (type sTask:
    ''' TSK for tasks, ASG for assignments) by the task business object, which keeps the checked data
    ''' under sProcessId until it is saved or cleared. True when it passed; otherwise its reply is
    ''' logged.
    ''' </summary>
    Friend Function validateDependency(ByVal sProcessId As String, ByVal sTask As String, ByVal sValidationXML As String) As Boolean
        Dim bRet As Boolean = False
        Dim sReply As String = String.Empty
        Dim _ApiException As ApiException = mCPEx.Clone()
        _ApiException.SetSource(New StackFrame)

        Try
            _ApiException.SetLogs(CPLogLevelType.Debuginfo, sValidationXML, "sValidationXML:")
            validateConnection()
            ' A new business object is built on each call from the connection's provider string,
            ' connection string and command timeout.
            Dim oTask As New Albezo.Task.Task(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, mCPCon.ServerSettings.CommandTimeOut)
            ' sReply receives the business object's message, and sProcessId keys the data it
            ' keeps, which cleanTempData clears later.
            bRet = oTask.ValidateTaskChanges(mCPCon.AlbezoUserId, sValidationXML, sTask, sProcessId, True, sReply)
            If Not bRet Then
                ' The reply is logged only on failure, at ErrorInfo level; a passing validation
                ' adds no reply to the log.
                _ApiException.SetLogs(CPLogLevelType.ErrorInfo, sReply, "Dependency/Leveling validation:")
            End If
        Catch ex As Exception
            ' An exception counts as a failed validation.
            bRet = False
            _ApiException.CopyError(ex, False)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Clears the validation and leveling data kept under sProcessId for type sTask.
    ''' </summary>
    Friend Sub cleanTempData(ByVal sProcessId As String, ByVal sTask As String)
        Dim _ApiException As ApiException = mCPEx.Clone()
        _ApiException.SetSource(New StackFrame)
        Try
            ' An empty or invalid process id is skipped with no error, so callers can pass ids
            ' that were never filled.
            If COMUtility.IsValidId(sProcessId, False) Then
                Dim oTask As New Albezo.Task.Task(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, mCPCon.ServerSettings.CommandTimeOut)
                oTask.CleanDailyAllocationData(sProcessId, sTask)
            End If
        Catch ex As Exception
            _ApiException.CopyError(ex, False)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The checks before a save: a name, a valid project, planned dates in order and planned hours
    ''' in range, then the metadata of the Task entity unless it is bypassed.
    ''' </summary>
    Friend Function validateMe() As Boolean
        ' Becomes True only when the Try reaches its end, and an exception leaves it False; the
        ' errors recorded on the way tell callers such as Add why a save stopped.
        Dim bRet As Boolean = False
        Dim _ApiException As ApiException = mCPEx.Clone()
        _ApiException.SetSource(New StackFrame)

        Try
            ' Trim makes a name of only spaces count as missing.
            If Len(Trim(Name)) = 0 Then
                _ApiException.SetError(-7, "[TaskName]", True)
            End If
            ' Project starts as an empty Identity, so a task given no project fails here with -7.
            If Not COMUtility.IsValidId(Project.Id) Then
                _ApiException.SetError(-7, "[Project.Id]", True)
            End If
            ' Compared only when both dates are set; equal dates pass, and a start one day after
            ' the finish fails with -16.
            If mCPVars.HasValue("PlannedStart") AndAlso mCPVars.HasValue("PlannedFinish") AndAlso PlannedStart > PlannedFinish Then
                _ApiException.SetError(-16, "[PlannedStart] is after [PlannedFinish].", True)
            End If
            ' Or evaluates both comparisons; -0.5 or 100000 fails the check, while 0 and 99999.999
            ' pass.
            If mCPVars.HasValue("PlannedHours") AndAlso (PlannedHours < 0 Or PlannedHours > 99999.999) Then
                _ApiException.SetError(-16, "[PlannedHours]", True)
            End If

            ' Only NoDefaultValues skips the metadata check; every other setting, DoMetadataCheck
            ' and UseDefaultValues among them, is passed on to ApiMetadata.Validate.
            If BypassMetadataCheck <> CPMetadataCheck.NoDefaultValues Then
                Dim oMetadata As New ApiMetadata
                Dim oLogs As CPLogs = Nothing
                oMetadata.CPConnection = mCPCon
                ' Add validates the new values alone and Change also passes the stored ones;
                ' Remove, Unknown and None leave oLogs Nothing.
                If mAction = CPObjectAction.Add Then
                    oLogs = oMetadata.Validate(CPEntity.Task, mCPVars, BypassMetadataCheck, mAction)
                ElseIf mAction = CPObjectAction.Change Then
                    ' The stored task is read into a separate object, so GetById does not
                    ' overwrite this object's own values.
                    Dim old As New ApiTask
                    old.CPConnection = mCPCon
                    ' When the stored task cannot be read, oLogs stays Nothing and no metadata
                    ' logs are added; the load errors stay on the separate object.
                    If old.GetById(TaskId) = 0 Then
                        oLogs = oMetadata.Validate(CPEntity.Task, mCPVars, BypassMetadataCheck, mAction, TaskId, old.mCPVars)
                    End If
                End If
                If Not oLogs Is Nothing AndAlso oLogs.Count > 0 Then
                    For i As Integer = 0 To oLogs.Count - 1
                        _ApiException.AddLog(oLogs(i))
                    Next
                    ' Each metadata log is kept on the clone, then -89 marks the validation as
                    ' failed.
                    _ApiException.SetError(-89, String.Empty, True)
                End If
            End If

            bRet = True
        Catch ex As Exception
            bRet = False
            _ApiException.CopyError(ex)
        Finally
            ' A validation without errors leaves mCPEx and the logs untouched.
            If _ApiException.HasError Then
                mCPEx.CopyError(_ApiException)
                _ApiException.WriteLogs()
            End If
            _ApiException.Dispose()
        End Try

        Return bRet
    End Function
#End Region

#Region "Task business object"
    ''' <summary>
    ''' Copies this object's values onto the task business object before a save.
    ''' </summary>
    Private Sub populateTask(ByVal oTask As Albezo.Task.Task)
        ' On Update the object passed in is the stored task loaded by PopulateTaskProject, so each
        ' value guarded by HasValue keeps its stored setting when it was not set here; on Add the
        ' object is new.
        With oTask
            ' TaskName and ProjectId are always written, even when empty.
            .TaskName = Name
            If mCPVars.HasValue("Description") Then .Description = Description
            .ProjectId = Project.Id
            If mCPVars.HasValue("Phase") Then .Phase = Phase
            ' Identity values are sent only when their Id is non-empty, so an empty Identity from
            ' initial leaves the business object's value as it is.
            If Not String.IsNullOrEmpty(BillingRole.Id) Then .BillingRole = BillingRole.Id
            If Not String.IsNullOrEmpty(Functions.Id) Then .FunctionId = Functions.Id
            If mCPVars.HasValue("FixedFeeId") Then .FixedFeeId = FixedFeeId
            If mCPVars.HasValue("ParentTaskId") Then .PTaskId = ParentTaskId
            If mCPVars.HasValue("RequestId") Then .RequestId = RequestId
            If mCPVars.HasValue("PlannedStart") Then .PlannedStart = PlannedStart
            If mCPVars.HasValue("PlannedFinish") Then .PlannedFinish = PlannedFinish
            If mCPVars.HasValue("PlannedHours") Then .PlannedHours = PlannedHours
            ' The business object takes baseline dates as strings; CStr formats the date using the
            ' current culture.
            If mCPVars.HasValue("BaselineStart") Then .BaselineStart = CStr(BaselineStart)
            If mCPVars.HasValue("BaselineFinish") Then .BaselineFinish = CStr(BaselineFinish)
            If mCPVars.HasValue("BaseLineHours") Then .BaseLineHours = BaseLineHours
            If mCPVars.HasValue("Billable") Then .Billable = Billable
            If mCPVars.HasValue("FixedFee") Then .FixedFee = FixedFee
            If mCPVars.HasValue("Locked") Then .Locked = Locked
            If mCPVars.HasValue("OpenTask") Then .OpenTask = OpenTask
            If mCPVars.HasValue("Capital") Then .Capital = Capital
            If mCPVars.HasValue("Milestone") Then .Milestone = Milestone
            If mCPVars.HasValue("Completed") Then .Completed = Completed
            If mCPVars.HasValue("AffectUtilization") Then .AffectUtilization = AffectUtilization
            If mCPVars.HasValue("UpdateAvailability") Then .UpdateAvailability = UpdateAvailability
            If mCPVars.HasValue("AllowTALocOverride") Then .AllowTALocOverride = AllowTALocOverride
            If mCPVars.HasValue("AllowTAWorkCodeOverride") Then .AllowTAWorkCodeOverride = AllowTAWorkCodeOverride
            If mCPVars.HasValue("StatusNotRequired") Then .StatusNotRequired = StatusNotRequired
            If mCPVars.HasValue("ProductReadyToInvoice") Then .ProductReadyToInvoice = ProductReadyToInvoice
            If mCPVars.HasValue("WBS") Then .WBS = WBS
            If mCPVars.HasValue("WBSOrder") Then .WBSOrder = WBSOrder
            If mCPVars.HasValue("MSP_TaskUniqueId") Then .MSP_TaskUniqueID = MSP_TaskUniqueId
            If mCPVars.HasValue("PPActivityId") Then .PPActivityId = PPActivityId
            If mCPVars.HasValue("PPActivityLink") Then .PPActivityLink = PPActivityLink
            If mCPVars.HasValue("IsPPActivityComplete") Then .IsPPActivityComplete = IsPPActivityComplete
            If mCPVars.HasValue("PPActivityCompletionDate") Then .PPActivityCompletionDate = PPActivityCompletionDate
            ' Len of an empty or Nothing string is 0, so a task without UDF XML leaves UDFXml on
            ' the business object untouched.
            If Len(_sxmlUDF) > 0 Then .UDFXml = _sxmlUDF
        End With
    End Sub

    ''' <summary>
    ''' Copies the task business object's values read by GetById onto this object.
    ''' </summary>
    Private Sub assignValues(ByVal oTask As Albezo.Task.Task)
        ' Sets every property, so after GetById each one has a value in mCPVars and a later save
        ' sends all of them through populateTask, together with any values laid over them.
        With oTask
            TaskId = COMUtility.ValidatedId(.TaskId, False, False)
            Name = .TaskName
            Description = .Description
            ' Each related entity becomes an Identity of id, name and alternate name as the
            ' business object reports them.
            Project = New Identity(COMUtility.ValidatedId(.ProjectId, False, False), .ProjectName, .ProAlternateName)
            Customer = New Identity(COMUtility.ValidatedId(.CustomerId, False, False), .CustomerName, .CustomerAltName)
            Engagement = New Identity(COMUtility.ValidatedId(.EngagementId, False, False), .EngagementName, .EngagementAltName)
            BillingRole = New Identity(COMUtility.ValidatedId(.BillingRole, False, False), .BillingRoleDescription)
            Functions = New Identity(COMUtility.ValidatedId(.FunctionId, False, False), .FunctionName)
            Phase = .Phase
            FixedFeeId = .FixedFeeId
            ParentTaskId = .PTaskId
            RequestId = .RequestId
            PlannedStart = .PlannedStart
            PlannedFinish = .PlannedFinish
            PlannedHours = .PlannedHours
            ' Baseline dates arrive as strings and are set only when they parse; otherwise the
            ' properties keep their previous values.
            If IsDate(.BaselineStart) Then BaselineStart = CDate(.BaselineStart)
            If IsDate(.BaselineFinish) Then BaselineFinish = CDate(.BaselineFinish)
            BaseLineHours = .BaseLineHours
            Billable = .Billable
            FixedFee = .FixedFee
            Locked = .Locked
            OpenTask = .OpenTask
            Capital = .Capital
            Milestone = .Milestone
            Completed = .Completed
            AffectUtilization = .AffectUtilization
            UpdateAvailability = .UpdateAvailability
            AllowTALocOverride = .AllowTALocOverride
            AllowTAWorkCodeOverride = .AllowTAWorkCodeOverride
            StatusNotRequired = .StatusNotRequired
            ProductReadyToInvoice = .ProductReadyToInvoice
            WBS = .WBS
            WBSOrder = .WBSOrder
            MSP_TaskUniqueId = .MSP_TaskUniqueID
            PPActivityId = .PPActivityId
            PPActivityLink = .PPActivityLink
            IsPPActivityComplete = .IsPPActivityComplete
            PPActivityCompletionDate = .PPActivityCompletionDate
            ' The signatures are replaced only when the timestamp parses, so a task without one
            ' keeps the Signature it had.
            If IsDate(.CreatedOn) Then _CreatedBy = New Signature(.CreatedBy, .CreatedByName, .CreatedByAltName, CDate(.CreatedOn))
            If IsDate(.UpdatedOn) Then _UpdatedBy = New Signature(.UpdatedBy, .UpdatedByName, .UpdatedByAltName, CDate(.UpdatedOn))
        End With
    End Sub
#End Region

#Region "Add, update, delete, get"
    ''' <summary>
    ''' Adds the task (under the id given, or a new one returned in sId). Returns 0, -15 when it was
    ''' saved with warnings, the error number otherwise.
    ''' </summary>
    Public Overrides Function Add(Optional ByRef sId As String = "") As Integer
        ' Stays -1 when validateMe fails without recording an error, or when an exception carries
        ' no number.
        Dim iRet As Integer = -1
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        Try
            ' A given id is checked, but TaskId takes it even when the check records -7.
            If Len(sId) > 0 Then
                If Not COMUtility.IsValidId(sId) Then
                    _ApiException.SetError(-7, "[sId]", True)
                End If
                TaskId = sId
            Else
                ' With no id, a new GUID string becomes TaskId and is returned through sId when
                ' the add succeeds.
                TaskId = COMUtility.Guid2String(System.Guid.NewGuid)
            End If

            validateConnection()
            ' Exists looks only at tasks with Deleted=0.
            If Exists() Then
                _ApiException.SetError(-7, "The TaskId is already existed.", True)
            End If

            ' Set before validateMe, which picks the Add branch of the metadata check from it.
            mAction = CPObjectAction.Add
            If validateMe() Then
                Dim oTask As New Albezo.Task.Task(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, mCPCon.ServerSettings.CommandTimeOut)
                populateTask(oTask)
                ' The connected user becomes both creator and updater; the CreatedBy and UpdatedBy
                ' properties of this object are not sent.
                oTask.CreatedBy = mCPCon.AlbezoUserId
                oTask.UpdatedBy = mCPCon.AlbezoUserId
                ' The AddTask result is converted to Integer and lowered by one: a result of 1
                ' gives 0, success, and 0 gives -1.
                iRet = CInt(oTask.AddTask(COMUtility.ValidatedId(TaskId, False, False), "")) - 1

                ' Cleared first so the caller's variable is empty when AddTask fails; it is set to
                ' TaskId only after a successful add.
                sId = String.Empty
                If iRet = 0 Then
                    sId = TaskId
                    _ApiException.SetLogs(CPLogLevelType.Pass, sId, "Add Task successfully, new TaskId:")
                    ' Counts every warning on mCPEx, including ones from validation or an earlier
                    ' call on this object, so any of them turns a successful add into -15.
                    If mCPEx.Warnings.Count > 0 Then
                        iRet = -15
                        _ApiException.SetWarnings(iRet, " Task has been added with warning. Check warning messages in the previous log entries.")
                    End If
                End If
            ElseIf mCPEx.HasError Then
                ' The number of the error validateMe recorded becomes the result.
                iRet = mCPEx.Number
            End If
        Catch ex As Exception
            sId = String.Empty
            _ApiException.CopyError(ex, False)
            ' The exception's number replaces -1 only when it is non-zero; an earlier result such
            ' as -15 is kept.
            If iRet = -1 AndAlso _ApiException.Number <> 0 Then iRet = _ApiException.Number
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' Saves this object's values to the stored task. Returns 0, -10 when it does not exist, -15
    ''' when it was saved with warnings, the error number otherwise.
    ''' </summary>
    Public Overrides Function Update() As Integer
        Dim iRet As Integer = -1
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        Try
            ' Set before validateMe so the metadata check compares the values against the stored
            ' task.
            mAction = CPObjectAction.Change
            validateConnection()
            If Not Exists() Then
                iRet = -10
                _ApiException.SetError(iRet, "The Task does not exist.", False)
                ' Return inside the Try still runs Finally, so this error reaches mCPEx and the
                ' logs.
                Return iRet
            End If

            If validateMe() Then
                Dim oLoader As New Albezo.Task.Task(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, mCPCon.ServerSettings.CommandTimeOut)
                ' The stored task is loaded first so that values not set on this object keep their
                ' stored settings through populateTask.
                Dim oTask As Albezo.Task.Task = oLoader.PopulateTaskProject(COMUtility.ValidatedId(TaskId, False, False), mCPCon.AlbezoUserId)
                populateTask(oTask)
                oTask.UpdatedBy = mCPCon.AlbezoUserId
                ' Any positive UpdateTask result is success; zero or less gives -1 with no further
                ' detail.
                iRet = If(oTask.UpdateTask(COMUtility.ValidatedId(TaskId, False, False), "") > 0, 0, -1)
                ' As in Add, any warning already on mCPEx turns success into -15.
                If iRet = 0 AndAlso mCPEx.Warnings.Count > 0 Then
                    iRet = -15
                    _ApiException.SetWarnings(iRet, " Task has been updated with warning. Check warning messages in the previous log entries.")
                End If
            ElseIf mCPEx.HasError Then
                iRet = mCPEx.Number
            End If
        Catch ex As Exception
            _ApiException.CopyError(ex, False)
            If iRet = -1 AndAlso _ApiException.Number <> 0 Then iRet = _ApiException.Number
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' Deletes the task with its assignments. Returns 0, -10 when it does not exist, -832 when
    ''' another user holds it, the error number otherwise.
    ''' </summary>
    Public Overrides Function Delete(Optional ByVal sId As String = "") As Integer
        Dim iRet As Integer = -1
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        Try
            ' A given sId replaces TaskId; with no sId the current TaskId is deleted.
            If Len(sId) > 0 Then TaskId = sId
            If Not COMUtility.IsValidId(TaskId) Then
                iRet = -7
                _ApiException.SetError(iRet, "[TaskId]", False)
                ' Finally still runs, so the -7 is copied to mCPEx and logged.
                Return iRet
            End If
            validateConnection()
            If Not Exists() Then
                iRet = -10
                _ApiException.SetError(iRet, "The Task does not exist.", False)
                Return iRet
            End If

            Dim oLoader As New Albezo.Task.Task(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, mCPCon.ServerSettings.CommandTimeOut)
            ' Loaded to supply the ProjectId and WBS that DeleteTask takes.
            Dim oTask As Albezo.Task.Task = oLoader.PopulateTaskProject(COMUtility.ValidatedId(TaskId, False, False), mCPCon.AlbezoUserId)
            mAction = CPObjectAction.Remove
            ' Every non-zero DeleteTask result is reported as -832, whatever its value; an
            ' exception leaves -1.
            Select Case oLoader.DeleteTask(oTask.ProjectId, COMUtility.ValidatedId(TaskId, False, False), mCPCon.AlbezoUserId, oTask.WBS, Guid.Empty)
                Case 0
                    iRet = 0
                    ' The only place this class sets _Deleted.
                    _Deleted = True
                Case Else
                    iRet = -832
                    _ApiException.SetError(iRet, "[TaskId]:" & TaskId, False)
            End Select
        Catch ex As Exception
            _ApiException.CopyError(ex, False)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' Answers whether a non-deleted task with the id exists; a recorded error or an exception
    ''' gives False.
    ''' </summary>
    Public Overrides Function Exists(Optional ByVal sId As String = "") As Boolean
        Dim bRet As Boolean = False
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        ' Runs before the Try; an empty sId falls back to the current TaskId.
        If sId.Length = 0 Then sId = TaskId
        Try
            If Not COMUtility.IsValidId(sId) Then
                _ApiException.SetError(-7, "[sId]", True)
            End If
            validateConnection()

            Dim paramArrayList As New ArrayList
            paramArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(sId, True)))
            Dim _ApiLookup As New ApiLookup
            _ApiLookup.CPConnection = Me.mCPCon
            ' Rows with Deleted set count as missing, so Update, Delete and GetById return -10 for
            ' a deleted task.
            bRet = _ApiLookup.exists("SELECT 1 FROM Tasks WITH (NOLOCK) WHERE Deleted=0 AND TaskId=?", paramArrayList)
            _ApiLookup.Dispose()
        Catch ex As Exception
            bRet = False
            _ApiException.CopyError(ex, False)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.Dispose()
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Loads the task with its project, customer and engagement. Returns 0, -7 for an invalid id,
    ''' -10 when it does not exist.
    ''' </summary>
    Public Overrides Function GetById(Optional ByVal sId As String = "") As Integer
        Dim iRet As Integer = -1
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        ' The given id replaces TaskId before any check, so it stays even when the task is not
        ' found.
        If Len(sId) > 0 Then TaskId = sId
        Try
            If Not COMUtility.IsValidId(TaskId) Then
                iRet = -7
                _ApiException.SetError(iRet, "[TaskId]", True)
            End If
            validateConnection()
            If Not Exists() Then
                iRet = -10
                _ApiException.SetError(iRet, "The Task does not exist.", False)
                ' Exit Try returns -10 without changing any other property.
                Exit Try
            End If

            ' With None, validateMe adds no metadata logs until an action is set again.
            mAction = CPObjectAction.None
            Dim oLoader As New Albezo.Task.Task(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, mCPCon.ServerSettings.CommandTimeOut)
            ' PopulateTaskProject also brings the project, customer and engagement names, which
            ' assignValues puts into the Identity properties.
            assignValues(oLoader.PopulateTaskProject(COMUtility.ValidatedId(TaskId, False, False), mCPCon.AlbezoUserId))
            iRet = 0
        Catch ex As Exception
            _ApiException.CopyError(ex, False)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' Lists the non-deleted tasks of non-deleted projects, ordered by project name, then task
    ''' name; any error gives Nothing.
    ''' </summary>
    Public Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet
        Dim dsResult As DataSet = Nothing
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        Try
            ' With iRetRows above -1 a TOP clause limits the rows: 50 gives SELECT TOP 50, and 0
            ' returns no rows; the default -1 returns every row. The inner join drops tasks whose
            ' project is deleted or missing.
            Dim sSQLStmt As String = "SELECT " & IIf(iRetRows > -1, "TOP " & iRetRows & " ", "") & "t.TaskId, t.Name As TaskName, t.ProjectId, p.Name As ProjectName " & _
                "FROM Tasks t WITH (NOLOCK) INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId=t.ProjectId AND p.Deleted=0 " & _
                "WHERE t.Deleted=0 ORDER BY ProjectName, TaskName"
            validateConnection()
            Dim _ApiLookup As New ApiLookup
            _ApiLookup.CPConnection = Me.mCPCon
            dsResult = _ApiLookup.executeDataSet(sSQLStmt, Nothing, CommandType.Text)
            ' A lookup error returns Nothing instead of a partial result.
            If _ApiLookup.CPException.HasError Then
                _ApiException.CopyError(_ApiLookup.CPException, False)
                dsResult = Nothing
            End If
            _ApiLookup.Dispose()
        Catch ex As Exception
            dsResult = Nothing
            _ApiException.CopyError(ex, False)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        Return dsResult
    End Function

    ''' <summary>
    ''' Whether the task has assignments that are not deleted.
    ''' </summary>
    Public Function HasAssignments(ByVal sId As String) As Boolean
        Dim bRet As Boolean = False
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        Try
            ' Unlike Exists there is no fallback to TaskId; an invalid sId records -7.
            If Not COMUtility.IsValidId(sId) Then
                _ApiException.SetError(-7, "[sId]", True)
            End If
            validateConnection()
            Dim paramArrayList As New ArrayList
            paramArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(sId, True)))
            Dim _ApiLookup As New ApiLookup
            _ApiLookup.CPConnection = Me.mCPCon
            ' Only assignments with Deleted=0 count.
            bRet = _ApiLookup.exists("SELECT 1 FROM TaskAssignment WITH (NOLOCK) WHERE Deleted=0 AND TaskId=?", paramArrayList)
            _ApiLookup.Dispose()
        Catch ex As Exception
            bRet = False
            _ApiException.CopyError(ex, False)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.Dispose()
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' The task's project type (the project type code), read by ApiTaskAssignment.
    ''' </summary>
    Friend Function getProjectType(ByVal sProjectId As String) As String
        Dim sType As String = String.Empty
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        Try
            If Not COMUtility.IsValidId(sProjectId) Then
                _ApiException.SetError(-7, "[sProjectId]", True)
            End If
            validateConnection()
            Dim paramArrayList As New ArrayList
            paramArrayList.Add(New CPDBParameter("@ProjectId", DbType.Guid, COMUtility.String2Guid(sProjectId, True)))
            Dim _ApiLookup As New ApiLookup
            _ApiLookup.CPConnection = Me.mCPCon
            ' No Deleted filter is applied, so a deleted project's type is still returned.
            Dim ds As DataSet = _ApiLookup.executeDataSet("SELECT ProjectType FROM Project WITH (NOLOCK) WHERE ProjectId=?", paramArrayList, CommandType.Text)
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                ' First column of the first row, trimmed; with no row the result stays an empty
                ' string.
                sType = Trim(ds.Tables(0).Rows(0)(0).ToString)
            End If
            _ApiLookup.Dispose()
        Catch ex As Exception
            _ApiException.CopyError(ex, False)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.Dispose()
        End Try

        Return sType
    End Function

    ''' <summary>
    ''' Loads the task sTaskId, lays the Task element of sXML over it and saves it.
    ''' </summary>
    Public Function UpdateByXML(ByVal sXML As String, Optional ByVal sTaskId As String = "") As Integer
        Dim iRet As Integer = -9
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        Try
            ' An empty sTaskId reloads the current TaskId. A failed load returns its own code,
            ' such as -10, without the error below.
            iRet = GetById(sTaskId)
            If iRet = 0 Then
                ' The XML is laid over the loaded values, so only elements present in it change
                ' the task; a BypassMetadataCheck element in it also changes how validateMe
                ' checks.
                iRet = setPropertiesByXML(sXML)
                If iRet = 0 Then
                    ' Update sets mAction to Change itself, so the iUpdate value in the XML has no
                    ' effect here.
                    iRet = Update()
                Else
                    ' Only a failure of setPropertiesByXML, -7 or -9, is reported here.
                    _ApiException.SetError(iRet, "Error in UpdateByXML.", False)
                End If
            End If
        Catch ex As Exception
            _ApiException.CopyError(ex, False)
        Finally
            mCPEx.CopyError(_ApiException)
            _ApiException.WriteLogs()
            _ApiException.Dispose()
        End Try

        Return iRet
    End Function
#End Region

#Region "UDF, baseline"
    ''' <summary>
    ''' Reads UDF data through ApiLookup, using the current TaskId when entityId is empty. There is
    ''' no Catch, so an exception reaches the caller after the lookup is disposed.
    ''' </summary>
    Public Function GetUDF(ByVal entity As CPEntity, Optional ByVal retOption As CPUDFReturnType = CPUDFReturnType.Values, Optional ByVal entityId As String = "", Optional ByVal additionalId As String = "", Optional ByVal actionResourceId As String = "") As String
        Dim sUDF As String = String.Empty
        Dim _ApiLookup As New ApiLookup
        Try
            _ApiLookup.CPConnection = mCPCon
            sUDF = _ApiLookup.GetUDF(entity, retOption, IIf(Len(entityId) = 0, TaskId, entityId), additionalId, actionResourceId)
            mCPEx.CopyError(_ApiLookup.CPException)
        Finally
            _ApiLookup.Dispose()
        End Try
        Return sUDF
    End Function

    ''' <summary>
    ''' Saves UDF XML through ApiLookup; the sxmlUDF parameter shadows the property, so the object's
    ''' own UDF XML is not used. There is no Catch, so exceptions reach the caller.
    ''' </summary>
    Public Function SaveUDF(ByVal sxmlUDF As String, Optional ByVal needValidate As Boolean = True, Optional ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.NoMetadataCheck) As Integer
        Dim iRet As Integer = -1
        Dim _ApiLookup As New ApiLookup
        Try
            _ApiLookup.CPConnection = mCPCon
            iRet = _ApiLookup.SaveUDF(sxmlUDF, needValidate, bypassMetadata)
            mCPEx.CopyError(_ApiLookup.CPException)
        Finally
            _ApiLookup.Dispose()
        End Try
        Return iRet
    End Function

    ''' <summary>
    ''' Looks up a task id by a UDF field and its value through ApiLookup; any lookup error or
    ''' exception gives an empty string.
    ''' </summary>
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As String
        Dim sId As String = String.Empty
        Dim _ApiException As ApiException = mCPEx.Clone
        Dim _ApiLookup As New ApiLookup

        Try
            _ApiException.SetSource(New StackFrame)
            ' Or evaluates both lengths; either one empty records -7.
            If Len(sUDFField) = 0 Or Len(sUDFValue) = 0 Then
                _ApiException.SetError(-7, "", True)
            End If
            _ApiLookup.CPConnection = Me.mCPCon
            sId = _ApiLookup.GetIdByUDFText(CPEntity.Task, sUDFField, sUDFValue)
            If _ApiLookup.CPException.HasError Then
                _ApiException.CopyError(_ApiLookup.CPException, False)
                sId = ""
            End If
        Catch ex As Exception
            sId = ""
            _ApiException.CopyError(ex, False)
        Finally
            mCPEx.CopyError(_ApiException)
            ' Here mCPEx itself writes the logs, rather than the clone.
            mCPEx.WriteLogs()
            _ApiException.Dispose()
            _ApiLookup.Dispose()
        End Try

        Return sId
    End Function

    ''' <summary>
    ''' Returns the task's DS_TaskBaseline rows, newest CreatedOn first, or Nothing on any error.
    ''' </summary>
    Public Function GetBaselineHistory(ByVal sTaskId As String) As DataSet
        Dim dsResult As DataSet = Nothing
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        Try
            ' A given id replaces TaskId before the check.
            If Len(sTaskId) > 0 Then TaskId = sTaskId
            If Not COMUtility.IsValidId(TaskId) Then
                _ApiException.SetError(-7, "[TaskId]", True)
            End If
            validateConnection()
            Dim paramArrayList As New ArrayList
            paramArrayList.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(TaskId, True)))
            Dim _ApiLookup As New ApiLookup
            _ApiLookup.CPConnection = Me.mCPCon
            dsResult = _ApiLookup.executeDataSet("SELECT * FROM DS_TaskBaseline WHERE TaskId=? ORDER BY CreatedOn desc", paramArrayList, CommandType.Text)
            If _ApiLookup.CPException.HasError Then
                _ApiException.CopyError(_ApiLookup.CPException, False)
                dsResult = Nothing
            End If
            _ApiLookup.Dispose()
        Catch ex As Exception
            dsResult = Nothing
            _ApiException.CopyError(ex, False)
        Finally
            ' Only failures are copied to mCPEx and logged.
            If _ApiException.HasError Then
                mCPEx.CopyError(_ApiException)
                _ApiException.WriteLogs()
            End If
            _ApiException.Dispose()
        End Try

        Return dsResult
    End Function

    ''' <summary>
    ''' Saves a baseline of the task (dbo.SaveBaselines, as the project saves its own).
    ''' </summary>
    Public Function SaveBaseline(ByVal sTaskId As String) As Integer
        Dim iRet As Integer = 0
        Dim _ApiException As ApiException = mCPEx.Clone
        _ApiException.SetSource(New StackFrame)

        Try
            ' A given id replaces TaskId; an invalid one sets the result to -7.
            If Len(sTaskId) > 0 Then TaskId = sTaskId
            If Not COMUtility.IsValidId(TaskId) Then
                iRet = -7
                _ApiException.SetError(iRet, "[TaskId]", True)
            End If
            validateConnection()
            Dim oParam As New ArrayList
            ' _TaskType, TSK, names the entity type for the stored procedure.
            oParam.Add(New CPDBParameter("@EntityType", DbType.String, _TaskType))
            oParam.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(TaskId, True)))
            ' The baseline is recorded as created by the login user.
            oParam.Add(New CPDBParameter("@CreatedBy", DbType.Guid, COMUtility.String2Guid(mCPCon.LoginUser.UserId, True)))
            oParam.Add(New CPDBParameter("@sAllowSBLWOUppTSK", DbType.String, "0"))
            Dim _ApiLookup As New ApiLookup
            _ApiLookup.CPConnection = mCPCon
            ' Runs as a stored procedure and reads nothing back, so success is judged only by the
            ' lookup's error state.
            _ApiLookup.executeNonQuery("dbo.SaveBaselines", oParam, CommandType.StoredProcedure)
            If _ApiLookup.CPException.HasError Then
                _ApiException.CopyError(_ApiLookup.CPException)
                ' The lookup's error number becomes the result, replacing a -7 set above when the
                ' call also fails.
                iRet = _ApiLookup.CPException.Number
            End If
            _ApiLookup.Dispose()
        Catch ex As Exception
            ' A code already set is kept; otherwise an exception gives -1.
            If iRet = 0 Then iRet = -1
            _ApiException.CopyError(ex, False)
        Finally
            If _ApiException.HasError Then
                mCPEx.CopyError(_ApiException)
                _ApiException.WriteLogs()
            End If
            _ApiException.Dispose()
        End Try

        Return iRet
    End Function
#End Region

End Class
