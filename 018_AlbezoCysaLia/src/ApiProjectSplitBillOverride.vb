Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

''' <summary>
''' One split billing override of a project: the customer (and main contact) that is billed a
''' percentage of the project's work under a split engagement. ApiProject loads these from the
''' project entity, reads them from the projectsplitbilloverrides section of its XML and writes them
''' back to the entity on save.
''' </summary>
<System.Runtime.InteropServices.Guid(ApiProjectSplitBillOverride.ClassId), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class ApiProjectSplitBillOverride
    Inherits APIBase
    Implements Base.BusinessBase.IProjectSplitBillOverrideBase

#Region "Class Members"

    ' GUID of the this class
    Friend Const ClassId As String = "4E1EA89E-7D9C-4F36-9212-0D71E77C8602"

    ''' <summary>
    ''' Constant entity kind handed out by the read-only Entity property; it is the same for every
    ''' instance.
    ''' </summary>
    Private Const _Entity As Albezo.CommonServices.Enumerations.CPEntity = Albezo.CommonServices.Enumerations.CPEntity.EngSplitBillingRule
    ''' <summary>
    ''' Returned unchanged by the mVersion property.
    ''' </summary>
    Private Const _mVersion As String = "15.00"
    Private Const _ExternalClient As Boolean = True

    ''' <summary>
    ''' Set only by SetPropertiesByXML, from an action element. It is Friend so other classes of the
    ''' assembly can read which action the XML asked for. When ConvertAction cannot match the text,
    ''' this keeps the value it had before.
    ''' </summary>
    Friend _Action As Base.BusinessBase.CPObjectAction

#End Region

