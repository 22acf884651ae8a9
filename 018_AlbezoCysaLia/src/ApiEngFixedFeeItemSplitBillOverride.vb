' Represents one fixed-fee item's split-billing override as a COM-visible API object. Most values
' live in the shared mCPVars store, while the audit signatures and delete flag are plain fields.
' SetPropertiesByXML fills an instance from an XML fragment: it strips the root wrapper, resolves
' the requested action, checks the split engagement id, then hands the node to xmlNodeToEntity.
' getSplitEngagementId looks up an existing override id through the business service and turns its
' negative codes into errors on mCPEx. The constructor must create mCPEx before initial() runs,
' because initial writes to it.
Option Strict Off
Option Explicit On
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Xml
''' <summary>
''' The GUID in this attribute and the ClassId constant are the same string and must stay identical.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), Guid("851F6965-7A00-49a4-83F6-B068B1CD1A0E")> _
Public Class ApiEngFixedFeeItemSplitBillOverride
    Inherits APIBase
    Implements Albezo.Base.BusinessBase.IEngFixedFeeItemSplitBillOverrideBase
#Region "Class-Specific Property Variables"
    Friend Const ClassId As String = "851F6965-7A00-49a4-83F6-B068B1CD1A0E"

    ''' <summary>
    ''' Entity returns this constant, so every instance reports itself as an engagement
    ''' split-billing-rule entity.
    ''' </summary>
    Private Const _Entity As CPEntity = CPEntity.EngSplitBillingRule
    Private Const _mVersion As String = "15.00"
    Private Const _ExternalClient As Boolean = True
#End Region

    'Metadata field *variables*
    Private _CreatedBy As Signature
    Private _UpdatedBy As Signature
    Private _Deleted As Boolean
    Private _mAction As CPObjectAction
    Private _MainEngagementId As String
    Private _MainEngagementCustomerId As String
    Private _MainEngagemenContactId As String
    Private _SplitBillingPercentageTotal As Decimal

    Friend _sXmlEngSplitBillingRules As String = String.Empty

