' Exposes engagement projected resources to external API callers. Field values live in mCPVars
' under the property names, and add, update and delete requests become edits to the
' ProjectedResource collection of the owning engagement, which is then saved as a whole. A typical
' write fills the object with SetPropertiesByXML, then calls Add or Update: these validate through
' validateMe, take the engagement lock through ApiEngagement, load the engagement entity, copy
' fields with PopulateProjectedResources and save. GetById, GetList and GetByEngagementId read
' name-value lists into this object or into a DataSet. Each method works on a clone of mCPEx and
' copies its errors back into the shared mCPEx in a Finally block before writing logs.
#Const ExternalClient = True
Imports System.EnterpriseServices
Imports System.Xml
Imports System.Xml.Linq
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Formatters

Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices.DataAccess

''' <summary>
''' The Guid attribute gives COM clients a fixed class id. AutoDual makes COM generate a dual class
''' interface from the public members, so adding, removing or reordering public members changes what
''' those clients see.
''' </summary>
<System.Runtime.InteropServices.Guid(ApiEngProjectedResource.ClassId), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class ApiEngProjectedResource
    Inherits APIEntityBase
    Implements IEngProjectedResourceBase

    ''' <summary>
    ''' Referenced by the Guid attribute above. Changing it gives the class a new COM identity, and
    ''' clients registered against the old value stop resolving it.
    ''' </summary>
    Friend Const ClassId As String = "20964ED9-B2F4-4879-92F8-2C4B23F33937"
#Region "Property"

    ''' <summary>
    ''' Fixed entity kind and version text, returned unchanged through the IBusinessBase members
    ''' Entity and mVersion.
    ''' </summary>
    Const _Entity As CPEntity = CPEntity.EngProjectedResource
    Const _mVersion As String = "15.00"
    Const _ExternalClient As Boolean = True
    ''' <summary>
    ''' The creator and updater signatures are kept in plain fields, not in mCPVars, so they get no
    ''' metadata mapping. Add and Update replace a missing signature, or one without a valid person
    ''' id, with a Signature for the connection's user. OnDeserialized replaces Nothing with an
    ''' empty Signature.
    ''' </summary>
    Private _CreatedBy As Signature
    Private _UpdatedBy As Signature
    Private _Deleted As Boolean
    ''' <summary>
    ''' Set only by GetById, from the CustomerId of the loaded row.
    ''' </summary>
    Private _CustomerId As String

    ''' <summary>
    ''' Snapshot of the stored record. Update and Delete load it through GetById and set it back to
    ''' Nothing in their Finally blocks. During an update, validateMe and validateMetadata read its
    ''' values and its mCPVars, so it must be loaded before either of them runs.
    ''' </summary>
    Friend objOriginal As ApiEngProjectedResource
    ''' <summary>
    ''' Recomputed on every validateMe call. It becomes True only for an update whose hours, start
    ''' date or finish date differ from objOriginal.
    ''' </summary>
    Private bRemoveDailyAllocation As Boolean
    Private bEngLock As Boolean
    Private bPRLock As Boolean
    ' this is copy from BusinessServices.api
    Friend _Action As CPObjectAction

    Public Property CreatedBy() As Albezo.CommonServices.DataTypes.Signature Implements IEngProjectedResourceBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
            _CreatedBy = Value
        End Set
    End Property
    Public Property Deleted() As Boolean Implements IEngProjectedResourceBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal Value As Boolean)
            _Deleted = Value
        End Set
    End Property
    Public ReadOnly Property Entity() As CPEntity Implements IBusinessBase.Entity
        Get
            Return _Entity
        End Get
    End Property
    Public ReadOnly Property mVersion() As String Implements IBusinessBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property
    Public Property UpdatedBy() As Albezo.CommonServices.DataTypes.Signature Implements IEngProjectedResourceBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
            _UpdatedBy = Value
        End Set
    End Property

    'Metadata Properties:
    ' typed meta data
    ' NOTE: typed metadata property names are case sensitive!

    Public Property Engagement() As Albezo.CommonServices.DataTypes.Identity Implements IEngProjectedResourceBase.Engagement
        Get
            ' Every typed property reads and writes mCPVars through its own name as a
            ' case-sensitive key. Identity-valued setters call SetProperty without a DbType;
            ' scalar setters pass one that matches the property type.
            Return mCPVars.GetProperty("Engagement")
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Engagement", Value)
        End Set
    End Property

    Public Property ProjectedResourceId() As String Implements IEngProjectedResourceBase.ProjectedResourceId
        Get
            Return mCPVars.GetProperty("ProjectedResourceId")
        End Get
        Set(ByVal Value As String)
            ' Stored as text. Comparisons go through lower-cased or ValidatedId forms (see Id,
            ' PopulateProjectedResources and Delete), so a Guid string in any letter case matches.
            mCPVars.SetProperty("ProjectedResourceId", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' The key ApiEngagement matches this child against, in lower case like the XML ids it reads.
    ''' </summary>
    Friend ReadOnly Property Id() As String
        Get
            Return LCase(ProjectedResourceId)
        End Get
    End Property

    Public Property BillingOffice() As Albezo.CommonServices.DataTypes.Identity Implements IEngProjectedResourceBase.BillingOffice
        Get
            Return mCPVars.GetProperty("BillingOffice")
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("BillingOffice", Value)
        End Set
    End Property

    Public Property BillingRole() As Albezo.CommonServices.DataTypes.Identity Implements IEngProjectedResourceBase.BillingRole
        Get
            Return mCPVars.GetProperty("BillingRole")
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("BillingRole", Value)
        End Set
    End Property

    Public Property Comments() As String Implements IEngProjectedResourceBase.Comments
        Get
            Return mCPVars.GetProperty("Comments")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Comments", DbType.String, Value)
        End Set
    End Property

    Public Property CPFunction() As Albezo.CommonServices.DataTypes.Identity Implements IEngProjectedResourceBase.CPFunction
        Get
            Return mCPVars.GetProperty("CPFunction")
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("CPFunction", Value)
        End Set
    End Property

    Public Property EstimatedHours() As Decimal Implements IEngProjectedResourceBase.EstimatedHours
        Get
            ' validateMe range-checks this value only when mCPVars reports it as assigned.
            ' PopulateProjectedResources copies it only when it differs from Decimal.MinValue.
            Return mCPVars.GetProperty("EstimatedHours")
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("EstimatedHours", DbType.Decimal, Value)
        End Set
    End Property

    Public Property FinishDate() As Date Implements IEngProjectedResourceBase.FinishDate
        Get
            ' In VB, comparing a Date with Nothing tests against the default date 01/01/0001
            ' 00:00. PopulateProjectedResources uses that test to skip copying unset start and
            ' finish dates.
            Return mCPVars.GetProperty("FinishDate")
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("FinishDate", DbType.DateTime, Value)
        End Set
    End Property

    Public Property Resource() As Albezo.CommonServices.DataTypes.Identity Implements IEngProjectedResourceBase.Resource
        Get
            Return mCPVars.GetProperty("Resource")
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Resource", Value)
        End Set
    End Property

    Public Property StartDate() As Date Implements IEngProjectedResourceBase.StartDate
        Get
            Return mCPVars.GetProperty("StartDate")
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("StartDate", DbType.DateTime, Value)
        End Set
    End Property

    Public Property Task() As Albezo.CommonServices.DataTypes.Identity Implements IEngProjectedResourceBase.Task
        Get
            Return mCPVars.GetProperty("Task")
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Task", Value)
        End Set
    End Property

    Public Property TaskCreated() As Boolean Implements IEngProjectedResourceBase.TaskCreated
        Get
            ' TaskCreated and SoftBooked have no unset test in PopulateProjectedResources, so
            ' whatever value they hold is always written to the entity, including False.
            Return mCPVars.GetProperty("TaskCreated")
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("TaskCreated", DbType.Boolean, Value)
        End Set
    End Property

    Public Property SoftBooked() As Boolean Implements IEngProjectedResourceBase.SoftBooked
        Get
            Return mCPVars.GetProperty("SoftBooked")
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("SoftBooked", DbType.Boolean, Value)
        End Set
    End Property

    Public Property RequestedResource() As Albezo.CommonServices.DataTypes.Identity Implements IEngProjectedResourceBase.RequestedResource
        Get
            Return mCPVars.GetProperty("RequestedResource")
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("RequestedResource", Value)
        End Set
    End Property

    Public Property CurrentStatus() As String Implements IEngProjectedResourceBase.CurrentStatus
        Get
            Return mCPVars.GetProperty("CurrentStatus")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("CurrentStatus", DbType.String, Value)
        End Set
    End Property

    Public Property InitiatorId() As String Implements IEngProjectedResourceBase.InitiatorId
        Get
            Return mCPVars.GetProperty("InitiatorId")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("InitiatorId", DbType.String, Value)
        End Set
    End Property

    Public Property RequestId() As String Implements IEngProjectedResourceBase.RequestId
        Get
            Return mCPVars.GetProperty("RequestId")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("RequestId", DbType.String, Value)
        End Set
    End Property

    Public Property RequestNumber() As String Implements IEngProjectedResourceBase.RequestNumber
        Get
            Return mCPVars.GetProperty("RequestNumber")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("RequestNumber", DbType.String, Value)
        End Set
    End Property

