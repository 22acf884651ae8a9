' Represents one fixed-fee split billing override on an engagement as a COM-visible API object
' whose scalar and link values are kept in the shared mCPVars store under their property names.
' SetPropertiesByXML is the main way values get in: it unwraps and parses an XML fragment,
' resolves the action and split engagement id, and then passes the element to xmlNodeToEntity.
' getSplitEngagementId looks up an existing split id from a fixed fee and customer pair through
' the engagement check command. Each routine records errors on a cloned ApiException, then copies
' them back into mCPEx and writes the logs in its Finally block.
Imports System.Xml
Imports System.Xml.Linq
Imports System.ComponentModel
Imports Albezo.CommonServices
Imports csi = Albezo.CommonServices
Imports cse = Albezo.CommonServices.Enumerations
Imports cs = Albezo.BusinessServices
Imports cpbb = Albezo.Base.BusinessBase.Utility
Imports cpbu = Albezo.Base.UIBase.Utility
Imports System.EnterpriseServices
Imports pbb = Albezo.Base.BusinessBase
Imports System.Reflection
Imports FieldInfo = Albezo.Base.UIBase.FieldInfo
Imports System.Runtime.Serialization
Imports System.Security.Permissions

''' <summary>
''' AutoDual gives COM clients a dual interface for late and early binding, and the Guid attribute
''' pins the class id to ClassId.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
<System.Runtime.InteropServices.Guid(ApiEngFixedFeeSplitBillOverride.ClassId)> _
Public Class ApiEngFixedFeeSplitBillOverride
    Inherits APIBase
    Implements Albezo.Base.BusinessBase.IEngFixedFeeSplitBillOverrideBase

#Region "Constants"

    ''' <summary>
    ''' COM clients bind to this class through this identifier, so changing it would break any
    ''' registration that already uses it.
    ''' </summary>
    Friend Const ClassId As String = "851F6965-7A00-49a4-83F6-B068B1CD1A0E"
#End Region

#Region "Base Properties"

    ''' <summary>
    ''' Returned unchanged by the Entity property required by IEngFixedFeeSplitBillOverrideBase.
    ''' </summary>
    Private Const _Entity As Albezo.CommonServices.Enumerations.CPEntity = Albezo.CommonServices.Enumerations.CPEntity.EngSplitBillingRule
    Private Const _mVersion As String = "15.00"


    Private Const _ExternalClient As Boolean = True

#End Region

#Region "Public Properties"

    Public Property CreatedBy As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.IEngFixedFeeSplitBillOverrideBase.CreatedBy

    Public Property UpdatedBy As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.IEngFixedFeeSplitBillOverrideBase.UpdatedBy

    Public Property Deleted As Boolean Implements Albezo.Base.BusinessBase.IEngFixedFeeSplitBillOverrideBase.Deleted

    Public ReadOnly Property Entity As Albezo.CommonServices.Enumerations.CPEntity Implements Albezo.Base.BusinessBase.IEngFixedFeeSplitBillOverrideBase.Entity
        Get
            Return _Entity
        End Get
    End Property

    Public ReadOnly Property mVersion As String Implements Albezo.Base.BusinessBase.IEngFixedFeeSplitBillOverrideBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    ''' <summary>
    ''' Stored as a DbType.String value; setMetadataFields also registers it under the lowercase
    ''' name splitengagementid, the element SetPropertiesByXML reads directly.
    ''' </summary>
    <Description("Engagement Fixed Fee Split Engagement ID", "Engagement Fixed Fee Split Engagement ID")> _
