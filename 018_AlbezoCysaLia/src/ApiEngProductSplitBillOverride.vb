' Holds one split-billing override for an engagement product and exposes it to COM under a fixed
' class GUID with a dual interface. Most business values live in the inherited mCPVars property
' bag, and setMetadataFields registers them during initial. The meta fields are plain backing
' fields. SetPropertiesByXML applies incoming XML: it decodes the action through ConvertAction,
' checks the split engagement id, then passes the element to xmlNodeToEntity. getSplitEngagementId
' looks up an existing id from a product and customer pair. Both methods gather errors on a clone
' of mCPEx and copy them back in Finally, then write the logs.
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

''' <summary>
''' The Guid attribute reads ClassId, so changing that constant changes the identity COM clients use
''' to create this class.
''' </summary>
<System.Runtime.InteropServices.Guid(ApiEngProductSplitBillOverride.ClassId), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class ApiEngProductSplitBillOverride
    Inherits APIBase
    Implements Base.BusinessBase.IEngProductSplitBillOverrideBase

#Region "Class Members"

    ' GUID of the this class
    Friend Const ClassId As String = "851F6965-7A00-49a4-83F6-B068B1CD1A0E"

    ''' <summary>
    ''' Entity and mVersion return these constants unchanged; no setter exists for either.
    ''' </summary>
    Private Const _Entity As Albezo.CommonServices.Enumerations.CPEntity = Albezo.CommonServices.Enumerations.CPEntity.EngProductSplitBillOverride
    Private Const _mVersion As String = "15.00"
    Private Const _ExternalClient As Boolean = True

    Private _mAction As Base.BusinessBase.CPObjectAction
    Private _MainEngagementId As String
    Private _MainEngagementCustomerId As String
    Private _MainEngagemenContactId As String
    Private _SplitBillingPercentageTotal As Decimal

#End Region


#Region "Properties"
#Region "Meta fields"
    ''' <summary>
    ''' CreatedBy and UpdatedBy are ordinary fields, not bag entries, and initial does not seed
    ''' them, so OnDeserialized is where they get a default instance.
    ''' </summary>
    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature
    Public Property CreatedBy As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Signature)
            _CreatedBy = value
        End Set
    End Property

    Private _Deleted As Boolean
    Public Property Deleted As Boolean Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal value As Boolean)
            _Deleted = value
        End Set
    End Property

    ReadOnly Property Entity As Albezo.CommonServices.Enumerations.CPEntity Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.Entity
        Get
            Return _Entity
        End Get
    End Property
    ReadOnly Property mVersion As String Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    Public Property UpdatedBy As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Signature)
            _UpdatedBy = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Stored in mCPVars under the same key that setMetadataFields registers, which ties the
    ''' property to the splitengagementid element name.
    ''' </summary>
    Public Property SplitEngagementId() As String Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.SplitEngagementId
        Get
            Return CStr(mCPVars.GetProperty("SplitEngagementId"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("SplitEngagementId", DbType.String, value, "", "", False)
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
    ''' The Identity properties use the SetProperty overload without a DbType and are not registered
    ''' in setMetadataFields; initial seeds each with a new empty Identity.
    ''' </summary>
    Public Property EngagementProduct As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.EngagementProduct
        Get
            Return CType(mCPVars.GetProperty("EngagementProduct"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("EngagementProduct", value, "", "")
        End Set
    End Property

    Public Property Customer As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.Customer
        Get
            Return CType(mCPVars.GetProperty("Customer"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Customer", value, "", "")
        End Set
    End Property

    Public Property MainContact As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.MainContact
        Get
            Return CType(mCPVars.GetProperty("MainContact"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("MainContact", value, "", "")
        End Set
    End Property

    Public Property MainEngagement As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.MainEngagement
        Get
            Return CType(mCPVars.GetProperty("MainEngagement"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("MainEngagement", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Percentage, Amount and SplitByAmount go through the DbType overload and are converted with
    ''' CDec or CBool when read back.
    ''' </summary>
    Public Property Percentage() As Decimal Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.Percentage
        Get
            Return CDec(mCPVars.GetProperty("Percentage"))
        End Get
        Set(ByVal value As Decimal)
            mCPVars.SetProperty("Percentage", DbType.Decimal, value, "", "", False)
        End Set
    End Property

    Public Property Amount() As Decimal Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.Amount
        Get
            Return CDec(mCPVars.GetProperty("Amount"))
        End Get
        Set(ByVal value As Decimal)
            mCPVars.SetProperty("Amount", DbType.Decimal, value, "", "", False)
        End Set
    End Property

    Public Property SplitByAmount() As Boolean Implements Base.BusinessBase.IEngProductSplitBillOverrideBase.SplitByAmount
        Get
            Return CBool(mCPVars.GetProperty("SplitByAmount"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("SplitByAmount", DbType.Boolean, value, "", "", False)
        End Set
    End Property

#Region "Temporary / No Need"
    Friend _sXmlEngSplitBillingRules As String = String.Empty
    Private arrApiEngSplitBillingRulesForSave() As ApiEngProductSplitBillOverride
    ''' <summary>
    ''' Set only when the XML carries an action element, so it keeps its previous value otherwise;
    ''' it decides whether an empty id may fall back to the current one.
    ''' </summary>
    Friend _Action As Base.BusinessBase.CPObjectAction
    Private _Exist As Boolean

' The structural XML string used by internal functions
    Private _SplitBillingRuleXMLTemplate As String = "<root><engsplitbillingrule><splitengagementid/><customerid/><customername/><maincontactid/><maincontactname/><percentage/><deleted/></engsplitbillingrule></root>"
#End Region
#End Region

#Region "Methods"
    ''' <summary>
    ''' Called from New and, when bNotInitialize is False, from SetPropertiesByXML, so a reparse
    ''' with that flag replaces all four Identity properties with new empty instances.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        mCPEx.SetSource(New StackFrame())
        setMetadataFields()
        Customer = New Albezo.CommonServices.DataTypes.Identity
        MainContact = New Albezo.CommonServices.DataTypes.Identity
        MainEngagement = New Albezo.CommonServices.DataTypes.Identity
        EngagementProduct = New Albezo.CommonServices.DataTypes.Identity
    End Sub

    ''' <summary>
    ''' Set properties meta data
    ''' </summary>
    Private Sub setMetadataFields()
        ' The third argument of each call is the lower-case element name, matching the
        ' splitengagementid element that SetPropertiesByXML reads directly.
        With mCPVars
            .SetMetadata("SplitEngagementId", "SplitEngagementId", "splitengagementid", DbType.String)
            .SetMetadata("Percentage", "Percentage", "percentage", DbType.Decimal)
            .SetMetadata("Amount", "Amount", "amount", DbType.Decimal)
            .SetMetadata("SplitByAmount", "SplitByAmount", "splitbyamount", DbType.Boolean)
        End With
    End Sub

    ''' <summary>
    ''' Returns 0 when the XML was applied and -9 otherwise, including on an invalid id or any
    ''' exception; bNotInitialize defaults to True, which keeps the current state and overlays the
    ''' XML on it.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Int32
        ' Store the current error state so the below error is not overwritten
        Dim errState As ApiException = mCPEx.Clone()
        Dim oStackFrame As New StackFrame()
        Dim oXML As XElement
        Dim sSplitEngagementId As String = String.Empty
        ' Starting at -9 means every path that skips the final assignment reports failure without
        ' setting it again.
        Dim lError As Int32 = -9

        Try
            errState.SetSource(oStackFrame)
            oStackFrame = Nothing

            ' "<root><engsplitbillingrule>…</engsplitbillingrule></root>" becomes
            ' "<engsplitbillingrule>…</engsplitbillingrule>", so the parse yields that single
            ' element; a root holding several children would leave several top-level elements, the
            ' parse would throw, and Catch returns -9.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            oXML = XElement.Parse(COMUtility.CleanXMLString(sXML))

            If Not bNotInitialize Then
                initial()
            End If

            ' Load the action
            If oXML.Element("action") IsNot Nothing Then
                Dim sActionValue As String = String.Empty
                Dim bisInputNumeric As Boolean = True
                sActionValue = oXML.Element("action").Value

                ' IsNumeric picks the matching mode in ConvertAction: digit codes such as "2", or
                ' enum member names.
                If Not IsNumeric(sActionValue) Then
                    bisInputNumeric = False
                End If

                _Action = ConvertAction(sActionValue, bisInputNumeric)

            End If

            ' An empty element on an update or delete falls back to the id already held, so a
            ' caller can omit the key when reusing an instance.
            If oXML.Element("splitengagementid") IsNot Nothing Then
                sSplitEngagementId = oXML.Element("splitengagementid").Value

                If Trim(sSplitEngagementId).Length = 0 Then
                    If _Action = CPObjectAction.cpoaUpdate OrElse _Action = CPObjectAction.cpoaDelete Then
                        If SplitEngagementId IsNot Nothing Then
                            sSplitEngagementId = SplitEngagementId
                        End If
                    End If
                End If

                ' A non-empty id must pass IsValidId; a failure records -9 and Exit Try skips the
                ' mapping, while Finally still copies the error and writes logs.
                If sSplitEngagementId.Length > 0 Then
                    If COMUtility.IsValidId(sSplitEngagementId, False) Then
                        SplitEngagementId = sSplitEngagementId
                    Else
                        errState.SetError(-9, "Invalid SplitBillingRuleId.", False, "")
                        lError = -9
                        Exit Try
                    End If
                End If
            End If

            ' XmlDocument.ReadNode turns the XElement into an XmlNode for xmlNodeToEntity, which
            ' fills the remaining fields.
            xmlNodeToEntity(New System.Xml.XmlDocument().ReadNode(oXML.CreateReader), False)

            ' If the id is empty after the mapping, the value checked above is put back, so
            ' updates and deletes keep their key.
            If _Action = CPObjectAction.cpoaUpdate OrElse _Action = CPObjectAction.cpoaDelete Then
                If Len(SplitEngagementId) = 0 Then
                    SplitEngagementId = sSplitEngagementId
                End If
            End If

            lError = 0
        Catch oEx As Exception
            errState.CopyError(oEx, True)
        Finally
            ' Runs on every exit path, so errors set on the clone are copied to mCPEx and logged.
            mCPEx.CopyError(errState, False)
            mCPEx.WriteLogs(False)
            errState.Dispose()
            oXML = Nothing
        End Try
        Return lError
    End Function

    ''' <summary>
    ''' Numeric input must equal "1", "2", "3" or "9" exactly, so "02" sets -845 even though
    ''' IsNumeric accepts it; names are compared in lower case, so "CPOAUPDATE" matches cpoaUpdate.
    ''' On no match the function ends without a Return and yields the enum's zero value.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPObjectAction
        Dim oStackFrame As New StackFrame()
        Dim errState As ApiException = mCPEx.Clone()
        errState.SetSource(oStackFrame)
        oStackFrame = Nothing

        Select Case bisInputNumeric
            Case True
                Select Case CStr(oSwitchSetting)
                    Case "1"
                        Return CPObjectAction.cpoaNew
                    Case "2"
                        Return CPObjectAction.cpoaUpdate
                    Case "3"
                        Return CPObjectAction.cpoaDelete
                    Case "9"
                        Return CPObjectAction.cpoaList
                    Case Else
                        errState.SetError(-845, "[Engagement Split Billing Rules].", True, "")
                End Select
            Case False
                Select Case oSwitchSetting.ToString.ToLower
                    Case CPObjectAction.cpoaNew.ToString.ToLower
                        Return CPObjectAction.cpoaNew
                    Case CPObjectAction.cpoaUpdate.ToString.ToLower
                        Return CPObjectAction.cpoaUpdate
                    Case CPObjectAction.cpoaDelete.ToString.ToLower
                        Return CPObjectAction.cpoaDelete
                    Case CPObjectAction.cpoaList.ToString.ToLower
                        Return CPObjectAction.cpoaList
                    Case Else
                        errState.SetError(-845, "[Engagement Split Billing Rules].", True, "")
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Returns the id of the existing split rule for a product and customer, or an empty string
    ''' with the error code on mCPEx.
    ''' </summary>
    Friend Function getSplitEngagementId(ByVal sEngProductId As String, ByVal sCustomerId As String) As String
        Dim oStackFrame As New StackFrame()
        Dim errState As ApiException = mCPEx.Clone()
        Dim sSplitEngagementId As String = String.Empty

        Try
            errState.SetSource(oStackFrame)
            oStackFrame = Nothing
            errState.SetLogs(CPLogLevelType.BusinessMethodParameter, sEngProductId, "sEngagementId: ")
            errState.SetLogs(CPLogLevelType.BusinessMethodParameter, sCustomerId, "sCustomerId: ")

            ' Either key empty gives -7 before any connection work; Finally still runs after this
            ' Return.
            If Len(sEngProductId) = 0 OrElse Len(sCustomerId) = 0 Then
                errState.SetError(-7, "", False, "")
                Return sSplitEngagementId
            End If

            ' The global context and connection are set up before the service call.
            InitializeGlobalContext()
            validateConnection()

            ' New Guid throws on a malformed id, which lands in Catch and returns an empty string.
            sSplitEngagementId = BusinessServices.Engagement.CheckCommand.GetProSplitEngagementId(New System.Guid(sEngProductId), New System.Guid(sCustomerId)).ReturnString

            ' The service signals failure with a non-id string: "-10" maps to error -10 with a
            ' message, "-11" to -11, and any other invalid text to -7; each case clears the
            ' result.
            If Not COMUtility.IsValidId(sSplitEngagementId, False) Then

                If sSplitEngagementId = "-10" Then
                    sSplitEngagementId = ""
                    errState.SetError(-10, "The engagement product split billing rule cannot be found.", False, "")
                ElseIf sSplitEngagementId = "-11" Then
                    sSplitEngagementId = ""
                    errState.SetError(-11, "", False, "")
                Else
                    sSplitEngagementId = ""
                    errState.SetError(-7, "", False, "")
                End If
            End If
        Catch oEx As Exception
            sSplitEngagementId = ""
            errState.CopyError(oEx, False)

        Finally
            mCPEx.CopyError(errState, False)
            mCPEx.WriteLogs(False)
            errState = Nothing
        End Try

        Return sSplitEngagementId
    End Function

    Public Sub New()
        ' mCPEx has to exist before initial runs, because initial calls mCPEx.SetSource.
        mCPEx = New ApiException()
        initial()
    End Sub

    ''' <summary>
    ''' Runs after deserialization and fills the signatures and the id when they are Nothing, so
    ''' later reads and the Len check in SetPropertiesByXML find values.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()> _
    Private Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        If CreatedBy Is Nothing Then CreatedBy = New Albezo.CommonServices.DataTypes.Signature
        If UpdatedBy Is Nothing Then UpdatedBy = New Albezo.CommonServices.DataTypes.Signature
        If SplitEngagementId Is Nothing Then SplitEngagementId = String.Empty
    End Sub
#End Region
End Class
