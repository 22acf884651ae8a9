' Exposes one kind of engagement child record, the request processing rule (held on the engagement
' as a request billing rule), to API callers. Rules can be handled one at a time (Add, Update,
' Delete, GetById, Exists, list queries) or as a batch in XML (SaveByXml, GetXmlByEngagementId).
' Property values live in the mCPVars bag inherited from APIEntityBase, and initial registers
' their metadata names for later validation. Each write holds the engagement lock from
' ApiEngagement while it changes the RequestBillingRule collection of the loaded EngagementEntity
' and saves the whole engagement; it releases the lock afterwards, and also in the Catch when
' bRecordLocked is set. SaveByXml parses the XML into child instances of this class marked with
' _SaveByXml, checks them together in validateXml, then applies adds, changes and removals in one
' save. Most methods work on a clone of mCPEx and copy its errors back.
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

Imports System.Runtime.Serialization

Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.BusinessServices.Engagement
Imports Albezo.CommonServices.Shared
Imports Albezo.CommonServices.Shared.NameValueLists
Imports Albezo.CommonServices.BO.DataTypes

''' <summary>
''' The AutoDual class interface and the fixed Guid taken from ClassId give COM clients a stable
''' class identity; changing ClassId changes the identity those clients bind to.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid(ApiEngRequestProcessingRule.ClassId)>
Public Class ApiEngRequestProcessingRule
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IEngRequestProcessingRuleBase

#Region "NaturalId Property"

    ''' <summary>
    ''' Entity kind of these rules; the same enum value is returned by Entity and passed to
    ''' ApiMetadata.Validate in validateMetadata.
    ''' </summary>
    Private Const _Entity As CPEntity = CPEntity.ENGREQUESTBILLINGRULE
    ''' <summary>
    ''' Version string reported through the mVersion property.
    ''' </summary>
    Private Const _mVersion As String = "15.00"
    ''' <summary>
    ''' Fallback written into BillingRoleId and FixedFeeId whenever the matching Identity has no Id,
    ''' because those entity fields are built from a Guid and an empty string cannot be parsed into
    ''' one.
    ''' </summary>
    Private Const NullId_Value As String = "00000000-0000-0000-0000-000000000000"
    ''' <summary>
    ''' Copied onto ExternalClient of each rule entity filled by PopulateRequestProcessingRule.
    ''' </summary>
    Private Const _ExternalClient As Boolean = True

    ''' <summary>
    ''' Friend so that the Guid attribute on the class can read it; it is the COM class id.
    ''' </summary>
    Friend Const ClassId As String = "6879950F-536A-4c15-969B-8B6197D15B70"

    Private _BypassMetadataCheck As CPMetadataCheck
    Private _mAction As CPObjectAction
    ''' <summary>
    ''' True only on the child instances that xmlToArray creates. On those, validateMe skips its own
    ''' duplicate query, and Add, Update and Delete skip their per-rule lookups, because SaveByXml
    ''' checks the whole batch in validateXml instead.
    ''' </summary>
    Private _SaveByXml As Boolean
    ''' <summary>
    ''' Customer id read from the loaded engagement in SaveByXml and handed to every rule parsed
    ''' from the XML, so the XML never supplies the customer.
    ''' </summary>
    Private _CustomerIdByInternalQuery As String

    ''' <summary>
    ''' Auto-property with backing field _CreatedBy. Add keeps a caller's value only when its
    ''' ActionPerson.Id is a valid id and otherwise signs with the connection's user. OnDeserialized
    ''' replaces Nothing with an empty Signature.
    ''' </summary>
    Public Property CreatedBy() As Signature Implements IEngRequestProcessingRuleBase.CreatedBy
    Public Property Deleted() As Boolean Implements IEngRequestProcessingRuleBase.Deleted

    Public ReadOnly Property Entity() As CPEntity Implements IEngRequestProcessingRuleBase.Entity
        Get
            Return Albezo.CommonServices.Enumerations.CPEntity.ENGREQUESTBILLINGRULE
        End Get
    End Property

    Public ReadOnly Property mVersion() As String Implements IEngRequestProcessingRuleBase.mVersion
        Get
            Return ApiEngRequestProcessingRule._mVersion
        End Get
    End Property


    ''' <summary>
    ''' Backing field _UpdatedBy is filled by Update in the same way that Add fills CreatedBy.
    ''' </summary>
    Public Property UpdatedBy() As Signature Implements IEngRequestProcessingRuleBase.UpdatedBy


    ''' <summary>
    ''' Kept in mCPVars as a DbType.String value rather than a Guid. The code treats a blank value
    ''' as a rule that does not exist yet (a new rule in SaveByXml) and checks other values with
    ''' COMUtility.IsValidId before parsing them into a Guid.
    ''' </summary>
    Public Property EngRequestBillingRuleId() As String Implements IEngRequestProcessingRuleBase.EngRequestBillingRuleId
        Get
            Return CStr(Me.mCPVars.GetProperty("EngRequestBillingRuleId"))
        End Get
        Set(ByVal value As String)
            Me.mCPVars.SetProperty("EngRequestBillingRuleId", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' The key ApiEngagement matches this child against, in lower case like the XML ids it reads.
    ''' </summary>
    Friend ReadOnly Property Id() As String
        Get
            Return LCase(EngRequestBillingRuleId)
        End Get
    End Property

#End Region