#Region "Properties"
#Region "Meta fields"
    ''' <summary>
    ''' The signature fields live in plain backing fields, not in mCPVars, so setMetadataFields maps
    ''' no XML element to them. OnDeserialized replaces a missing one with an empty Signature.
    ''' </summary>
    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature
    Public Property CreatedBy As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IProjectSplitBillOverrideBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Signature)
            _CreatedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Also a plain field. SetPropertiesByXML sets it from the deleted element, and nothing else in
    ''' this class reads it.
    ''' </summary>
    Private _Deleted As Boolean
    Public Property Deleted As Boolean Implements Base.BusinessBase.IProjectSplitBillOverrideBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal value As Boolean)
            _Deleted = value
        End Set
    End Property

    ReadOnly Property Entity As Albezo.CommonServices.Enumerations.CPEntity Implements Base.BusinessBase.IProjectSplitBillOverrideBase.Entity
        Get
            Return _Entity
        End Get
    End Property
    ReadOnly Property mVersion As String Implements Base.BusinessBase.IProjectSplitBillOverrideBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    Public Property UpdatedBy As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IProjectSplitBillOverrideBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Signature)
            _UpdatedBy = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' This property and the other data properties read and write mCPVars under the same key that
    ''' setMetadataFields registers. Renaming a key means changing it in both places.
    ''' </summary>
    Public Property SplitEngagementId() As String Implements Base.BusinessBase.IProjectSplitBillOverrideBase.SplitEngagementId
        Get
            Return CStr(mCPVars.GetProperty("SplitEngagementId"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("SplitEngagementId", DbType.String, value, "", "", False)
        End Set
    End Property

    Public Property Project As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IProjectSplitBillOverrideBase.Project
        Get
            Return CType(mCPVars.GetProperty("Project"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Project", value, "", "")
        End Set
    End Property

    Public Property Customer As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IProjectSplitBillOverrideBase.Customer
        Get
            Return CType(mCPVars.GetProperty("Customer"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Customer", value, "", "")
        End Set
    End Property

    Public Property MainContact As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IProjectSplitBillOverrideBase.MainContact
        Get
            Return CType(mCPVars.GetProperty("MainContact"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("MainContact", value, "", "")
        End Set
    End Property

    Public Property MainEngagement As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IProjectSplitBillOverrideBase.MainEngagement
        Get
            Return CType(mCPVars.GetProperty("MainEngagement"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("MainEngagement", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Decimal.MinValue marks a percentage that was not supplied: ApiProject then keeps the stored one.
    ''' </summary>
    Public Property Percentage() As Decimal Implements Base.BusinessBase.IProjectSplitBillOverrideBase.Percentage
        Get
            ' CDec of the stored value. After initial it is Decimal.MinValue, so a supplied 0 and
            ' a missing percentage stay distinguishable.
            Return CDec(mCPVars.GetProperty("Percentage"))
        End Get
        Set(ByVal value As Decimal)
            mCPVars.SetProperty("Percentage", DbType.Decimal, value, "", "", False)
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Resets the object to its defaults. The constructor calls it, and so does SetPropertiesByXML
    ''' when bNotInitialize is False.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        mCPEx.SetSource(New StackFrame())
        ' The property mappings are registered before the first values are stored below.
        setMetadataFields()
        ' These are empty Identity objects rather than Nothing, so code such as the Project.Name
        ' read in SetPropertiesByXML can use the members of a reference that was never set.
        Project = New Albezo.CommonServices.DataTypes.Identity
        Customer = New Albezo.CommonServices.DataTypes.Identity
        MainContact = New Albezo.CommonServices.DataTypes.Identity
        MainEngagement = New Albezo.CommonServices.DataTypes.Identity
        Percentage = Decimal.MinValue
    End Sub

    ''' <summary>
    ''' Maps each property to its lower-case XML element of the projectsplitbilloverride section.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            ' Each first argument must equal the key the accessor passes to GetProperty and
            ' SetProperty. The third argument is the lower-case element name.
            .SetMetadata("SplitEngagementId", "SplitEngagementId", "splitengagementid", DbType.String)
            .SetMetadata("Project", "Project", "project", DbType.Object)
            .SetMetadata("Customer", "Customer", "customer", DbType.Object)
            .SetMetadata("MainContact", "MainContact", "maincontact", DbType.Object)
            .SetMetadata("MainEngagement", "MainEngagement", "mainengagement", DbType.Object)
            .SetMetadata("Percentage", "Percentage", "percentage", DbType.Decimal)
        End With
    End Sub

    ''' <summary>
    ''' Loads one projectsplitbilloverride element. sProjectId names the project the override
    ''' belongs to; with bNotInitialize False the object is reset first. Returns 0, or -9 when the
    ''' XML cannot be read or the split engagement id is not an id.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, ByVal sProjectId As String, Optional ByVal bNotInitialize As Boolean = True) As Int32
        ' Errors of this call gather on a copy of mCPEx and are merged into mCPEx in Finally,
        ' after success and failure alike.
        Dim errState As ApiException = mCPEx.Clone()
        Dim oXML As XElement = Nothing
        Dim sSplitEngagementId As String = String.Empty
        ' Stays -9 unless the Try block reaches its last step, so both Exit Try and any exception
        ' return -9.
        Dim lError As Int32 = -9

        Try
            errState.SetSource(New StackFrame())

            ' A caller may wrap the element in <root>...</root>. The check looks for the closing
            ' tag and strips both tags, so
            ' '<root><projectsplitbilloverride>...</projectsplitbilloverride></root>' parses as
            ' the inner element. Only a bare <root> opening tag without attributes is removed.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            ' Malformed XML throws here, before initial can run, so the object keeps its current
            ' values and -9 is returned.
            oXML = XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' With the default True nothing is reset, so properties whose elements are absent keep
            ' the values already held.
            If Not bNotInitialize Then
                initial()
            End If

            If oXML.Element("action") IsNot Nothing Then
                Dim sActionValue As String = oXML.Element("action").Value
                ' Numeric text such as '2' is looked up by code; any other text is looked up by
                ' enum member name.
                _Action = ConvertAction(sActionValue, IsNumeric(sActionValue))
            End If

            If oXML.Element("splitengagementid") IsNot Nothing Then
                sSplitEngagementId = oXML.Element("splitengagementid").Value
                ' A blank or whitespace-only id is ignored and the current value is kept. A
                ' non-blank id that is not a valid id stops the load with -9 before any other
                ' element is applied.
                If Trim(sSplitEngagementId).Length > 0 Then
                    If COMUtility.IsValidId(sSplitEngagementId, False) Then
                        SplitEngagementId = sSplitEngagementId
                    Else
                        errState.SetError(-9, "Invalid SplitEngagementId.", False, "")
                        Exit Try
                    End If
                End If
            End If

            ' The remaining elements are copied through the metadata mappings. The XElement is
            ' turned into an XmlNode by reading it through its reader into a new XmlDocument.
            xmlNodeToEntity(New System.Xml.XmlDocument().ReadNode(oXML.CreateReader), False)

            ' A given sProjectId replaces only the id of the project read from the XML; its name
            ' and alternate name are kept. For XML that names project 'A' with no id, Project
            ' becomes sProjectId with the name 'A'.
            If Not String.IsNullOrEmpty(sProjectId) Then
                Project = New Albezo.CommonServices.DataTypes.Identity(sProjectId, Project.Name, Project.AlternateName)
            End If
            If oXML.Element("deleted") IsNot Nothing Then
                ' '1', or 'true' in any letter case, gives True. Any other text, such as '0' or
                ' 'yes', gives False. Without the element, Deleted is left unchanged.
                Deleted = (oXML.Element("deleted").Value = "1" OrElse oXML.Element("deleted").Value.ToLower = "true")
            End If

            lError = 0
        Catch oEx As Exception
            errState.CopyError(oEx, False)
        Finally
            ' Runs on every path, including Exit Try, so the logs are written even when the load
            ' fails.
            mCPEx.CopyError(errState, False)
            mCPEx.WriteLogs(False)
            errState.Dispose()
            oXML = Nothing
        End Try
        Return lError
    End Function

    ''' <summary>
    ''' Maps the action text to a CPObjectAction. Numeric input accepts only the codes 1, 2, 3 and
    ''' 9, so '1.0' passes IsNumeric but matches nothing. Named input is compared with the
    ''' lower-cased enum member name, so 'cpoaUpdate' or 'CPOAUPDATE' matches but 'update' does not.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPObjectAction
        Dim errState As ApiException = mCPEx.Clone()
        errState.SetSource(New StackFrame())

        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return CPObjectAction.cpoaNew
                Case "2"
                    Return CPObjectAction.cpoaUpdate
                Case "3"
                    Return CPObjectAction.cpoaDelete
                Case "9"
                    Return CPObjectAction.cpoaList
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case CPObjectAction.cpoaNew.ToString.ToLower
                    Return CPObjectAction.cpoaNew
                Case CPObjectAction.cpoaUpdate.ToString.ToLower
                    Return CPObjectAction.cpoaUpdate
                Case CPObjectAction.cpoaDelete.ToString.ToLower
                    Return CPObjectAction.cpoaDelete
                Case CPObjectAction.cpoaList.ToString.ToLower
                    Return CPObjectAction.cpoaList
            End Select
        End If
        ' Reached only when no case returned. The error goes straight to mCPEx.
        errState.SetError(-845, "[Project Split Bill Overrides].", False, "")
        mCPEx.CopyError(errState, False)
        ' Returning the current action makes the caller's assignment leave _Action as it was.
        Return _Action
    End Function

    ''' <summary>
    ''' The split engagement of the project's split billing rule for this customer. Returns "" with
    ''' -7 on mCPEx for missing ids, -10 when no rule exists.
    ''' </summary>
    Friend Function getSplitEngagementId(ByVal sProjectId As String, ByVal sCustomerId As String) As String
        ' Asks the engagement business services for the rule's engagement id, then validates the
        ' string it returns.
        Dim errState As ApiException = mCPEx.Clone()
        Dim sSplitEngagementId As String = String.Empty

        Try
            errState.SetSource(New StackFrame())
            errState.SetLogs(CPLogLevelType.BusinessMethodParameter, sProjectId, "sProjectId: ")
            errState.SetLogs(CPLogLevelType.BusinessMethodParameter, sCustomerId, "sCustomerId: ")

            ' Len of Nothing is 0 in Visual Basic, so ids that are Nothing are rejected here as
            ' well.
            If Len(sProjectId) = 0 OrElse Len(sCustomerId) = 0 Then
                errState.SetError(-7, "", False, "")
                Return sSplitEngagementId
            End If

            InitializeGlobalContext()
            validateConnection()

            ' New Guid throws FormatException for an id that is not a GUID. The Catch then returns
            ' '' and records the exception on mCPEx.
            sSplitEngagementId = BusinessServices.Engagement.CheckCommand.GetProjectSplitEngagementId(New System.Guid(sProjectId), New System.Guid(sCustomerId)).ReturnString

            ' ReturnString carries either an id or a status text. '-10' means there is no split
            ' billing rule; any other text that is not an id is reported as -7.
            If Not COMUtility.IsValidId(sSplitEngagementId, False) Then
                If sSplitEngagementId = "-10" Then
                    errState.SetError(-10, "The project split billing rule cannot be found.", False, "")
                Else
                    errState.SetError(-7, "", False, "")
                End If
                ' Blanked so that callers only need to test for an empty string.
                sSplitEngagementId = ""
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
        ' mCPEx must exist before initial runs, because initial calls mCPEx.SetSource.
        mCPEx = New ApiException()
        initial()
    End Sub

    ''' <summary>
    ''' Data contract and binary deserialization do not run the constructor, so fields absent from
    ''' the stream can be Nothing. Only the two signatures and SplitEngagementId are filled in here,
    ''' not the Identity properties or Percentage.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()> _
    Private Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        If CreatedBy Is Nothing Then CreatedBy = New Albezo.CommonServices.DataTypes.Signature
        If UpdatedBy Is Nothing Then UpdatedBy = New Albezo.CommonServices.DataTypes.Signature
        If SplitEngagementId Is Nothing Then SplitEngagementId = String.Empty
    End Sub
#End Region
End Class