#End Region

#Region "Initialization"

    'initial() method is called while creating new instance 
    Protected Overrides Sub initial()
        ' The base initialisation runs first, then the metadata mapping, then a fresh Identity for
        ' each Identity-typed property. validateMe reads BillingRole.Id.Length and
        ' BillingOffice.Id.Length, and PopulateProjectedResources and GetById read or assign .Id,
        ' .Name and .AlternateName, all without checking for Nothing.
        MyBase.initial()

        ' A new StackFrame taken here tags later errors and logs with the calling method as their
        ' source. Every method below does the same on its own clone.
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        ' set metadate attributes for calculated fields
        setMetadataFields()

        ' set CPVariable
        Engagement = New Identity
        ' The engagement identity is created on the line above. These objects are replaced, not
        ' merged, when SetPropertiesByXML calls initial() or GetById assigns new Identity values.
        BillingOffice = New Identity
        BillingRole = New Identity
        CPFunction = New Identity
        Resource = New Identity
        RequestedResource = New Identity
        Task = New Identity

    End Sub

    Private Sub setMetadataFields()
        ' Registers each property key used by the accessors with a second name, and for most keys
        ' a lower-case third name; the decimal and date keys also get a DbType. The keys must
        ' match the accessor strings exactly, because typed metadata names are case sensitive.
        ' Comments, ProjectedResourceId, TaskCreated, SoftBooked, InitiatorId, RequestId and
        ' RequestNumber get only the key and second name.
        With Me.mCPVars
            .SetMetadata("BillingOffice", "ProjBillingOffice", "billingoffice")
            .SetMetadata("BillingRole", "ProjBillingRole", "billingrole")
            .SetMetadata("Comments", "ProjComments")
            .SetMetadata("EstimatedHours", "ProjEstHrs", "estimatedhours", DbType.Decimal)
            .SetMetadata("CPFunction", "ProjFunction", "cpfunction")
            .SetMetadata("Resource", "ProjResource", "resource")
            .SetMetadata("RequestedResource", "ProjRequestedResource", "requestedresource")
            .SetMetadata("StartDate", "ProjStart", "startdate", DbType.DateTime)
            .SetMetadata("FinishDate", "ProjFinish", "finishdate", DbType.DateTime)
            .SetMetadata("Engagement", "Engagement", "engagement")
            .SetMetadata("ProjectedResourceId", "ProjectedResourceId")
            .SetMetadata("Task", "Task", "task")
            .SetMetadata("TaskCreated", "TaskCreated")
            .SetMetadata("SoftBooked", "SoftBooked")
            .SetMetadata("CurrentStatus", "CurrentStatus", "currentstatus")
            .SetMetadata("InitiatorId", "InitiatorId")
            .SetMetadata("RequestId", "RequestId")
            .SetMetadata("RequestNumber", "RequestNumber")
        End With
    End Sub


#End Region

#Region "Shared Methods"

#End Region