Public Property SplitEngagementId() As String
        Get
            Return mCPVars.GetProperty("SplitEngagementId")
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("SplitEngagementId", DbType.String, value)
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
    ''' The Identity links are stored without a DbType and are not registered in setMetadataFields,
    ''' unlike the four scalar values, and initial replaces each of them with a new empty Identity.
    ''' </summary>
    <Description("Engagement Fixed Fee Link", "Engagement Fixed Fee Link")> _
    Public Property EngagementFixedFee() As Albezo.CommonServices.DataTypes.Identity
        Get
            Return mCPVars.GetProperty("EngagementFixedFee")
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("EngagementFixedFee", value)
        End Set
    End Property

    <Description("Engagement Customer link", "Engagement Customer link")> _
    Public Property Customer() As Albezo.CommonServices.DataTypes.Identity
        Get
            Return mCPVars.GetProperty("Customer")
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Customer", value)
        End Set
    End Property

    <Description("Engagement Main Contact Link", "Engagement Main Contact")> _
    Public Property MainContact() As Albezo.CommonServices.DataTypes.Identity
        Get
            Return mCPVars.GetProperty("MainContact")
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("MainContact", value)
        End Set
    End Property

    <Description("Main Culture Link", "Main Culture")> _
    Public Property MainEngagement() As Albezo.CommonServices.DataTypes.Identity
        Get
            Return mCPVars.GetProperty("MainEngagement")
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("MainEngagement", value)
        End Set
    End Property

    <Description("Split Percentage", "Split Percentage")> _
    Public Property Percentage() As Decimal
        Get
            Return mCPVars.GetProperty("Percentage")
        End Get
        Set(ByVal value As Decimal)
            mCPVars.SetProperty("Percentage", DbType.Decimal, value)
        End Set
    End Property

    <Description("Split Amount", "Split Amount")> _
    Public Property Amount() As Decimal
        Get
            Return mCPVars.GetProperty("Amount")
        End Get
        Set(ByVal value As Decimal)
            mCPVars.SetProperty("Amount", DbType.Decimal, value)
        End Set
    End Property

    <Description("Split By Amount", "Split By Amount")> _
    Public Property SplitByAmount() As Boolean
        Get
            Return mCPVars.GetProperty("SplitByAmount")
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("SplitByAmount", DbType.Boolean, value)
        End Set
    End Property

#End Region

#Region "Private/Disposed Class Property"

    Private _mAction As pbb.CPObjectAction
    Private _MainEngagementId As String
    Private _MainEngagementCustomerId As String
    Private _MainEngagemenContactId As String
    Private _SplitBillingPercentageTotal As Decimal
    Friend _sXmlEngSplitBillingRules As String = String.Empty

    Private arrApiEngSplitBillingRulesForSave() As Albezo.CysaLia.ApiEngFixedFeeSplitBillOverride
    ''' <summary>
    ''' Set only when the XML has an action element; it decides whether a blank or missing split id
    ''' falls back to the value already held.
    ''' </summary>
    Friend _Action As pbb.CPObjectAction

    Private _Exist As Boolean
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Runs from the constructor and again when SetPropertiesByXML is called with bNotInitialize
    ''' False, which resets the four Identity links to empty instances.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        mCPEx.SetSource(New StackFrame())
        setMetadataFields()

        Customer = New Albezo.CommonServices.DataTypes.Identity()
        MainContact = New Albezo.CommonServices.DataTypes.Identity()
        MainEngagement = New Albezo.CommonServices.DataTypes.Identity()
        EngagementFixedFee = New Albezo.CommonServices.DataTypes.Identity()
    End Sub
    ''' <summary>
    ''' Each call registers a property name, a second name, the lowercase XML element name and its
    ''' DbType; only these four scalar values are registered.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            .SetMetadata("SplitEngagementId", "SplitEngagementId", "splitengagementid", Global.System.Data.DbType.String)
            .SetMetadata("Percentage", "Percentage", "percentage", Global.System.Data.DbType.Decimal)
            .SetMetadata("Amount", "Amount", "amount", Global.System.Data.DbType.Decimal)
            .SetMetadata("SplitByAmount", "SplitByAmount", "splitbyamount", Global.System.Data.DbType.Boolean)
        End With
    End Sub

    ''' <summary>
    ''' Returns 0 on success and -9 on an invalid id or any exception, since iRetVal only becomes 0
    ''' after every step has run; the error detail ends up in mCPEx.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional bNotInitialize As Boolean = True) As Integer
        Dim myApiEx As ApiException = mCPEx.Clone()
        Dim _stacktrace As New StackFrame
        Dim xmlDoc As XElement
        Dim sSplitEngagementId As String = String.Empty
        Dim iRetVal As Integer = -9
        Try
            myApiEx.SetSource(_stacktrace)
            _stacktrace = Nothing
            ' Removes the root wrapper so the single child element becomes the parsed root, for
            ' example "<root><engsplitbillingrule>...</engsplitbillingrule></root>" parses as
            ' engsplitbillingrule; if more than one child remains, Parse throws and the call
            ' returns -9.
            If (sXML.LastIndexOf("/root") > 0) Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If
            xmlDoc = XElement.Parse(Albezo.CysaLia.COMUtility.CleanXMLString(sXML))
            ' Runs after a successful parse, so malformed XML never resets the current state.
            If bNotInitialize = False Then
                initial()
            End If
            'Verify Action is set and retrieve value
            If xmlDoc.Element("action") IsNot Nothing Then
                Dim sAction As String = String.Empty
                Dim bIsNumeric As Boolean = True
                sAction = xmlDoc.Element("action").Value
                ' Chooses the matching branch in ConvertAction: "2" maps by code to Edit, while
                ' "Edit" or "edit" maps by name.
                If Not IsNumeric(sAction) Then
                    bIsNumeric = False
                End If
                _Action = ConvertAction(sAction, bIsNumeric)
            End If
            'Check if SplitEngagementId element is provided in XML
            If xmlDoc.Element("splitengagementid") IsNot Nothing Then
                sSplitEngagementId = xmlDoc.Element("splitengagementid").Value
                ' On Edit or Delete a blank element falls back to the id already held, so an
                ' update can leave the id empty for an object that is already loaded; on Add a
                ' blank id leaves the property untouched.
                If Trim(sSplitEngagementId).Length = 0 Then
                    If _Action = pbb.CPObjectAction.Edit OrElse
                        _Action = pbb.CPObjectAction.Delete Then
                        If Not SplitEngagementId Is Nothing Then
                            sSplitEngagementId = SplitEngagementId
                        End If
                    End If
                End If
                If sSplitEngagementId.Length > 0 Then
                    ' An id that fails IsValidId sets error -9 and exits before xmlNodeToEntity,
                    ' so none of the element's other values are applied.
                    If CysaLia.COMUtility.IsValidId(sSplitEngagementId) = True Then
                        SplitEngagementId = sSplitEngagementId
                    Else
                        myApiEx.SetError(-9, "Invalid SplitBillingRuleId.")
                        iRetVal = -9
                        Exit Try
                    End If
                End If
            End If
            ' ReadNode turns the parsed XElement into the XmlNode form that xmlNodeToEntity takes.
            Dim xmlDom As XmlDocument = New XmlDocument()
            xmlNodeToEntity(xmlDom.ReadNode(xmlDoc.CreateReader))
            ' Puts back the id captured above if SplitEngagementId is empty after the element is
            ' mapped, so an Edit or Delete keeps its key.
            If _Action = pbb.CPObjectAction.Edit OrElse
               _Action = pbb.CPObjectAction.Delete Then
                If Len(SplitEngagementId) = 0 Then
                    SplitEngagementId = sSplitEngagementId
                End If
            End If
            iRetVal = 0
        Catch ex As Exception
            myApiEx.CopyError(ex, True)
        Finally
            ' Runs on every path, including the Exit Try for an invalid id, so errors and logs
            ' always reach mCPEx.
            mCPEx.CopyError(myApiEx)
            mCPEx.WriteLogs()
            myApiEx.Dispose()
            xmlDoc = Nothing
        End Try
        Return iRetVal
    End Function

    ''' <summary>
    ''' Numeric codes 1, 2, 3 and 9 map to Add, Edit, Delete and Retrieve, and text is compared in
    ''' lower case against the enum names; anything else, such as "01" or "update", sets error -845,
    ''' and the function then falls through and returns the enum's zero value.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object,
                                   ByVal bisInputNumeric As Boolean) As pbb.CPObjectAction
        Dim _stacktrace As New StackFrame
        Dim myApiEx As ApiException = mCPEx.Clone()
        myApiEx.SetSource(_stacktrace)
        _stacktrace = Nothing
        If bisInputNumeric Then
            Select Case oSwitchSetting
                Case "1"
                    Return pbb.CPObjectAction.Add
                Case "2"
                    Return pbb.CPObjectAction.Edit
                Case "3"
                    Return pbb.CPObjectAction.Delete
                Case "9"
                    Return pbb.CPObjectAction.Retrieve
                Case Else
                    myApiEx.SetError(-845, "[Engagement Split Billing Rules].", True)
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case pbb.CPObjectAction.Add.ToString.ToLower
                    Return pbb.CPObjectAction.Add
                Case pbb.CPObjectAction.Edit.ToString.ToLower
                    Return pbb.CPObjectAction.Edit
                Case pbb.CPObjectAction.Delete.ToString.ToLower
                    Return pbb.CPObjectAction.Delete
                Case pbb.CPObjectAction.Retrieve.ToString.ToLower
                    Return pbb.CPObjectAction.Retrieve
                Case Else
                    myApiEx.SetError(-845, "[Engagement Split Billing Rules].", True)
            End Select
        End If

    End Function

    ''' <summary>
    ''' Returns the split id only when the lookup gives a valid id; every failure returns an empty
    ''' string, with -7 for missing input or an unrecognised result, -10 when no rule is found and
    ''' -11 passed through.
    ''' </summary>
    Friend Function getSplitEngagementId(ByVal sEngFixedFeeId As String, sCustomerId As String) As String
        Dim _stacktrace As New StackFrame()

        Dim myApiEx As ApiException = mCPEx.Clone()
        Dim sResult = String.Empty
        Try
            myApiEx.SetSource(_stacktrace)
            _stacktrace = Nothing
            myApiEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.BasicInfo, sEngFixedFeeId, "sEngagementId: ")
            myApiEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.BasicInfo, sCustomerId, "sCustomerId: ")

            ' Both ids must be non-empty and in GUID format, because New Guid throws on other
            ' text, which the Catch block turns into an empty result.
            If Len(sEngFixedFeeId) = 0 OrElse Len(sCustomerId) = 0 Then
                myApiEx.SetError(-7, "")
                Return sResult
            End If
            ' The global context and the connection are set up before the backend command is
            ' called.
            InitializeGlobalContext()
            validateConnection()
            sResult = cs.Engagement.CheckCommand.GetFFSplitEngagementId(New System.Guid(sEngFixedFeeId), New System.Guid(sCustomerId)).ReturnString
            If Not COMUtility.IsValidId(sResult) Then
                Select Case sResult
                    Case "-10"
                        sResult = ""
                        myApiEx.SetError(-10, "The engagement fixedfee split billing rule cannot be found.")
                    Case "-11"
                        sResult = ""
                        myApiEx.SetError(-11, "")
                    Case Else
                        sResult = ""
                        myApiEx.SetError(-7, "")
                End Select
            End If
        Catch ex As Exception
            sResult = ""
            myApiEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(myApiEx)
            mCPEx.WriteLogs()
            myApiEx = Nothing
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' A root-wrapped empty layout for one split billing rule, with one element per value.
    ''' </summary>
    Private _SplitBillingRuleXMLTemplate As String = "<root><engsplitbillingrule><splitengagementid/><customerid/><customername/><maincontactid/><maincontactname/><percentage/><deleted/></engsplitbillingrule></root>"
#End Region

#Region "New Methods"

    ''' <summary>
    ''' Replaces null signatures and a null id after deserialization, so callers see empty objects
    ''' and an empty string instead of Nothing.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserializedAttribute()> _
    Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        If CreatedBy Is Nothing Then
            CreatedBy = New Albezo.CommonServices.DataTypes.Signature()
        End If
        If UpdatedBy Is Nothing Then
            UpdatedBy = New Albezo.CommonServices.DataTypes.Signature()
        End If
        If SplitEngagementId Is Nothing Then
            SplitEngagementId = String.Empty
        End If
    End Sub

    Public Sub New()
        MyBase.New()

        ' mCPEx has to exist before initial runs, because initial calls mCPEx.SetSource.
        mCPEx = New ApiException()
        initial()


    End Sub

#End Region

End Class
