' Holds an engagement's revenue recognition settings for the API layer, loads them from the
' business layer or from XML, checks them, and writes them back to the engagement. Most values
' live in the shared property store mCPVars, while the signatures, RevRecMethod and
' BypassMetadataCheck are plain auto-properties. SetPropertiesByXML or the setters fill the
' object, GetById reads the stored record, and Update runs the edit sequence: load the original,
' validate, turn RevRecMethod into three flags, lock, load the entity, copy the values, save and
' unlock. Each method works on a clone of mCPEx and copies that clone's errors back into mCPEx in
' its Finally block, so errors from every step collect on the object.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports Albezo.Base.UIBase

<Guid("DF365BB3-3AD8-4118-ABF6-BB963AD7647C"), ClassInterface(ClassInterfaceType.AutoDual)> _
Partial Public Class ApiEngRevRec
    Inherits APIBase
    Implements Albezo.Base.BusinessBase.IEngRevRecBase, IApiEngRevRec

    ' The action of the save in progress (ApiEngagement sets it for its revenue recognition child),
    ' and the stored values an edit is compared with.
    Friend _mAction As Albezo.Base.BusinessBase.CPObjectAction
    ''' <summary>
    ''' Update sets this to a freshly loaded copy and clears it in its Finally block. validateMe and
    ''' validateMetadata read it only when _mAction is Edit, so in edit mode it must be loaded
    ''' before either of them runs.
    ''' </summary>
    Friend objOriginal As ApiEngRevRec

    ''' <summary>
    ''' RRChg, RRExpChg and RRTimeChg encode RevRecMethod for storage. Update sets at most one of
    ''' them to True from RevRecMethod, and GetById derives RevRecMethod back from them.
    ''' </summary>
    Friend Property RRChg() As Boolean
        Get
            Return CBool(mCPVars.GetProperty("RRChg"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RRChg", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    Friend Property RRExpChg() As Boolean
        Get
            Return CBool(mCPVars.GetProperty("RRExpChg"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RRExpChg", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    Friend Property RRTimeChg() As Boolean
        Get
            Return CBool(mCPVars.GetProperty("RRTimeChg"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RRTimeChg", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' The auto-implemented properties are backed by the underscore fields (_CreatedBy, _UpdatedBy,
    ''' _Entity, _BypassMetadataCheck). initial, New and Update set those fields directly.
    ''' </summary>
    Public Property CreatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.IEngRevRecBase.CreatedBy

    Public Property Deleted() As Boolean Implements Albezo.Base.BusinessBase.IEngRevRecBase.Deleted

    ''' <summary>
    ''' New fixes this to Engagement, and validateMetadata passes it as the entity whose metadata is
    ''' checked.
    ''' </summary>
    Public ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity Implements Albezo.Base.BusinessBase.IEngRevRecBase.Entity

    Public ReadOnly Property mVersion() As String Implements Albezo.Base.BusinessBase.IEngRevRecBase.mVersion

    Public Property UpdatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.IEngRevRecBase.UpdatedBy

    ''' <summary>
    ''' initial sets this to NotSet, and SetPropertiesByXML sets it to NotSet again whenever the XML
    ''' has no bypassmetadatacheck element. Only the BypassMetadataCheck value skips metadata
    ''' validation in validateMe.
    ''' </summary>
    Public Property BypassMetadataCheck() As Albezo.Base.UIBase.CPMetadataCheck Implements Albezo.Base.BusinessBase.IEngRevRecBase.BypassMetadataCheck, IApiEngRevRec.BypassMetadataCheck

    ''' <summary>
    ''' This value is not kept in mCPVars and has no metadata entry. Update turns it into RRChg,
    ''' RRExpChg and RRTimeChg before saving.
    ''' </summary>
    Public Property RevRecMethod() As Albezo.Base.BusinessBase.CPRevRecMethod Implements Albezo.Base.BusinessBase.IEngRevRecBase.RevRecMethod

    ''' <summary>
    ''' EngagementId is the only mCPVars-backed property that setMetadataFields does not register.
    ''' </summary>
    Public Property EngagementId() As String Implements Albezo.Base.BusinessBase.IEngRevRecBase.EngagementId, IApiEngRevRec.EngagementId
        Get
            Return CStr(mCPVars.GetProperty("EngagementId"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("EngagementId", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property CostCenterType() As Boolean Implements Albezo.Base.BusinessBase.IEngRevRecBase.CostCenterType
        Get
            Return CBool(mCPVars.GetProperty("CostCenterType"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("CostCenterType", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Blank or whitespace input stores the empty-GUID text, and a valid id is stored as given. Any
    ''' other input records error -16 and leaves the previous value in place.
    ''' </summary>
    Public Property CRGLTime() As String Implements Albezo.Base.BusinessBase.IEngRevRecBase.CRGLTime
        Get
            Return CStr(mCPVars.GetProperty("CRGLTime"))
        End Get
        Set(ByVal Value As String)
            If Trim(Value).Length = 0 Then
                mCPVars.SetProperty("CRGLTime", DbType.String, "{00000000-0000-0000-0000-000000000000}", "", "", False)
                Return
            End If
            If COMUtility.IsValidId(Value, True) Then
                mCPVars.SetProperty("CRGLTime", DbType.String, Value, "", "", False)
                Return
            End If
            mCPEx.SetError(-16, " [CRGLTime] ", True, "")
        End Set
    End Property

    ''' <summary>
    ''' Uses the same three cases as CRGLTime: blank input stores the empty-GUID text, a valid id is
    ''' kept, anything else records -16.
    ''' </summary>
    Public Property DRGLTime() As String Implements Albezo.Base.BusinessBase.IEngRevRecBase.DRGLTime
        Get
            Return CStr(mCPVars.GetProperty("DRGLTime"))
        End Get
        Set(ByVal Value As String)
            If Trim(Value).Length = 0 Then
                mCPVars.SetProperty("DRGLTime", DbType.String, "{00000000-0000-0000-0000-000000000000}", "", "", False)
                Return
            End If
            If COMUtility.IsValidId(Value, True) Then
                mCPVars.SetProperty("DRGLTime", DbType.String, Value, "", "", False)
                Return
            End If
            mCPEx.SetError(-16, " [DRGLTime] ", True, "")
        End Set
    End Property

    ''' <summary>
    ''' validateMe accepts 0 &lt;= LM &lt; 1000 when LM has been assigned. For example, 999.99
    ''' passes and 1000 is rejected with -257.
    ''' </summary>
    Public Property LM() As Decimal Implements Albezo.Base.BusinessBase.IEngRevRecBase.LM
        Get
            Return CDec(mCPVars.GetProperty("LM"))
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("LM", DbType.Decimal, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' validateMe accepts 1 to 100 inclusive when RRAF has been assigned. For example, 0.5 is
    ''' rejected with -258 and 100 passes.
    ''' </summary>
    Public Property RRAF() As Decimal Implements Albezo.Base.BusinessBase.IEngRevRecBase.RRAF
        Get
            Return CDec(mCPVars.GetProperty("RRAF"))
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("RRAF", DbType.Decimal, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' PopulateEngRevRec copies this date to the entity only when it differs from the default Date
    ''' value.
    ''' </summary>
    Public Property RRAfterDate() As Date Implements Albezo.Base.BusinessBase.IEngRevRecBase.RRAfterDate
        Get
            Return CDate(mCPVars.GetProperty("RRAfterDate"))
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("RRAfterDate", DbType.DateTime, Value, "", "", False)
        End Set
    End Property

    Public Property RRDel() As Boolean Implements Albezo.Base.BusinessBase.IEngRevRecBase.RRDel
        Get
            Return CBool(mCPVars.GetProperty("RRDel"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RRDel", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' On an edit, validateMe rejects the change with -837 when both this value and the original's
    ''' are False.
    ''' </summary>
    Public Property RROn() As Boolean Implements Albezo.Base.BusinessBase.IEngRevRecBase.RROn
        Get
            Return CBool(mCPVars.GetProperty("RROn"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("RROn", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' validateMe accepts 0 to 1.0E+23 inclusive when TotRev has been assigned.
    ''' </summary>
    Public Property TotRev() As Decimal Implements Albezo.Base.BusinessBase.IEngRevRecBase.TotRev
        Get
            Return CDec(mCPVars.GetProperty("TotRev"))
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("TotRev", DbType.Decimal, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the property store and error object from scratch, which discards every value set so
    ''' far. The stack frame marks this method as the error source. The action goes back to Add, so
    ''' validation runs without an original until Update switches it to Edit.
    ''' </summary>
    Protected Overrides Sub initial()
        mCPVars = New CPVariable
        Dim st As New System.Diagnostics.StackFrame
        mCPEx = New ApiException
        mCPEx.SetSource(st)
        st = Nothing

        _CreatedBy = New Albezo.CommonServices.DataTypes.Signature()
        _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature()

        _mAction = Albezo.Base.BusinessBase.CPObjectAction.Add
        _BypassMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.NotSet
        setMetadataFields()
    End Sub

    ''' <summary>
    ''' Registers each stored field with a display name, a lowercase name and a type for the
    ''' metadata validator. The lowercase names crgltime and drgltime match the elements
    ''' SetPropertiesByXML reads explicitly.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            .SetMetadata("CostCenterType", "RRCostCenterType", "costcentertype", DbType.Boolean)
            .SetMetadata("CRGLTime", "RRCrGLTime", "crgltime", DbType.String)
            .SetMetadata("DRGLTime", "RRDrGLTime", "drgltime", DbType.String)
            .SetMetadata("LM", "RRLM", "lm", DbType.Decimal)
            .SetMetadata("RRAF", "RRAF", "rraf", DbType.Decimal)
            .SetMetadata("RRAfterDate", "RRAfterDate", "rrafterdate", DbType.DateTime)
            .SetMetadata("RRChg", "RRChg", "rrchg", DbType.Boolean)
            .SetMetadata("RRDel", "RRDel", "rrdel", DbType.Boolean)
            .SetMetadata("RRExpChg", "RRExpChg", "rrexpchg", DbType.Boolean)
            .SetMetadata("RROn", "RROn", "rron", DbType.Boolean)
            .SetMetadata("RRTimeChg", "RRTimeChg", "rrtimechg", DbType.Boolean)
            .SetMetadata("TotRev", "RRTotRev", "totrev", DbType.Decimal)
        End With
    End Sub

    ''' <summary>
    ''' Add validates the current values alone. Edit also passes EngagementId and the original's
    ''' store so the validator can compare old and new values. Any other action skips Validate, and
    ''' the empty log set means no failures are reported.
    ''' </summary>
    Private Function validateMetadata() As CPLogs
        Dim logs As CPLogs
        Dim mCPCloneEx As ApiException = mCPEx.Clone
        Dim st As New System.Diagnostics.StackFrame
        mCPCloneEx.SetSource(st)

        logs = New CPLogs
        Dim objMeta As New ApiMetadata
        objMeta.CPConnection = mCPCon
        Try
            If _mAction = Albezo.Base.BusinessBase.CPObjectAction.Add Then
                logs = objMeta.Validate(_Entity, mCPVars, Me.BypassMetadataCheck, _mAction, "", Nothing, "")
            ElseIf _mAction = Albezo.Base.BusinessBase.CPObjectAction.Edit Then
                logs = objMeta.Validate(_Entity, mCPVars, Me.BypassMetadataCheck, _mAction, Me.EngagementId, objOriginal.mCPVars, "")
            End If

            ' The result is only written as a message log. The clone's error is copied into mCPEx
            ' only when it actually holds one.
            If logs.Count = 0 Then
                mCPCloneEx.SetLogs(CPLogLevelType.MessageEvent, "Validate Metadata successfully.", "")
            Else
                mCPCloneEx.SetLogs(CPLogLevelType.MessageEvent, CStr(logs.Count), "Total of invalid fields:")
            End If
        Catch ex As Exception
            mCPCloneEx.CopyError(ex, False)
        Finally
            objMeta = Nothing
            If mCPCloneEx.HasError Then
                mCPEx.CopyError(mCPCloneEx, True)
            End If
            mCPCloneEx.WriteLogs(False)
            mCPCloneEx = Nothing
        End Try

        Return logs
    End Function

    ''' <summary>
    ''' Range checks run only on fields whose ValueAssigned flag is set, so values that were never
    ''' set are not tested. Every failed check records its own error on the clone, and the method
    ''' returns False if any were recorded or an exception was raised. The Finally block copies the
    ''' clone's errors into mCPEx whatever the outcome.
    ''' </summary>
    Friend Function validateMe() As Boolean
        Dim st As New System.Diagnostics.StackFrame
        Dim mCPCEx As ApiException = mCPEx.Clone
        mCPCEx.SetSource(st)
        st = Nothing

        Try
            If mCPVars.Item("TotRev").ValueAssigned Then
                If TotRev < 0 Or TotRev > 1.0E+23 Then
                    mCPCEx.SetError(-256, "[TotRev]", False, "")
                End If
            End If
            If mCPVars.Item("LM").ValueAssigned Then
                If LM < 0 Or LM >= 1000 Then
                    mCPCEx.SetError(-257, "[LM]", False, "")
                End If
            End If
            If mCPVars.Item("RRAF").ValueAssigned Then
                If RRAF < 1 Or RRAF > 100 Then
                    mCPCEx.SetError(-258, "[RRAF]", False, "")
                End If
            End If
            ' With original RROn False and new RROn True the check passes. Only an edit that
            ' leaves revenue recognition off on both sides is rejected.
            If _mAction = Albezo.Base.BusinessBase.CPObjectAction.Edit Then
                If RROn = False And objOriginal.RROn = False Then
                    mCPCEx.SetError(-837, "[RROn]", False, "")
                End If
            End If
            ' NotSet and BypassFieldControls both still run the metadata check. Only the exact
            ' BypassMetadataCheck value skips it.
            If Not Me.BypassMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.BypassMetadataCheck Then
                ' Metadata check
                Dim metaLogs As CPLogs = validateMetadata()
                If metaLogs.Count > 0 Then
                    'error occurred
                    Dim iloop As Int16
                    ' Each failing field's log is copied onto the clone, followed by one -89 error
                    ' carrying the count, for example "3 items failed.".
                    For iloop = 0 To metaLogs.Count - 1
                        mCPCEx.AddLog(metaLogs.Item(iloop))
                    Next
                    mCPCEx.SetError(-89, metaLogs.Count & " items failed.", True, "")
                End If
            End If

            If mCPCEx.HasError Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            mCPCEx.CopyError(ex, False)
            Return False
        Finally
            mCPEx.CopyError(mCPCEx, False)
            mCPCEx.WriteLogs(False)
            mCPCEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' In numeric mode the input text is compared with each member's integer value as a string.
    ''' Otherwise it is compared case-insensitively with the member names, so "deliverable" or
    ''' "DELIVERABLE" both give Deliverable. An unmatched value records -987 in mCPEx and returns
    ''' Nothing, which for an enum is its zero value. The caller assigns that result without
    ''' checking it.
    ''' </summary>
    Private Function ConvertRevRecMethod(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Albezo.Base.BusinessBase.CPRevRecMethod
        Dim st As New System.Diagnostics.StackFrame
        Dim mCPCloneEx As ApiException = mCPEx.Clone
        mCPCloneEx.SetSource(st)
        st = Nothing
        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case CInt(Albezo.Base.BusinessBase.CPRevRecMethod.Account_Level_T_E_Only).ToString
                    Return Albezo.Base.BusinessBase.CPRevRecMethod.Account_Level_T_E_Only
                Case CInt(Albezo.Base.BusinessBase.CPRevRecMethod.Vendor_Deliverable).ToString
                    Return Albezo.Base.BusinessBase.CPRevRecMethod.Vendor_Deliverable
                Case CInt(Albezo.Base.BusinessBase.CPRevRecMethod.Deliverable).ToString
                    Return Albezo.Base.BusinessBase.CPRevRecMethod.Deliverable
                Case CInt(Albezo.Base.BusinessBase.CPRevRecMethod.No_Method_M_Off).ToString
                    Return Albezo.Base.BusinessBase.CPRevRecMethod.No_Method_M_Off
                Case Else
                    mCPCloneEx.SetError(-987, "", False, "")
                    mCPEx.CopyError(mCPCloneEx, False)
                    Return Nothing
            End Select
        Else
            ' Enum ToString gives the member name, so "vendor_deliverable" matches
            ' Vendor_Deliverable and "vendor deliverable" does not.
            Select Case oSwitchSetting.ToString.ToLower
                Case Albezo.Base.BusinessBase.CPRevRecMethod.Account_Level_T_E_Only.ToString.ToLower
                    Return Albezo.Base.BusinessBase.CPRevRecMethod.Account_Level_T_E_Only
                Case Albezo.Base.BusinessBase.CPRevRecMethod.Vendor_Deliverable.ToString.ToLower
                    Return Albezo.Base.BusinessBase.CPRevRecMethod.Vendor_Deliverable
                Case Albezo.Base.BusinessBase.CPRevRecMethod.Deliverable.ToString.ToLower
                    Return Albezo.Base.BusinessBase.CPRevRecMethod.Deliverable
                Case Albezo.Base.BusinessBase.CPRevRecMethod.No_Method_M_Off.ToString.ToLower
                    Return Albezo.Base.BusinessBase.CPRevRecMethod.No_Method_M_Off
                Case Else
                    mCPCloneEx.SetError(-987, "", False, "")
                    mCPEx.CopyError(mCPCloneEx, False)
                    Return Nothing
            End Select
        End If
    End Function

    ''' <summary>
    ''' The result starts at -9 and becomes 0 only when the whole parse succeeds. An invalid
    ''' engagement id returns -9 directly, and an exception leaves the -9 in place. The order
    ''' matters: the engagement id and RevRecMethod are set first, then xmlNodeToEntity maps the
    ''' element, and then the bypass flag and the two GL ids are set explicitly, so those later
    ''' assignments override any values from the general mapping.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        Dim st As New System.Diagnostics.StackFrame
        Dim mCPCloneEx As ApiException = mCPEx.Clone
        Dim node As System.Xml.XmlNode
        Dim doc As XElement
        Dim engId As String = String.Empty
        SetPropertiesByXML = -9
        'bNotInitialize : to indicate object is already new and not to call initial again

        Try
            mCPCloneEx.SetSource(st)
            st = Nothing

            ' Only the exact "<root>" and "</root>" tags are removed, and only when "/root"
            ' appears after the first character. What remains must be a single element for
            ' XElement.Parse, and the properties are read from that element's children.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            'LoadXml on the XmlDocument that is later passed to CacheBC disallows all XML containing ampersand. 
            doc = XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' With the default bNotInitialize of True, values already set on the object are kept.
            ' Passing False wipes them through initial before the XML is applied.
            If Not bNotInitialize Then
                initial()
            End If

            ' An empty engagement/id element falls back to the current EngagementId, and a
            ' non-empty id must be valid or the method returns -9. For example,
            ' <engagement><id/></engagement> on an object that already has an id keeps that id
            ' after checking it again.
            If Not doc.Element("engagement") Is Nothing Then
                If Not doc.Element("engagement").Element("id") Is Nothing Then
                    engId = doc.Element("engagement").Element("id").Value
                    If Trim(engId).Length = 0 Then
                        If Not Me.EngagementId Is Nothing Then
                            engId = Me.EngagementId
                        End If
                    End If

                    If engId.Length > 0 Then
                        If COMUtility.IsValidId(engId, False) Then
                            Me.EngagementId = engId
                        Else
                            mCPCloneEx.SetError(-9, "Invalid EngagementId.", False, "")
                            Return -9
                        End If
                    End If
                End If
            End If

            ' IsNumeric chooses the conversion mode, so "2" is matched by integer value and
            ' "Deliverable" by name.
            If Not doc.Element("revrecmethod") Is Nothing Then
                Dim sysn As String = String.Empty
                Dim bisNumeric As Boolean = True
                sysn = doc.Element("revrecmethod").Value
                If Not IsNumeric(sysn) Then
                    bisNumeric = False
                End If
                RevRecMethod = ConvertRevRecMethod(sysn, bisNumeric)
            End If

            ' xmlNodeToEntity takes an XmlNode, so the parsed XElement is read into one through
            ' its reader.
            node = (New XmlDocument).ReadNode(doc.CreateReader)
            xmlNodeToEntity(node, False)

            ' A missing element resets the flag to NotSet, so earlier bypass settings do not carry
            ' over to a new XML load.
            If Not doc.Element("bypassmetadatacheck") Is Nothing Then
                Dim sysn As String = String.Empty
                Dim bisNumeric As Boolean = True
                sysn = doc.Element("bypassmetadatacheck").Value
                If Not IsNumeric(sysn) Then
                    bisNumeric = False
                End If
                BypassMetadataCheck = BypassMetadataCheckConvert(sysn, bisNumeric)
            Else
                BypassMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.NotSet
            End If

            ' Both GL ids come from a nested id child and go through the property setters. That
            ' means blank input becomes the empty-GUID text and invalid input records -16.
            If Not doc.Element("crgltime") Is Nothing Then
                If Not doc.Element("crgltime").Element("id") Is Nothing Then
                    Me.CRGLTime = doc.Element("crgltime").Element("id").Value
                End If
            End If

            If Not doc.Element("drgltime") Is Nothing Then
                If Not doc.Element("drgltime").Element("id") Is Nothing Then
                    Me.DRGLTime = doc.Element("drgltime").Element("id").Value
                End If
            End If

            ' If neither the engagement element nor the general mapping supplied an id, engId is
            ' used, and it may itself be empty.
            If Len(EngagementId) = 0 Then
                EngagementId = engId
            End If

            Return 0
        Catch ex As Exception
            mCPCloneEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mCPCloneEx, False)
            mCPEx.WriteLogs(False)
            mCPCloneEx.Dispose()
            doc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike ConvertRevRecMethod, an unknown value records no error and falls back to NotSet. The
    ''' text mode compares against fixed lowercase literals rather than enum names.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Albezo.Base.UIBase.CPMetadataCheck
        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case CInt(Albezo.Base.UIBase.CPMetadataCheck.BypassMetadataCheck).ToString
                    Return Albezo.Base.UIBase.CPMetadataCheck.BypassMetadataCheck
                Case CInt(Albezo.Base.UIBase.CPMetadataCheck.BypassFieldControls).ToString
                    Return Albezo.Base.UIBase.CPMetadataCheck.BypassFieldControls
                Case Else
                    Return Albezo.Base.UIBase.CPMetadataCheck.NotSet
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case "bypassmetadatacheck"
                    Return Albezo.Base.UIBase.CPMetadataCheck.BypassMetadataCheck
                Case "bypassfieldcontrols"
                    Return Albezo.Base.UIBase.CPMetadataCheck.BypassFieldControls
                Case Else
                    Return Albezo.Base.UIBase.CPMetadataCheck.NotSet
            End Select
        End If
    End Function

    ''' <summary>
    ''' Entity and Deleted are set before initial runs, and initial does not reset them.
    ''' </summary>
    Public Sub New()
        _Entity = Albezo.CommonServices.Enumerations.CPEntity.Engagement
        _Deleted = False
        initial()
    End Sub

    ''' <summary>
    ''' Returns 0 on success and -7 for an invalid id. It returns -10 when the record is not found
    ''' and stays at -1 for any other failure. A non-blank sId replaces EngagementId first, so an
    ''' empty call reloads the current id.
    ''' </summary>
    Public Function GetById(Optional ByVal sId As String = "") As Integer Implements Albezo.Base.BusinessBase.IEngRevRecBase.GetById
        Dim st As New System.Diagnostics.StackFrame
        Dim mCPCloneEx As ApiException = mCPEx.Clone
        mCPCloneEx.SetSource(st)
        st = Nothing

        Dim objEngagementEntity As Albezo.BusinessServices.Engagement.EngagementRevRecInfo = Nothing
        Dim errnum As Integer = -1

        Try
            If Trim(sId).Length > 0 Then
                EngagementId = sId
            End If

            mCPEx.SetLogs(CPLogLevelType.Parameter, EngagementId, "EngagementId:")

            If Not COMUtility.IsValidId(EngagementId, False) Then
                errnum = -7
                mCPCloneEx.SetError(errnum, "[EngagementId]", False, "")
                ' Exit Try skips the load but still runs the Finally block, so the -7 error is
                ' copied into mCPEx.
                Exit Try
            End If

            InitializeGlobalContext()
            validateConnection()

            Try
                If objEngagementEntity Is Nothing Then
                    objEngagementEntity = Albezo.BusinessServices.Engagement.EngagementRevRecInfo.GetEngagementRevRec(New Guid(EngagementId))
                End If
            Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
                errnum = -10
                mCPCloneEx.SetError(errnum, "The Engagement does not exist.", False, "")
            End Try

            If Not objEngagementEntity Is Nothing Then
                With objEngagementEntity
                    EngagementId = .EngagementId.ToString
                    CostCenterType = .CostCenterType
                    CRGLTime = .CrGLTime.ToString
                    DRGLTime = .DrGLTime.ToString
                    LM = .Lm.Value
                    RRAF = .Rraf.Value
                    RRAfterDate = COMUtility.Empty2Nothing(.RRAfterDate.Date, DbType.Date, COMUtility.CPRetType.ReturnNothing, "")
                    RRDel = .RRDel
                    RROn = .RROn
                    TotRev = .TotRev.Value

                    ' The signatures are replaced only when the stored person id is present.
                    ' Otherwise the empty ones created by initial stay.
                    If Not COMUtility.DBNull2Nothing(.CreatedBy.Id) Is Nothing Then
                        CreatedBy = New Albezo.CommonServices.DataTypes.Signature(.CreatedBy.Id.ToString, .CreatedBy.Name, .CreatedBy.AlternateName, COMUtility.DBNull2Nothing(.CreatedOn.Date))
                    End If
                    If Not COMUtility.DBNull2Nothing(.UpdatedBy.Id) Is Nothing Then
                        UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(.UpdatedBy.Id.ToString, .UpdatedBy.Name, .UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(.UpdatedOn.Date))
                    End If
                    RRChg = .RRChg
                    RRExpChg = .RRExpChg
                    RRTimeChg = .RRTimeChg

                    ' Later checks win when more than one flag is set. With RRChg and RRTimeChg
                    ' both True the result is Vendor_Deliverable, and with no flag set it is
                    ' No_Method_M_Off.
                    If RRChg Then RevRecMethod = Albezo.Base.BusinessBase.CPRevRecMethod.Account_Level_T_E_Only
                    If RRExpChg Then RevRecMethod = Albezo.Base.BusinessBase.CPRevRecMethod.Deliverable
                    If RRTimeChg Then RevRecMethod = Albezo.Base.BusinessBase.CPRevRecMethod.Vendor_Deliverable
                    If Not (RRChg Or RRExpChg Or RRTimeChg) Then RevRecMethod = Albezo.Base.BusinessBase.CPRevRecMethod.No_Method_M_Off
                End With
                errnum = 0
            End If

        Catch ex As Exception
            mCPCloneEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mCPCloneEx, False)
            mCPCloneEx.WriteLogs(False)
            mCPCloneEx = Nothing

        End Try
        Return errnum
    End Function

    ''' <summary>
    ''' Looks up the deliverable amount for an engagement, first confirming the engagement exists
    ''' through ApiEngagement. An invalid id records -7, but execution continues to the engagement
    ''' check. When the engagement is unknown or an exception is caught, the Decimal default of 0 is
    ''' returned.
    ''' </summary>
    Public Function GetDeliverableAmount(ByVal sId As String) As Decimal Implements Albezo.Base.BusinessBase.IEngRevRecBase.GetDeliverableAmount
        Dim st As New System.Diagnostics.StackFrame
        Dim mCPCloneEx As ApiException = mCPEx.Clone
        mCPCloneEx.SetSource(st)
        st = Nothing

        Try
            mCPEx.SetLogs(CPLogLevelType.Parameter, sId, "sId:")

            If Not COMUtility.IsValidId(sId, False) Then
                mCPCloneEx.SetError(-7, "sId:", True, "")
            End If

            Me.validateConnection()

            Dim objEngagement As New ApiEngagement
            objEngagement.CPConnection = mCPCon
            If Not objEngagement.IsValidEngagement(sId) Then
                mCPCloneEx.SetError(-10, "Invalid engagement", False, "")
            Else
                Return Albezo.BusinessServices.Engagement.CheckCommand.GetDeliverableAmount(New Guid(sId)).ReturnDecimal
            End If
            Return Nothing
        Catch ex As Exception
            mCPCloneEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mCPCloneEx, False)
            mCPCloneEx.WriteLogs(False)
            mCPCloneEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Return codes: 0 when saved, -1 by default, GetById's code if loading the original fails, and
    ''' -14 when validation fails. It returns -835 or -836 for a GL change that is not allowed, -10
    ''' when the entity is not found, and -9 when the entity has broken rules.
    ''' </summary>
    Public Function Update() As Integer Implements Albezo.Base.BusinessBase.IEngRevRecBase.Update
        Dim st As New System.Diagnostics.StackFrame
        Dim mCPCloneEx As ApiException = mCPEx.Clone
        mCPCloneEx.SetSource(st)
        st = Nothing

        Dim errnum As Integer = -1
        Dim lockId As String = String.Empty
        Dim objEng As ApiEngagement = Nothing
        Dim mEngagement As Albezo.BusinessServices.Engagement.EngagementEntity = Nothing

        Try
            ' Must be set before validateMe so that validation compares against objOriginal
            ' instead of treating the call as an add.
            _mAction = Albezo.Base.BusinessBase.CPObjectAction.Edit

            mCPCloneEx.SetLogs(CPLogLevelType.Parameter, EngagementId, "EngagementId:")

            InitializeGlobalContext()
            validateConnection()

            ' A separate instance loads the stored values so they can be compared. It shares this
            ' object's connection.
            objOriginal = New ApiEngRevRec
            objOriginal.CPConnection = mCPCon
            errnum = objOriginal.GetById(EngagementId)
            If errnum <> 0 Then
                mCPCloneEx.SetError(errnum, "Retrieve existing object failed.", False, "")
                Exit Try
            End If

            ' If the caller did not give a valid updater, the connection's user is used. The
            ' action date is reset to today in either case.
            If Not COMUtility.IsValidId(_UpdatedBy.ActionPerson.Id, False) Then
                _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If
            _UpdatedBy.ActionDate = Today

            ' Check valid Action
            If Not validateMe() Then
                errnum = -14
                mCPCloneEx.SetError(errnum, "Validation failed.", False, "")
                Exit Try
            End If

            ' For Deliverable and No_Method_M_Off, the time GL accounts must match the stored ones
            ' as strings. Otherwise the update stops with -835 for credit or -836 for debit.
            If RevRecMethod = Albezo.Base.BusinessBase.CPRevRecMethod.Deliverable Or RevRecMethod = Albezo.Base.BusinessBase.CPRevRecMethod.No_Method_M_Off Then
                If Not CRGLTime = objOriginal.CRGLTime Then
                    errnum = -835
                    mCPCloneEx.SetError(errnum, "", False, "")
                    Exit Try
                End If
                If Not DRGLTime = objOriginal.DRGLTime Then
                    errnum = -836
                    mCPCloneEx.SetError(errnum, "", False, "")
                    Exit Try
                End If
            End If

            ' Convert from CP Revenue Recognition Method  
            If RevRecMethod = Albezo.Base.BusinessBase.CPRevRecMethod.Account_Level_T_E_Only Then
                RRChg = True
                RRExpChg = False
                RRTimeChg = False
            End If

            If RevRecMethod = Albezo.Base.BusinessBase.CPRevRecMethod.Deliverable Then
                RRChg = False
                RRExpChg = True
                RRTimeChg = False
            End If

            If RevRecMethod = Albezo.Base.BusinessBase.CPRevRecMethod.Vendor_Deliverable Then
                RRChg = False
                RRExpChg = False
                RRTimeChg = True
            End If

            If RevRecMethod = Albezo.Base.BusinessBase.CPRevRecMethod.No_Method_M_Off Then
                RRChg = False
                RRExpChg = False
                RRTimeChg = False
            End If

            'lock engagement 
            objEng = New ApiEngagement()
            objEng.CPConnection = mCPCon
            ' LockEngagement returns the lock holder's name. A non-empty name other than the
            ' current login user's means another user holds the lock, and error -832 is recorded
            ' with that name.
            lockId = objEng.LockEngagement(EngagementId, True)
            If Trim(lockId).Length > 0 AndAlso lockId <> mCPCon.LoginUser.Name Then
                mCPCloneEx.SetError(-832, "[" & lockId & "]", True, "")
            End If

            'get from DB 
            Try
                ' If the engagement does not exist, mEngagement stays Nothing, so the copy and
                ' save are skipped and -10 is returned.
                mEngagement = Albezo.BusinessServices.Engagement.EngagementEntity.GetEngagement(New Guid(Me.EngagementId), True)
            Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
                errnum = -10
                mCPCloneEx.SetError(errnum, "The Engagement does not exist.", False, "")
            End Try

            If Not mEngagement Is Nothing Then

                Me.PopulateEngRevRec(mEngagement)

                With mEngagement
                    ' A non-savable entity has its broken rules written into the error text, one
                    ' line per rule, in the form "RuleName: x Description: y".
                    If .IsSavable Then
                        Try
                            .Save()
                            errnum = 0
                            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.StatusLog, "Engagement Revenue Recognition is successfully updated.", "")
                        Catch ex As Exception
                            mCPCloneEx.CopyError(ex, True)
                        End Try
                    Else
                        errnum = -9
                        Dim msg As New System.Text.StringBuilder()
                        msg.AppendFormat("Update Engagement Revenue Recognition failed:")
                        msg.AppendLine()

                        For Each rule As Csla.Rules.BrokenRule In .GetAllBrokenRules
                            msg.AppendFormat("RuleName: {0} Description: {1}", rule.RuleName, rule.Description)
                            msg.AppendLine()
                        Next
                        mCPCloneEx.SetError(errnum, msg.ToString, False, "")
                    End If
                End With
            End If

        Catch ex As Exception
            mCPCloneEx.CopyError(ex, True)
        Finally
            ' The lock is released whenever an ApiEngagement was created, even if an earlier step
            ' failed. objOriginal is cleared so the next update loads it again.
            If Not objEng Is Nothing Then
                lockId = objEng.LockEngagement(EngagementId, False)
                objEng = Nothing
            End If
            mCPEx.CopyError(mCPCloneEx, False)
            mCPCloneEx.WriteLogs(False)
            mCPCloneEx = Nothing
            objOriginal = Nothing
        End Try

        Return errnum
    End Function

    ''' <summary>
    ''' Copies this object's values into the engagement entity before it is saved. Entity-level
    ''' metadata checks are switched off, because metadata is checked by validateMe. An empty GL id
    ''' string becomes Guid.Empty, and any other value is parsed with New Guid. Decimals equal to
    ''' Decimal.MinValue and a default Date are left unchanged on the entity.
    ''' </summary>
    Private Sub PopulateEngRevRec(ByRef mEngagement As Albezo.BusinessServices.Engagement.EngagementEntity)

        Dim st As New System.Diagnostics.StackFrame
        Dim mCPCloneEx As ApiException = mCPEx.Clone()
        mCPCloneEx.SetSource(st)
        st = Nothing

        With mEngagement
            .ExternalClient = True
            .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)

            .CostCenterType = Me.CostCenterType
            If String.IsNullOrEmpty(Me.CRGLTime) Then
                .CrGLTime = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid)(Guid.Empty)
            Else
                .CrGLTime = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Me.CRGLTime))
            End If
            If String.IsNullOrEmpty(Me.DRGLTime) Then
                .DrGLTime = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid)(Guid.Empty)
            Else
                .DrGLTime = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Me.DRGLTime))
            End If
            .RRChg = Me.RRChg
            .RRDel = Me.RRDel
            .RROn = Me.RROn
            .RRExpChg = Me.RRExpChg
            .RRTimeChg = Me.RRTimeChg
            If Me.RRAF <> Decimal.MinValue Then .Rraf = Me.RRAF
            If Me.LM <> Decimal.MinValue Then .Lm = Me.LM
            If Me.TotRev <> Decimal.MinValue Then .TotRev = Me.TotRev
            If Me.RRAfterDate <> #12:00:00 AM# Then .RRAfterDate = CType(Me.RRAfterDate, Csla.SmartDate)
        End With
    End Sub

    ''' <summary>
    ''' The assignments to CRGLTime and DRGLTime go through their setters, so String.Empty is stored
    ''' as the empty-GUID text, not as an empty string.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Ensuring new members are not set to null when coming from serialization
        If _CreatedBy Is Nothing Then _CreatedBy = New Albezo.CommonServices.DataTypes.Signature()
        If _UpdatedBy Is Nothing Then _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature()
        If EngagementId Is Nothing Then EngagementId = String.Empty
        If CRGLTime Is Nothing Then CRGLTime = String.Empty
        If DRGLTime Is Nothing Then DRGLTime = String.Empty

    End Sub

End Class