#Region "validation"
    ''' <summary>
    ''' Checks, in order, the hours range, the mandatory dates, the pairing of billing role and
    ''' billing office, and then metadata unless it is bypassed. Last, it decides whether daily
    ''' allocation removal is needed. Errors go to a local clone of mCPEx. The result is True
    ''' whenever the body finishes and False only when an exception reaches the Catch.
    ''' </summary>
    Friend Function validateMe() As Boolean
        Dim mCPEx As ApiException
        mCPEx = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        ' The hours check runs only when a value was assigned. 0, 40 and 99999.999 pass; -0.5 or
        ' 100000 records InValid for [EstimatedHours].
        Try
            ' validating EstimatedHours
            If mCPVars.Item("EstimatedHours").ValueAssigned Then
                ' invalid: less then zero, more then 99999.999
                If EstimatedHours < 0 Or EstimatedHours > 99999.999 Then mCPEx.SetError(ApiErrorCode.InValid, "[EstimatedHours]")
            End If

            ' check for mandatory field
            If Not mCPVars.Item("StartDate").ValueAssigned Then
                mCPEx.SetError(ApiErrorCode.MandatoryFieldEmpty, "[StartDate]")
            End If

            If Not mCPVars.Item("FinishDate").ValueAssigned Then
                ' The finish date gets the same mandatory check as the start date but records the
                ' literal code -303.
                mCPEx.SetError(-303, "[FinishDate]")
            End If

            ' A billing role needs a valid billing office: an empty or malformed office records
            ' ProjResBillingOfficeEmpty. A malformed role records -9, and an office without a role
            ' records -818. Example: role = valid Guid and office = "" gives an error; role = ""
            ' and office = valid Guid gives -818; both empty passes.
            If BillingRole.Id.Length > 0 Then
                If IsValidId(BillingRole.Id) Then
                    ' invalid billingRoleId
                    If BillingOffice.Id.Length = 0 _
                        Or BillingOffice.Id.Length > 0 And Not IsValidId(BillingOffice.Id) Then
                        ' VB's And binds tighter than Or, so the test reads as: empty office, or
                        ' (non-empty office And invalid id).
                        mCPEx.SetError(ApiErrorCode.ProjResBillingOfficeEmpty)
                    End If
                Else
                    mCPEx.SetError(-9, "Invalid billing role Id")
                End If
            Else
                If BillingOffice.Id.Length > 0 Then
                    mCPEx.SetError(-818)
                End If
            End If

            ' check meta data 
            ' BypassMetadataCheck = False must compare its metadata
            If Not (BypassMetadataCheck = CPMetadataCheck.Bypass) Then
                ' Only the Bypass setting skips this step. ValidateCustomFields and ValidateAll
                ' both call validateMetadata, which passes the setting on. Each returned log entry
                ' is copied into mCPEx, followed by one MetadataValidationFailed error carrying
                ' the count, for example "3 items failed."
                Dim objLogs As CPLogs

                objLogs = validateMetadata()
                If objLogs.Count > 0 Then
                    For i As Short = 0 To objLogs.Count - 1
                        mCPEx.AddLog(objLogs.Item(i))
                    Next
                    mCPEx.SetError(ApiErrorCode.MetadataValidationFailed, objLogs.Count & " items failed.")
                End If
            End If

            ' Need to remove PR daily allocation
            bRemoveDailyAllocation = False
            ' The flag is reset first so a stale True never survives from an earlier call.
            ' Example: original 40 h from 1 to 5 March, new 40 h from 2 to 5 March: the start
            ' dates differ, so the flag is True. This branch dereferences objOriginal, which
            ' Update loads beforehand.
            If Me.mAction = CPObjectAction.Update Then
                ' if resource Changed?
                If EstimatedHours <> objOriginal.EstimatedHours _
                    Or StartDate <> objOriginal.StartDate _
                    Or FinishDate <> objOriginal.FinishDate Then

                    bRemoveDailyAllocation = True
                End If
            End If

            Return True

        Catch ex As Exception
            ' Assigning the function name sets the value returned after Finally, because the
            ' Return True in the Try body was never reached.
            validateMe = False
            mCPEx.CopyError(ex)

        Finally
            ' Logs are written only when this validation recorded an error. The clone is then
            ' dropped without being copied into Me.mCPEx.
            If mCPEx.HasError Then
                mCPEx.WriteLogs()
            End If
            mCPEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the failing-field logs from ApiMetadata, which uses the same connection. An add
    ''' validates the current variables alone. An update also passes ProjectedResourceId and
    ''' objOriginal's variables, so values can be checked against the stored ones. For any other
    ''' action, the empty CPLogs created below is returned.
    ''' </summary>
    Private Function validateMetadata() As CPLogs

        Dim mCPEx As ApiException
        mCPEx = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        validateMetadata = New CPLogs
        Dim objMeta As New ApiMetadata
        objMeta.CPConnection = Me.mCPCon
        Try

            If Me.mAction = CPObjectAction.Add Then
                validateMetadata = objMeta.Validate(CPEntity.EngProjectedResource, Me.mCPVars, Me.BypassMetadataCheck, Me.mAction)
            ElseIf Me.mAction = CPObjectAction.Update Then
                validateMetadata = objMeta.Validate(CPEntity.EngProjectedResource, Me.mCPVars, Me.BypassMetadataCheck, Me.mAction, Me.ProjectedResourceId, objOriginal.mCPVars)
            End If
            ' Only the outcome is logged here, either a success message or the count of invalid
            ' fields. The failing entries themselves go back to validateMe in the return value.
            If validateMetadata.Count = 0 Then
                mCPEx.SetLogs(CPLogLevelType.MessageLog, "Validate Metadata successfully.")
            Else
                mCPEx.SetLogs(CPLogLevelType.MessageLog, validateMetadata.Count, "Total of invalid fields:")
            End If
        Catch ex As Exception
            mCPEx.CopyError(ex, False)
        Finally
            objMeta = Nothing
            ' bCopyLogs == False due to throwing error if metadata validation fails.
            If mCPEx.HasError Then Me.mCPEx.CopyError(mCPEx, True)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Maps the action text from the XML to a CPObjectAction. Numeric input uses the table "1" Add,
    ''' "2" Update, "3" Remove, "9" None. Text input is compared case-insensitively with the enum
    ''' member names, so "UPDATE" gives Update. Anything else records FailConversion on the local
    ''' clone and falls through to Return Nothing, which gives the enum's zero value.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPObjectAction
        Dim mCPEx As ApiException
        Dim mStackTrace As New System.Diagnostics.StackFrame
        mCPEx = Me.mCPEx.Clone()
        mCPEx.SetSource(mStackTrace)
        mStackTrace = Nothing

        ' evaluate value to determine action
        If bisInputNumeric = True Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return CPObjectAction.Add
                Case "2"
                    Return CPObjectAction.Update
                Case "3"
                    Return CPObjectAction.Remove
                Case "9"
                    Return CPObjectAction.None
                Case Else
                    mCPEx.SetError(ApiErrorCode.FailConversion, "[Engagement Projected Resources].")
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower()
                Case CPObjectAction.Add.ToString.ToLower()
                    Return CPObjectAction.Add
                Case CPObjectAction.Update.ToString.ToLower()
                    Return CPObjectAction.Update
                Case CPObjectAction.Remove.ToString.ToLower()
                    Return CPObjectAction.Remove
                Case CPObjectAction.None.ToString.ToLower()
                    Return CPObjectAction.None
                Case Else
                    mCPEx.SetError(ApiErrorCode.FailConversion, "[Engagement Projected Resources].")
            End Select
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Loads this object from one XML element. Returns 0 on success, InvalidObjectId or -9 for a
    ''' bad projected resource id, and CPLogCode.Failure when an exception occurs. Passing
    ''' bNotInitialize = False resets the object through initial() before any values are read; the
    ''' default True keeps existing values.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Int32
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        Dim mStackTrace As New System.Diagnostics.StackFrame
        Dim objXE As XElement
        Dim sProjectedResourceId As String = String.Empty
        Dim iRet As Int32 = CPLogCode.Failure

        Try
            mCPEx.SetSource(mStackTrace)
            mStackTrace = Nothing

            ' A <root> wrapper is removed whenever "/root" occurs after position 0, so the single
            ' child element becomes the root that XElement.Parse requires. Input such as
            ' <root><x><action>2</action></x></root> is parsed as <x>…</x>.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            ' Parsing happens before the optional reset, so malformed XML throws into the Catch
            ' and leaves the current values untouched.
            objXE = XElement.Parse(CleanXMLString(sXML))

            ' only initialize if method calling is not from APISet
            If Not bNotInitialize Then Call Me.initial()

            ' initial action
            If Not objXE.Element("action") Is Nothing Then
                Dim sAction As String = String.Empty
                Dim bisValueNumeric As Boolean = True

                ' IsNumeric chooses which table ConvertAction uses: "2" maps to Update, "remove"
                ' maps to Remove. The result goes into _Action, which is separate from the mAction
                ' that Add, Update and Delete set for themselves.
                sAction = objXE.Element("action").Value
                If Not IsNumeric(sAction) Then bisValueNumeric = False
                Me._Action = ConvertAction(sAction, bisValueNumeric)
            End If
            ' set identity for setting action
            If Not objXE.Element("projectedresourceid") Is Nothing Then
                ' On Update or Remove, an empty or blank projectedresourceid element falls back to
                ' the id this object already holds. Example: a record loaded by GetById, then XML
                ' with <projectedresourceid/> and action 2, keeps the loaded id.
                sProjectedResourceId = objXE.Element("projectedresourceid").Value
                If Trim(sProjectedResourceId).Length = 0 Then
                    ' use API ifself id for remove/update action
                    If Me._Action = CPObjectAction.Update _
                        OrElse Me._Action = CPObjectAction.Remove Then
                        If Not Me.ProjectedResourceId Is Nothing Then sProjectedResourceId = Me.ProjectedResourceId
                    End If
                End If

                ' A malformed id records -9. On Update or Remove, a well-formed id that Exists
                ' cannot find records InvalidObjectId. Both cases leave through Exit Try, skipping
                ' xmlNodeToEntity; the Finally block still copies and writes the errors.
                If sProjectedResourceId.Length > 0 Then
                    ' check for valid Id format
                    If IsValidId(sProjectedResourceId) Then
                        ' check for record existence
                        ' no need to check this during inserting
                        If Me._Action = CPObjectAction.Update _
                            OrElse Me._Action = CPObjectAction.Remove Then
                            If Not Me.Exists(sProjectedResourceId) Then
                                mCPEx.SetError(ApiErrorCode.InvalidObjectId, "Invalid ProjectedResourceId.", False)
                                iRet = ApiErrorCode.InvalidObjectId
                                Exit Try
                            End If
                        End If
                        Me.ProjectedResourceId = sProjectedResourceId
                    Else
                        mCPEx.SetError(-9, "Invalid ProjectedResourceId.", False)
                        iRet = -9
                        Exit Try
                    End If
                End If
            End If

            ' The whole parsed element, including action, id and bypass elements, is converted to
            ' an XmlNode through its reader and passed to xmlNodeToEntity.
            Call Me.xmlNodeToEntity(New System.Xml.XmlDocument().ReadNode(objXE.CreateReader), False)

            ' Set on every call. When the element is absent the setting resets to ValidateAll, so
            ' a Bypass from an earlier call does not carry over.
            If Not objXE.Element("bypassmetadatacheck") Is Nothing Then
                Dim sMetadataValue As String = String.Empty
                Dim bIsValueNumeric As Boolean = True

                sMetadataValue = objXE.Element("bypassmetadatacheck").Value
                If Not IsNumeric(sMetadataValue) Then bIsValueNumeric = False
                Me.BypassMetadataCheck = BypassMetadataCheckConvert(sMetadataValue, bIsValueNumeric)
            Else
                Me.BypassMetadataCheck = CPMetadataCheck.ValidateAll
            End If

            ' If the id is empty after xmlNodeToEntity, update and remove requests get back the id
            ' resolved above. Len(Nothing) is 0 in VB, so a Nothing id also takes this branch.
            If Me._Action = CPObjectAction.Update OrElse Me._Action = CPObjectAction.Remove Then
                If Len(Me.ProjectedResourceId) = 0 Then Me.ProjectedResourceId = sProjectedResourceId
            End If

            iRet = 0

        Catch ex As Exception
            mCPEx.CopyError(ex)

        Finally
            ' Runs on every exit path, including Exit Try, so callers always find this call's
            ' errors in the shared mCPEx.
            Me.mCPEx.CopyError(mCPEx)
            Me.mCPEx.WriteLogs()
            mCPEx.Dispose()
            objXE = Nothing
        End Try

        Return iRet
    End Function