#Region "Other Property"
    ''' <summary>
    ''' Set from the loaded rule in GetById and, for XML batches, from the engagement's customer;
    ''' PopulateRequestProcessingRule does not copy it onto the entity.
    ''' </summary>
    Public Property Customer() As Identity Implements IEngRequestProcessingRuleBase.Customer
        Get
            Return CType(Me.mCPVars.GetProperty("Customer"), Identity)
        End Get
        Set(ByVal value As Identity)
            Me.mCPVars.SetProperty("Customer", value)
        End Set
    End Property

    ''' <summary>
    ''' The parent engagement. Add needs its Id set by the caller. Outside XML batches, Update and
    ''' Delete overwrite it from the stored rule before locking, so those writes lock and save the
    ''' engagement the rule already belongs to.
    ''' </summary>
    Public Property Engagement() As Identity Implements IEngRequestProcessingRuleBase.Engagement
        Get
            Return CType(Me.mCPVars.GetProperty("Engagement"), Identity)
        End Get
        Set(ByVal value As Identity)
            Me.mCPVars.SetProperty("Engagement", value)
        End Set
    End Property

    ''' <summary>
    ''' Stored as a Boolean in mCPVars. The XML forms carry it as 1 or 0, and xmlToArray falls back
    ''' to False for blank text or any other number.
    ''' </summary>
    Public Property AvailToEnterprise() As Boolean Implements IEngRequestProcessingRuleBase.AvailToEnterprise
        Get
            Return CBool(Me.mCPVars.GetProperty("AvailToEnterprise"))
        End Get
        Set(ByVal value As Boolean)
            Me.mCPVars.SetProperty("AvailToEnterprise", DbType.Boolean, value)
        End Set
    End Property

    Public Property AvailtoGuest() As Boolean Implements IEngRequestProcessingRuleBase.AvailtoGuest
        Get
            Return CBool(Me.mCPVars.GetProperty("AvailtoGuest"))
        End Get
        Set(ByVal value As Boolean)
            Me.mCPVars.SetProperty("AvailtoGuest", DbType.Boolean, value)
        End Set
    End Property

    ''' <summary>
    ''' Only the Id reaches the entity on save, and an empty Id is saved as NullId_Value. GetById
    ''' fills both Id and Name.
    ''' </summary>
    Public Property BillingRole() As Identity Implements IEngRequestProcessingRuleBase.BillingRole
        Get
            Return CType(Me.mCPVars.GetProperty("BillingRole"), Identity)
        End Get
        Set(ByVal value As Identity)
            Me.mCPVars.SetProperty("BillingRole", value)
        End Set
    End Property
    ''' <summary>
    ''' validateMe clears this Id when RequestBillingType is anything but 4, so the entity then
    ''' receives NullId_Value as FixedFeeId.
    ''' </summary>
    Public Property FixedFee() As Identity Implements IEngRequestProcessingRuleBase.FixedFee
        Get
            Return CType(Me.mCPVars.GetProperty("FixedFee"), Identity)
        End Get
        Set(ByVal value As Identity)
            Me.mCPVars.SetProperty("FixedFee", value)
        End Set
    End Property

    ''' <summary>
    ''' validateMe turns a negative value into 0 and looks up any other value. On save,
    ''' Short.MinValue leaves the entity's existing billing type untouched.
    ''' </summary>
    Public Property RequestBillingType() As Int16 Implements IEngRequestProcessingRuleBase.RequestBillingType
        Get
            Return CShort(Me.mCPVars.GetProperty("RequestBillingType"))
        End Get
        Set(ByVal value As Int16)
            Me.mCPVars.SetProperty("RequestBillingType", DbType.Int16, value)
        End Set
    End Property

    ''' <summary>
    ''' Descriptive text only: neither PopulateRequestProcessingRule nor SaveByXml writes it to the
    ''' entity, and OnDeserialized replaces Nothing with an empty string.
    ''' </summary>
    Public Property RequestBillingTypeDescription() As String Implements IEngRequestProcessingRuleBase.RequestBillingTypeDescription
        Get
            Return CStr(Me.mCPVars.GetProperty("RequestBillingTypeDescription"))
        End Get
        Set(ByVal value As String)
            Me.mCPVars.SetProperty("RequestBillingTypeDescription", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' The request type code. Duplicate checks compare it case-insensitively against the
    ''' engagement's other rules, and validateMe looks it up when it is assigned and not blank. An
    ''' empty code is saved as a null IdentityField.
    ''' </summary>
    Public Property RequestType() As String Implements IEngRequestProcessingRuleBase.RequestType
        Get
            Return CStr(Me.mCPVars.GetProperty("RequestType"))
        End Get
        Set(ByVal value As String)
            Me.mCPVars.SetProperty("RequestType", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' Filled by GetById for display and not copied to the entity on save.
    ''' </summary>
    Public Property RequestTypeDescription() As String Implements IEngRequestProcessingRuleBase.RequestTypeDescription
        Get
            Return CStr(Me.mCPVars.GetProperty("RequestTypeDescription"))
        End Get
        Set(ByVal value As String)
            Me.mCPVars.SetProperty("RequestTypeDescription", DbType.String, value)
        End Set
    End Property

    Public Property SLARequiredToEnterprise() As Boolean Implements IEngRequestProcessingRuleBase.SLARequiredToEnterprise
        Get
            Return CBool(Me.mCPVars.GetProperty("SLARequiredToEnterprise"))
        End Get
        Set(ByVal value As Boolean)
            Me.mCPVars.SetProperty("SLARequiredToEnterprise", DbType.Boolean, value)
        End Set
    End Property

    Public Property SLARequiredToGuest() As Boolean Implements IEngRequestProcessingRuleBase.SLARequiredToGuest
        Get
            Return CBool(Me.mCPVars.GetProperty("SLARequiredToGuest"))
        End Get
        Set(ByVal value As Boolean)
            Me.mCPVars.SetProperty("SLARequiredToGuest", DbType.Boolean, value)
        End Set
    End Property

    ''' <summary>
    ''' Like the other SLA flags, copied straight onto the entity on save, with no lookup or range
    ''' check of its own.
    ''' </summary>
    Public Property TrackSLA() As Boolean Implements IEngRequestProcessingRuleBase.TrackSLA
        Get
            Return CBool(Me.mCPVars.GetProperty("TrackSLA"))
        End Get
        Set(ByVal value As Boolean)
            Me.mCPVars.SetProperty("TrackSLA", DbType.Boolean, value)
        End Set
    End Property

#End Region

#Region "Private functions"

    ''' <summary>
    ''' Resets the object to a blank rule: base reset, error source, metadata names, fresh Identity
    ''' objects and _SaveByXml False. The constructor calls it once, and SetPropertiesByXML calls it
    ''' again when bNotInitialize is False.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()

        ' Records where errors raised through mCPEx come from.
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        ' Metadata names must be in mCPVars before validateMetadata hands the bag to
        ' ApiMetadata.Validate.
        Call setMetadataFields()
        ' Fresh Identity objects are needed because xmlToArray, validateMe and Delete assign to
        ' .Id on the existing object instead of replacing it, which would fail on Nothing.
        Me.Customer = New Albezo.CommonServices.DataTypes.Identity
        Me.Engagement = New Albezo.CommonServices.DataTypes.Identity
        Me.BillingRole = New Albezo.CommonServices.DataTypes.Identity
        Me.FixedFee = New Albezo.CommonServices.DataTypes.Identity
        ' New instances start outside XML batches; only xmlToArray sets this to True after
        ' construction.
        _SaveByXml = False
    End Sub

    ''' <summary>
    ''' Registers, for each property held in mCPVars, the metadata field name (the RB-prefixed
    ''' names) that ApiMetadata.Validate works with. BillingRole, FixedFee and
    ''' EngRequestBillingRuleId also get a lower-case name and an explicit DbType. The description
    ''' properties, Customer and Engagement get no entry here.
    ''' </summary>
    Private Sub setMetadataFields()
        With Me.mCPVars
            .SetMetadata("AvailToEnterprise", "RBAvailToEnterprise")
            .SetMetadata("AvailtoGuest", "RBAvailToGuest")
            .SetMetadata("BillingRole", "RBBillingRole", "billingrole", DbType.Object)
            .SetMetadata("FixedFee", "RBFixedFee", "fixedfee", DbType.Object)
            .SetMetadata("RequestBillingType", "RBRequestBillingType")
            .SetMetadata("RequestType", "RBRequestType")
            .SetMetadata("SLARequiredToEnterprise", "RBSLARequiredToEnterprise")
            .SetMetadata("SLARequiredToGuest", "RBSLARequiredToGuest")
            .SetMetadata("TrackSLA", "RBTrackSLA")
            .SetMetadata("EngRequestBillingRuleId", "EngRequestBillingRuleId", "engrequestbillingruleid", DbType.String)
        End With

    End Sub

    ''' <summary>
    ''' Looks for RequestType clashes in a batch. Each rule not marked Deleted is compared, ignoring
    ''' case through UCase, with every later non-deleted rule and with every row still left in
    ''' dsOriginalEngRPRule, and each match records error -419 naming the code. Before calling,
    ''' validateXml removes the rows the XML names by id, so the remaining rows are stored rules the
    ''' batch does not touch, and a changed rule never clashes with its own stored row. Example:
    ''' rules "abc", "ABC" and "def" give one clash, for the pair (0,1).
    ''' </summary>
    Private Function checkXmlDuplicateProcessingRules(ByVal arrApiEngRPRule() As ApiEngRequestProcessingRule, ByVal dsOriginalEngRPRule As DataSet) As Boolean
        Dim bCheckXmlDuplicateProcessingRules As Boolean
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            ' Nothing or an empty array means there are no rules to compare and no error.
            If Not arrApiEngRPRule Is Nothing AndAlso arrApiEngRPRule.Length > 0 Then
                Dim i, j As Integer
                Dim sDeliveryCode As String

                For i = 0 To arrApiEngRPRule.Length - 1
                    If arrApiEngRPRule(i).Deleted = False Then
                        sDeliveryCode = arrApiEngRPRule(i).RequestType
                        ' Starting j at i + 1 compares each pair once, so n rules take n(n-1)/2
                        ' comparisons (three for n = 3), and a clash is reported once per pair
                        ' rather than twice.
                        For j = i + 1 To arrApiEngRPRule.Length - 1
                            If arrApiEngRPRule(j).Deleted = False And UCase(arrApiEngRPRule(j).RequestType) = UCase(sDeliveryCode) Then
                                bCheckXmlDuplicateProcessingRules = True
                                ApiEx.SetError(-419, " Duplicate RequestType is in sXmlRPRules: " & sDeliveryCode, True)
                            End If
                        Next j

                        ' The stored rows are compared only when GetByEngagementId returned a
                        ' dataset with rows; Nothing stands for an engagement with no rules.
                        If Not dsOriginalEngRPRule Is Nothing AndAlso dsOriginalEngRPRule.Tables.Count > 0 AndAlso dsOriginalEngRPRule.Tables(0).Rows.Count > 0 Then
                            Dim y As Integer
                            For y = 0 To dsOriginalEngRPRule.Tables(0).Rows.Count - 1
                                ' ToString turns a DBNull RequestType into an empty string, which
                                ' then clashes only with a blank RequestType in the XML.
                                If UCase(dsOriginalEngRPRule.Tables(0).Rows(y)("RequestType").ToString()) = UCase(sDeliveryCode) Then
                                    bCheckXmlDuplicateProcessingRules = True
                                    ApiEx.SetError(-419, " This RequestType already exists in Albezo: " & sDeliveryCode, True)
                                End If
                            Next y
                        End If

                    End If
                Next i
            End If
            bCheckXmlDuplicateProcessingRules = False
        Catch ex As Exception
            ApiEx.CopyError(ex, True)
        Finally
            ' Logs are written only when some error was recorded, so a clean batch leaves no log
            ' entries from this method.
            If ApiEx.HasError() Then
                ApiEx.WriteLogs()
            End If
            ApiEx = Nothing
        End Try

        Return bCheckXmlDuplicateProcessingRules
    End Function

    ''' <summary>
    ''' Turns an engagement's rule rows into the flat XML format that xmlToArray reads. The template
    ''' is loaded and its empty engrequestbillingrule element is cloned once per row. Each child is
    ''' filled from the column of the matching name, each copy is appended to root, and the empty
    ''' template element is removed at the end. Boolean columns become "1" or "0" and deleted is
    ''' written as "0". No rows, or an exception, gives an empty string.
    ''' </summary>
    Private Function toXML(ByVal oRet As DataSet) As String
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim xDoc As New Xml.XmlDocument
        Dim xmlDocElem As Xml.XmlElement
        Dim xParent, xTmp As Xml.XmlNode
        Dim xList As Xml.XmlNodeList
        Dim i As Integer = 0
        Dim y As Integer = 0

        Try
            ' This debug entry goes to mCPEx directly, not to the clone.
            mCPEx.SetLogs(CPLogLevelType.Debug, "Request Processing Rule record set:", "rstRPRule")
            If Not oRet Is Nothing AndAlso oRet.Tables.Count > 0 AndAlso oRet.Tables(0).Rows.Count > 0 Then

                ' The template is parsed on every call, so each call starts with exactly one empty
                ' element to clone.
                xDoc.LoadXml(_RequestBillingRuleXMLTemplate)
                xmlDocElem = xDoc.DocumentElement
                xParent = xDoc.SelectSingleNode("//engrequestbillingrule")

                For y = 0 To oRet.Tables(0).Rows.Count - 1
                    ' Cloning an XmlElement copies its children too, so each row gets its own set
                    ' of child elements to fill.
                    xTmp = xParent.Clone()
                    xList = xTmp.ChildNodes

                    For i = 0 To xList.Count - 1
                        Select Case xList.Item(i).Name

                            Case "engrequestbillingruleid"
                                ' Reads the column EngRequestProcessingRuleId, the name
                                ' GetXmlByEngagementId gives it in its projection; any other
                                ' caller must build the dataset with that same column name.
                                xList.Item(i).InnerText = CStr(COMUtility.DBNull2Empty(oRet.Tables(0).Rows(y)("EngRequestProcessingRuleId"), DbType.String))

                            Case "requesttype"
                                xList.Item(i).InnerText = CStr(COMUtility.DBNull2Empty(oRet.Tables(0).Rows(y)("RequestType"), DbType.String))

                            Case "requestbillingtype"
                                ' RequestBillingType is written with ToString and no DBNull
                                ' conversion, so a null value becomes an empty element.
                                xList.Item(i).InnerText = oRet.Tables(0).Rows(y)("RequestBillingType").ToString()

                            Case "billingroleid"
                                xList.Item(i).InnerText = CStr(COMUtility.DBNull2Empty(oRet.Tables(0).Rows(y)("BillingRoleId"), DbType.String))

                            Case "fixedfeeid"
                                xList.Item(i).InnerText = CStr(COMUtility.DBNull2Empty(oRet.Tables(0).Rows(y)("FixedFeeId"), DbType.String))

                            Case "availtoguest"
                                ' Example: a True AvailtoGuest gives IIf(True, 1, 0) = 1 and the
                                ' text "1"; False gives "0".
                                xList.Item(i).InnerText = CStr(IIf(CType(oRet.Tables(0).Rows(y)("AvailtoGuest"), Boolean), 1, 0))

                            Case "slarequiredtoguest"
                                xList.Item(i).InnerText = CStr(IIf(CType(oRet.Tables(0).Rows(y)("SLARequiredToGuest"), Boolean), 1, 0))

                            Case "tracksla"
                                xList.Item(i).InnerText = CStr(IIf(CType(oRet.Tables(0).Rows(y)("TrackSLA"), Boolean), 1, 0))

                            Case "availtoenterprise"
                                xList.Item(i).InnerText = CStr(IIf(CType(oRet.Tables(0).Rows(y)("AvailToEnterprise"), Boolean), 1, 0))

                            Case "slarequiredtoenterprise"
                                xList.Item(i).InnerText = CStr(IIf(CType(oRet.Tables(0).Rows(y)("SLARequiredToEnterprise"), Boolean), 1, 0))

                            Case "deleted"
                                ' The rows come from stored rules, so none is marked deleted in
                                ' the output.
                                xList.Item(i).InnerText = CStr(0)
                        End Select
                    Next i

                    xmlDocElem.AppendChild(xTmp)
                Next y
                ' Without this removal the output would start with an empty rule element, which
                ' xmlToArray would read as one more rule.
                xmlDocElem.RemoveChild(xParent)
                ' Takes the InnerXml of the whole document, so the result keeps the root wrapper
                ' around the rule elements.
                toXML = xDoc.InnerXml
            Else
                toXML = ""
            End If
        Catch ex As Exception
            ApiEx.CopyError(ex)
            toXML = ""
        Finally
            oRet = Nothing
            ' Errors are copied to mCPEx and logs are written whether or not the conversion
            ' succeeded.
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks one rule before it is saved. RequestType and RequestBillingType must exist in the
    ''' lookup tables. The billing type and FixedFee are normalised. A single-rule Modify must not
    ''' give the rule a RequestType that another rule of the engagement already has. Last, the
    ''' metadata rules run unless skipped. Lookup and clash failures record an error and return
    ''' False at once. Add and Update call it for single rules; validateXml calls it for each batch
    ''' rule after setting mAction.
    ''' </summary>
    Friend Function validateMe() As Boolean
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim oRet As DataSet = Nothing
        Dim oApiLookup As ApiLookup = Nothing
        Dim i As Integer
        Try

            oApiLookup = New ApiLookup
            oApiLookup.CPConnection = mCPCon

            ' RequestType is only looked up when it was explicitly assigned and is not blank; an
            ' unassigned or blank code passes.
            If Me.mCPVars("RequestType").ValueAssigned Then
                If Trim(Me.RequestType).Length > 0 Then
                    If Not oApiLookup.validateIdExist(RequestType, "RequestType", "Code", 16) Then
                        ApiEx.SetError(-829, "[" & RequestType & "]")
                        Return False
                    End If
                End If
            End If

            ' Negative billing types are not looked up and become 0, while zero and positive
            ' values must exist in the lookup. Example: -1 is stored as 0, while 7 is rejected
            ' with -830 if the lookup holds no 7.
            If RequestBillingType >= 0 Then
                If Not oApiLookup.validateIdExist(RequestBillingType, "RequestBillingType", "RequestBillingType", 10) Then
                    ApiEx.SetError(-830, "[" & RequestBillingType & "]")
                    Return False
                End If
            Else
                Me.RequestBillingType = 0
            End If

            ' Any billing type other than 4 drops the fixed fee link, so
            ' PopulateRequestProcessingRule later writes NullId_Value as FixedFeeId. Example: type
            ' 2 sent with a fixed fee id saves no fixed fee.
            If RequestBillingType <> 4 Then
                Me.FixedFee.Id = String.Empty
            End If

            'Make sure a duplicate rule won't be added to the engagement
            If _SaveByXml = False Then
                ' Only single-rule updates query the engagement's stored rules here; batch rules
                ' are checked together by checkXmlDuplicateProcessingRules instead.
                If mAction = CPObjectAction.Modify Then
                    oRet = GetByEngagementId(Me.Engagement.Id)
                    If Not oRet Is Nothing AndAlso oRet.Tables.Count > 0 AndAlso oRet.Tables(0).Rows.Count > 0 Then
                        For i = 0 To oRet.Tables(0).Rows.Count - 1
                            If mAction = CPObjectAction.Add Then
                                If UCase(COMUtility.Empty2DataTypeMini(Me.RequestType, DbType.String, COMUtility.CPEmptyGuidType.ReturnEmptyString)) = UCase(oRet.Tables(0).Rows(i)("RequestType").ToString()) Then
                                    ApiEx.SetError(-419, "[" & Me.RequestType & "]")
                                    Return False
                                End If
                            ElseIf UCase(COMUtility.Empty2DataTypeMini(Me.RequestType, DbType.String, COMUtility.CPEmptyGuidType.ReturnEmptyString)) = UCase(oRet.Tables(0).Rows(i)("RequestType").ToString()) And Not COMUtility.CompareGuid(Me.EngRequestBillingRuleId, oRet.Tables(0).Rows(i)("EngRequestBillingRuleId").ToString()) Then
                                ApiEx.SetError(-419, "[" & Me.RequestType & "]")
                                Return False
                            End If
                        Next i
                    End If
                End If
            End If

            ' GetById sets BypassMetadataCheck to InvokeRuleFunction, so a rule that is loaded and
            ' then changed goes through metadata validation unless a caller sets
            ' SkipMetadataCheck.
            If BypassMetadataCheck <> CPMetadataCheck.SkipMetadataCheck Then
                Dim ltValidate As CPLogs = validateMetadata()
                Dim j As Int16
                ' Each failed field is copied into ApiEx as its own log entry, then one -89 error
                ' gives the count, for example "3 items failed.".
                If ltValidate.Count > 0 Then
                    For j = 0 To ltValidate.Count - 1
                        ApiEx.AddLog(ltValidate(j))
                    Next
                    ApiEx.SetError(-89, ltValidate.Count & " items failed.", True)
                End If
            End If

            Return True
        Catch ex As Exception
            ApiEx.CopyError(ex, True)
        Finally
            If ApiEx.HasError() Then
                ApiEx.WriteLogs()
            End If
            ApiEx = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the metadata failures for the current values. For Add the bag is validated on its
    ''' own. For Modify, a second instance loads the stored rule with GetById, and its mCPVars is
    ''' passed along with the id so ApiMetadata can compare old and new values. When that load
    ''' fails, a warning is logged and the empty list is returned. Other actions also return an
    ''' empty list.
    ''' </summary>
    Private Function validateMetadata() As Albezo.CommonServices.DataTypes.CPLogs
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim reErrors As New CPLogs
        Dim apiMetadata As New ApiMetadata
        apiMetadata.CPConnection = mCPCon
        Try
            Dim i As Integer = 0
            If Me.mAction = CPObjectAction.Add Then
                reErrors = apiMetadata.Validate(CPEntity.ENGREQUESTBILLINGRULE, Me.mCPVars, Me.BypassMetadataCheck, Me.mAction, "", Nothing, "")
            ElseIf Me.mAction = CPObjectAction.Modify Then
                ' A separate instance is used so that loading the stored rule does not overwrite
                ' the values this object is about to save.
                Dim apiObject As New ApiEngRequestProcessingRule
                apiObject.CPConnection = mCPCon
                i = apiObject.GetById(Me.EngRequestBillingRuleId)
                If i = 0 Then
                    reErrors = apiMetadata.Validate(CPEntity.ENGREQUESTBILLINGRULE, Me.mCPVars, Me.BypassMetadataCheck, Me.mAction, Me.EngRequestBillingRuleId, apiObject.mCPVars, "")
                Else
                    ApiEx.SetLogs(CPLogLevelType.Warning, "Retrieve existing object failed.")
                End If
            End If

            ' i only changes on the Modify path, so the summary is logged unless loading the
            ' stored rule failed.
            If i = 0 Then
                If reErrors.Count = 0 Then
                    ApiEx.SetLogs(CPLogLevelType.Info, "Validate Metadata successfully.")
                Else
                    ApiEx.SetLogs(CPLogLevelType.Info, reErrors.Count, "Total of invalid fields:")
                End If
            End If
        Catch ex As Exception
            ApiEx.CopyError(ex)
        Finally
            apiMetadata = Nothing
            If ApiEx.HasError() Then
                ' Only errors are copied into mCPEx; logs are written either way.
                mCPEx.CopyError(ApiEx, True)
            End If
            ApiEx.WriteLogs()
            ApiEx = Nothing
        End Try
        Return reErrors
    End Function

    ''' <summary>
    ''' Validates a parsed batch against the engagement's stored rules. It returns True only when no
    ''' exception occurred and checkXmlDuplicateProcessingRules returns False. Each rule not marked
    ''' Deleted gets mAction Add or Modify and goes through validateMe, but only when this object's
    ''' BypassMetadataCheck is not SkipMetadataCheck. The batch rules have _SaveByXml set, so
    ''' validateMe skips its own clash query and the clash check runs here once for the whole batch.
    ''' </summary>
    Private Function validateXml(ByVal arrApiEngRPRule() As ApiEngRequestProcessingRule, ByVal dsOriginalEngRPRule As DataSet) As Boolean
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            '1. If deleted is on and request billing rule id is not provided, throw out an error
            '2. If record is duplicated in xml, throw out an error
            '3. If record is duplicated in the data source, throw out an error

            Dim bFound As Boolean
            validateXml = False

            'All new processing rules, must be an add action not modify
            If dsOriginalEngRPRule Is Nothing Then
                Dim i As Integer
                ' With no stored rules, any rule carrying an id refers to something that cannot
                ' exist (-9), and every non-deleted rule is validated as an Add.
                For i = 0 To arrApiEngRPRule.Length - 1
                    If Trim(arrApiEngRPRule(i).EngRequestBillingRuleId).Length <> 0 Then
                        ApiEx.SetError(-9, "This request billing rule does not exist: " & arrApiEngRPRule(i).EngRequestBillingRuleId, True)
                    End If
                    If arrApiEngRPRule(i).Deleted = False And BypassMetadataCheck <> CPMetadataCheck.SkipMetadataCheck Then
                        arrApiEngRPRule(i).mAction = CPObjectAction.Add
                        If arrApiEngRPRule(i).validateMe() = False Then
                            ApiEx.SetError(-14, "Validation failed.", True)
                        End If
                    End If
                Next

            Else

                Dim i, j As Integer
                For i = 0 To arrApiEngRPRule.Length - 1
                    bFound = False
                    ' A rule marked Deleted must carry an id. The row number in the message is
                    ' one-based, so the first rule is row 1.
                    If Trim(arrApiEngRPRule(i).EngRequestBillingRuleId).Length = 0 And arrApiEngRPRule(i).Deleted = True Then
                        ApiEx.SetError(-9, "Deleted is on, but EngRequestBillingRuleId is not provided for in row " & (i + 1), True)
                    End If

                    ' Each id must match a stored row, and a match removes that row from the
                    ' dataset so it is neither matched again nor seen by the later clash check.
                    ' Example: stored A, B and C with an XML rule for B leave rows A and C; a
                    ' second XML rule also naming B then finds nothing and records -9.
                    If Trim(arrApiEngRPRule(i).EngRequestBillingRuleId).Length <> 0 Then
                        For j = 0 To dsOriginalEngRPRule.Tables(0).Rows.Count - 1
                            If COMUtility.CompareGuid(dsOriginalEngRPRule.Tables(0).Rows(j)("EngRequestBillingRuleId").ToString(), arrApiEngRPRule(i).EngRequestBillingRuleId) Then
                                dsOriginalEngRPRule.Tables(0).Rows(j).Delete()
                                ' AcceptChanges turns the deleted row into a real removal, so
                                ' Rows.Count shrinks and later loops never read a row in the
                                ' Deleted state, which would throw.
                                dsOriginalEngRPRule.AcceptChanges()
                                bFound = True
                                Exit For
                            End If
                        Next j
                        If bFound = False Then
                            ApiEx.SetError(-9, "This request billing rule does not exist: " & arrApiEngRPRule(i).EngRequestBillingRuleId, True)
                        End If
                    End If

                    If arrApiEngRPRule(i).Deleted = False And BypassMetadataCheck <> CPMetadataCheck.SkipMetadataCheck Then
                        ' A matched id means a stored rule is being changed; an unmatched or
                        ' missing id is validated as a new rule.
                        If bFound = True Then
                            arrApiEngRPRule(i).mAction = CPObjectAction.Modify
                        Else
                            arrApiEngRPRule(i).mAction = CPObjectAction.Add
                        End If
                        If arrApiEngRPRule(i).validateMe() = False Then
                            ApiEx.SetError(-14, "Validation failed.", True)
                        End If
                    End If
                Next i

            End If

            'Check xml duplicate procssing rules
            If checkXmlDuplicateProcessingRules(arrApiEngRPRule, dsOriginalEngRPRule) = False Then
                validateXml = True
            End If

        Catch ex As Exception
            validateXml = False
            ApiEx.CopyError(ex, True)
        Finally
            If ApiEx.HasError() Then
                ApiEx.WriteLogs()
            End If
            ApiEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Parses the flat rule XML into child instances of this class, one per engrequestbillingrule
    ''' element found anywhere in the document. Each child shares mCPCon, gets the given engagement
    ''' and customer ids, and is marked _SaveByXml. No elements returns Nothing, which SaveByXml
    ''' reports as -7. Every child element read here must be present: a missing one throws, the
    ''' error is recorded, and the array comes back with the slots from that rule onward left
    ''' Nothing.
    ''' </summary>
    Private Function xmlToArray(ByVal sXmlRPRules As String, ByVal sEngagementId As String, ByVal sCustomerId As String) As ApiEngRequestProcessingRule()
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim arrApiEngRPRule() As ApiEngRequestProcessingRule = Nothing
        Dim objEngRPRule As ApiEngRequestProcessingRule
        Dim i As Integer
        Dim xNode As Xml.XmlElement
        Dim xDoc As New Xml.XmlDocument()

        Try
            mCPEx.SetLogs(CPLogLevelType.Debug, "sXmlRPRules:", sXmlRPRules)

            ' Malformed XML throws here and ends in the Catch, so the method returns Nothing.
            xDoc.LoadXml(sXmlRPRules)
            ' Just return if the xml document is not loaded.
            If xDoc Is Nothing Then Return Nothing

            Dim xNodeList As Xml.XmlNodeList = xDoc.SelectNodes("//engrequestbillingrule")
            If xNodeList.Count > 0 Then
                ' The array is sized from the node count before any rule is read, so its length
                ' equals the number of rule elements.
                ReDim arrApiEngRPRule(xNodeList.Count - 1)

                For i = 0 To xNodeList.Count - 1
                    objEngRPRule = New ApiEngRequestProcessingRule
                    objEngRPRule.CPConnection = mCPCon
                    objEngRPRule.Engagement.Id = sEngagementId
                    objEngRPRule.Customer.Id = sCustomerId
                    objEngRPRule._SaveByXml = True

                    xNode = xNodeList.Item(i)
                    objEngRPRule.EngRequestBillingRuleId = COMUtility.ValidatedId(xNode("engrequestbillingruleid").InnerText)
                    objEngRPRule.RequestType = xNode("requesttype").InnerText
                    ' The billing type text is converted with CType, so blank or non-numeric text
                    ' throws and stops the parse.
                    objEngRPRule.RequestBillingType = CType(xNode("requestbillingtype").InnerText, Int16)
                    objEngRPRule.BillingRole.Id = COMUtility.ValidatedId(xNode("billingroleid").InnerText)
                    objEngRPRule.FixedFee.Id = COMUtility.ValidatedId(xNode("fixedfeeid").InnerText)

                    ' A flag is taken from the text only when it is non-blank and reads as the
                    ' number 0 or 1. "1" gives True and "0" gives False. Blank text, or another
                    ' number such as "2", gives False. Non-numeric text such as "true" throws on
                    ' the Double conversion.
                    If Trim(xNode("availtoguest").InnerText).Length <> 0 AndAlso (CType(xNode("availtoguest").InnerText, Double) = 0 Or CType(xNode("availtoguest").InnerText, Double) = 1) Then
                        objEngRPRule.AvailtoGuest = CType(xNode("availtoguest").InnerText, Boolean)
                    Else
                        objEngRPRule.AvailtoGuest = False
                    End If

                    If Trim(xNode("slarequiredtoguest").InnerText).Length <> 0 AndAlso (CType(xNode("slarequiredtoguest").InnerText, Double) = 0 Or CType(xNode("slarequiredtoguest").InnerText, Double) = 1) Then
                        objEngRPRule.SLARequiredToGuest = CType(xNode("slarequiredtoguest").InnerText, Boolean)
                    Else
                        objEngRPRule.SLARequiredToGuest = False
                    End If

                    If Trim(xNode("tracksla").InnerText).Length <> 0 AndAlso (CType(xNode("tracksla").InnerText, Double) = 0 Or CType(xNode("tracksla").InnerText, Double) = 1) Then
                        objEngRPRule.TrackSLA = CType(xNode("tracksla").InnerText, Boolean)
                    Else
                        objEngRPRule.TrackSLA = False
                    End If

                    If Trim(xNode("availtoenterprise").InnerText).Length <> 0 AndAlso (CType(xNode("availtoenterprise").InnerText, Double) = 0 Or CType(xNode("availtoenterprise").InnerText, Double) = 1) Then
                        objEngRPRule.AvailToEnterprise = CType(xNode("availtoenterprise").InnerText, Boolean)
                    Else
                        objEngRPRule.AvailToEnterprise = False
                    End If

                    If Trim(xNode("slarequiredtoenterprise").InnerText).Length <> 0 AndAlso (CType(xNode("slarequiredtoenterprise").InnerText, Double) = 0 Or CType(xNode("slarequiredtoenterprise").InnerText, Double) = 1) Then
                        objEngRPRule.SLARequiredToEnterprise = CType(xNode("slarequiredtoenterprise").InnerText, Boolean)
                    Else
                        objEngRPRule.SLARequiredToEnterprise = False
                    End If

                    ' Deleted follows the same rule, so only a value equal to 1 marks the rule for
                    ' removal.
                    If Trim(xNode("deleted").InnerText).Length <> 0 AndAlso (CType(xNode("deleted").InnerText, Double) = 0 Or CType(xNode("deleted").InnerText, Double) = 1) Then
                        objEngRPRule.Deleted = CType(xNode("deleted").InnerText, Boolean)
                    Else
                        objEngRPRule.Deleted = False
                    End If
                    arrApiEngRPRule(i) = objEngRPRule
                Next i
            End If
        Catch ex As Exception
            ApiEx.CopyError(ex)
        Finally
            ' Errors are copied into mCPEx and logs are written whether or not parsing succeeded.
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
            objEngRPRule = Nothing
        End Try

        Return arrApiEngRPRule
    End Function


    ''' <summary>
    ''' Rewrites incoming rule elements into the flat format that xmlToArray reads; the incoming
    ''' elements carry an action, nested billingrole/id and fixedfee/id, and true/false flags. The
    ''' result is stored under a root element in _sXmlRPRules. An update element without an id is
    ''' matched to a stored rule of Me.Engagement by RequestType, and dropped when none is found.
    ''' Create elements lose any id, so they are added as new rules. Every output rule has deleted
    ''' set to "0", so this path never removes rules. Each element must have an action child.
    ''' </summary>
    Friend Sub TransXMLForSave(ByVal newElementList As IEnumerable)
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim sId As String = String.Empty
        Dim sRequestType As String = String.Empty
        Dim bInsUpdFlag As Boolean = False

        Try
            Dim elDRules As XElement = New XElement("root")
            For Each xel As XElement In newElementList
                Dim xelTemp As XElement
                bInsUpdFlag = False
                sId = String.Empty
                ' Action "2" or "update" (trimmed, in any case) counts as an update; any other
                ' action passes through this test unchanged.
                If xel.Element("action").Value.Trim = "2" OrElse xel.Element("action").Value.Trim.ToLower = "update" Then
                    'Find previous time created IDs and put it back into the original XML for modification if RequestType is the same.
                    If xel.Element("engrequestbillingruleid") Is Nothing OrElse xel.Element("engrequestbillingruleid").Value.Trim.Length = 0 Then
                        sRequestType = String.Empty
                        If Not xel.Element("requesttype") Is Nothing Then
                            sRequestType = Trim(xel.Element("requesttype").Value)
                        End If
                        ' Engagement.Id must be set before this method runs; when it is empty no
                        ' lookup happens and an update without an id is dropped.
                        If Me.Engagement.Id.Length > 0 Then
                            sId = getRequestProcessingRuleId(Me.Engagement.Id, sRequestType)
                        End If
                        ' Example: an update for RequestType "X" with no id becomes a change to
                        ' the stored "X" rule of this engagement. If the engagement has no "X"
                        ' rule, the element is left out of the output.
                        If sId.Length > 0 Then
                            bInsUpdFlag = True
                        End If
                    Else
                        bInsUpdFlag = True
                    End If
                Else
                    bInsUpdFlag = True
                End If

                If bInsUpdFlag Then
                    xelTemp = New XElement("engrequestbillingrule")
                    Dim dRulesItem As XElement = New XElement("deleted")
                    dRulesItem.Value = "0"
                    xelTemp.Add(dRulesItem)
                    dRulesItem = Nothing

                    dRulesItem = New XElement("engrequestbillingruleid")
                    ' sId is non-empty only when the update lookup above found an id.
                    If sId.Length > 0 Then
                        dRulesItem.Value = sId
                    Else
                        If Not xel.Element("engrequestbillingruleid") Is Nothing Then
                            ' Create actions discard any supplied id, so SaveByXml later gives the
                            ' rule a new Guid.
                            If xel.Element("action").Value.Trim = "1" OrElse xel.Element("action").Value.Trim.ToLower = "create" Then
                                dRulesItem.Value = String.Empty
                            Else
                                ' Other actions keep the supplied id, which SaveByXml then uses to
                                ' find the stored rule to change or remove.
                                dRulesItem.Value = xel.Element("engrequestbillingruleid").Value
                            End If
                        Else
                            dRulesItem.Value = String.Empty
                        End If
                    End If

                    xelTemp.Add(dRulesItem)
                    dRulesItem = Nothing


                    dRulesItem = New XElement("requesttype")
                    If Not xel.Element("requesttype") Is Nothing Then
                        dRulesItem.Value = xel.Element("requesttype").Value
                    Else
                        dRulesItem.Value = String.Empty
                    End If
                    xelTemp.Add(dRulesItem)
                    dRulesItem = Nothing


                    dRulesItem = New XElement("requestbillingtype")
                    If Not xel.Element("requestbillingtype") Is Nothing Then
                        dRulesItem.Value = xel.Element("requestbillingtype").Value
                    Else
                        dRulesItem.Value = String.Empty
                    End If
                    xelTemp.Add(dRulesItem)
                    dRulesItem = Nothing


                    dRulesItem = New XElement("billingroleid")
                    ' The flat format takes only the nested id. A billingrole or fixedfee element
                    ' without an id child gives an empty id, which is later saved as NullId_Value.
                    If Not xel.Element("billingrole") Is Nothing AndAlso Not xel.Element("billingrole").Element("id") Is Nothing Then
                        dRulesItem.Value = xel.Element("billingrole").Element("id").Value
                    Else
                        dRulesItem.Value = String.Empty
                    End If
                    xelTemp.Add(dRulesItem)
                    dRulesItem = Nothing

                    dRulesItem = New XElement("fixedfeeid")
                    If Not xel.Element("fixedfee") Is Nothing AndAlso Not xel.Element("fixedfee").Element("id") Is Nothing Then
                        dRulesItem.Value = xel.Element("fixedfee").Element("id").Value
                    Else
                        dRulesItem.Value = String.Empty
                    End If

                    xelTemp.Add(dRulesItem)
                    dRulesItem = Nothing

                    dRulesItem = New XElement("availtoguest")
                    If Not xel.Element("availtoguest") Is Nothing Then
                        ' Only the text "true", ignoring case and surrounding spaces, gives "1";
                        ' "1", "yes" or a missing element gives "0".
                        If xel.Element("availtoguest").Value.ToString().Trim.ToLower() = "true" Then
                            dRulesItem.Value = "1"
                        Else
                            dRulesItem.Value = "0"
                        End If
                    Else
                        dRulesItem.Value = "0"
                    End If
                    xelTemp.Add(dRulesItem)
                    dRulesItem = Nothing

                    dRulesItem = New XElement("slarequiredtoguest")
                    If Not xel.Element("slarequiredtoguest") Is Nothing Then
                        If xel.Element("slarequiredtoguest").Value.ToString().Trim.ToLower() = "true" Then
                            dRulesItem.Value = "1"
                        Else
                            dRulesItem.Value = "0"
                        End If
                    Else
                        dRulesItem.Value = "0"
                    End If
                    xelTemp.Add(dRulesItem)
                    dRulesItem = Nothing

                    dRulesItem = New XElement("tracksla")
                    If Not xel.Element("tracksla") Is Nothing Then
                        If xel.Element("tracksla").Value.ToString().Trim.ToLower() = "true" Then
                            dRulesItem.Value = "1"
                        Else
                            dRulesItem.Value = "0"
                        End If
                    Else
                        dRulesItem.Value = "0"
                    End If
                    xelTemp.Add(dRulesItem)
                    dRulesItem = Nothing

                    dRulesItem = New XElement("availtoenterprise")
                    If Not xel.Element("availtoenterprise") Is Nothing Then
                        If xel.Element("availtoenterprise").Value.ToString().Trim.ToLower() = "true" Then
                            dRulesItem.Value = "1"
                        Else
                            dRulesItem.Value = "0"
                        End If
                    Else
                        dRulesItem.Value = "0"
                    End If
                    xelTemp.Add(dRulesItem)
                    dRulesItem = Nothing

                    dRulesItem = New XElement("slarequiredtoenterprise")
                    If Not xel.Element("slarequiredtoenterprise") Is Nothing Then
                        If xel.Element("slarequiredtoenterprise").Value.ToString().Trim.ToLower() = "true" Then
                            dRulesItem.Value = "1"
                        Else
                            dRulesItem.Value = "0"
                        End If
                    Else
                        dRulesItem.Value = "0"
                    End If
                    xelTemp.Add(dRulesItem)
                    dRulesItem = Nothing

                    elDRules.Add(xelTemp)
                End If
            Next
            ' The whole batch is kept as one XML string, wrapped in root, for a later save.
            _sXmlRPRules = elDRules.ToString()
        Catch ex As Exception
            ApiEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Loads one rule from an XML fragment. A surrounding root element is stripped, the action
    ''' child sets _Action through ConvertAction, any engrequestbillingruleid child is checked, and
    ''' xmlNodeToEntity fills the properties. Returns 0 on success and -9 for an id that is not a
    ''' valid id. Returns -10 when a Modify or Delete names a rule that Exists cannot find. Returns
    ''' -9, the starting value, when an exception occurs.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Int32
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim xmlEngRPRules As XElement
        Dim strEngRequestBillingRuleId As String = String.Empty
        Dim intRet As Integer = -9

        Try
            ' The root tags are removed only when "/root" occurs after the first character, as in
            ' "<root><engrequestbillingrule/></root>".
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            xmlEngRPRules = XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' bNotInitialize defaults to True and keeps the current values; False resets the
            ' object to a blank rule first.
            If Not bNotInitialize Then
                initial() ' to insure the parameter is empty string
            End If

            If Not xmlEngRPRules.Element("action") Is Nothing Then
                Dim oSwitchSetting As String = String.Empty
                Dim bInputIsNumeric As Boolean = True
                oSwitchSetting = xmlEngRPRules.Element("action").Value
                ' Numeric text goes to the code table and other text to the action names, so "2"
                ' and "Modify" both give Modify.
                If Not IsNumeric(oSwitchSetting) Then bInputIsNumeric = False
                Me._Action = ConvertAction(oSwitchSetting, bInputIsNumeric)
            End If

            If Not xmlEngRPRules.Element("engrequestbillingruleid") Is Nothing Then
                strEngRequestBillingRuleId = xmlEngRPRules.Element("engrequestbillingruleid").Value
                ' For Modify or Delete a blank id falls back to the id already on the object, so
                ' an object loaded with GetById can be changed without repeating the id.
                If Trim(strEngRequestBillingRuleId).Length = 0 Then
                    If Me._Action = CPObjectAction.Modify OrElse Me._Action = CPObjectAction.Delete Then
                        If Not Me.EngRequestBillingRuleId Is Nothing Then
                            strEngRequestBillingRuleId = Me.EngRequestBillingRuleId
                        End If
                    End If
                End If

                If strEngRequestBillingRuleId.Length > 0 Then
                    If COMUtility.IsValidId(strEngRequestBillingRuleId) Then
                        If Me._Action = CPObjectAction.Modify OrElse Me._Action = CPObjectAction.Delete Then
                            ' Only Modify and Delete require the rule to exist; an Add may name
                            ' any valid id.
                            If Not Me.Exists(strEngRequestBillingRuleId) Then
                                ApiEx.SetError(-10, "Invalid RequestBillingRuleId.")
                                intRet = -10
                                ' Exit Try jumps to Finally with intRet already holding the error
                                ' code.
                                Exit Try
                            End If
                        End If
                        Me.EngRequestBillingRuleId = strEngRequestBillingRuleId
                    Else
                        ApiEx.SetError(-9, "Invalid RequestBillingRuleId.")
                        intRet = -9
                        Exit Try
                    End If
                End If
            End If

            Dim xmlDoc As New Xml.XmlDocument
            ' xmlNodeToEntity takes an XmlNode, so the XElement is read into one through its
            ' reader.
            Dim xmlNodeed As Xml.XmlNode = xmlDoc.ReadNode(xmlEngRPRules.CreateReader)

            Me.xmlNodeToEntity(xmlNodeed, False)
            ' Keeps the id found above when xmlNodeToEntity left the property empty.
            If Me._Action = CPObjectAction.Modify OrElse Me._Action = CPObjectAction.Delete Then
                If Len(Me.EngRequestBillingRuleId) = 0 Then
                    Me.EngRequestBillingRuleId = strEngRequestBillingRuleId
                End If
            End If

            intRet = 0
        Catch ex As Exception
            ApiEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(ApiEx)
            mCPEx.WriteLogs()
            ApiEx.Dispose()
            xmlEngRPRules = Nothing
        End Try
        Return intRet
    End Function

    ''' <summary>
    ''' Maps an action value to CPObjectAction. Numeric text "1", "2", "3" and "9" gives Add,
    ''' Modify, Delete and Purge. Other text is compared in lower case with those four enum names,
    ''' so "DELETE" gives Delete. Anything else records error -845.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPObjectAction
        Dim stackFrame As New System.Diagnostics.StackFrame
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(stackFrame)
        stackFrame = Nothing

        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    ConvertAction = CPObjectAction.Add
                Case "2"
                    ConvertAction = CPObjectAction.Modify
                Case "3"
                    ConvertAction = CPObjectAction.Delete
                Case "9"
                    ConvertAction = CPObjectAction.Purge
                Case Else
                    ApiEx.SetError(-845, "[Engagement Request Processing Rules].", True)
            End Select
        Else
            Select Case oSwitchSetting.ToString().ToLower()
                Case CPObjectAction.Add.ToString().ToLower()
                    ConvertAction = CPObjectAction.Add
                Case CPObjectAction.Modify.ToString().ToLower()
                    ConvertAction = CPObjectAction.Modify
                Case CPObjectAction.Delete.ToString().ToLower()
                    ConvertAction = CPObjectAction.Delete
                Case CPObjectAction.Purge.ToString().ToLower()
                    ConvertAction = CPObjectAction.Purge
                Case Else
                    ApiEx.SetError(-845, "[Engagement Request Processing Rules].", True)
            End Select
        End If
    End Function


    ''' <summary>
    ''' Finds, through CheckCommand, the id of the rule an engagement holds for a given RequestType.
    ''' An empty engagement id records -7 and returns an empty string. The command results "-11" and
    ''' "-10" are turned into errors with an empty return, so callers only need to test the length.
    ''' A Nothing RequestType is searched as an empty string, and an engagement id that is not a
    ''' Guid throws and returns an empty string.
    ''' </summary>
    Friend Function getRequestProcessingRuleId(ByVal sEngagementId As String, ByVal sRequestType As String) As String
        Dim stackFrame As New System.Diagnostics.StackFrame
        Dim ApiEx As ApiException = mCPEx.Clone()
        Dim sRet As String = String.Empty

        Try
            ApiEx.SetSource(stackFrame)
            stackFrame = Nothing

            ApiEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId: ")
            ApiEx.SetLogs(CPLogLevelType.Debug, sRequestType, "sRequestType: ")
            If Len(sEngagementId) = 0 Then
                ApiEx.SetError(-7, "")
                Return sRet
            End If
            ' The connection is checked only after the cheap engagement id test has passed.
            Me.validateConnection()

            If sRequestType Is Nothing Then
                sRequestType = String.Empty
            End If

            sRet = CheckCommand.GetRequestProcessingRuleId(New Guid(sEngagementId), sRequestType).ReturnString
            If sRet = "-11" Then
                sRet = ""
                ApiEx.SetError(-11, "")
            ElseIf sRet = "-10" Then
                sRet = ""
                ApiEx.SetError(-10, "The engagement request processing rule cannot be found.")
            End If

        Catch ex As Exception
            sRet = ""
            ApiEx.CopyError(ex)
        Finally
            mCPEx.CopyError(ApiEx)
            mCPEx.WriteLogs()
            ApiEx = Nothing
        End Try
        Return sRet

    End Function

    ''' <summary>
    ''' Writes this object's values onto a RequestBillingRuleEntity of the loaded engagement. For
    ''' Add, a new child is created in RequestBillingRule with the given id. For Modify, the
    ''' existing child is found by EngRequestBillingRuleId. The entity's own metadata check is set
    ''' to BypassAll. Empty BillingRole or FixedFee ids become NullId_Value, an empty RequestType
    ''' becomes a null field, and Short.MinValue leaves the billing type untouched. Nothing is saved
    ''' here; the caller saves the engagement.
    ''' </summary>
    Private Sub PopulateRequestProcessingRule(ByRef mEngagement As EngagementEntity, Optional ByVal sEngRequestBillingRuleId As String = "")
        Dim ar As RequestBillingRuleEntity = Nothing
        Dim stackFrame As New System.Diagnostics.StackFrame
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(stackFrame)
        stackFrame = Nothing

        If mAction = CPObjectAction.Add Then
            ar = mEngagement.RequestBillingRule.NewItem
            ' sEngRequestBillingRuleId must be a Guid string here; Add passes either a checked
            ' caller id or a new Guid.
            ar.EngRequestBillingRuleId = New Guid(sEngRequestBillingRuleId)
        ElseIf mAction = CPObjectAction.Modify Then
            ar = mEngagement.RequestBillingRule.FindItem(New Guid(COMUtility.ValidatedId(Me.EngRequestBillingRuleId)))
            ' A child id that the engagement does not hold records -10.
            If ar Is Nothing Then
                ApiEx.SetError(-10, "The Engagement Request Processing Rule cannot be found for the engagement: [" & mEngagement.EngagementId.ToString() & "]", True)
            End If
        End If

        With ar
            .ExternalClient = _ExternalClient
            .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll) 'BypassNoMetadataCheck

            If String.IsNullOrEmpty(Me.BillingRole.Id) Then
                .BillingRoleId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(NullId_Value))
            Else
                .BillingRoleId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(Me.BillingRole.Id))
            End If

            If String.IsNullOrEmpty(Me.FixedFee.Id) Then
                .FixedFeeId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(NullId_Value))
            Else
                .FixedFeeId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(Me.FixedFee.Id))
            End If

            .AvailToEnterprise = Me.AvailToEnterprise

            .AvailToGuest = Me.AvailtoGuest

            ' Compared with the empty string ignoring case, so only an empty code is saved as a
            ' null field.
            If String.Compare(Me.RequestType, String.Empty, True) = 0 Then
                .RequestType = New IdentityField(Of String)(CType(Nothing, String))
            Else
                .RequestType = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(CType(Me.RequestType, Char()))
            End If

            If Me.RequestBillingType <> Short.MinValue Then
                .RequestBillingType = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Short)(Me.RequestBillingType)
            End If

            .SLARequiredToEnterprise = Me.SLARequiredToEnterprise
            .SLARequiredToGuest = Me.SLARequiredToGuest
            .TrackSLA = Me.TrackSLA
        End With

    End Sub

#End Region

    Public Sub New()
        MyBase.New()
        ' mCPEx must exist before initial runs, because initial calls mCPEx.SetSource.
        mCPEx = New ApiException
        initial()
    End Sub

#Region "IEngRequestProcessingRuleBase Methods"

    ''' <summary>
    ''' Adds one rule to its engagement. Outside an XML batch, the engagement id must be valid and
    ''' validateMe must pass. The engagement is then loaded and locked, given a new child filled by
    ''' PopulateRequestProcessingRule, and saved, and the lock is released. sId may supply the new
    ''' id, which must be valid and unused; otherwise a new Guid is used. Returns 0 on success or
    ''' the code set by the failing step (-239, -14, -10, -9), starting from -1. sId receives the
    ''' new id, or an empty string on failure.
    ''' </summary>
    Public Overrides Function Add(Optional ByRef sId As String = "") As Integer Implements IEngRequestProcessingRuleBase.Add
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        ApiEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
        mAction = CPObjectAction.Add
        Dim strApiId As String = ""
        Dim i As Integer = -1
        Dim sLockedBy As String = String.Empty
        Dim objEng As ApiEngagement = Nothing
        Dim mEngagement As EngagementEntity = Nothing

        Try
            Me.InitializeGlobalContext()
            Me.validateConnection()

            ' A caller's CreatedBy is kept only when its person id is valid; otherwise the rule is
            ' signed with the connection's user id.
            If _CreatedBy IsNot Nothing AndAlso COMUtility.IsValidId(_CreatedBy.ActionPerson.Id) Then
                'Case1: Legacy version f
                'Case2: Legacy version t
            Else
                'Case3: No version f
                _CreatedBy = New Signature(Me.mCPCon.AlbezoUserId)
            End If


            ' XML batch rules skip these checks because validateXml has already run them for the
            ' whole batch.
            If _SaveByXml = False Then
                If COMUtility.IsValidId(Me.Engagement.Id) = False Then
                    i = -239
                    ApiEx.SetError(i, "", True)
                End If

                If validateMe() = False Then
                    i = -14
                    ApiEx.SetError(i, "Validation failed.", True)
                End If
            End If

            Try
                mEngagement = EngagementEntity.GetEngagement(New Guid(Me.Engagement.Id), True)
                ' Empty Rraf, Lm and TotRev are set to 100, 0 and 0 on the loaded engagement
                ' before it is changed and saved.
                If Not mEngagement.Rraf.HasValue Then
                    mEngagement.Rraf = 100D
                End If
                If Not mEngagement.Lm.HasValue Then
                    mEngagement.Lm = 0D
                End If
                If Not mEngagement.TotRev.HasValue Then
                    mEngagement.TotRev = 0D
                End If
            Catch csex As Csla.DataPortalException When TypeOf csex.BusinessException Is CommonServices.BO.RecordNotFoundException
                i = -10
                ApiEx.SetError(i, "The Engagement does not exist.")
            End Try

            'Lock the engagement
            objEng = New ApiEngagement
            objEng.CPConnection = mCPCon
            ' LockEngagement returns the name of whoever holds the lock. An empty name, or the
            ' current user's name, lets the add go on; any other name gives -832.
            sLockedBy = objEng.LockEngagement(Engagement.Id, True)
            If Trim(sLockedBy).Length > 0 AndAlso sLockedBy <> mCPCon.LoginUser.Name Then
                ApiEx.SetError(-832, "[" & sLockedBy & "]", True)
            End If

            'Load the engagement data
            If Not mEngagement Is Nothing Then

                ' A caller-chosen id must be a valid id and not already used by a stored,
                ' undeleted rule.
                If Len(sId) > 0 Then     'nodeId provided
                    'Pre-determined Id
                    If COMUtility.IsValidId(sId) = False Then
                        ApiEx.SetError(-7, "[sId]", True)
                    End If
                    strApiId = sId

                    If Me.Exists(sId) Then
                        ApiEx.SetError(-7, "The Engagement Request Billing Rule Id already exists.", True)
                    End If
                Else
                    'Create an id for using with the cslaobject
                    strApiId = Guid.NewGuid.ToString
                End If
                PopulateRequestProcessingRule(mEngagement, strApiId)

                ' When the engagement has broken rules, their names and descriptions are joined
                ' into the -9 message and nothing is saved.
                If mEngagement.IsSavable Then
                    Try
                        mEngagement.Save()
                        ' The id is stored on the object only after the save succeeded.
                        Me.EngRequestBillingRuleId = strApiId
                        i = 0
                        mCPEx.SetLogs(CPLogLevelType.Success, "Successfully saved new engagement request processing rule.")
                    Catch ex As Exception
                        strApiId = ""
                        ApiEx.CopyError(ex, True)
                    End Try

                Else
                    i = -9
                    Me.EngRequestBillingRuleId = ""
                    strApiId = ""
                    Dim sb As New System.Text.StringBuilder()
                    sb.AppendFormat("Add Engagement Request Billing Rule failed:")
                    sb.AppendLine()
                    For Each brokenRule As Csla.Rules.BrokenRule In mEngagement.GetAllBrokenRules
                        sb.AppendFormat("RuleName: {0} Description: {1}", brokenRule.RuleName, brokenRule.Description)
                        sb.AppendLine()
                    Next
                    ApiEx.SetError(i, sb.ToString())
                End If

            End If

            'Release the engagement lock
            sLockedBy = objEng.LockEngagement(Me.Engagement.Id, False)
        Catch ex As Exception
            ' The Catch releases the lock only when bRecordLocked shows that it was taken.
            If objEng IsNot Nothing AndAlso objEng.bRecordLocked Then
                sLockedBy = objEng.LockEngagement(Me.Engagement.Id, False)
            End If
            sId = ""
            strApiId = ""
            ApiEx.CopyError(ex, True)
        Finally
            ' Return Id value
            sId = strApiId
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
            objEng = Nothing
        End Try

        Return i
    End Function

    ''' <summary>
    ''' Removes one rule. Outside an XML batch, sId (or the current id) must be valid, and a
    ''' separate instance loads the stored rule to learn its engagement. Inside a batch,
    ''' Engagement.Id must already be set. The engagement is then locked and loaded, the child is
    ''' found and removed, and the whole engagement is saved. Returns 0 on success, or the GetById
    ''' code, -10 or -9 on failure.
    ''' </summary>
    Public Overrides Function Delete(Optional ByVal sId As String = "") As Integer Implements IEngRequestProcessingRuleBase.Delete
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim strEngagementId As String = ""
        Dim errNum As Integer
        Dim sLockedBy As String = String.Empty
        Dim objEng As ApiEngagement = Nothing
        Dim mEngagement As EngagementEntity = Nothing
        Dim ar As RequestBillingRuleEntity
        mAction = CPObjectAction.Delete

        ApiEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
        Try
            Me.InitializeGlobalContext()
            Me.validateConnection()


            If _SaveByXml = False Then
                'Get the EngagementId from the Request Billing Rule
                If Trim(sId).Length > 0 Then
                    ' A non-blank sId replaces the object's id, so the lookups below use it.
                    Me.EngRequestBillingRuleId = sId
                End If
                If COMUtility.IsValidId(Me.EngRequestBillingRuleId) = False Then
                    ApiEx.SetError(-7, "EngRequestBillingRuleId", True)
                End If
                Dim CtlObject As New ApiEngRequestProcessingRule
                CtlObject.CPConnection = mCPCon
                errNum = CtlObject.GetById(Me.EngRequestBillingRuleId)
                If errNum <> 0 Then
                    ApiEx.SetError(errNum, "GetById operation failed.", True)
                End If
                strEngagementId = CtlObject.Engagement.Id
                Me.Engagement.Id = strEngagementId
            Else
                strEngagementId = Me.Engagement.Id
            End If

            'Lock the engagement
            objEng = New ApiEngagement
            objEng.CPConnection = mCPCon
            sLockedBy = objEng.LockEngagement(strEngagementId, True)
            If Trim(sLockedBy).Length > 0 AndAlso sLockedBy <> mCPCon.LoginUser.Name Then
                ApiEx.SetError(-832, "[" & sLockedBy & "]", True)
            End If

            Try
                mEngagement = EngagementEntity.GetEngagement(New Guid(strEngagementId), True)
            Catch csex As Csla.DataPortalException When TypeOf csex.BusinessException Is CommonServices.BO.RecordNotFoundException
                errNum = -10
                ApiEx.SetError(errNum, "The Engagement does not exist.")
            End Try

            If Not mEngagement Is Nothing Then
                ' The child is looked up and removed only when the engagement has an SLA object;
                ' otherwise the engagement is saved with its rules unchanged.
                If Not mEngagement.SLA Is Nothing Then
                    ar = mEngagement.RequestBillingRule.FindItem(New Guid(COMUtility.ValidatedId(Me.EngRequestBillingRuleId)))
                    If ar Is Nothing Then
                        ApiEx.SetError(-10, "The Engagement Request Processing Rule cannot be found for the engagement: [" & mEngagement.EngagementId.ToString() & "]", True)
                    Else
                        mEngagement.RequestBillingRule.Remove(ar)
                    End If
                End If

                If mEngagement.IsSavable Then
                    Try
                        mEngagement.Save()
                        errNum = 0
                        mCPEx.SetLogs(CPLogLevelType.Success, "Successfully Deleted existing engagement request processing rule.")
                    Catch ex As Exception
                        ApiEx.CopyError(ex, True)
                    End Try
                Else
                    errNum = -9
                    Dim sb As New System.Text.StringBuilder()
                    For Each brokenRule As Csla.Rules.BrokenRule In mEngagement.GetAllBrokenRules
                        sb.AppendFormat("RuleName: {0} Description: {1}", brokenRule.RuleName, brokenRule.Description)
                        sb.AppendLine()
                    Next
                    ApiEx.SetError(errNum, sb.ToString())
                End If
            End If

            'Release the engagement lock
            sLockedBy = objEng.LockEngagement(strEngagementId, False)

        Catch ex As Exception
            If objEng IsNot Nothing AndAlso objEng.bRecordLocked Then
                sLockedBy = objEng.LockEngagement(strEngagementId, False)
            End If
            ApiEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
            objEng = Nothing
        End Try
        Return errNum
    End Function

    ''' <summary>
    ''' Tells whether a rule id is stored and not marked deleted, by running a parameterised SELECT
    ''' 1 through ApiLookup.exists. A blank sId falls back to the object's id, an invalid id records
    ''' -7, and any exception returns False. Because of the Deleted = 0 filter, soft-deleted rules
    ''' count as missing, and that is the result SetPropertiesByXML and Add test.
    ''' </summary>
    Public Overrides Function Exists(Optional ByVal sId As String = "") As Boolean Implements IEngRequestProcessingRuleBase.Exists
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            ApiEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            If Trim(sId).Length = 0 Then
                sId = Me.EngRequestBillingRuleId
            End If
            If COMUtility.IsValidId(sId) = False Then
                ApiEx.SetError(-7, "[sId]", True)
            End If

            Me.validateConnection()
            ' The ? placeholder is bound to the single parameter added below; NOLOCK reads without
            ' waiting on locks held by other sessions.
            Dim sSql As String = "SELECT 1 FROM EngRequestBillingRule WITH (NOLOCK) WHERE Deleted = 0 And EngRequestBillingRuleId = ? "
            Dim params As New ArrayList
            params.Add(New CPDBParameter("@EngRequestBillingRuleId", DbType.Guid, COMUtility.String2Guid(sId)))
            Dim lookup As New ApiLookup
            lookup.CPConnection = mCPCon
            Exists = lookup.exists(sSql, params)
            ApiEx.SetLogs(CPLogLevelType.Info, Exists)
        Catch ex As Exception
            Exists = False
            ApiEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads one rule into this object through EngagementRequestProcessingRuleNameValueList and
    ''' copies the first item's values into the properties. A blank sId falls back to the current
    ''' id. Returns -7 for an invalid id before touching the database, -10 when no item is found,
    ''' and 0 on success; an exception leaves -1. Loading also sets BypassMetadataCheck to
    ''' InvokeRuleFunction, so a later validateMe on this object runs the metadata checks.
    ''' </summary>
    Public Overrides Function GetById(Optional ByVal sId As String = "") As Integer Implements IEngRequestProcessingRuleBase.GetById
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim i As Integer
        Dim col As EngagementRequestProcessingRuleNameValueList
        Try
            i = -1
            mCPEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            If Trim(sId).Length = 0 Then
                sId = Me.EngRequestBillingRuleId
            End If
            If Not COMUtility.IsValidId(sId) Then
                i = -7
                ApiEx.SetError(-7, "[sId]")
                Exit Try
            End If
            Me.InitializeGlobalContext()
            Me.validateConnection()

            col = EngagementRequestProcessingRuleNameValueList.GetRequestProcessingRule(New Guid(sId))

            If Not col Is Nothing And col.Count > 0 Then
                Me.EngRequestBillingRuleId = col.Item(0).Value.EngRequestProcessingRuleId.ToString()
                Me.Customer = New Identity(col.Item(0).Value.CustomerId.ToString(), col.Item(0).Value.CustomerName, col.Item(0).Value.CustomerAltName)
                Me.Engagement = New Identity(col.Item(0).Value.EngagementId.ToString(), col.Item(0).Value.EngagementName, col.Item(0).Value.EngagementAltName)
                Me.RequestBillingType = CType(COMUtility.DBNull2Nothing(col.Item(0).Value.RequestBillingType), System.Int16)
                Me.RequestTypeDescription = col.Item(0).Value.RequestBillingTypeDescription
                Me.RequestType = col.Item(0).Value.RequestType
                ' A null BillingRoleId leaves BillingRole.Id as it was, while the name is set
                ' either way.
                If COMUtility.DBNull2Nothing(col.Item(0).Value.BillingRoleId) IsNot Nothing Then
                    Me.BillingRole.Id = col.Item(0).Value.BillingRoleId.ToString()
                End If
                Me.BillingRole.Name = col.Item(0).Value.BillingRoleName
                If COMUtility.DBNull2Nothing(col.Item(0).Value.FixedFeeId) IsNot Nothing Then
                    Me.FixedFee.Id = col.Item(0).Value.FixedFeeId.ToString()
                End If
                Me.FixedFee.Name = col.Item(0).Value.FixedFeeName
                Me.AvailToEnterprise = col.Item(0).Value.AvailToEnterprise
                Me.AvailtoGuest = col.Item(0).Value.AvailtoGuest
                Me.SLARequiredToEnterprise = col.Item(0).Value.SLARequiredToEnterprise
                Me.SLARequiredToGuest = col.Item(0).Value.SLARequiredToGuest
                Me.TrackSLA = col.Item(0).Value.TrackSLA

                If COMUtility.DBNull2Nothing(col.Item(0).Value.CreatedBy) IsNot Nothing Then
                    ' The signature gets the validated user id, the names, and only the date part
                    ' of CreatedOn.
                    Me.CreatedBy = New Signature(COMUtility.ValidatedId(col.Item(0).Value.CreatedBy.ToString(), True), col.Item(0).Value.CreatedByName, col.Item(0).Value.CreatedByAltName, COMUtility.DBNull2Nothing(col.Item(0).Value.CreatedOn.Date))
                End If

                If COMUtility.DBNull2Nothing(col.Item(0).Value.UpdatedBy) IsNot Nothing Then
                    Me.UpdatedBy = New Signature(COMUtility.ValidatedId(col.Item(0).Value.UpdatedBy.ToString(), True), col.Item(0).Value.UpdatedByName, col.Item(0).Value.UpdatedByAltName, COMUtility.DBNull2Nothing(col.Item(0).Value.UpdatedOn.Date))
                End If

                Me.BypassMetadataCheck = CPMetadataCheck.InvokeRuleFunction   'BypassNoMetadataCheck

                i = 0
            Else
                i = -10
                ApiEx.SetError(-10, "No data found.")
            End If
        Catch ex As Exception
            ApiEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
        End Try
        Return i
    End Function

    ''' <summary>
    ''' Lists rules across engagements as a DataSet, passing iRetRows to the name-value list. Each
    ''' item is projected to an anonymous object, and the Csla ObjectAdapter fills one table whose
    ''' columns are the projected names. No items records -10 and returns Nothing, and an exception
    ''' also returns Nothing.
    ''' </summary>
    Public Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As System.Data.DataSet Implements IEngRequestProcessingRuleBase.GetList
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim oDtSet As DataSet = Nothing
        Dim col As EngagementRequestProcessingRuleNameValueList
        Dim querylist As Object = Nothing
        Dim adapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter
        Dim ds As New DataSet

        ApiEx.SetLogs(CPLogLevelType.Debug, iRetRows, "iRetRows:")
        Try
            Me.InitializeGlobalContext()
            Me.validateConnection()

            col = EngagementRequestProcessingRuleNameValueList.GetList(iRetRows)

            If (Not (col Is Nothing)) And (col.Count > 0) Then
                querylist = col.Select(Function(item) New With {.EngagementId = item.Value.EngagementId, .EngagementName = item.Value.EngagementName, .CustomerId = item.Value.CustomerId, .EngRequestBillingRuleId = item.Value.EngRequestProcessingRuleId, .RequestType = item.Value.RequestType, .RequestTypeDescription = item.Value.RequestTypeDescription, .RequestBillingType = item.Value.RequestBillingType, .RequestBillingTypeDescription = item.Value.RequestBillingTypeDescription}).ToList()
                adapter.Fill(ds, querylist)
                oDtSet = ds
            Else
                ApiEx.SetError(-10, "[GetList]")
            End If
        Catch ex As Exception
            oDtSet = Nothing
            ApiEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
        End Try


        Return oDtSet
    End Function


    ''' <summary>
    ''' Saves changes to an existing rule. Outside an XML batch, the id must be valid, a separate
    ''' instance loads the stored rule so that Engagement.Id is taken from it, and validateMe runs
    ''' with mAction Modify. The engagement is then locked and loaded, its child is overwritten
    ''' through PopulateRequestProcessingRule, the engagement is saved, and the lock is released.
    ''' Returns 0, -821, the GetById code, -14, -10 or -9.
    ''' </summary>
    Public Overrides Function Update() As Integer Implements IEngRequestProcessingRuleBase.Update
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim ApiObject As ApiEngRequestProcessingRule
        Dim i As Integer = -1
        mAction = CPObjectAction.Modify
        Dim sLockedBy As String = String.Empty
        Dim objEng As ApiEngagement = Nothing
        Dim mEngagement As EngagementEntity = Nothing

        Try
            Me.InitializeGlobalContext()
            Me.validateConnection()

            ' Same signing rule as Add: a valid caller UpdatedBy is kept, otherwise the
            ' connection's user id is used.
            If _UpdatedBy IsNot Nothing AndAlso COMUtility.IsValidId(_UpdatedBy.ActionPerson.Id) Then
                'Case1: Legacy version f
                'Case2: Legacy version t
            Else
                'Case3: No version f
                _UpdatedBy = New Signature(Me.mCPCon.AlbezoUserId)
            End If

            If _SaveByXml = False Then
                'Get the Object being modified
                If COMUtility.IsValidId(Me.EngRequestBillingRuleId) = False Then
                    i = -821
                    ApiEx.SetError(i, "[EngRequestBillingRuleId]", True)
                End If
                'Get the current object data
                ApiObject = New ApiEngRequestProcessingRule
                ApiObject.CPConnection = mCPCon
                i = ApiObject.GetById(Me.EngRequestBillingRuleId)
                If i <> 0 Then
                    ApiEx.SetError(i, "", True)
                End If
                ' Because the engagement comes from the stored rule, Update cannot move a rule to
                ' another engagement.
                Me.Engagement.Id = ApiObject.Engagement.Id
                If validateMe() = False Then
                    i = -14
                    ApiEx.SetError(i, "Validation failed.", True)
                End If
            End If

            'Lock the engagement
            objEng = New ApiEngagement
            objEng.CPConnection = mCPCon
            sLockedBy = objEng.LockEngagement(Engagement.Id, True)
            If Trim(sLockedBy).Length > 0 AndAlso sLockedBy <> mCPCon.LoginUser.Name Then
                ApiEx.SetError(-832, "[" & sLockedBy & "]", True)
            End If

            Try
                mEngagement = EngagementEntity.GetEngagement(New Guid(Me.Engagement.Id), True)
                If Not mEngagement.Rraf.HasValue Then
                    mEngagement.Rraf = 100D
                End If
                If Not mEngagement.Lm.HasValue Then
                    mEngagement.Lm = 0D
                End If
                If Not mEngagement.TotRev.HasValue Then
                    mEngagement.TotRev = 0D
                End If
            Catch csex As Csla.DataPortalException When TypeOf csex.BusinessException Is CommonServices.BO.RecordNotFoundException
                i = -10
                ApiEx.SetError(i, "The Engagement does not exist.")
            End Try

            'Load the engagement data
            If Not mEngagement Is Nothing Then

                ' No id is passed here, so for Modify the child is found by
                ' EngRequestBillingRuleId.
                PopulateRequestProcessingRule(mEngagement)

                If mEngagement.IsSavable Then
                    Try
                        mEngagement.Save()
                        i = 0
                        mCPEx.SetLogs(CPLogLevelType.Success, "Successfully saved existing engagement request processing rule.")
                    Catch ex As Exception
                        ApiEx.CopyError(ex, True)
                    End Try
                Else
                    i = -9
                    Dim sb As New System.Text.StringBuilder()
                    sb.AppendFormat("Update Engagement Request Processing Rule failed:")
                    sb.AppendLine()
                    For Each brokenRule As Csla.Rules.BrokenRule In mEngagement.GetAllBrokenRules
                        sb.AppendFormat("RuleName: {0} Description: {1}", brokenRule.RuleName, brokenRule.Description)
                        sb.AppendLine()
                    Next
                    ApiEx.SetError(i, sb.ToString())
                End If
            End If

            'Release the engagement lock
            sLockedBy = objEng.LockEngagement(Me.Engagement.Id, False)
        Catch ex As Exception
            If objEng IsNot Nothing AndAlso objEng.bRecordLocked Then
                sLockedBy = objEng.LockEngagement(Engagement.Id, False)
            End If
            ApiEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
            objEng = Nothing
        End Try

        Return i
    End Function