#Region "Metadata Fields Definitions"
    'Metadata field definitions
    Public Property CreatedBy() As Signature Implements IEngFixedFeeItemSplitBillOverrideBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal Value As Signature)
            _CreatedBy = Value
        End Set
    End Property
    Public Property Deleted() As Boolean Implements IEngFixedFeeItemSplitBillOverrideBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal Value As Boolean)
            _Deleted = Value
        End Set
    End Property
    Public ReadOnly Property Entity() As CPEntity Implements IEngFixedFeeItemSplitBillOverrideBase.Entity
        Get
            Return _Entity
        End Get
    End Property
    Public ReadOnly Property mVersion() As String Implements IEngFixedFeeItemSplitBillOverrideBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property
    Public Property UpdatedBy() As Signature Implements IEngFixedFeeItemSplitBillOverrideBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal Value As Signature)
            _UpdatedBy = Value
        End Set
    End Property
    'Extended properties
    Public Property SplitEngagementId() As String Implements IEngFixedFeeItemSplitBillOverrideBase.SplitEngagementId
        Get
            ' The key passed to GetProperty and SetProperty must match the name registered for it
            ' in setMetadataFields.
            Return mCPVars.GetProperty("SplitEngagementId")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("SplitEngagementId", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' The key ApiEngagement matches this child against, in lower case like the XML ids it reads.
    ''' </summary>
    Friend ReadOnly Property Id() As String
        Get
            Return LCase(SplitEngagementId)
        End Get
    End Property
    ''' <summary>
    ''' The Identity-typed properties use the four-argument SetProperty overload and are not
    ''' registered in setMetadataFields; initial gives each one a fresh empty Identity.
    ''' </summary>
    Public Property EngagementFixedFee() As Identity Implements IEngFixedFeeItemSplitBillOverrideBase.EngagementFixedFee
        Get
            Return mCPVars.GetProperty("EngagementFixedFee")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("EngagementFixedFee", Value, "", "")
        End Set
    End Property
    Public Property Customer() As Identity Implements IEngFixedFeeItemSplitBillOverrideBase.Customer
        Get
            Return mCPVars.GetProperty("Customer")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("Customer", Value, "", "")
        End Set
    End Property
    Public Property MainContact() As Identity Implements IEngFixedFeeItemSplitBillOverrideBase.MainContact
        Get
            Return mCPVars.GetProperty("MainContact")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("MainContact", Value, "", "")
        End Set
    End Property
    Public Property MainEngagement() As Identity Implements IEngFixedFeeItemSplitBillOverrideBase.MainEngagement
        Get
            Return mCPVars.GetProperty("MainEngagement")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("MainEngagement", Value, "", "")
        End Set
    End Property
    Public Property Percentage() As Decimal Implements IEngFixedFeeItemSplitBillOverrideBase.Percentage
        Get
            Return mCPVars.GetProperty("Percentage")
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("Percentage", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    Public Property Amount() As Decimal Implements IEngFixedFeeItemSplitBillOverrideBase.Amount
        Get
            Return mCPVars.GetProperty("Amount")
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("Amount", DbType.Decimal, Value, "", "", False)
        End Set
    End Property
    Public Property SplitByAmount() As Boolean Implements IEngFixedFeeItemSplitBillOverrideBase.SplitByAmount
        Get
            Return mCPVars.GetProperty("SplitByAmount")
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("SplitByAmount", DbType.Boolean, Value, "", "", False)
        End Set
    End Property
    Public Property ParentFixedFee() As Identity Implements IEngFixedFeeItemSplitBillOverrideBase.ParentFixedFee
        Get
            Return mCPVars.GetProperty("ParentFixedFee")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("ParentFixedFee", Value, "", "")
        End Set
    End Property

#End Region

#Region "SharedTLS InternalAPI"

#Region "Engine"
    ''' <summary>
    ''' Registers the scalar metadata, then resets all five Identity properties to new empty
    ''' instances, so a call from SetPropertiesByXML clears any identities loaded earlier.
    ''' </summary>
    Protected Overrides Sub initial()
        'Register start of function - all messages associated with this instance of the API will
        'be current function unless another function name is set
        MyBase.initial()
        mCPEx.SetSource(New StackFrame())
        'Register fields with CPVariables
        Call setMetadataFields()
        Customer = New Identity
        MainContact = New Identity
        MainEngagement = New Identity
        EngagementFixedFee = New Identity
        ParentFixedFee = New Identity
    End Sub
    ''' <summary>
    ''' Each scalar property is registered under its property name, a second name and a lower-case
    ''' name with its database type; the lower-case name for the id matches the element
    ''' SetPropertiesByXML reads.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            .SetMetadata("SplitEngagementId", "SplitEngagementId", "splitengagementid", DbType.String)
            .SetMetadata("Percentage", "Percentage", "percentage", DbType.Decimal)
            .SetMetadata("Amount", "Amount", "amount", DbType.Decimal)
            .SetMetadata("SplitByAmount", "SplitByAmount", "splitbyamount", DbType.Boolean)
        End With
    End Sub
#End Region

#End Region

#Region "Load from XML"
    ''' <summary>
    ''' Returns 0 on success and -9 on an invalid id or any exception. The optional flag defaults to
    ''' True, which keeps current values; pass False to reset the object through initial() before
    ''' loading.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        ' Errors are gathered on a local clone and merged into mCPEx in the Finally block, on
        ' success as well as on failure.
        Dim objEx As ApiException = mCPEx.Clone()
        Dim objLocalF As New StackFrame
        Dim xmlNode As XElement
        Dim xmlNodeText As String = String.Empty
        Try
            objEx.SetSource(objLocalF)
            objLocalF = Nothing

            ' Removes the <root> wrapper so the parsed element is the rule itself. For example,
            ' "<root><engsplitbillingrule>...</engsplitbillingrule></root>" becomes a single
            ' engsplitbillingrule element, and Element("action") can then find its children
            ' directly.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            xmlNode = XElement.Parse(COMUtility.CleanXMLString(sXML))

            If Not bNotInitialize Then
                initial()
            End If

            ' If the action element is missing, _Action keeps whatever it held from an earlier
            ' call on this instance.
            If Not xmlNode.Element("action") Is Nothing Then
                Dim strAction As String = String.Empty
                Dim bisInputNumeric As Boolean = True
                strAction = xmlNode.Element("action").Value
                If Not IsNumeric(strAction) Then bisInputNumeric = False
                ' Text that is numeric, such as "2", is mapped by code, while text such as
                ' "Update" is matched by name; both give CPObjectAction.Update.
                _Action = ConvertAction(strAction, bisInputNumeric)
            End If

            If Not xmlNode.Element("splitengagementid") Is Nothing Then
                xmlNodeText = xmlNode.Element("splitengagementid").Value
                ' For Update or Delete, a blank id falls back to the id already held, so the
                ' record keeps its key. For Add or Retrieve, a blank id sets nothing.
                If Trim(xmlNodeText).Length = 0 Then
                    If _Action = CPObjectAction.Update Or _Action = CPObjectAction.Delete Then
                        If Not SplitEngagementId Is Nothing Then xmlNodeText = SplitEngagementId
                    End If
                End If
                If xmlNodeText.Length > 0 Then
                    ' A non-empty id that fails IsValidId stops the load with -9 before any other
                    ' element is applied; the Finally block still records the error.
                    If (COMUtility.IsValidId(xmlNodeText, False)) Then
                        SplitEngagementId = xmlNodeText
                    Else
                        objEx.SetError(-9, "Invalid SplitBillingRuleId.", False, "")
                        Return -9
                    End If
                End If
            End If

            ' The XElement is copied into an XmlNode because xmlNodeToEntity takes the XmlDocument
            ' form.
            Dim xmlDoc As XmlDocument = New XmlDocument()
            Dim xmlN As XmlNode = xmlDoc.ReadNode(xmlNode.CreateReader)
            xmlNodeToEntity(xmlN, False)

            ' After the entity load, an Update or Delete left with an empty id gets back the text
            ' captured above. If no splitengagementid element was present, that text is empty and
            ' the id stays empty.
            If _Action = CPObjectAction.Update Or _Action = CPObjectAction.Delete Then
                If Len(SplitEngagementId) = 0 Then
                    SplitEngagementId = xmlNodeText
                End If
            End If
            Return 0

        Catch ex As System.Exception
            ' Exceptions are recorded rather than rethrown, and control falls through to the final
            ' Return -9.
            objEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(objEx, False)
            mCPEx.WriteLogs(False)
            objEx.Dispose()
            xmlNode = Nothing
        End Try
        Return -9
    End Function

#Region "Helper Functions"
    ''' <summary>
    ''' Numeric codes 1, 2, 3 and 9 map to Add, Update, Delete and Retrieve. Text is compared in
    ''' lower case against those four enum names, so "DELETE" gives Delete. Any other value goes to
    ''' SetError -845 with its third argument set to True.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPObjectAction
        Dim objLocalF As New StackFrame
        Dim objEx As ApiException = mCPEx.Clone()

        Try
            objEx.SetSource(objLocalF)
            objLocalF = Nothing

            If bisInputNumeric Then 'numeric 
                Select Case CStr(oSwitchSetting)
                    Case "1"
                        Return CPObjectAction.Add
                    Case "2"
                        Return CPObjectAction.Update
                    Case "3"
                        Return CPObjectAction.Delete
                    Case "9"
                        Return CPObjectAction.Retrieve
                    Case Else
                        objEx.SetError(-845, "[Engagement Split Billing Rules].", True, "")
                End Select
            Else 'alphabetic
                Select Case oSwitchSetting.ToString.ToLower
                    Case CPObjectAction.Add.ToString.ToLower
                        Return CPObjectAction.Add
                    Case CPObjectAction.Update.ToString.ToLower
                        Return CPObjectAction.Update
                    Case CPObjectAction.Delete.ToString.ToLower
                        Return CPObjectAction.Delete
                    Case CPObjectAction.Retrieve.ToString.ToLower
                        Return CPObjectAction.Retrieve
                    Case Else
                        objEx.SetError(-845, "[Engagement Split Billing Rules].", True, "")
                End Select
            End If
        Catch ex As ApiException
            'err is handled above and should propagate
            Throw ex
        Catch ex As System.Exception
            ' Non-API exceptions are logged on the local clone and rethrown as an ApiException.
            objEx.CopyError(ex, False)
            objEx.WriteLogs(False)
            Throw objEx
        Finally
            objEx.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Both arguments must be GUID strings. Empty input sets error -7, and text that is not a GUID
    ''' makes New Guid throw, which the Catch turns into an empty result. Every failure returns an
    ''' empty string, so callers must check mCPEx for the reason.
    ''' </summary>
    Friend Function getSplitEngagementId(ByVal sEngFixedFeeId As String, ByVal sCustomerId As String) As String
        Dim objLocalF As New StackFrame
        Dim objEx As ApiException = mCPEx.Clone()
        Dim sSplitEngagementId As String = String.Empty

        Try
            objEx.SetSource(objLocalF)
            objLocalF = Nothing
            objEx.SetLogs(CPLogLevelType.ShowDetail, sEngFixedFeeId, "sEngagementId: ")
            objEx.SetLogs(CPLogLevelType.ShowDetail, sCustomerId, "sCustomerId: ")

            If Len(sEngFixedFeeId) = 0 Or Len(sCustomerId) = 0 Then
                objEx.SetError(-7, "", False, "")
                Return sSplitEngagementId
            End If
            ' The global context and connection are prepared before the business-service call that
            ' needs them.
            InitializeGlobalContext()

            'open global cn for LegacyTranscationBase
            validateConnection()

            ''shared objects
            sSplitEngagementId = BusinessServices.Engagement.CheckCommand.GetFFSplitEngagementId(New Guid(sEngFixedFeeId), New Guid(sCustomerId)).ReturnString

            ' Codes from the service only reach this branch if IsValidId rejects them. "-10"
            ' becomes a not-found error, "-11" becomes error -11, and any other invalid text
            ' becomes -7; the returned id is blanked in each case.
            If Not COMUtility.IsValidId(sSplitEngagementId, False) Then
                If sSplitEngagementId = "-10" Then
                    sSplitEngagementId = ""
                    objEx.SetError(-10, "The engagement fixedfee split billing rule cannot be found.", False, "")

                ElseIf sSplitEngagementId = "-11" Then
                    sSplitEngagementId = ""
                    objEx.SetError(-11, "", False, "")
                Else
                    sSplitEngagementId = ""
                    objEx.SetError(-7, "", False, "")
                End If  'If sSplitEngagementId = "-10" Then

            End If  'If Not COMUtility.IsValidId(sSplitEngagementId) Then


        Catch ex As System.Exception
            sSplitEngagementId = ""
            objEx.CopyError(ex, False)
        Finally
            ' The local errors are merged into the instance's mCPEx and logged whether or not the
            ' lookup succeeded.
            mCPEx.CopyError(objEx, False)
            mCPEx.WriteLogs(False)
            objEx.Dispose()
            objEx = Nothing
        End Try
        Return sSplitEngagementId
    End Function

#End Region
#End Region
#Region "Engine and Utility"
    ''' <summary>
    ''' mCPEx is created before initial() because initial immediately calls mCPEx.SetSource.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mCPEx = New ApiException()
        initial()
    End Sub
    ''' <summary>
    ''' Its &lt;root&gt; wrapper is the form that SetPropertiesByXML strips before parsing.
    ''' </summary>
    Dim _SplitBillingRuleXMLTemplate As String = "<root><engsplitbillingrule><splitengagementid/><customerid/><customername/><maincontactid/><maincontactname/><percentage/><deleted/></engsplitbillingrule></root>"

    Private arrApiEngSplitBillingRulesForSave() As ApiEngFixedFeeItemSplitBillOverride

    ''' <summary>
    ''' Set from the action element by SetPropertiesByXML and read there to decide the id fallback;
    ''' it persists between loads on the same instance.
    ''' </summary>
    Friend _Action As CPObjectAction
    Private _Exist As Boolean
    ''' <summary>
    ''' Deserialization does not go through the constructor and initial(). This restores empty
    ''' Signatures and an empty id where the serializer left Nothing, so the getters never return
    ''' Nothing for them.
    ''' </summary>
    <OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        If CreatedBy Is Nothing Then CreatedBy = New Signature
        If UpdatedBy Is Nothing Then UpdatedBy = New Signature
        If SplitEngagementId Is Nothing Then SplitEngagementId = String.Empty
    End Sub
#End Region

End Class