#Region "Get methods"
    ''' <summary>
    ''' Looks up a projected resource id by engagement, billing role, start and finish date, with
    ''' optional resource and function ids. Returns the id or "", and never raises to the caller. A
    ''' malformed engagement or billing role Guid throws in the New Guid call and is caught, which
    ''' also yields "".
    ''' </summary>
    Friend Function getProjectedResourceId(ByVal sEngagementId As String, _
                                            ByVal sBillingRoleId As String, _
                                            ByVal dtStartDate As Date, _
                                            ByVal dtFinishDate As Date, _
                                            ByVal sResourceId As String, _
                                            ByVal sFunctionId As String) As String
        Dim oRId, oFId As Guid
        Dim sPRId As String = String.Empty

        Dim mCPEx As ApiException
        mCPEx = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            mCPEx.SetLogs(CPLogLevelType.DebugLog, sEngagementId, "sEngagementId:")
            mCPEx.SetLogs(CPLogLevelType.DebugLog, sBillingRoleId, "sBillingRoleId:")
            mCPEx.SetLogs(CPLogLevelType.DebugLog, dtStartDate, "dtStartDate:")
            mCPEx.SetLogs(CPLogLevelType.DebugLog, dtFinishDate, "dtFinishDate:")
            mCPEx.SetLogs(CPLogLevelType.DebugLog, sResourceId, "sResourceId:")
            mCPEx.SetLogs(CPLogLevelType.DebugLog, sFunctionId, "sFunctionId:")

            _Action = Nothing

            ' An empty engagement or billing role id records NullIdentity and returns "" before
            ' any lookup.
            If Len(sEngagementId) = 0 _
                OrElse Len(sBillingRoleId) = 0 _
                OrElse Len(dtStartDate) = 0 _
                OrElse Len(dtFinishDate) = 0 Then
                mCPEx.SetError(ApiErrorCode.NullIdentity, "", False)
                Return sPRId
            End If

            ' A resource or function id that fails IsValidId is passed as Guid.Empty rather than
            ' being treated as an error.
            If Not IsValidId(sResourceId) Then
                oRId = Guid.Empty
            Else
                oRId = New Guid(sResourceId)
            End If

            If Not IsValidId(sFunctionId) Then
                oFId = Guid.Empty
            Else
                oFId = New Guid(sFunctionId)
            End If

            Me.InitializeGlobalContext()

            Me.validateConnection()

            ' The command returns text. A valid id is returned as is; any other result is turned
            ' into an error code below.
            sPRId = Albezo.BusinessServices.Engagement.CheckCommand.GetProjectedResourceId(New Guid(sEngagementId), New Guid(sBillingRoleId), dtStartDate, dtFinishDate, oRId, oFId).ReturnString
            If Not IsValidId(sPRId) Then
                ' "-10" records -10 with a not-found message, "-11" records -11, and anything
                ' else, such as "", records -7. Each case returns "".
                If sPRId = "-10" Then
                    sPRId = ""
                    mCPEx.SetError(-10, "The engagement projected resource cannot be found.", False)
                ElseIf sPRId = "-11" Then
                    sPRId = ""
                    mCPEx.SetError(-11, "", False)
                Else
                    sPRId = ""
                    mCPEx.SetError(-7, "", False)
                End If
                Return sPRId
            End If

        Catch ex As Exception
            sPRId = ""
            mCPEx.CopyError(ex)

        Finally
            Me.mCPEx.CopyError(mCPEx)
            Me.mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

        Return sPRId

    End Function


