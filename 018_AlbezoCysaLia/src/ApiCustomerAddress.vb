' Customer address exposed through a COM dual interface. Every public property reads and writes a
' keyed store (mCPVars) rather than a field; initial registers each key's metadata there and then
' assigns defaults. SetPropertiesByXML loads an XML string into the store: it optionally
' reinitializes, takes the bypassmetadatacheck switch out of the document and passes the
' customeraddress node on to xmlNodeToEntity. Errors are gathered on a cloned ApiException and
' merged into mCPEx, which also writes the logs. The method reports the outcome as 0 or -9 instead
' of throwing.
Imports Albezo.Base.BusinessBase
Imports Csla
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices
Imports System.Xml

<Runtime.InteropServices.Guid("58254362-CC82-4b59-A78B-604817EF0789")> _
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Partial Public Class ApiCustomerAddress
    Inherits APIBase
    Implements ICustomerAddressBase, IWorkLocation

    ''' <summary>
    ''' Same value as the Guid attribute on the class, available inside the assembly.
    ''' </summary>
    Friend Const ClassId As String = "58254362-CC82-4b59-A78B-604817EF0789"
    Private Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"

    Private _Entity As CPEntity = CPEntity.Customer
    Private _oAPIMetadata As ApiMetadata

    Private _Action As CPObjectAction

#Region "Private Varibles"

    Private _AddressLine As String = String.Empty
    Private _City As String = String.Empty
    Private _Country As New Identity
    Private _PostalCode As String = String.Empty
    Private _StateProvince As New Identity

    Private _WorkLocation As New Identity
    Private _WorkLocationGroup As New Identity

    Private _AddressLine2 As String = String.Empty
    Private _AddressLine3 As String = String.Empty

#End Region

#Region "Public properties"


    Public Property AddressLine() As String Implements ICustomerAddressBase.AddressLine
        Get
            ' IIf evaluates both branches, so GetProperty runs twice. A key with no value reads as
            ' an empty string instead of Nothing; the other string getters follow the same
            ' pattern.
            Return IIf(mCPVars.GetProperty("AddressLine") Is Nothing, String.Empty, mCPVars.GetProperty("AddressLine"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("AddressLine", System.Data.DbType.String, Value, "", "addressline")
        End Set
    End Property


    Public Property City() As String Implements ICustomerAddressBase.City
        Get
            Return IIf(mCPVars.GetProperty("City") Is Nothing, String.Empty, mCPVars.GetProperty("City"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("City", System.Data.DbType.String, Value, "", "city")
        End Set
    End Property


    Public Property Country() As Identity Implements ICustomerAddressBase.Country
        Get
            ' No Nothing guard here; the value is the Identity that initial or a caller stored.
            Return mCPVars.GetProperty("Country")
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("Country", value)
        End Set
    End Property


    Public Property PostalCode() As String Implements ICustomerAddressBase.PostalCode
        Get
            Return IIf(mCPVars.GetProperty("PostalCode") Is Nothing, String.Empty, mCPVars.GetProperty("PostalCode"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("PostalCode", System.Data.DbType.String, Value, "", "postalcode")
        End Set
    End Property


    Public Property StateProvince() As Identity Implements ICustomerAddressBase.StateProvince
        Get
            Return mCPVars.GetProperty("StateProvince")
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("StateProvince", value)
        End Set
    End Property


    Public Property WorkLocation() As Identity Implements IWorkLocation.WorkLocation
        Get
            Return mCPVars.GetProperty("WorkLocation")
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("WorkLocation", value)
        End Set
    End Property


    Public Property WorkLocationGroup() As Identity Implements IWorkLocation.WorkLocationGroup
        Get
            Return mCPVars.GetProperty("WorkLocationGroup")
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("WorkLocationGroup", value)
        End Set
    End Property


    Public Property AddressLine2() As String Implements ICustomerAddressBase.AddressLine2
        Get
            Return IIf(mCPVars.GetProperty("AddressLine2") Is Nothing, String.Empty, mCPVars.GetProperty("AddressLine2"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("AddressLine2", System.Data.DbType.String, Value, "", "addressline2")
        End Set
    End Property


    Public Property AddressLine3() As String Implements ICustomerAddressBase.AddressLine3
        Get
            Return IIf(mCPVars.GetProperty("AddressLine3") Is Nothing, String.Empty, mCPVars.GetProperty("AddressLine3"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("AddressLine3", System.Data.DbType.String, Value, "", "addressline3")
        End Set
    End Property


#End Region

#Region "Long string bypass"

    Public Property BypassMetadataCheck() As CPMetadataCheck

        Get

            ' The setter stores lowercase names, so this matches lowercase text only. If the key
            ' is unset or holds any other text, the getter falls through to CHECKALL.
            If mCPVars.HasValue("BypassMetadataCheck") Then

                Select Case mCPVars.GetProperty("BypassMetadataCheck").ToString()

                    Case "bypassall"
                        Return CPMetadataCheck.BYPASSALL

                    Case "checkall"
                        Return CPMetadataCheck.CHECKALL

                    Case "onlymandatory"
                        Return CPMetadataCheck.ONLYMANDATORY

                End Select

            End If

            Return CPMetadataCheck.CHECKALL

        End Get

        Set(ByVal value As CPMetadataCheck)
            ' Stored under the common-services name of the value (checkall, bypassall, onlymandatory), which the getter reads.
            mCPVars.SetProperty("BypassMetadataCheck", System.Data.DbType.String, CType(value, Albezo.CommonServices.BO.CPMetadataCheck).ToString.ToLower, , "bypassmetadatacheck")
        End Set

    End Property

#End Region

    ''' <summary>
    ''' Sets up the store, exception and connection holders first, because the property setters
    ''' below write into mCPVars. Each key is registered with its property name, a label, the
    ''' lowercase tag that the setters also pass, and a DbType; Identity-valued keys use
    ''' DbType.Object.
    ''' </summary>
    Private Sub initial()

        mCPVars = New CPVariable
        mCPEx = New ApiException
        mCPCon = New ApiConnection

        mCPVars.SetMetadata("AddressLine", "Address", "addressline", System.Data.DbType.String)
        mCPVars.SetMetadata("AddressLine2", "Address", "addressline2", System.Data.DbType.String)
        mCPVars.SetMetadata("AddressLine3", "Address", "addressline3", System.Data.DbType.String)
        mCPVars.SetMetadata("City", "City", "city", System.Data.DbType.String)
        mCPVars.SetMetadata("StateProvince", "Prov", "stateprovince", System.Data.DbType.Object)
        mCPVars.SetMetadata("Country", "Country", "country", System.Data.DbType.Object)
        mCPVars.SetMetadata("PostalCode", "PostalCode", "postalcode", System.Data.DbType.String)

        mCPVars.SetMetadata("WorkLocation", "WorkLocation", "WorkLocation", System.Data.DbType.Object)
        mCPVars.SetMetadata("WorkLocationGroup", "WorkLocationGroup", "WorkLocationGroup", System.Data.DbType.Object)

        mCPVars.SetMetadata("BypassMetadataCheck", String.Empty, "bypassmetadatacheck", System.Data.DbType.String)

        _oAPIMetadata = New ApiMetadata

        ' Defaults are written through the properties, so the store holds a value for every key.
        ' String keys get empty strings and Identity keys get a fresh Identity, so later getters
        ' do not return Nothing.
        Me.AddressLine = String.Empty
        Me.AddressLine2 = String.Empty
        Me.AddressLine3 = String.Empty
        Me.City = String.Empty

        Me.StateProvince = New Identity(_NULLGUID)
        Me.Country = New Identity(String.Empty)
        Me.PostalCode = String.Empty

        Me.WorkLocation = New Identity(_NULLGUID)
        Me.WorkLocationGroup = New Identity(_NULLGUID)

        ' Stored as the text checkall via the setter.
        Me.BypassMetadataCheck = CPMetadataCheck.CHECKALL

    End Sub

    ''' <summary>
    ''' Numeric input: "1" gives BYPASSALL, "2" gives ONLYMANDATORY, and any other number, for
    ''' example "3" or "0", gives CHECKALL. Text input: "BypassAll" and "OnlyMandatory" map to their
    ''' values and anything else gives CHECKALL.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPMetadataCheck

        If bisInputNumeric = True Then

            Select Case CStr(oSwitchSetting)

                Case "1"
                    Return CPMetadataCheck.BYPASSALL

                Case "2"
                    Return CPMetadataCheck.ONLYMANDATORY

                Case Else

                    Return CPMetadataCheck.CHECKALL

            End Select

        Else

            Select Case oSwitchSetting.ToString()

                Case "BypassAll"
                    Return CPMetadataCheck.BYPASSALL

                Case "OnlyMandatory"
                    Return CPMetadataCheck.ONLYMANDATORY

                Case Else
                    Return CPMetadataCheck.CHECKALL

            End Select

        End If

    End Function

    ''' <summary>
    ''' Returns 0 on success and -9 if any step throws. With the default bNotInitialize = True,
    ''' properties missing from the XML keep their current values.
    ''' </summary>
    Public Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer

        SetPropertiesByXML = 0

        ' The current stack frame is given to the local error clone through SetSource before any
        ' work starts.
        Dim oException As New System.Diagnostics.StackFrame
        Dim moLocalClone As ApiException = mCPEx.Clone()

        Dim sEntityName As String = String.Empty
        Dim sPropName As String = String.Empty

        Dim xmlDoc As New Xml.XmlDocument
        Dim sNodeName As String = String.Empty

        Try

            moLocalClone.SetSource(oException)
            oException = Nothing

            ' Example: "<root><customeraddress>…</customeraddress></root>" becomes
            ' "<customeraddress>…</customeraddress>", which is then the document element. Only the
            ' exact "<root>" and "</root>" tags are removed.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", "")
                sXML = sXML.Replace("</root>", "")
            End If

            xmlDoc.LoadXml(COMUtility.CleanXMLString(sXML))


            ' Passing False resets everything to defaults after the XML is parsed. Because initial
            ' also creates a new mCPEx, the Finally block merges errors into that new instance.
            If Not bNotInitialize Then Call initial()

            ' The text of the switch is checked with IsNumeric, so "1" and "BypassAll" both select
            ' BYPASSALL. Without the node, the switch is forced back to CHECKALL rather than kept.
            If xmlDoc.SelectSingleNode("//bypassmetadatacheck") Is Nothing = False Then
                Dim sSwitchSetting As String = String.Empty

                sSwitchSetting = xmlDoc.SelectSingleNode("//bypassmetadatacheck").InnerText
                Me.BypassMetadataCheck = Me.BypassMetadataCheckConvert(sSwitchSetting, IsNumeric(sSwitchSetting))


                ' RemoveChild only succeeds when the switch node is a direct child of the document
                ' element; otherwise it throws and the method returns -9.
                xmlDoc.DocumentElement.RemoveChild(xmlDoc.SelectSingleNode("//bypassmetadatacheck"))
            Else
                Me.BypassMetadataCheck = CPMetadataCheck.CHECKALL
            End If

            ' The customeraddress node is looked up anywhere in the document. If none exists,
            ' Nothing is passed.
            Call xmlNodeToEntity(xmlDoc.SelectSingleNode("//customeraddress"), False)

            SetPropertiesByXML = 0

            xmlDoc.RemoveAll()

        Catch ex As Exception

            SetPropertiesByXML = -9

            ' The error is recorded on the local clone only; mCPEx receives it in Finally.
            Call moLocalClone.CopyError(ex, True)

        Finally

            ' Runs on success and on failure: merge into mCPEx, write the logs, then dispose the
            ' clone.
            Call mCPEx.CopyError(moLocalClone, False)

            Call mCPEx.WriteLogs(False)

            Call moLocalClone.Dispose()

            xmlDoc = Nothing
        End Try


    End Function

#Region "New"

    ''' <summary>
    ''' Every new address leaves this constructor with default property values and a
    ''' BypassMetadataCheck of CHECKALL, all set by initial.
    ''' </summary>
    Public Sub New()

        mCPEx = New ApiException

        Call Me.initial()

    End Sub
#End Region

End Class