#End Region


    ''' <summary>
    ''' Holds the flat batch XML built by TransXMLForSave.
    ''' </summary>
    Friend _sXmlRPRules As String = String.Empty
    ''' <summary>
    ''' Action read from XML by SetPropertiesByXML, kept apart from mAction, which the save methods
    ''' set themselves.
    ''' </summary>
    Friend _Action As CPObjectAction
    ''' <summary>
    ''' One empty engrequestbillingrule element under root, listing the child names of the flat
    ''' format. toXML clones it once per row, GetXMLStructure hands it out as a sample, and its
    ''' names match the ones xmlToArray reads.
    ''' </summary>
    Private _RequestBillingRuleXMLTemplate As String = "<root><engrequestbillingrule><deleted/><engrequestbillingruleid/><requesttype/>" + _
                                                        "<requestbillingtype/><billingroleid/><fixedfeeid/><availtoguest/><slarequiredtoguest/>" + _
                                                        "<tracksla/><availtoenterprise/><slarequiredtoenterprise/></engrequestbillingrule></root>"


    ''' <summary>
    ''' Returns all rules of one engagement as a DataSet with one row per rule; validateMe,
    ''' validateXml and checkXmlDuplicateProcessingRules read its RequestType and
    ''' EngRequestBillingRuleId columns. An invalid engagement id records -7. An engagement with no
    ''' rules records -10 and returns Nothing, which validateXml treats as having no stored rules.
    ''' </summary>
    Public Function GetByEngagementId(ByVal sEngagementId As String) As DataSet
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim oDtSet As DataSet = Nothing
        Dim col As EngagementRequestProcessingRuleNameValueList
        Dim querylist As Object = Nothing
        Dim adapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter
        Dim ds As New DataSet

        Try
            mCPEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
            If Not COMUtility.IsValidId(sEngagementId) Then
                ApiEx.SetError(-7, "[sEngagementId]", True)
            End If

            Me.InitializeGlobalContext()
            Me.validateConnection()

            col = EngagementRequestProcessingRuleNameValueList.GetBRulesByEngagementId(New Guid(sEngagementId))

            If Not col Is Nothing And col.Count > 0 Then
                ' The column is named EngRequestBillingRuleId here, the name the validation code
                ' reads, while GetXmlByEngagementId names the same value
                ' EngRequestProcessingRuleId for toXML.
                querylist = col.Select(Function(item) New With {.EngRequestBillingRuleId = item.Value.EngRequestProcessingRuleId, .CustomerId = item.Value.CustomerId, .EngagementId = item.Value.EngagementId, .RequestBillingType = item.Value.RequestBillingType, .RequestBillingTypeDescription = item.Value.RequestBillingTypeDescription, .BillingRoleId = item.Value.BillingRoleId, .BillingRoleName = item.Value.BillingRoleName, .RequestType = item.Value.RequestType, .RequestTypeDescription = item.Value.RequestTypeDescription, .FixedFeeId = item.Value.FixedFeeId, .FixedFeeName = item.Value.FixedFeeName, .AvailToEnterprise = item.Value.AvailToEnterprise, .AvailtoGuest = item.Value.AvailtoGuest, .SLARequiredToEnterprise = item.Value.SLARequiredToEnterprise, .SLARequiredToGuest = item.Value.SLARequiredToGuest, .TrackSLA = item.Value.TrackSLA, .CreatedOn = item.Value.CreatedOn, .CreatedBy = item.Value.CreatedBy, .UpdatedOn = item.Value.UpdatedOn, .UpdatedBy = item.Value.UpdatedBy}).ToList()
                adapter.Fill(ds, querylist)
                oDtSet = ds
            Else
                ApiEx.SetError(-10, "[GetByEngagementId]")
            End If
        Catch ex As Exception
            oDtSet = Nothing
            ApiEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
        End Try

        Return oDtSet
    End Function

    ''' <summary>
    ''' Lists request types as a DataSet with Code, Description and AvailToGuest columns, filtered
    ''' by sRequestTypeCode when one is given. No items records -10 and returns Nothing.
    ''' </summary>
    Public Function GetRequestTypes(Optional sRequestTypeCode As String = "") As DataSet
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim oDtSet As DataSet = Nothing
        Dim col As RequestTypesNameValueList
        Dim querylist As Object = Nothing
        Dim adapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter
        Dim ds As New DataSet

        ApiEx.SetLogs(CPLogLevelType.Debug, sRequestTypeCode, "sRequestTypeCode:")
        Try
            Me.InitializeGlobalContext()
            Me.validateConnection()

            col = RequestTypesNameValueList.GetEngApiRequestTypes(sRequestTypeCode)

            If Not col Is Nothing And col.Count > 0 Then
                querylist = col.Select(Function(item) New With {.Code = item.Value.Code, .Description = item.Value.RequestType, .AvailToGuest = item.Value.AvailToGuest}).ToList()
                adapter.Fill(ds, querylist)
                oDtSet = ds
            Else
                ApiEx.SetError(-10, "[GetRequestTypes]")
            End If
        Catch ex As Exception
            oDtSet = Nothing
            ApiEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
        End Try

        Return oDtSet
    End Function

    ''' <summary>
    ''' Returns the engagement's rules in the flat XML format. It projects them under the column
    ''' names toXML reads, then converts the DataSet with toXML. No rules records -10 and returns an
    ''' empty string.
    ''' </summary>
    Public Function GetXmlByEngagementId(ByVal sEngagementId As String) As String
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)

        Dim oDtSet As DataSet = Nothing
        Dim oXMLStr As String = ""
        Dim col As EngagementRequestProcessingRuleNameValueList
        Dim querylist As Object = Nothing
        Dim adapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter
        Dim ds As New DataSet

        Try
            mCPEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
            If Not COMUtility.IsValidId(sEngagementId) Then
                ApiEx.SetError(-7, "[sEngagementId]", True)
            End If

            Me.InitializeGlobalContext()
            Me.validateConnection()

            col = EngagementRequestProcessingRuleNameValueList.GetBRulesByEngagementId(New Guid(sEngagementId))

            If Not col Is Nothing And col.Count > 0 Then
                querylist = col.Select(Function(item) New With {.EngRequestProcessingRuleId = item.Value.EngRequestProcessingRuleId, .RequestBillingType = item.Value.RequestBillingType, .BillingRoleId = item.Value.BillingRoleId, .RequestType = item.Value.RequestType, .FixedFeeId = item.Value.FixedFeeId, .AvailToEnterprise = item.Value.AvailToEnterprise, .AvailtoGuest = item.Value.AvailtoGuest, .SLARequiredToEnterprise = item.Value.SLARequiredToEnterprise, .SLARequiredToGuest = item.Value.SLARequiredToGuest, .TrackSLA = item.Value.TrackSLA}).ToList()
                adapter.Fill(ds, querylist)
                oDtSet = ds

                oXMLStr = toXML(oDtSet)
            Else
                ApiEx.SetError(-10, "[GetXmlByEngagementId]")
            End If
        Catch ex As Exception
            ApiEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
        End Try
        Return oXMLStr
    End Function

    ''' <summary>
    ''' Returns the template so callers can see the expected elements, and resets _mAction to
    ''' Undefined.
    ''' </summary>
    Public Function GetXMLStructure() As String
        _mAction = CPObjectAction.Undefined
        Return _RequestBillingRuleXMLTemplate
    End Function

    ''' <summary>
    ''' Applies a whole XML batch of rules to one engagement in a single save. The engagement is
    ''' locked and loaded, its customer id is given to every parsed rule, and validateXml checks the
    ''' batch against the stored rules. Each rule with an id then changes the matching child, or
    ''' removes it when Deleted; each rule without an id becomes a new child with a new Guid.
    ''' Returns 0 on success, -7 for bad arguments or XML, -10, -14 or -9, starting from -1.
    ''' </summary>
    Public Function SaveByXml(ByVal sEngagementId As String, ByVal sXmlRPRules As String) As Integer
        Dim ApiEx As ApiException = mCPEx.Clone()
        ApiEx.SetSource(New System.Diagnostics.StackFrame)
        Dim arrApiEngRPRule() As ApiEngRequestProcessingRule
        Dim iRet As Integer = -1
        Dim ix As Int16
        Dim mObjEng As ApiEngagement = Nothing
        Dim resultSet As DataSet
        Dim sLockedBy As String = String.Empty
        Dim mEngagement As EngagementEntity = Nothing
        Dim rqRule As RequestBillingRuleEntity = Nothing

        Try
            '1. If deleted is on and request billing rule id is not provided, throw out an error
            '2. If record is duplicated in xml, throw out an error
            '3. If record is duplicated in the data source, throw out an error
            '4. Rules with an id are modified or deleted, rules without an id are added with a new id
            ApiEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
            ApiEx.SetLogs(CPLogLevelType.Debug, sXmlRPRules, "sXmlRPRules:")

            'Validate parameters
            If COMUtility.IsValidId(sEngagementId) = False Then
                iRet = -7
                ApiEx.SetError(iRet, "[sEngagementId]", True)
            End If
            If Trim(sXmlRPRules).Length = 0 Then
                iRet = -7
                ApiEx.SetError(iRet, "[sXmlRPRules]", True)
            End If

            Me.InitializeGlobalContext()
            Me.validateConnection()

            mObjEng = New ApiEngagement
            mObjEng.CPConnection = mCPCon
            ' The lock is taken before the engagement is read, so the read, the checks and the
            ' save all happen while this user holds it.
            sLockedBy = mObjEng.LockEngagement(sEngagementId, True)
            If Trim(sLockedBy).Length > 0 AndAlso sLockedBy <> mCPCon.LoginUser.Name Then
                ApiEx.SetError(-832, "[" & sLockedBy & "]", True)
            End If

            Try
                mEngagement = EngagementEntity.GetEngagement(New Guid(sEngagementId), True)
            Catch csex As Csla.DataPortalException When TypeOf csex.BusinessException Is CommonServices.BO.RecordNotFoundException
                iRet = -10
                ApiEx.SetError(iRet, "The Engagement does not exist.")
            End Try

            ' The customer comes from the engagement, not from the XML, so every rule in the batch
            ' shares it.
            _CustomerIdByInternalQuery = mEngagement.CustomerId.ToString()
            arrApiEngRPRule = xmlToArray(sXmlRPRules, sEngagementId, _CustomerIdByInternalQuery)

            If arrApiEngRPRule Is Nothing Then
                iRet = -7
                ApiEx.SetError(iRet, "[sXmlRPRules]", True)
            End If

            ' Nothing here stands for an engagement with no stored rules, which validateXml
            ' handles as its all-new case.
            resultSet = GetByEngagementId(sEngagementId)
            If validateXml(arrApiEngRPRule, resultSet) = False Then
                iRet = -14
                ApiEx.SetError(iRet, "Validation failed.", True)
            End If

            If Not mEngagement Is Nothing Then

                'Purge any existing Request Billing rule
                For ix = 0 To arrApiEngRPRule.Length - 1
                    If arrApiEngRPRule(ix).EngRequestBillingRuleId.Length > 0 Then
                        ' A rule with an id is applied only when the engagement has children. A
                        ' child that cannot be found is only a warning, so the rest of the batch
                        ' is still saved.
                        If mEngagement.RequestBillingRule IsNot Nothing AndAlso mEngagement.RequestBillingRule.Count > 0 Then
                            rqRule = mEngagement.RequestBillingRule.FindItem(New Guid(COMUtility.ValidatedId(arrApiEngRPRule(ix).EngRequestBillingRuleId)))

                            If rqRule Is Nothing Then
                                ApiEx.SetWarnings(-10, "The Engagement Request Processing Rule cannot be found for the engagement: [" & mEngagement.EngagementId.ToString() & "]")
                            ElseIf arrApiEngRPRule(ix).Deleted Then
                                ' Deleted rules with a matching id are taken out of the collection
                                ' before the engagement is saved.
                                mEngagement.RequestBillingRule.Remove(rqRule)
                            Else
                                With rqRule
                                    .MetaDataCheck = CType(Not arrApiEngRPRule(ix).BypassMetadataCheck, Albezo.CommonServices.BO.CPMetadataCheck)

                                    If String.IsNullOrEmpty(arrApiEngRPRule(ix).BillingRole.Id) Then
                                        .BillingRoleId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(NullId_Value))
                                    Else
                                        .BillingRoleId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(arrApiEngRPRule(ix).BillingRole.Id))
                                    End If

                                    If String.IsNullOrEmpty(arrApiEngRPRule(ix).FixedFee.Id) Then
                                        .FixedFeeId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(NullId_Value))
                                    Else
                                        .FixedFeeId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(arrApiEngRPRule(ix).FixedFee.Id))
                                    End If

                                    .AvailToEnterprise = arrApiEngRPRule(ix).AvailToEnterprise

                                    .AvailToGuest = arrApiEngRPRule(ix).AvailtoGuest

                                    If String.Compare(arrApiEngRPRule(ix).RequestType, String.Empty, True) = 0 Then
                                        .RequestType = New IdentityField(Of String)(CType(Nothing, String))
                                    Else
                                        .RequestType = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(CType(arrApiEngRPRule(ix).RequestType, Char()))
                                    End If

                                    If arrApiEngRPRule(ix).RequestBillingType <> Short.MinValue Then
                                        .RequestBillingType = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Short)(arrApiEngRPRule(ix).RequestBillingType)
                                    End If

                                    .SLARequiredToEnterprise = arrApiEngRPRule(ix).SLARequiredToEnterprise
                                    .SLARequiredToGuest = arrApiEngRPRule(ix).SLARequiredToGuest
                                    .TrackSLA = arrApiEngRPRule(ix).TrackSLA
                                End With
                            End If
                        End If
                    Else
                        ' Rules without an id always get a fresh Guid, so saving the same XML a
                        ' second time sends its new rules to the clash check against their stored
                        ' copies.
                        rqRule = mEngagement.RequestBillingRule.NewItem
                        With rqRule
                            .EngRequestBillingRuleId = System.Guid.NewGuid()

                            .MetaDataCheck = CType(Not arrApiEngRPRule(ix).BypassMetadataCheck, Albezo.CommonServices.BO.CPMetadataCheck)

                            If String.IsNullOrEmpty(arrApiEngRPRule(ix).BillingRole.Id) Then
                                .BillingRoleId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(NullId_Value))
                            Else
                                .BillingRoleId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(arrApiEngRPRule(ix).BillingRole.Id))
                            End If

                            If String.IsNullOrEmpty(arrApiEngRPRule(ix).FixedFee.Id) Then
                                .FixedFeeId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(NullId_Value))
                            Else
                                .FixedFeeId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(arrApiEngRPRule(ix).FixedFee.Id))
                            End If

                            .AvailToEnterprise = arrApiEngRPRule(ix).AvailToEnterprise

                            .AvailToGuest = arrApiEngRPRule(ix).AvailtoGuest

                            If String.Compare(arrApiEngRPRule(ix).RequestType, String.Empty, True) = 0 Then
                                .RequestType = New IdentityField(Of String)(CType(Nothing, String))
                            Else
                                .RequestType = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(CType(arrApiEngRPRule(ix).RequestType, Char()))
                            End If

                            If arrApiEngRPRule(ix).RequestBillingType <> Short.MinValue Then
                                .RequestBillingType = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Short)(arrApiEngRPRule(ix).RequestBillingType)
                            End If

                            .SLARequiredToEnterprise = arrApiEngRPRule(ix).SLARequiredToEnterprise
                            .SLARequiredToGuest = arrApiEngRPRule(ix).SLARequiredToGuest
                            .TrackSLA = arrApiEngRPRule(ix).TrackSLA
                        End With
                    End If
                Next

                If mEngagement.IsSavable Then
                    Try
                        mEngagement.Save()
                        iRet = 0
                        mCPEx.SetLogs(CPLogLevelType.Success, "Successfully saved engagement request processing rules.")
                    Catch ex As Exception
                        ApiEx.CopyError(ex, True)
                    End Try
                Else
                    iRet = -9
                    Dim sb As New System.Text.StringBuilder()
                    sb.AppendFormat("Saving Engagement Request Processing Rule failed:")
                    sb.AppendLine()
                    For Each brokenRule As Csla.Rules.BrokenRule In mEngagement.GetAllBrokenRules
                        sb.AppendFormat("RuleName: {0} Description: {1}", brokenRule.RuleName, brokenRule.Description)
                        sb.AppendLine()
                    Next
                    ApiEx.SetError(iRet, sb.ToString())
                End If
            End If

            ' This releases the lock on the normal path; the Catch releases it when an exception
            ' ended the method after locking.
            sLockedBy = mObjEng.LockEngagement(sEngagementId, False)
        Catch ex As Exception
            If Not mObjEng Is Nothing AndAlso mObjEng.bRecordLocked Then
                sLockedBy = mObjEng.LockEngagement(sEngagementId, False)
            End If
            ApiEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(ApiEx)
            ApiEx.WriteLogs()
            ApiEx = Nothing
            mObjEng = Nothing
            arrApiEngRPRule = Nothing
        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' After deserialization, replaces Nothing signatures with empty Signature objects and Nothing
    ''' strings with empty strings, so code reading these members gets a value instead of Nothing.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()>
    Private Sub OnDeserialized(context As StreamingContext)
        If Me._CreatedBy Is Nothing Then
            Me._CreatedBy = New Signature()
        End If
        If Me._UpdatedBy Is Nothing Then
            Me._UpdatedBy = New Signature()
        End If
        If Me.EngRequestBillingRuleId Is Nothing Then
            Me.EngRequestBillingRuleId = String.Empty
        End If
        If Me.RequestBillingTypeDescription Is Nothing Then
            Me.RequestBillingTypeDescription = String.Empty
        End If
        If Me.RequestType Is Nothing Then
            Me.RequestType = String.Empty
        End If
        If Me.RequestTypeDescription Is Nothing Then
            Me.RequestTypeDescription = String.Empty
        End If
    End Sub

End Class
