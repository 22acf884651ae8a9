' Exposes resource operations as ASMX web methods, each of which hands its work to an ApiResource
' business object. Every method follows the same sequence: register the current stack frame and
' its parameters with the inherited mWSEx, check inputs, attach a connection from getConnection to
' an ApiResource, call the matching ApiResource method, and merge that object's CPException into
' mWSEx. Exceptions are caught rather than passed on; integer methods then return mWSEx.Number,
' most string methods an empty string, and dataset methods Nothing. In the Finally block the
' errors gathered in mWSEx are copied into the response wrapper's WSException, the logs are
' written, and the working object is released.
Option Strict On
Option Explicit On

Imports System.Web.Services
Imports Albezo.Base.UIBase
Imports Albezo.CysaLia
Imports Albezo.Base.Types

''' <summary>
''' The namespace in this attribute qualifies the service's SOAP messages and generated contract, so
''' changing it changes what existing clients must send.
''' </summary>
<WebService(Namespace:="http://albezo.com/albezo/BrareLia/Resource")> _
Public Class Resource
  Inherits WSBase

  ''' <summary>
  ''' Response wrapper that pairs an ApiResource with the error information that WSReturnBase
  ''' carries. GetById and SetPropertiesByXml return it, and they leave value as Nothing when the
  ''' lookup or the XML load does not succeed.
  ''' </summary>
  Public Class WSResource
    Inherits WSReturnBase

    Private _value As ApiResource

    Public Property value() As ApiResource
      Get
        Return _value
      End Get
      Set(ByVal Value As ApiResource)
        _value = Value
      End Set
    End Property
  End Class

#Region " Component Designer generated code "

  Public Sub New()
    MyBase.New()

    'This call is required by the Web Services Designer.
    InitializeComponent()

    'Add your own initialization code after the InitializeComponent() call

  End Sub

  'Required by the Web Services Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Web Services Designer
  'It can be modified using the Web Services Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    components = New System.ComponentModel.Container()
  End Sub

  ''' <summary>
  ''' Disposes the designer container only when disposing is True, and always hands control to the
  ''' base class afterwards so its own cleanup still runs.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    'CODEGEN: This procedure is required by the Web Services Designer
    'Do not modify it using the code editor.
    If disposing Then
      If Not (components Is Nothing) Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