#End Region

    ''' <summary>
    ''' Writes this object's fields into a child of the loaded engagement. Update finds the existing
    ''' child whose ValidatedId(False) form equals that of ProjectedResourceId. Any other action
    ''' adds a new child through NewItem, with sProjectedResourceId parsed as its Guid; the default
    ''' "" would throw there, so Add supplies a freshly generated id. oEngagement must already be
    ''' loaded.
    ''' </summary>
    Private Sub PopulateProjectedResources(ByRef oEngagement As Albezo.BusinessServices.Engagement.EngagementEntity,
                                           Optional ByVal sProjectedResourceId As String = "")
        ' Task entity fields translation
        Dim mStackTrace As New System.Diagnostics.StackFrame
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        Dim oProjectedResource As BusinessServices.Engagement.ProjectedResourceEntity = Nothing

        Try
            mCPEx.SetSource(mStackTrace)
            mStackTrace = Nothing

            ' Add/Update projected resources
            If Me.mAction = CPObjectAction.Update Then
                oProjectedResource = oEngagement.ProjectedResource.FirstOrDefault(Function(Item) Item.ProjectedResourceID.ToString.ValidatedId(False).Equals(Me.ProjectedResourceId.ToString.ValidatedId(False)))
                If Not oProjectedResource Is Nothing Then
                    oProjectedResource.ProjectedResourceID = New Guid(Me.ProjectedResourceId)
                Else
                    mCPEx.SetError(ApiErrorCode.ProjectedResourceNotFound, "The projected resource cannot be found for the engagement: [" & oEngagement.EngagementId.ToString & "]")
                End If
            Else
                oProjectedResource = oEngagement.ProjectedResource.NewItem
                oProjectedResource.ProjectedResourceID = New Guid(sProjectedResourceId)
            End If

            With oProjectedResource
                ' ExternalClient As Boolean,

                .ExternalClient = True
                ' The child is marked as coming from an external client and skips its own metadata
                ' check, since validateMe has already run the metadata validation in Add and
                ' Update.
                .SetMetaDataCheck(CommonServices.BO.CPMetadataCheck.BypassAll)

                ' BillingRoleId As Albezo.CommonServices.BO.DataTypes.IdentityField(Of Global.System.Nullable(Of System.Guid)),
                If String.IsNullOrEmpty(Me.BillingRole.Id) Then
                    .BillingRoleId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(Nothing)
                Else
                    .BillingRoleId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(Me.BillingRole.Id))
                End If

                ' BillingOfficeId As Albezo.CommonServices.BO.DataTypes.IdentityField(Of Global.System.Guid),
                If Not String.IsNullOrEmpty(Me.BillingOffice.Id) Then
                    ' Unlike the nullable fields, an empty billing office is not written at all,
                    ' so the child keeps its current office.
                    .BillingOfficeId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Me.BillingOffice.Id))
                End If

                ' Comments As String, _
                .Comments = Me.Comments

                ' EstimatedHours As Global.System.Nullable(Of Decimal),
                If Me.EstimatedHours <> Decimal.MinValue Then
                    ' Hours and dates are copied only when set. Example: an update that changes
                    ' only the finish date still leaves the stored estimated hours when
                    ' EstimatedHours is Decimal.MinValue.
                    .EstimatedHours = Me.EstimatedHours
                End If

                ' FinishDate As Global.Csla.SmartDate,
                If Me.FinishDate <> Nothing Then
                    .FinishDate = Me.FinishDate
                End If

                ' FunctionId As Albezo.CommonServices.BO.DataTypes.IdentityField(Of Global.System.Nullable(Of System.Guid)),
                If String.IsNullOrEmpty(Me.CPFunction.Id) Then
                    .FunctionId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(Nothing)
                Else
                    .FunctionId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(Me.CPFunction.Id))
                End If

                ' RequestID As Albezo.CommonServices.BO.DataTypes.IdentityField(Of Global.System.Nullable(Of System.Guid)), _
                If String.IsNullOrEmpty(Me.RequestId) Then
                    .RequestID = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(Nothing)
                Else
                    .RequestID = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(Me.RequestId))
                End If

                ' ResourceId As Albezo.CommonServices.BO.DataTypes.IdentityField(Of Global.System.Nullable(Of System.Guid)), _
                If String.IsNullOrEmpty(Me.Resource.Id) Then
                    .ResourceId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(Nothing)
                Else
                    .ResourceId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(Me.Resource.Id))
                End If

                ' RequestedResourceId As Albezo.CommonServices.BO.DataTypes.IdentityField(Of Global.System.Nullable(Of System.Guid)), _
                If String.IsNullOrEmpty(Me.RequestedResource.Id) Then
                    .RequestedResourceId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(Nothing)
                Else
                    .RequestedResourceId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(Me.RequestedResource.Id))
                End If

                ' SoftBooked As Boolean

                .SoftBooked = Me.SoftBooked
                ' StartDate As Global.Csla.SmartDate, _
                If Me.StartDate <> Nothing Then
                    .StartDate = Me.StartDate
                End If

                ' TaskCreated As Boolean, _
                .TaskCreated = Me.TaskCreated

                ' TaskID As Global.System.Nullable(Of System.Guid),
                If Not String.IsNullOrEmpty(Me.Task.Id) Then
                    ' An empty task id leaves the child's TaskID unchanged instead of clearing it.
                    .TaskID = New Guid(Me.Task.Id)
                End If

            End With
        Catch ex As Exception
            mCPEx.CopyError(ex)
            ' After recording the error, Throw passes the same exception on, so the Catch in Add
            ' or Update also handles it. The Finally copies the clone into Me.mCPEx first.
            Throw
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Never fails: "1" gives Bypass, "2" gives ValidateCustomFields, any other number gives
    ''' ValidateAll. For text, "bypass" and "validatecustomfields" are matched case-insensitively
    ''' and everything else, such as "yes" or "", gives ValidateAll.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPMetadataCheck
        If bisInputNumeric = True Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return CPMetadataCheck.Bypass
                Case "2"
                    Return CPMetadataCheck.ValidateCustomFields
                Case Else
                    Return CPMetadataCheck.ValidateAll
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower()
                Case "bypass"
                    Return CPMetadataCheck.Bypass
                Case CPMetadataCheck.ValidateCustomFields.ToString.ToLower()
                    Return CPMetadataCheck.ValidateCustomFields
                Case Else
                    Return CPMetadataCheck.ValidateAll
            End Select
        End If
    End Function

    Public Sub New()
        MyBase.New()
        ' mCPEx must exist before initial() runs, because initial calls mCPEx.SetSource.
        mCPEx = New ApiException
        initial()
    End Sub

#Region "ApiEngProject functions"

    ''' <summary>
    ''' Adds a new projected resource to the engagement in Engagement.Id. Returns CPLogCode.Success
    ''' or an error code. The ByRef sId receives the new id, or "" when the add fails. Setting
    ''' mAction to Add first makes validateMe skip the comparison with objOriginal, which is not
    ''' loaded here.
    ''' </summary>
    Public Overloads Overrides Function Add(Optional ByRef sId As String = "") As Int32

        Dim mCPEx As ApiException
        mCPEx = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim oEngagement As Albezo.BusinessServices.Engagement.EngagementEntity = Nothing
        Dim iRet As Int32 = CPLogCode.UnknownError
        Dim sLock As String = String.Empty
        Dim oApiEngagement As ApiEngagement = Nothing
        Dim sNewPRId As String = String.Empty

        Try
            mCPEx.SetLogs(CPLogLevelType.DebugLog, sId, "sId:")

            mAction = CPObjectAction.Add

            ' A malformed engagement id records ProjResEngagementDoesNotExist as the return code.
            If Not IsValidId(Engagement.Id) Then
                iRet = ApiErrorCode.ProjResEngagementDoesNotExist
                mCPEx.SetError(iRet)
            End If

            ' initial global login user
            Me.InitializeGlobalContext()

            ' make sure connection is establised
            Me.validateConnection()

            ' CreatedBy (create datetime, create id)
            If Not _CreatedBy Is Nothing Then
                ' A supplied creator is kept only if its person id is valid; otherwise the
                ' connection's user signs the record.
                If Not IsValidId(_CreatedBy.ActionPerson.Id) Then
                    _CreatedBy = New Signature(mCPCon.AlbezoUserId)
                End If
            Else
                _CreatedBy = New Signature(mCPCon.AlbezoUserId)
            End If

            ' A failed validation overwrites the return code with MetadataCheckFailed.
            If Not validateMe() Then
                iRet = CPLogCode.MetadataCheckFailed
                mCPEx.SetError(iRet, "Validation failed.")
            End If

            oApiEngagement = New ApiEngagement
            oApiEngagement.CPConnection = Me.mCPCon

            ' Get engagement lock
            sLock = oApiEngagement.LockEngagement(Me.Engagement.Id, True)

            ' LockEngagement(id, True) returns a name. An empty name, or the current login user's
            ' name, means this call may proceed. Any other name records
            ' EngagementLockedByOtherUser with that name in brackets and exits.
            If Trim(sLock).Length > 0 Then
                If sLock <> mCPCon.LoginUser.Name Then
                    iRet = ApiErrorCode.EngagementLockedByOtherUser
                    ' Lock name
                    mCPEx.SetError(iRet, "[" & sLock & "]")
                    ' The Finally block calls LockEngagement(..., False) whenever oApiEngagement
                    ' exists, including on this early exit.
                    Exit Try
                End If
            End If

            ' Update Engagement Projected Resource.
            ' Catching case if Engagement Id doesn't exist.
            ' There is no isExists() function in BO. GetEngagement() will throw out
            ' exception if Engagement Id doesn't exist.
            Try
                ' Only a DataPortalException that wraps RecordNotFoundException is caught here and
                ' recorded as InvalidObjectId. Any other failure goes to the outer Catch.
                oEngagement = Albezo.BusinessServices.Engagement.EngagementEntity.GetEngagement(New Guid(Me.Engagement.Id), True)
            Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
                iRet = ApiErrorCode.InvalidObjectId
                mCPEx.SetError(iRet, "[" & Me.Engagement.Id & "]", False)
            End Try

            ' The id is generated before saving, but it is copied to ProjectedResourceId and sId
            ' only after Save succeeds.
            sNewPRId = Guid.NewGuid.ToString
            PopulateProjectedResources(oEngagement, sNewPRId)

            ' When the engagement cannot be saved, its broken rules are joined into the error
            ' text, one "RuleName: … Description: …" line per rule.
            If oEngagement.IsSavable Then
                Try
                    oEngagement.Save()
                    iRet = CPLogCode.Success
                    Me.ProjectedResourceId = sNewPRId
                    sId = Me.ProjectedResourceId
                    Me.mCPEx.SetLogs(CPLogLevelType.InfoLog, "Successfully add engagement projected resource.")
                Catch ex As Exception
                    ' A failed save clears the id. iRet keeps the code it had before Save, which
                    ' is UnknownError unless an earlier step set another code.
                    Me.ProjectedResourceId = ""
                    sId = ""
                    mCPEx.CopyError(ex)
                End Try
            Else
                iRet = ApiErrorCode.UnableToUpdateEngagement
                Me.ProjectedResourceId = ""
                sId = ""

                Dim sBusinessExceptionDetails As New System.Text.StringBuilder()
                For Each oRule As Csla.Rules.BrokenRule In oEngagement.GetAllBrokenRules()
                    sBusinessExceptionDetails.AppendFormat("RuleName: {0} Description: {1}", oRule.RuleName, oRule.Description)
                    sBusinessExceptionDetails.AppendLine()
                Next
                mCPEx.SetError(iRet, sBusinessExceptionDetails.ToString, False)
            End If


        Catch ex As Exception
            sId = ""
            mCPEx.CopyError(ex)
        Finally

            ' Release lock
            If Not oApiEngagement Is Nothing Then
                sLock = oApiEngagement.LockEngagement(Me.Engagement.Id, False)
                oApiEngagement = Nothing
            End If
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try
        Return iRet
    End Function

    ''' <summary>
    ''' Removes the projected resource with sId, or with ProjectedResourceId when sId is blank. The
    ''' engagement id comes from the stored record, loaded into objOriginal through GetById, so the
    ''' caller only needs to supply the resource id. The child is removed from the engagement's
    ''' collection under the engagement lock, and the engagement is saved.
    ''' </summary>
    Public Overloads Overrides Function Delete(Optional ByVal sId As String = "") As Int32
        Dim mCPEx As ApiException
        mCPEx = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim iRet As Int32 = CPLogCode.UnknownError
        Dim oEngagement As BusinessServices.Engagement.EngagementEntity = Nothing
        Dim oApiEngagement As ApiEngagement = Nothing
        Dim sLock As String = String.Empty
        Dim sEngId As String = String.Empty
        Dim oProjectedResource As BusinessServices.Engagement.ProjectedResourceEntity = Nothing

        Try
            mCPEx.SetLogs(CPLogLevelType.DebugLog, sId, "sId:")

            mAction = CPObjectAction.Remove
            If Trim(sId).Length > 0 Then ProjectedResourceId = sId
            If Not IsValidId(ProjectedResourceId) Then
                iRet = ApiErrorCode.NullIdentity
                mCPEx.SetError(iRet, "ProjectedResourceId")
            End If

            Me.InitializeGlobalContext()

            ' make sure connection is establised
            Me.validateConnection()

            ' get project id
            objOriginal = New ApiEngProjectedResource
            objOriginal.CPConnection = Me.mCPCon
            ' A non-zero GetById result becomes the return code and ends the delete before any
            ' lock is taken.
            iRet = objOriginal.GetById(ProjectedResourceId)
            If iRet = 0 Then
                ' for ProjService.Lock method
                sEngId = objOriginal.Engagement.Id
            Else
                mCPEx.SetError(iRet, "", False)
                Exit Try
            End If

            oApiEngagement = New ApiEngagement
            oApiEngagement.CPConnection = Me.mCPCon

            ' Get engagement lock
            sLock = oApiEngagement.LockEngagement(sEngId, True)

            If Trim(sLock).Length > 0 Then
                If sLock <> mCPCon.LoginUser.Name Then
                    iRet = ApiErrorCode.EngagementLockedByOtherUser
                    ' Lock name
                    mCPEx.SetError(iRet, "[" & sLock & "]")
                    Exit Try
                End If
            End If

            ' Update Engagement Projected Resource.
            ' Catching case if Engagement Id doesn't exist.
            ' There is no isExists() function in BO. GetEngagement() will throw out
            ' exception if Engagement Id doesn't exist.
            Try
                oEngagement = Albezo.BusinessServices.Engagement.EngagementEntity.GetEngagement(New Guid(sEngId), True)
            Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
                iRet = ApiErrorCode.InvalidObjectId
                mCPEx.SetError(iRet, "[" & Me.Engagement.Id & "]", False)
            End Try

            ' The child is matched on the ValidatedId(False) forms of both ids, as in
            ' PopulateProjectedResources, so differences in letter case or formatting do not block
            ' a match.
            oProjectedResource = oEngagement.ProjectedResource.FirstOrDefault(Function(Item) Item.ProjectedResourceID.ToString.ValidatedId(False).Equals(Me.ProjectedResourceId.ToString.ValidatedId(False)))
            If Not oProjectedResource Is Nothing Then
                oEngagement.ProjectedResource.Remove(oProjectedResource)
            Else
                iRet = ApiErrorCode.ProjectedResourceNotFound
                mCPEx.SetError(iRet, "The projected resource cannot be found for the engagement: [" & oEngagement.EngagementId.ToString & "]")
            End If

            ' Saving the engagement with the child removed is what deletes the record. Success is
            ' reported only after Save returns.
            If oEngagement.IsSavable Then
                Try
                    oEngagement.Save()
                    iRet = CPLogCode.Success
                    Me.mCPEx.SetLogs(CPLogLevelType.InfoLog, "Successfully delete engagement projected resource.")
                Catch ex As Exception
                    iRet = ApiErrorCode.UnableToUpdateEngagement
                    Delete = iRet
                    mCPEx.CopyError(ex)
                End Try
            Else
                iRet = ApiErrorCode.UnableToUpdateEngagement

                Dim sBusinessExceptionDetails As New System.Text.StringBuilder()
                For Each oRule As Csla.Rules.BrokenRule In oEngagement.GetAllBrokenRules()
                    sBusinessExceptionDetails.AppendFormat("RuleName: {0} Description: {1}", oRule.RuleName, oRule.Description)
                    sBusinessExceptionDetails.AppendLine()
                Next
                mCPEx.SetError(iRet, sBusinessExceptionDetails.ToString, False)
            End If


        Catch ex As Exception
            mCPEx.CopyError(ex)
        Finally
            ' Release lock
            If Not oApiEngagement Is Nothing Then
                sLock = oApiEngagement.LockEngagement(sEngId, False)
                oApiEngagement = Nothing
            End If
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
            objOriginal = Nothing
        End Try

        Return iRet

    End Function

    Public Overloads Overrides Function Exists(Optional ByVal sId As String = "") As Boolean
        Dim mCPEx As ApiException
        mCPEx = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        Try

            mCPEx.SetLogs(CPLogLevelType.DebugLog, sId, "sId:")

            ' A blank argument falls back to this object's own ProjectedResourceId.
            ' SetPropertiesByXML and Update rely on this fallback.
            If Trim(sId).Length = 0 Then sId = ProjectedResourceId

            If Not IsValidId(sId) Then
                mCPEx.SetError(ApiErrorCode.NullIdentity, "[sId]")
            End If

            ' make sure connection is establised
            Me.validateConnection()

            Dim sSQL As String
            Dim oParams As ArrayList

            sSQL = "SELECT 1 FROM ProjectedResources WITH (NOLOCK) WHERE ProjectedResourceId = ? "
            oParams = New ArrayList
            oParams.Add(New CPDBParameter("@ProjectedResourceId", DbType.Guid, String2Guid(sId)))

            Dim oApiLookup As New ApiLookup
            oApiLookup.CPConnection = Me.mCPCon
            Exists = oApiLookup.exists(sSQL, oParams)
            mCPEx.SetLogs(CPLogLevelType.MessageLog, Exists)
            oParams = Nothing

        Catch ex As Exception
            Exists = False
            mCPEx.CopyError(ex)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try
        Return Exists
    End Function

    ''' <summary>
    ''' Fills this object from the first entry the name-value list returns for the id, with
    ''' Guid.Empty as the engagement filter. Returns Success, NoDataFound when nothing matches, or
    ''' Failure when the id is invalid or an exception occurs. Update and Delete call it on a fresh
    ''' instance to build objOriginal.
    ''' </summary>
    Public Overloads Overrides Function GetById(Optional ByVal sId As String = "") As Int32
        ' Implementation of the abstract class
        Dim mStackTrace As New System.Diagnostics.StackFrame
        Dim iRet As Int32 = CPLogCode.Failure
        Dim mCPEx As ApiException = Me.mCPEx.Clone()

        Try
            mCPEx.SetSource(mStackTrace)
            mStackTrace = Nothing

            Me.mCPEx.SetLogs(CPLogLevelType.DebugLog, sId, "sId:")

            If Trim(sId).Length = 0 Then
                sId = ProjectedResourceId
            End If

            If Not IsValidId(sId) Then
                mCPEx.SetError(ApiErrorCode.NullIdentity, "[sId]", False)
                Exit Try
            End If

            InitializeGlobalContext()
            If Not validateConnection() Then
                iRet = CPERR_CONNECTION_NOT_VALID
                Me.mCPEx.SetError(iRet)
            End If

            Dim oEngagement As CommonServices.Shared.NameValueLists.EngagementProjectedResourceNameValueList
            oEngagement = CommonServices.Shared.NameValueLists.EngagementProjectedResourceNameValueList.GetProjectedResourceById(New Guid(sId), Guid.Empty)

            If (Not oEngagement Is Nothing) And oEngagement.Count > 0 Then
                ' ValidatedId(True) normalises each Guid string before it is stored, so later
                ' comparisons with ids from XML see the same form.
                Me._CustomerId = oEngagement(0).Value.CustomerId.ToString.ValidatedId(True)
                Engagement = New Identity(oEngagement(0).Value.EngagementId.ToString, oEngagement(0).Value.EngagementName, oEngagement(0).Value.EngagementAltName)
                Me.ProjectedResourceId = oEngagement(0).Value.ProjectedResourceId.ToString.ValidatedId(True)

                BillingOffice = New Identity(oEngagement(0).Value.BillingOfficeId.ToString.ValidatedId(True), oEngagement(0).Value.BillingOfficeName.ToString)
                BillingRole = New Identity(oEngagement(0).Value.BillingRoleId.ToString.ValidatedId(True), oEngagement(0).Value.BillingRoleDescription.ToString)

                ' Optional ids are assigned only when the stored value is not DBNull. The names
                ' are always assigned, so a missing name becomes Nothing.
                If Not DBNull2Nothing(oEngagement(0).Value.FunctionId) Is Nothing Then CPFunction.Id = oEngagement(0).Value.FunctionId.ToString.ValidatedId
                CPFunction.Name = DBNull2Nothing(oEngagement(0).Value.FunctionDescription)
                If Not DBNull2Nothing(oEngagement(0).Value.ResourceId) Is Nothing Then Resource.Id = oEngagement(0).Value.ResourceId.ToString.ValidatedId
                If Not DBNull2Nothing(oEngagement(0).Value.RequestedResourceId) Is Nothing Then RequestedResource.Id = oEngagement(0).Value.RequestedResourceId.ToString.ValidatedId
                Resource.Name = DBNull2Nothing(oEngagement(0).Value.ResourceName)
                Resource.AlternateName = DBNull2Nothing(oEngagement(0).Value.AlternateName)
                RequestedResource.Name = DBNull2Nothing(oEngagement(0).Value.RequestedResourceName)
                RequestedResource.AlternateName = DBNull2Nothing(oEngagement(0).Value.RequestedAlternateName)

                TaskCreated = DBNull2Nothing(oEngagement(0).Value.TaskCreated)

                If Not DBNull2Nothing(oEngagement(0).Value.TaskId) Is Nothing Then
                    ' Without a stored task, Task keeps the empty Identity created by initial().
                    Task = New Identity(oEngagement(0).Value.TaskId.ToString, oEngagement(0).Value.TaskName)
                End If
                ' Hours are copied only when present, so an absent value leaves EstimatedHours
                ' unassigned.
                If Not (DBNull2Nothing(oEngagement(0).Value.EstimatedHours) Is Nothing) Then EstimatedHours = oEngagement(0).Value.EstimatedHours.Value

                ' .Date removes the time part, so a stored 2 March 14:30 is loaded as 2 March
                ' 00:00. validateMe's date comparison for an update then works on whole days from
                ' the stored side.
                StartDate = DBNull2Nothing(oEngagement(0).Value.StartDate.Date)
                FinishDate = DBNull2Nothing(oEngagement(0).Value.FinishDate.Date)
                Comments = DBNull2Nothing(oEngagement(0).Value.Comments)
                SoftBooked = DBNull2Nothing(oEngagement(0).Value.SoftBooked)

                If Not DBNull2Nothing(oEngagement(0).Value.RequestId) Is Nothing Then RequestId = oEngagement(0).Value.RequestId.ToString.ValidatedId
                CurrentStatus = DBNull2Nothing(oEngagement(0).Value.CurrentStatus)
                RequestNumber = DBNull2Nothing(oEngagement(0).Value.RequestNumber)
                If Not DBNull2Nothing(oEngagement(0).Value.InitiatorId) Is Nothing Then InitiatorId = oEngagement(0).Value.InitiatorId.ToString.ValidatedId

                If Not DBNull2Nothing(oEngagement(0).Value.CreatedBy) Is Nothing Then
                    ' The creator and updater signatures are built only when their ids are
                    ' present; otherwise the fields keep their previous value.
                    CreatedBy = New Signature(oEngagement(0).Value.CreatedBy.ToString.ValidatedId(True), oEngagement(0).Value.CreatedByName, oEngagement(0).Value.CreatedByAltName, DBNull2Nothing(oEngagement(0).Value.CreatedOn.Date))
                End If
                If Not DBNull2Nothing(oEngagement(0).Value.UpdatedBy) Is Nothing Then
                    UpdatedBy = New Signature(oEngagement(0).Value.UpdatedBy.ToString.ValidatedId(True), oEngagement(0).Value.UpdatedByName, oEngagement(0).Value.UpdatedByAltName, DBNull2Nothing(oEngagement(0).Value.UpdatedOn.Date))
                End If

                iRet = CPLogCode.Success
            Else
                iRet = ApiErrorCode.NoDataFound
                mCPEx.SetError(iRet, "No data found.", False)
            End If

        Catch ex As Exception
            mCPEx.CopyError(ex)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            Me.mCPEx.WriteLogs()
            mCPEx.Dispose()
        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' Updates the existing projected resource in place. objOriginal is loaded before validateMe
    ''' because validateMe and validateMetadata compare against it. PopulateProjectedResources is
    ''' called without an id, so it looks up the existing child instead of adding one.
    ''' </summary>
    Public Overloads Overrides Function Update() As Int32
        Dim mCPEx As ApiException
        mCPEx = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim iRet As Int32 = CPLogCode.UnknownError
        Dim sLock As String = String.Empty
        Dim oEngagement As Albezo.BusinessServices.Engagement.EngagementEntity = Nothing
        Dim oApiEngagement As ApiEngagement = Nothing

        Try

            mAction = CPObjectAction.Update

            If Not IsValidId(ProjectedResourceId) Then
                iRet = -820
                mCPEx.SetError(iRet, "[ProjectedResourceId]")
            End If

            ' initial global login user
            Me.InitializeGlobalContext()

            ' make sure connection is establised
            Me.validateConnection()

            ' Exists() with no argument checks this object's own ProjectedResourceId.
            If Not Me.Exists() Then
                iRet = ApiErrorCode.InvalidObjectId
                mCPEx.SetError(iRet, "This projected resource Id does not exist.")
            End If

            ' get original
            objOriginal = New ApiEngProjectedResource
            objOriginal.CPConnection = Me.mCPCon
            ' iRet is overwritten by the GetById result, so an earlier -820 or InvalidObjectId
            ' code does not survive a successful load.
            iRet = objOriginal.GetById(ProjectedResourceId)
            If iRet <> 0 Then
                mCPEx.SetError(iRet, "Retrieve existing object failed.")
            End If

            If Not validateMe() Then
                iRet = CPLogCode.MetadataCheckFailed
                mCPEx.SetError(iRet, "Validation failed.")
            End If

            ' UpdatedBy (update datetime, update id)
            If Not _UpdatedBy Is Nothing Then
                ' Same rule as the creator in Add: a supplied updater is kept only if its person
                ' id is valid.
                If Not IsValidId(_UpdatedBy.ActionPerson.Id) Then
                    _UpdatedBy = New Signature(mCPCon.AlbezoUserId)
                End If
            Else
                _UpdatedBy = New Signature(mCPCon.AlbezoUserId)
            End If

            oApiEngagement = New ApiEngagement
            oApiEngagement.CPConnection = Me.mCPCon

            ' Get engagement lock
            sLock = oApiEngagement.LockEngagement(Me.Engagement.Id, True)

            If Trim(sLock).Length > 0 Then
                If sLock <> mCPCon.LoginUser.Name Then
                    iRet = ApiErrorCode.EngagementLockedByOtherUser
                    mCPEx.SetError(iRet, "[" & sLock & "]")
                    Exit Try
                End If
            End If

            ' Update Engagement Projected Resource.
            ' Catching case if Engagement Id doesn't exist.
            ' There is no isExists() function in BO. GetEngagement() will throw out
            ' exception if Engagement Id doesn't exist.
            Try
                oEngagement = Albezo.BusinessServices.Engagement.EngagementEntity.GetEngagement(New Guid(Me.Engagement.Id), True)
            Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
                iRet = ApiErrorCode.InvalidObjectId
                mCPEx.SetError(iRet, "[" & Me.Engagement.Id & "]", False)
            End Try

            PopulateProjectedResources(oEngagement)

            If oEngagement.IsSavable Then
                Try
                    oEngagement.Save()
                    iRet = CPLogCode.Success
                    Me.mCPEx.SetLogs(CPLogLevelType.InfoLog, "Successfully update engagement projected resource.")
                Catch ex As Exception
                    iRet = ApiErrorCode.UnableToUpdateEngagement
                    mCPEx.CopyError(ex)
                End Try
            Else
                iRet = ApiErrorCode.UnableToUpdateEngagement

                Dim sBusinessExceptionDetails As New System.Text.StringBuilder()
                For Each oRule As Csla.Rules.BrokenRule In oEngagement.GetAllBrokenRules()
                    sBusinessExceptionDetails.AppendFormat("RuleName: {0} Description: {1}", oRule.RuleName, oRule.Description)
                    sBusinessExceptionDetails.AppendLine()
                Next
                mCPEx.SetError(iRet, sBusinessExceptionDetails.ToString, False)
            End If

        Catch ex As Exception
            ' An exception after a successful save would otherwise report Success, so the code is
            ' turned back into UnknownError.
            If iRet = CPLogCode.Success Then iRet = CPLogCode.UnknownError
            mCPEx.CopyError(ex)
        Finally
            ' Release lock
            If Not oApiEngagement Is Nothing Then
                sLock = oApiEngagement.LockEngagement(Me.Engagement.Id, False)
                oApiEngagement = Nothing
            End If
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
            objOriginal = Nothing
        End Try

        Return iRet
    End Function
    ''' <summary>
    ''' Returns a DataSet of projected resources, with iRetRows passed on to the list loader (-1 by
    ''' default). Six id columns are projected, and Csla's ObjectAdapter builds the table from the
    ''' projected objects' properties. Returns Nothing when an exception occurs.
    ''' </summary>
    Public Overloads Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet

        Dim mCPEx As ApiException
        mCPEx = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        mCPEx.SetLogs(CPLogLevelType.DebugLog, iRetRows, "iRetRows:")

        Dim ds As New DataSet
        Dim dta As New Csla.Data.ObjectAdapter
        Dim args As Object = Nothing
        GetList = Nothing

        Try

            ' initial global login user
            Me.InitializeGlobalContext()

            ' make sure connection is establised
            Me.validateConnection()

            Dim statusNVL As CommonServices.Shared.NameValueLists.EngagementProjectedResourceNameValueList
            statusNVL = CommonServices.Shared.NameValueLists.EngagementProjectedResourceNameValueList.GetProjectedResourceList(iRetRows)
            args = (From status In statusNVL
                             Select status.Value.ProjectedResourceId, status.Value.CustomerId, status.Value.EngagementId, status.Value.BillingOfficeId, status.Value.BillingRoleId, status.Value.ResourceId).ToList()
            dta.Fill(ds, args)

            GetList = ds

        Catch ex As Exception
            GetList = Nothing
            mCPEx.CopyError(ex)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists every projected resource of one engagement. GetProjectedResourceById is called with
    ''' Guid.Empty as the id and the engagement Guid as the filter, and many more columns are
    ''' projected than in GetList.
    ''' </summary>
    Public Function GetByEngagementId(ByVal sEngagementId As String) As DataSet

        Dim mCPEx As ApiException
        mCPEx = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        Me.mCPEx.SetLogs(CPLogLevelType.DebugLog, sEngagementId, "sEngagementId:")

        Dim ds As New DataSet
        Dim dta As New Csla.Data.ObjectAdapter
        Dim args As Object = Nothing
        GetByEngagementId = Nothing

        Try
            If Not IsValidId(sEngagementId) Then
                mCPEx.SetError(ApiErrorCode.NullIdentity, "[sEngagementId]")
            End If

            ' initial global login user
            Me.InitializeGlobalContext()

            ' make sure connection is establised
            Me.validateConnection()

            Dim statusNVL As CommonServices.Shared.NameValueLists.EngagementProjectedResourceNameValueList
            statusNVL = CommonServices.Shared.NameValueLists.EngagementProjectedResourceNameValueList.GetProjectedResourceById(Guid.Empty, New Guid(sEngagementId))

            args = (From status In statusNVL
                                             Select status.Value.ProjectedResourceId, status.Value.CustomerId, status.Value.EngagementId, status.Value.BillingOfficeId, status.Value.BillingRoleId, status.Value.FunctionId, status.Value.RequestId, status.Value.ResourceId, status.Value.TaskCreated, status.Value.TaskId, status.Value.EstimatedHours, status.Value.StartDate, status.Value.FinishDate, status.Value.Comments, status.Value.SoftBooked, status.Value.CreatedOn, status.Value.CreatedBy, status.Value.UpdatedOn, status.Value.UpdatedBy, status.Value.ResourceName, status.Value.AlternateName, status.Value.BillingRoleDescription, status.Value.FunctionDescription, status.Value.CurrentStatus, status.Value.RequestNumber, status.Value.InitiatorId, status.Value.BillingOfficeName, status.Value.RequestedResourceId, status.Value.RequestedResourceName, status.Value.RequestedAlternateName).ToList()
            dta.Fill(ds, args)

            ' if ds is Nothing, meaning error happened while filling the dataset
            If ds Is Nothing Then
                mCPEx.SetError(ApiErrorCode.ObjectNotFound, "[GetByEngagementId]", False)
                Return Nothing
            End If

            ' if no record found
            If ds.Tables.Count > 0 And ds.Tables(0).Rows.Count < 1 Then
                mCPEx.SetError(ApiErrorCode.NoDataFound, "[GetByEngagementId]", False)
            End If

            ' return data set
            GetByEngagementId = ds

        Catch ex As Exception
            GetByEngagementId = Nothing
            mCPEx.CopyError(ex)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try
    End Function

#End Region
    ''' <summary>
    ''' After deserialisation, Nothing signatures become empty Signature objects and Nothing string
    ''' properties become "". Code that reads these values afterwards therefore gets empty values
    ''' instead of Nothing.
    ''' </summary>
    <OnDeserialized()>
    Private Sub OnDeserialized(ByVal context As StreamingContext)

        If _CreatedBy Is Nothing Then
            _CreatedBy = New Signature
        End If
        If _UpdatedBy Is Nothing Then
            _UpdatedBy = New Signature
        End If


        If Me.Comments Is Nothing Then
            Me.Comments = String.Empty
        End If

        If Me.CurrentStatus Is Nothing Then
            Me.CurrentStatus = String.Empty
        End If

        If Me.InitiatorId Is Nothing Then
            Me.InitiatorId = String.Empty
        End If

        If Me.ProjectedResourceId Is Nothing Then
            Me.ProjectedResourceId = String.Empty
        End If

        If Me.RequestId Is Nothing Then
            Me.RequestId = String.Empty
        End If

        If Me.RequestNumber Is Nothing Then
            Me.RequestNumber = String.Empty
        End If

    End Sub
End Class
