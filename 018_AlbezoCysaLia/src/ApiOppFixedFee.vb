' Exposes one opportunity fixed-fee record to COM callers as a property bag: each data property
' reads and writes a named entry in the inherited mCPVars store, with field metadata registered at
' construction. A typical path loads an action and values from XML through SetPropertiesByXML,
' checks them with ValidateMe (field rules, the billing office's date range, then metadata
' validation), and copies the values that were actually set onto a WrkFixedFeesEntity with
' AssignValues. Most methods work on a clone of mCPEx and copy its errors back, so callers read
' outcomes from mCPEx rather than from return values. GetList and Exists query through
' OpportunityCommand and the fixed-fee name-value list.
Imports System
Imports System.Web
Imports System.Xml
Imports System.Data
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices.Opportunity
Imports Albezo.CommonServices.Shared.NameValueLists
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports CPBase = Albezo.Base.BusinessBase

''' <summary>
''' AutoDual exposes the class's public members to COM through a dual interface, and the Guid
''' attribute pins the COM class id to ClassId so registered clients keep finding the same class.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), Guid(ApiOppFixedFee.ClassId)> _
Public Class ApiOppFixedFee
    Inherits APIBase
    Implements IOppFixedFeeBase

#Region "Constants"
    Friend Const ClassId As String = "4BC3D76B-0A9F-460a-8B83-508D24FDE7A7"
    'Used to set entity in Initial Metadata
    Const _Entity As CPEntity = CPEntity.OppFixedFee
    Const _mVersion As String = "15.00" 'Current version 
    ''' <summary>
    ''' Compared against the billing office id in ValidateMe; an id equal to this braced form skips
    ''' the billing-office date-range check.
    ''' </summary>
    Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"
#End Region

#Region "Local Variables"
    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature                  'These signatures are objects of CPSavable
    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _Deleted As Boolean
    Private _oMetaData As ApiMetadata
    ''' <summary>
    ''' Held in a plain field rather than in mCPVars, so AssignValues never copies it and
    ''' setMetadataFields registers no metadata for it.
    ''' </summary>
    Private _Action As CPObjectAction

    'holder for object being passed from UI layer to Business logic layer
    Private _OppFixedFee As WrkFixedFeesEntity
    ''' <summary>
    ''' Short-date strings filled by GetBillingOfficeValues and read only by the range check in
    ''' ValidateMe, so they hold the last office looked up.
    ''' </summary>
    Private _dtBillingOfficeStartDate As String
    Private _dtBillingOfficeEndDate As String
#End Region

#Region "Properties"
    ''' <summary>
    ''' The date and time that this signature was created
    ''' </summary>
    Public Property CreatedBy() As Albezo.CommonServices.DataTypes.Signature Implements IOppFixedFeeBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
            _CreatedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' Marks a logicially deleted object
    ''' </summary>
    Property Deleted() As Boolean Implements IBusinessPropertyBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal Value As Boolean)
            _Deleted = Value
        End Set
    End Property

    ''' <summary>
    ''' Entity Type
    ''' </summary>
    Public ReadOnly Property Entity() As CPEntity Implements IBusinessBase.Entity
        Get
            Return _Entity
        End Get
    End Property
    ''' <summary>
    ''' Version Number of Current class
    ''' </summary>
    Public ReadOnly Property mVersion() As String Implements IBusinessBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property
    ''' <summary>
    ''' The user guid/signature that last updated this object
    ''' </summary>
    Public Property UpdatedBy() As Albezo.CommonServices.DataTypes.Signature Implements IOppFixedFeeBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
            _UpdatedBy = Value
        End Set
    End Property

    Public Property OpportunityFixedFeeId() As String Implements IOppFixedFeeBase.OpportunityFixedFeeId
        Get
            ' Every data property below round-trips through mCPVars under its own name, so
            ' AssignValues can use HasValue to tell set fields from untouched ones.
            Return mCPVars.GetProperty("OpportunityFixedFeeId")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("OpportunityFixedFeeId", DbType.String, Value, "", "", False)
        End Set
    End Property
    Public Property FixedFeeAmount() As Decimal Implements IOppFixedFeeBase.FixedFeeAmount
        Get
            Return mCPVars.GetProperty("FixedFeeAmount")
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("FixedFeeAmount", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    Public Property FixedFeeDate() As Date Implements IOppFixedFeeBase.FixedFeeDate
        Get
            Return mCPVars.GetProperty("FixedFeeDate")
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("FixedFeeDate", DbType.DateTime, Value, "", "", False)
        End Set
    End Property
    Public Property Description() As String Implements IOppFixedFeeBase.Description
        Get
            Return mCPVars.GetProperty("Description")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Description", DbType.String, Value, "", "", False)
        End Set
    End Property
    Public Property Capital() As Boolean Implements IOppFixedFeeBase.Capital
        Get
            Return mCPVars.GetProperty("Capital")
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("Capital", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property Comments() As String Implements IOppFixedFeeBase.Comments
        Get
            Return mCPVars.GetProperty("Comments")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Comments", DbType.String, Value, "", "", False)
        End Set
    End Property
    ''' <summary>
    ''' Chosen by SetPropertiesByXML through ConvertAction; it decides which id rules ValidateMe
    ''' applies and which branch ValidateMetadata takes.
    ''' </summary>
    Public Property Action() As CPBase.CPObjectAction Implements IOppFixedFeeBase.Action
        Get
            Return _Action
        End Get
        Set(ByVal Value As CPBase.CPObjectAction)
            _Action = Value
        End Set
    End Property

#End Region
#Region "Constructors"
    'Constructor 
    Sub New()
        ' mCPEx must exist before initial runs, because initial immediately calls mCPEx.SetSource.
        MyBase.New()
        mCPEx = New ApiException
        Me.initial()
    End Sub
#End Region

#Region "Private, Friend Methods"
    ''' <summary>
    ''' Resets the object to its defaults: a fresh ApiMetadata, re-registered field metadata,
    ''' today's date and empty comments. SetPropertiesByXML calls it again when bNotInitialize is
    ''' False, discarding any earlier values first.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        Dim stFrame As New System.Diagnostics.StackFrame
        mCPEx.SetSource(stFrame)
        _oMetaData = New ApiMetadata
        setMetadataFields()
        FixedFeeDate = Today
        Comments = String.Empty
    End Sub
    ''' <summary>
    ''' Registers, for each of the five editable properties, two alternative names and a DbType for
    ''' metadata validation; OpportunityFixedFeeId is not registered.
    ''' </summary>
    Private Sub setMetadataFields()
        Dim oCPVar As CPVariable
        oCPVar = mCPVars
        oCPVar.SetMetadata("FixedFeeAmount", "FFAmount", "fixedfeeamount", DbType.Decimal)
        oCPVar.SetMetadata("Capital", "FFCapital", "capital", DbType.Boolean)
        oCPVar.SetMetadata("Comments", "FFComments", "comments", DbType.String)
        oCPVar.SetMetadata("FixedFeeDate", "FFDate", "fixedfeedate", DbType.DateTime)
        oCPVar.SetMetadata("Description", "FFDeliverable", "description", DbType.String)
    End Sub

    ''' <summary>
    ''' Runs the field rules in order and records each failure as a numbered error on a cloned
    ''' exception, which the Finally block copies into mCPEx. The return value is True whenever the
    ''' checks finish, even with errors recorded; False means an exception was caught. Callers must
    ''' therefore inspect mCPEx for validation failures.
    ''' </summary>
    Friend Function ValidateMe(ByVal BypassMetadataCheck As CPMetadataCheck, ByVal sFPBillingOfficeId As String, Optional ByVal orgOppFixedFee As ApiOppFixedFee = Nothing) As Boolean
        Dim stFrame As New System.Diagnostics.StackFrame
        Dim setEx As ApiException

        setEx = mCPEx.Clone
        Try
            setEx.SetSource(stFrame)
            stFrame = Nothing

            setEx.SetLogs(CPLogLevelType.All, "Initial Data Validation", "")

            ' An id is required for every action except AddNew, since a new record may still be
            ' waiting for its id.
            If Not IsValidId(OpportunityFixedFeeId, False) AndAlso Action <> CPObjectAction.AddNew Then
                setEx.SetError(-927, "", True, "")
            End If

            ' Only the first failing Description rule is reported: blank or whitespace-only gives
            ' -928 before the content check and the length check run. For example, "   " trims to
            ' length 0 and yields -928.
            If Trim(Description).Length = 0 Then
                setEx.SetError(-928, "", True, "")

            ElseIf Not IsValidateString(Description) Then
                setEx.SetError(-929, "", True, "")

            ElseIf Trim(Description).Length > 255 Then
                setEx.SetError(-930, "", True, "")
            End If
            If Not IsValidateString(Comments) Then setEx.SetError(-931, "", True, "")
            ' An unset Date compares equal to Nothing, so a missing fee date is filled in with
            ' today rather than rejected.
            If FixedFeeDate = Nothing Then
                FixedFeeDate = Today
            ElseIf Not IsDate(FixedFeeDate) Then
                setEx.SetError(-933, "", True, "")
            End If

            ' The amount must lie between 0 and 100,000,000,000,000 inclusive. For example, -0.01
            ' gives -936, while 0 passes.
            If FixedFeeAmount < 0 Then
                setEx.SetError(-936, "", True, "")
            ElseIf FixedFeeAmount > 100000000000000 Then
                setEx.SetError(-937, "", True, "")
            End If

            ' The fee date must fall within the billing office's start and end dates. The check
            ' applies only when an office id is supplied and differs from _NULLGUID.
            If sFPBillingOfficeId.Length > 0 AndAlso sFPBillingOfficeId <> _NULLGUID Then

                GetBillingOfficeValues(sFPBillingOfficeId)

                If (FixedFeeDate < _dtBillingOfficeStartDate OrElse FixedFeeDate > _dtBillingOfficeEndDate) Then

                    setEx.SetError(-938, "", True, "")

                End If
            End If

            ' Metadata validation runs only when every check above passed and the caller did not
            ' pass CPMetadataCheck.None. Each failed metadata item is copied into the log,
            ' followed by a single -89 error. For example, three failures give the message "3
            ' items failed."
            If Not setEx.HasError And BypassMetadataCheck <> CPMetadataCheck.None Then
                Dim CPLogs As CPLogs
                If orgOppFixedFee Is Nothing Then
                    CPLogs = ValidateMetadata(BypassMetadataCheck)
                Else
                    CPLogs = ValidateMetadata(BypassMetadataCheck, orgOppFixedFee)
                End If

                If CPLogs.Count > 0 Then
                    Dim idx As Integer
                    For idx = 0 To CPLogs.Count - 1
                        setEx.AddLog(CPLogs(idx))
                    Next

                    setEx.SetError(-89, CStr(CPLogs.Count) & " items failed.", True, "")
                End If
            End If

            ValidateMe = True
        Catch ex As Exception
            ValidateMe = False
            setEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(setEx, False)
            mCPEx.WriteLogs(False)
            setEx.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the metadata failures for AddNew or Update. For any other action the empty CPLogs
    ''' created here is returned, so ValidateMe sees a count of 0. Update dereferences
    ''' objOriginal.mCPVars, so it needs the original object; without it, the failure is caught and
    ''' copied into mCPEx.
    ''' </summary>
    Private Function ValidateMetadata(ByVal BypassMetadataCheck As CPMetadataCheck, Optional ByVal objOriginal As ApiOppFixedFee = Nothing) As CPLogs
        Dim setEx As ApiException
        Dim stFrame As New System.Diagnostics.StackFrame
        Dim oCPLogs As New CPLogs

        setEx = mCPEx.Clone
        Try
            setEx.SetSource(stFrame)
            stFrame = Nothing
            setEx.SetLogs(CPLogLevelType.All, "validateMetadata", "")

            ' The metadata helper needs the current connection before Validate can run.
            _oMetaData.CPConnection = mCPCon
            If Action = CPObjectAction.AddNew Then
                oCPLogs = _oMetaData.Validate(_Entity, mCPVars, BypassMetadataCheck, Action, "", Nothing, "")
            End If

            If Action = CPObjectAction.Update Then
                oCPLogs = _oMetaData.Validate(_Entity, mCPVars, BypassMetadataCheck, Action, OpportunityFixedFeeId, objOriginal.mCPVars, "")
            End If

            If Not oCPLogs Is Nothing Then
                Dim iNoInvalidFields As Integer = oCPLogs.Count
                If iNoInvalidFields = 0 Then
                    setEx.SetLogs(CPLogLevelType.Info, "Validate Metadata successfully.", "")
                Else
                    setEx.SetLogs(CPLogLevelType.Info, CStr(iNoInvalidFields), "Total not valid fields:")
                    setEx.Logs.Append(oCPLogs)
                End If
            End If
        Catch ex As Exception
            setEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(setEx, False)
            setEx.WriteLogs(False)
            setEx.Dispose()
        End Try

        Return oCPLogs
    End Function

    ''' <summary>
    ''' Returns the command's answer only when both ids pass IsValidId; otherwise it stays False.
    ''' Errors are written to the log but not copied into mCPEx.
    ''' </summary>
    Friend Function IsAssociatedFixedFee(ByVal sOpportunityId As String) As Boolean
        Dim setEx As ApiException
        Dim stFrame As New System.Diagnostics.StackFrame
        setEx = mCPEx.Clone
        setEx.SetSource(stFrame)
        IsAssociatedFixedFee = False
        Try
            ' Uses the non-short-circuit And, so both ids are always checked before the command is
            ' called.
            If IsValidId(OpportunityFixedFeeId, False) And IsValidId(sOpportunityId, False) Then
                IsAssociatedFixedFee = OpportunityCommand.IsAssociatedToFixedFee(New System.Guid(OpportunityFixedFeeId), New System.Guid(sOpportunityId)).bReturn
            End If
        Catch ex As Exception
            IsAssociatedFixedFee = False
            setEx.CopyError(ex, True)
        Finally
            If setEx.HasError Then
                setEx.WriteLogs(False)
            End If
            setEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies only the properties present in mCPVars onto the entity, so fields the caller never
    ''' set keep whatever the entity already holds. This lets a partial XML update change just the
    ''' supplied fields.
    ''' </summary>
    Friend Sub AssignValues(ByRef cpOppFixedFee As WrkFixedFeesEntity)
        Dim setEx As ApiException

        setEx = mCPEx.Clone
        setEx.SetSource(New System.Diagnostics.StackFrame)
        Try
            With cpOppFixedFee
                If Me.mCPVars.HasValue("OpportunityFixedFeeId") Then
                    .OpportunityFixedFeeId = GetGUID(OpportunityFixedFeeId)
                End If
                If Me.mCPVars.HasValue("Capital") Then
                    .Capital = Capital
                End If
                If Me.mCPVars.HasValue("Comments") Then
                    .Comments = Comments
                End If
                If Me.mCPVars.HasValue("Description") Then
                    .Description = Description
                End If
                If Me.mCPVars.HasValue("FixedFeeAmount") Then
                    .FixedFeeAmount = FixedFeeAmount
                End If
                If Me.mCPVars.HasValue("FixedFeeDate") Then
                    .FixedFeeDate = FixedFeeDate
                End If

                ' Always cleared, whatever the entity carried before.
                .ManualRecord = False

            End With
        Catch ex As Exception
            setEx.CopyError(ex, True)
        End Try
        If setEx.HasError Then
            mCPEx.CopyError(setEx, False)
            setEx.WriteLogs(False)
        End If
        setEx.Dispose()
    End Sub

    ''' <summary>
    ''' Fetches the office's dates and stores them as short-date strings, which drops any time part.
    ''' The command is called once for each of the two dates.
    ''' </summary>
    Private Sub GetBillingOfficeValues(ByVal sFPBillingOfficeId As String)
        If sFPBillingOfficeId.Length > 0 Then
            _dtBillingOfficeStartDate = FormatDateTime(OpportunityCommand.GetBillingOfficeDates(New System.Guid(sFPBillingOfficeId)).StartDate, DateFormat.ShortDate)

            _dtBillingOfficeEndDate = FormatDateTime(OpportunityCommand.GetBillingOfficeDates(New System.Guid(sFPBillingOfficeId)).EndDate, DateFormat.ShortDate)

        End If
    End Sub

    ''' <summary>
    ''' An empty sId falls back to this object's own id. An id that fails IsValidId records -7 but
    ''' execution still reaches the command; a string the Guid constructor cannot parse throws, and
    ''' the Catch turns that into False.
    ''' </summary>
    Friend Function Exists(Optional ByVal sId As String = "") As Boolean
        Dim setEx As ApiException

        setEx = mCPEx.Clone
        setEx.SetSource(New System.Diagnostics.StackFrame)
        Try
            setEx.SetLogs(CPLogLevelType.Input, sId, "sId:")
            If Trim(sId).Length = 0 Then sId = OpportunityFixedFeeId
            If Not IsValidId(sId, False) Then
                setEx.SetError(-7, "[sId]", True, "")
            End If
            ValidateConnection()
            Exists = OpportunityCommand.IsFixedFeeExists(New System.Guid(sId)).bReturn
            setEx.SetLogs(CPLogLevelType.Info, CStr(Exists), "")
        Catch ex As Exception
            Exists = False
            setEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(setEx, False)
            setEx.WriteLogs(False)
            setEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps an action given either as a code or as a name. Codes: "1" gives AddNew, "2" Update, "3"
    ''' Delete and "9" Read. Names are compared case-insensitively against the enum member names, so
    ''' "update" and "UPDATE" both give Update.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPObjectAction
        Dim stFrame As New System.Diagnostics.StackFrame
        Dim setEx As ApiException

        setEx = mCPEx.Clone
        setEx.SetSource(stFrame)
        stFrame = Nothing
        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return CPObjectAction.AddNew
                Case "2"
                    Return CPObjectAction.Update
                Case "3"
                    Return CPObjectAction.Delete
                Case "9"
                    Return CPObjectAction.Read
                Case Else
                    setEx.SetError(-987, "", True, "")
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case CPObjectAction.AddNew.ToString.ToLower
                    Return CPObjectAction.AddNew
                Case CPObjectAction.Update.ToString.ToLower
                    Return CPObjectAction.Update
                Case CPObjectAction.Delete.ToString.ToLower
                    Return CPObjectAction.Delete
                Case CPObjectAction.Read.ToString.ToLower
                    Return CPObjectAction.Read
                Case Else
                    setEx.SetError(-987, "", True, "")
            End Select
        End If
    End Function

#End Region
#Region "Public Methods"
    ''' <summary>
    ''' Returns one DataSet row per fixed fee of the opportunity. iRetRows is passed straight to the
    ''' list query, with -1 as its default. On any exception the result is Nothing and the error is
    ''' copied into mCPEx.
    ''' </summary>
    Public Function GetList(ByVal sOpportunityId As String, Optional ByVal iRetRows As Short = -1) As DataSet
        Dim cpDS As New DataSet
        Dim setEx As ApiException
        Dim cpOppFFAdapter As New CSLA.Data.ObjectAdapter
        Dim vList As Object = Nothing

        setEx = mCPEx.Clone
        setEx.SetSource(New System.Diagnostics.StackFrame)
        setEx.SetLogs(CPLogLevelType.Input, CStr(iRetRows), "iRetRows:")

        GetList = Nothing
        Try
            InitializeGlobalContext()
            ValidateConnection()

            ' Projects each name-value entry's Value into an eight-field anonymous record, so the
            ' ObjectAdapter can build the table columns from those properties.
            vList = (From cOppFixedFees In OpportunityFixedFeeNameValueList.GetFixedFeeList(COMUtility.String2Guid(sOpportunityId, False), iRetRows)
                    Select New With {
            .OpportunityFixedFeeId = cOppFixedFees.Value.OpportunityFixedFeeId, _
            .OpportunityId = cOppFixedFees.Value.OpportunityId, _
            .OpportunityName = cOppFixedFees.Value.OpportunityName, _
            .CustomerId = cOppFixedFees.Value.CustomerId, _
            .CustomerName = cOppFixedFees.Value.CustomerName, _
            .Deliverable = cOppFixedFees.Value.Deliverable, _
            .FixedFeeDate = cOppFixedFees.Value.FixedFeeDate, _
            .FixedFeeAmount = cOppFixedFees.Value.FixedFeeAmount}).ToList()
            cpOppFFAdapter.Fill(cpDS, vList)
            Return cpDS
        Catch ex As Exception
            GetList = Nothing
            setEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(setEx, False)
            setEx.WriteLogs(False)
            setEx = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Loads an action, an id and the field values from an opportunityfixedfee XML fragment. It
    ''' returns 0 on success, -9 for an invalid id, -10 when an Update or Delete id does not exist,
    ''' and keeps the initial -9 if an exception is caught.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        Dim setEx As ApiException
        Dim stFrame As New System.Diagnostics.StackFrame

        Dim xmldocSource As New XmlDocument
        Dim xmldocInput As XmlDocument = New XmlDocument
        Dim sId As String = String.Empty

        setEx = mCPEx.Clone
        SetPropertiesByXML = -9
        Try
            setEx.SetSource(stFrame)
            stFrame = Nothing
            ' A wrapping root element is stripped first, so the XPath queries below find the
            ' opportunityfixedfee node directly under the document.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If
            xmldocInput.LoadXml(COMUtility.CleanXMLString(sXML))

            ' Defaults to keeping current values; passing False resets the object through initial
            ' before the XML is applied.
            If bNotInitialize = False Then
                Me.initial()
            End If

            'Check if the Action node Tag of XML is valid    
            If xmldocInput.SelectSingleNode("//opportunityfixedfee/action") Is Nothing Then
                ' A missing action node records -941 but parsing continues, leaving Action at its
                ' previous value.
                setEx.SetError(-941, "", True, "")
            Else
                Dim sAction As String = String.Empty
                Dim bNumericAction As Boolean = True
                sAction = xmldocInput.SelectSingleNode("//opportunityfixedfee/action").InnerText
                ' Anything IsNumeric accepts is treated as a code, so "2" maps to Update while
                ' "Update" is matched by name.
                If Not IsNumeric(sAction) Then
                    bNumericAction = False
                End If
                Action = ConvertAction(sAction, bNumericAction)
            End If

            'Check if the OpportunityFixedFeeId Node Tag of XML is not null
            If xmldocInput.SelectSingleNode("//opportunityfixedfeeid") IsNot Nothing Then
                sId = xmldocInput.SelectSingleNode("//opportunityfixedfeeid").InnerText
                'If the action is AddNew, create a new Id for the object if the node is blank
                If Trim(sId).Length = 0 AndAlso Action = CPObjectAction.AddNew Then
                    sId = Guid.NewGuid.ToString
                End If
                'If the action is Update or Delete, verify the validation of the node
                'use the current Obj_ID if the node is null
                If Trim(sId).Length = 0 Then
                    If Action = CPObjectAction.Update OrElse Action = CPObjectAction.Delete Then
                        sId = OpportunityFixedFeeId
                    End If
                End If
                'Check if Id has been set. If yes, check if it is a valid Id
                If sId.Length > 0 Then
                    If Not IsValidId(sId, True) Then
                        setEx.SetError(-9, "Invalid OpportunityFixedFeeId.", True, "")
                        Return -9
                    Else
                        'Id passed the validation. Now we need to check its existence if Action is 2 or 3 
                        If Action = CPObjectAction.Update OrElse Action = CPObjectAction.Delete Then
                            If Not Exists(sId) Then
                                setEx.SetError(-10, "Invalid OpportunityFixedFeeId.", False, "")
                                Return -10
                            End If
                        End If
                    End If
                End If
            End If
            ' Field values are mapped from the node after the id checks, so a rejected id returns
            ' before any field is changed.
            Call xmlNodeToEntity(xmldocInput.SelectSingleNode("//opportunityfixedfee"), False)

            'assign Id
            If sId.Length > 0 OrElse Not (Action = CPObjectAction.Update OrElse Action = CPObjectAction.Delete) Then
                OpportunityFixedFeeId = sId
            End If
            Return 0
        Catch ex As Exception
            setEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(setEx, False)
            mCPEx.WriteLogs(False)
            setEx.Dispose()
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Runs after deserialization and replaces missing signatures and strings with empty ones, so
    ''' later code reading these members gets empty values rather than Nothing.
    ''' </summary>
    <OnDeserialized()> _
      Private Sub OnDeserialized(ByVal context As StreamingContext)
        If _CreatedBy Is Nothing Then
            _CreatedBy = New Albezo.CommonServices.DataTypes.Signature
        End If
        If _UpdatedBy Is Nothing Then
            _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature
        End If

        If Comments Is Nothing Then
            Comments = String.Empty
        End If

        If Description Is Nothing Then
            Description = String.Empty
        End If

        If OpportunityFixedFeeId Is Nothing Then
            OpportunityFixedFeeId = String.Empty
        End If

    End Sub
End Class