#End Region

  ''' <summary>
  ''' Working object shared by the web methods of this instance. Every method except GetIdByUDFText
  ''' assigns it before use and sets it back to Nothing in its Finally block, so no call picks up an
  ''' object left by an earlier call.
  ''' </summary>
  Private apiObj As ApiResource

#Region "Standard Ap Functions"

  ''' <summary>
  ''' Takes a complete ApiResource from the caller instead of building a new one, so its properties
  ''' arrive already filled by deserialization and the service adds only the connection. sId is
  ''' ByRef, so any value that ApiResource.Add assigns to it reaches the caller's variable. On
  ''' success, value holds Add's result; after an exception it holds mWSEx.Number.
  ''' </summary>
  <WebMethod()> _
     Public Function Add(ByRef sId As String, ByVal oResource As ApiResource) As WSInt32

    '----------
    ' Reason        : For Group,General Activity & Practices related change
    '-----------

    Dim oReturn As New WSInt32

    ' A StackFrame created with no arguments describes the method that creates it, so mWSEx
    ' records which web method is running. Every method here begins this way.
    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sId, "sId:")
      ' A Nothing resource is reported as Missing_Invalid_Parameter before the object is touched
      ' below.
      If oResource Is Nothing Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")

      apiObj = oResource
      ' The connection is always supplied on the server side, so a caller's object never brings
      ' its own. Every ApiResource call in this class runs against the connection set this way.
      apiObj.CPConnection = getConnection()
      oReturn.value = apiObj.Add(sId)

      ' This passes on errors that the business object recorded without throwing, so a failure
      ' that does not raise an exception still reaches the response.
      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      ' After an exception the business object may also hold its own error. The IsNot Nothing
      ' guard covers failures that happen before apiObj is assigned.
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      ' Integer wrappers carry the error number in value, so a caller that reads only value still
      ' sees which error occurred.
      oReturn.value = mWSEx.Number
    Finally
      ' Setting the shared field to Nothing ends this call's use of the object. The response keeps
      ' whatever it was already given.
      apiObj = Nothing
      ' Errors are copied into the response here, after both the success path and the failure
      ' path, so WSException is filled the same way in either case. The logs are written last so
      ' they include everything this call recorded.
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn

  End Function

  ''' <summary>
  ''' Builds a new ApiResource and deletes by id. The id must be non-empty and pass
  ''' COMUtility.IsValidId. Because Or does not short-circuit, IsValidId is called even when the id
  ''' is empty.
  ''' </summary>
  <WebMethod()> _
       Public Function Delete(ByVal sId As String) As WSInt32
    Dim oReturn As New WSInt32

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sId, "sId:")

      '''''''''''''''''' Parameters ''''''''''''''''''
      If sId.Length = 0 Or Not COMUtility.IsValidId(sId) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()
      oReturn.value = apiObj.Delete(sId)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = mWSEx.Number
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  ''' <summary>
  ''' Starts value at False and resets it to False in the catch, so an exception never reads as an
  ''' existing resource. Only emptiness of sId is checked here.
  ''' </summary>
  <WebMethod()> _
  Public Function Exists(ByVal sId As String) As WSBoolean
    Dim oReturn As New WSBoolean

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      oReturn.value = False
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sId, "sId:")

      '''''''''''''''''' Parameters ''''''''''''''''''
      If sId.Length = 0 Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.Exists(sId)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = False
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn

  End Function

  ''' <summary>
  ''' Loads the record into a new ApiResource and returns that same object as value when
  ''' ApiResource.GetById returns 0. Any other status is reported as error -9 with the id in the
  ''' message, and value stays Nothing.
  ''' </summary>
  <WebMethod()> _
  Public Function GetById(ByVal sId As String) As WSResource
    Dim oReturn As New WSResource

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sId, "sId:")

      '''''''''''''''''' Parameters ''''''''''''''''''
      If sId.Length = 0 Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      If apiObj.GetById(sId) <> 0 Then
        mWSEx.SetError(-9, "Error retrieving data for ResourceId: " & sId, True, "")
      Else
        ' Setting apiObj to Nothing later does not affect this reference, so the loaded object
        ' still goes back to the caller.
        oReturn.value = apiObj
      End If

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      ' Makes sure a failed call never returns a partly loaded object.
      oReturn.value = Nothing
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn

  End Function

  ''' <summary>
  ''' iRetRows is passed unchanged to ApiResource.GetList and logged through CStr, with no range
  ''' check here. Setting value to Nothing first means an exception before or during the call
  ''' returns no dataset.
  ''' </summary>
  <WebMethod()> _
  Public Function GetList(ByVal iRetRows As Int16) As WSDataSet
    Dim oReturn As New WSDataSet

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, CStr(iRetRows), "iRetRows:")
      oReturn.value = Nothing

      '''''''''''''''''' Parameters ''''''''''''''''''

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.GetList(iRetRows)
      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)

    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn

  End Function

  ''' <summary>
  ''' Like Add, this works on the object supplied by the caller instead of a newly loaded one, and
  ''' it logs no parameters. A Nothing oResource makes the next line throw; in the catch, apiObj is
  ''' still Nothing, so the guard skips the business-object error copy.
  ''' </summary>
  <WebMethod()> _
  Public Function Update(ByVal oResource As ApiResource) As WSInt32
    Dim oReturn As New WSInt32

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try

      apiObj = oResource
      apiObj.CPConnection = getConnection()
      oReturn.value = apiObj.Update()

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = mWSEx.Number
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn

  End Function


#End Region


  ''' <summary>
  ''' Logs both inputs before checking them. The check raises Missing_Invalid_Parameter only when
  ''' the id is empty and IsDate also rejects the date, because both conditions are joined by And.
  ''' </summary>
  <WebMethod()> _
  Public Function CanUnassign(ByVal sResourceId As String, ByVal dEffDate As Date) As WSInt32
    Dim oReturn As New WSInt32

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sResourceId, "sId:")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, CStr(dEffDate), "dEffDate:")

      '''''''''''''''''' Parameters ''''''''''''''''''
      If sResourceId.Length = 0 And Not IsDate(dEffDate) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.CanUnassign(sResourceId, dEffDate)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = mWSEx.Number
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  ''' <summary>
  ''' Both workgroup values are logged and passed on unchecked, so either may be empty. The
  ''' filtering is left entirely to ApiResource.GetAllByWorkgroup.
  ''' </summary>
  <WebMethod()> _
  Public Function GetAllByWorkgroup(ByVal sWorkgroupId As String, ByVal sWorkgroupName As String) As WSDataSet
    Dim oReturn As New WSDataSet

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sWorkgroupId, "sWorkgroupId:")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sWorkgroupName, "sWorkgroupName:")
      oReturn.value = Nothing
      '''''''''''''''''' Parameters ''''''''''''''''''
      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.GetAllByWorkgroup(sWorkgroupId, sWorkgroupName)
      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)

    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  ''' <summary>
  ''' Takes no inputs. value is set to Nothing first, so an exception returns no dataset.
  ''' </summary>
  <WebMethod()> _
  Public Function GetAllNames() As WSDataSet
    Dim oReturn As New WSDataSet

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try

      oReturn.value = Nothing
      '''''''''''''''''' Parameters ''''''''''''''''''

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.GetAllNames()
      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)

    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  '----------
  ' Reason        : This Function returns the xml required for Add/Update Resource
  '-----------
  <WebMethod()> _
  Public Function GetByXML(ByVal sXML As String, ByVal sResourceId As String) As WSString
    ' Returns the XML string that ApiResource.GetByXML builds from sXML and sResourceId. Neither
    ' input is checked, and the log records the literal text "sXML" in place of the content. An
    ' exception returns an empty string.
    Dim oReturn As New WSString()

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "sXML", "sXML:")

      '''''''''''''''''' Parameters ''''''''''''''''''

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.GetByXML(sXML, sResourceId)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = String.Empty
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  '-----------INC0043457 - Usage of Resource API within Timesheet API
  <WebMethod()> _
  Public Function GetFullName(ByVal sFirstName As String, ByVal sMiddleName As String, ByVal sLastName As String) As WSString
    ' The three name parts are logged with a "Value: " prefix and passed unchanged to
    ' ApiResource.GetFullName, which assembles the result. No part is checked, and an exception
    ' returns an empty string.
    Dim oReturn As New WSString()

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "Value: " & sFirstName, "sFirstName")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "Value: " & sMiddleName, "sMiddleName")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "Value: " & sLastName, "sLastName")

      '''''''''''''''''' Parameters ''''''''''''''''''

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.GetFullName(sFirstName, sMiddleName, sLastName)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = String.Empty
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
    '------------End
  End Function

  ''' <summary>
  ''' The check fails only when both halves hold: the resource id is empty or invalid, and the rate
  ''' id is non-empty and invalid. For example, with sResourceId = "" and sResourceRateId = "", the
  ''' second half is False, so no error is raised and both values reach GetRate.
  ''' </summary>
  <WebMethod()> _
  Public Function GetRate(ByVal sResourceRateId As String, ByVal sResourceId As String) As WSString
    Dim oReturn As New WSString()

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sResourceId, "sResourceId")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sResourceRateId, "sResourceRateId")
      '''''''''''''''''' Parameters ''''''''''''''''''
      If (sResourceId.Length = 0 Or Not COMUtility.IsValidId(sResourceId)) And ((sResourceRateId.Length > 0) AndAlso Not COMUtility.IsValidId(sResourceRateId)) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameters", True, "")

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.GetRate(sResourceRateId, sResourceId)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = String.Empty
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  ''' <summary>
  ''' The name is required. An empty format is replaced by "111" before the call, so ApiResource
  ''' always receives a format. For example, ("abc", "") is passed on as ("abc", "111").
  ''' </summary>
  <WebMethod()> _
  Public Function GetResourceIdsByName(ByVal sResourceName As String, ByVal sNameFormat As String) As WSDataSet
    Dim oReturn As New WSDataSet

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      oReturn.value = Nothing
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "Value: " & sResourceName, "sResourceName")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "Value: " & sNameFormat, "sNameFormat")

      '''''''''''''''''' Parameters ''''''''''''''''''

      If sResourceName.Length = 0 Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
      If sNameFormat.Length = 0 Then sNameFormat = "111"

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.GetResourceIdsByName(sResourceName, sNameFormat)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)

    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  ''' <summary>
  ''' Requires a non-empty user-defined id. value starts as Nothing, so a failure returns no
  ''' dataset.
  ''' </summary>
  <WebMethod()> _
  Public Function GetResourcesByUserDefinedId(ByVal sUserDefinedId As String) As WSDataSet
    Dim oReturn As New WSDataSet

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      oReturn.value = Nothing
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "Value: " & sUserDefinedId, "sUserDefinedId")

      '''''''''''''''''' Parameters ''''''''''''''''''

      If sUserDefinedId.Length = 0 Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.GetResourcesByUserDefinedId(sUserDefinedId)
      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  ''' <summary>
  ''' Takes no inputs and returns the dataset from ApiResource.GetResTypes, or Nothing after an
  ''' exception.
  ''' </summary>
  <WebMethod()> _
  Public Function GetResTypes() As WSDataSet
    Dim oReturn As New WSDataSet

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      oReturn.value = Nothing
      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()
      oReturn.value = apiObj.GetResTypes()
      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function


  '----------
  ' Reason        : Changeed for TFS 7569 - Add new custom IF to get current date and time
  '-----------
  <WebMethod()> _
  Public Function GetUDF(ByVal sWorkgroupId As String, ByVal sActionResourceId As String, ByVal sResourceId As String, ByVal retOption As Byte) As WSString
    ' retOption arrives as a Byte and is cast to CPUDFReturnType for the call. The workgroup id is
    ' required unless retOption equals CPUDFReturnType_GETDATETIME. For example, GETDATETIME with
    ' an empty workgroup passes the check, while any other option with an empty workgroup raises
    ' Missing_Invalid_Parameter. Only sWorkgroupId is logged.
    Dim oReturn As New WSString()

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "Value: " & sWorkgroupId, "sWorkgroupId")
      '''''''''''''''''' Parameters ''''''''''''''''''
      If (retOption <> CPUDFReturnType.CPUDFReturnType_GETDATETIME) And (sWorkgroupId.Length = 0) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()
      oReturn.value = apiObj.GetUDF(sWorkgroupId, sActionResourceId, sResourceId, CType(retOption, CPUDFReturnType))

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = String.Empty
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  <WebMethod()> _
  Public Function GetUDFCodeOptions(ByVal sResourceId As String, ByVal sCodeName As String, ByVal sSearchString As String) As WSString
    ' The resource id does not go in as an argument. It is set on ApiResource.ResourceId before
    ' GetUDFCodeOptions runs with the code name and search text. The check requires a valid id and
    ' a non-empty code name.
    Dim oReturn As New WSString

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sResourceId, "sResourceId")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "Value: " & sCodeName, "sCodeName")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "Value: " & sSearchString, "sSearchString")

      '''''''''''''''''' Parameters ''''''''''''''''''
      If (Not COMUtility.IsValidId(sResourceId)) Or sCodeName.Length = 0 Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameters", True, "")

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      ' IIf evaluates both arms and returns Object, so CStr is needed under Option Strict. An id
      ' that fails IsValidId is stored as an empty string.
      apiObj.ResourceId = CStr(IIf(COMUtility.IsValidId(sResourceId), sResourceId, ""))
      oReturn.value = apiObj.GetUDFCodeOptions(sCodeName, sSearchString)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = String.Empty
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  ''' <summary>
  ''' Rejects an empty id, then applies the two-argument IsValidId overload before loading workgroup
  ''' information for the resource.
  ''' </summary>
  <WebMethod()> _
  Public Function GetWorkgroupInfo(ByVal ResId As String) As WSDataSet
    Dim oReturn As New WSDataSet

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      oReturn.value = Nothing
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, ResId, "ResId")

      '''''''''''''''''' Parameters ''''''''''''''''''

      If ResId.Length = 0 Or Not COMUtility.IsValidId(ResId, True) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.GetWorkgroupInfo(ResId)
      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  ''' <summary>
  ''' Takes no inputs. Unlike the other string methods, the catch leaves value as it was rather than
  ''' setting it to an empty string.
  ''' </summary>
  <WebMethod()> _
  Public Function GetXMLStructure() As WSString
    Dim oReturn As New WSString()

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try

      '''''''''''''''''' Parameters ''''''''''''''''''

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()
      oReturn.value = apiObj.GetXMLStructure()

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)

    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  ''' <summary>
  ''' bCheckIfUnassigned is passed straight to ApiResource.UnassignResource. The id must be
  ''' non-empty, and only the id is logged.
  ''' </summary>
  <WebMethod()> _
  Public Function UnassignResource(ByVal sResourceId As String, ByVal dEffectiveDate As Date, ByVal bCheckIfUnassigned As Boolean) As WSInt32
    Dim oReturn As New WSInt32

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "Value: " & sResourceId, "sResourceId:")

      '''''''''''''''''' Parameters ''''''''''''''''''

      If (sResourceId.Length = 0 Or Not IsDate(dEffectiveDate)) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.UnassignResource(sResourceId, dEffectiveDate, bCheckIfUnassigned)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = mWSEx.Number
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn

  End Function

  ''' <summary>
  ''' The XML is required, but the id may be blank: the validity check applies only when the trimmed
  ''' id is non-empty. For example, sResourceId = "   " passes, while a non-blank id that fails
  ''' IsValidId raises Missing_Invalid_Parameter. The log records placeholder text instead of the
  ''' XML.
  ''' </summary>
  <WebMethod()> _
   Public Function UpdateByXML(ByVal sXML As String, ByVal sResourceId As String) As WSInt32
    Dim oReturn As New WSInt32

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "XML String", "sXML:")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "Value: " & sResourceId, "sResourceId:")

      '''''''''''''''''' Parameters ''''''''''''''''''

      If (sXML.Length = 0 Or (Trim(sResourceId).Length > 0 And Not COMUtility.IsValidId(sResourceId))) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.UpdateByXML(sXML, sResourceId)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = mWSEx.Number
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn

  End Function

  ''' <summary>
  ''' Neither argument is logged or checked here. Both go unchanged to ApiResource.UpdateLoginInfo.
  ''' </summary>
  <WebMethod()> _
  Public Function UpdateLoginInfo(ByVal sId As String, _
                                  ByVal sNtLogin As String) As WSInt32
    Dim oReturn As New WSInt32

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.UpdateLoginInfo(sId, sNtLogin)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = mWSEx.Number
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try

    Return oReturn
  End Function

  ''' <summary>
  ''' Requires a non-empty rate XML. The log records placeholder text rather than the XML itself.
  ''' </summary>
  <WebMethod()> _
  Public Function UpdateRates(ByVal sRateXML As String) As WSInt32
    Dim oReturn As New WSInt32

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "XML String", "sRateXML:")

      '''''''''''''''''' Parameters ''''''''''''''''''

      If sRateXML.Length = 0 Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.UpdateRates(sRateXML)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = mWSEx.Number
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try

    Return oReturn

  End Function

  ''' <summary>
  ''' Only the resource id is checked. The roles and features strings may be empty, and both are
  ''' logged in full.
  ''' </summary>
  <WebMethod()> _
  Public Function UpdateRolesAndFeatures(ByVal sResourceId As String, ByVal sRoles As String, ByVal sFeatures As String) As WSInt32
    Dim oReturn As New WSInt32

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sResourceId, "sResourceId:")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sRoles, "sRoles:")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sFeatures, "sFeatures:")

      '''''''''''''''''' Parameters ''''''''''''''''''
      If Not COMUtility.IsValidId(sResourceId) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
      '''''''''''''''''''''''''''''''''''''''''''''''''

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.UpdateRolesAndFeatures(sResourceId, sRoles, sFeatures)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = mWSEx.Number
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try

    Return oReturn
  End Function

  <WebMethod()> _
   Public Function UpdateWebPassword(ByVal sResourceId As String, ByVal sPassword As String) As WSInt32
    Dim oReturn As New WSInt32

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sResourceId, "sResourceId:")
      ' A fixed mask is logged in place of the password, so its value never reaches the log.
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "********", "sPassword:")

      '''''''''''''''''' Parameters ''''''''''''''''''
      If Not COMUtility.IsValidId(sResourceId) Or (sPassword.Length = 0) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
      '''''''''''''''''''''''''''''''''''''''''''''''''

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()

      oReturn.value = apiObj.UpdateWebPassword(sResourceId, sPassword)

      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = mWSEx.Number
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try

    Return oReturn

  End Function

  ''' <summary>
  ''' Loads a new ApiResource from XML, passing bNotInitialize through unchanged. A result of 0
  ''' returns the populated object; any other result becomes the error number in SetError and value
  ''' stays Nothing.
  ''' </summary>
  <WebMethod()> _
   Public Function SetPropertiesByXml(ByVal sXML As String, ByVal bNotInitialize As Boolean) As WSResource
    Dim iResult As New WSInt32
    Dim oReturn As New WSResource()

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "ApiResource object", "oApiresource")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sXML, "sXML")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, CStr(bNotInitialize), "bNotInitialize")

      '''''''''''''''''' Parameters ''''''''''''''''''
      If sXML.Length = 0 Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")

      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()
      iResult.value = apiObj.SetPropertiesByXML(sXML, bNotInitialize)
      If iResult.value = 0 Then
        oReturn.value = apiObj
      Else
        mWSEx.SetError(iResult.value, "Error in SetPropertiesByXML", True, "")
      End If
      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      ' iResult is local and is not returned, so after an exception the caller learns of the error
      ' only through WSException.
      iResult.value = mWSEx.Number
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function

  '----------
  ' Reason        : For New Group,General Activity & Practices related change
  '-----------
  <WebMethod()> _
  Public Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32

    ' sId is ByRef, so any id that ApiResource.CreateByXML assigns to it reaches the caller's
    ' variable. Unlike UpdateByXML, the full XML is logged.
    Dim oReturn As New WSInt32

    mWSEx.SetSource(New System.Diagnostics.StackFrame)
    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sXML, "sXML String:")
      If sXML.Length = 0 Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()
      oReturn.value = apiObj.CreateByXML(sXML, sId)
      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = mWSEx.Number
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn

  End Function

  '----------
  ' Reason        : For New OLS Checklist Reference supprot MCP for Operation Desktop
  '-----------
  <WebMethod()> _
  Public Function GetDefaultEffDate(ByVal sResourceId As String) As WSDate

    ' One StackFrame is shared by mWSEx and the response's WSException so both record the same
    ' method. Unlike most methods here, the Finally block copies errors only when mWSEx.HasError
    ' is True, and it releases apiObj after the logs are written.
    Dim oFrame As New System.Diagnostics.StackFrame
    mWSEx.SetSource(oFrame)

    Dim oReturn As New WSDate
    oReturn.WSException.SetSource(oFrame)

    Try
      '''''''''''''''''' Parameters ''''''''''''''''''
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sResourceId, "sResourceId:")
      If Not COMUtility.IsValidId(sResourceId) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sResourceId]", True, "")


      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()
      oReturn.value = apiObj.GetDefaultEffDate(sResourceId)
      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = Nothing
    Finally
      If mWSEx.HasError() Then oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
      apiObj = Nothing
    End Try
    Return oReturn

  End Function


  '----------
  ' Reason        : To Get Resource id by resource UDF value
  '-----------
  <WebMethod()> _
  Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString

    ' Uses a local ApiResource created before the Try instead of the shared field. The catch can
    ' therefore read its CPException without a Nothing guard, and apiObj is never touched.
    Dim oFrame As New System.Diagnostics.StackFrame
    mWSEx.SetSource(oFrame)

    Dim oReturn As New WSString()
    oReturn.WSException.SetSource(oFrame)

    Dim oCS As New ApiResource()

    Try

      '''''''''''''''''' Parameters ''''''''''''''''''
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sUDFField, "sUDFField:")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, sUDFValue, "sUDFValue:")
      oCS.CPConnection = getConnection()
      oReturn.value = oCS.GetIdByUDFText(sUDFField, sUDFValue)

      mWSEx.CopyError(oCS.CPException, False)

    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If oCS.CPException.HasError Then mWSEx.CopyError(oCS.CPException, False)
      oReturn.value = String.Empty
    Finally
      If mWSEx.HasError() Then oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
      oCS = Nothing
    End Try
    Return oReturn
  End Function


  <WebMethod()> _
  Public Function SaveUDF(ByVal sXML As String, ByVal bypassMetadata As CPMetadataCheck) As WSInt32

    Dim oReturn As New WSInt32()
    ' value starts at -1 and is set to Missing_Invalid_Parameter when the XML is empty. If
    ' execution reaches the ApiResource call, its result replaces either value. bypassMetadata is
    ' logged through CStr and passed unchanged.
    oReturn.value = -1

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, "UDF XML String", "sXML:")
      mWSEx.SetLogs(CPLogLevelType.FunctionParams, CStr(bypassMetadata), "bypassMetadata:")

      '''''''''''''''''' Parameters ''''''''''''''''''
      If sXML.Length = 0 Then
        oReturn.value = ErrorNumber.Missing_Invalid_Parameter
        mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
      End If


      apiObj = New ApiResource
      apiObj.CPConnection = getConnection()


      oReturn.value = apiObj.SaveUDF(sXML, bypassMetadata)
      mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
      If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
      oReturn.value = mWSEx.Number
    Finally
      apiObj = Nothing
      oReturn.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try
    Return oReturn
  End Function
End Class
