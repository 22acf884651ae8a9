' Exposes task-assignment operations as SOAP web methods that hand the work to ApiTaskAssignment
' or ApiLookup business objects. Every method follows one sequence: register itself as the source
' on the shared mWSEx, log its inputs at debug-detail level, bind an API object to
' getConnection(), call it, and copy the object's CPException into mWSEx. In Finally it drops the
' API object, copies mWSEx into the result wrapper's WSException and writes the logs. Any
' exception is caught and converted, so callers get errors inside the returned wrapper, not as
' thrown faults.
Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports Albezo.CysaLia
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Configuration
Imports System.Diagnostics
''' <summary>
''' The namespace URI qualifies this service's SOAP messages and WSDL, so clients generated against
''' it depend on it staying the same.
''' </summary>
<WebService(Namespace:="http://albezo.com/albezo/BrareLia/TaskAssignment")> _
Public Class TaskAssignment
    Inherits Albezo.BrareLia.WSBase

#Region " component generates the following code"

    ''' <summary>
    ''' The base constructor runs first, then InitializeComponent creates the designer container
    ''' that Dispose later releases.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()
    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' The container is released only when disposing is True, meaning managed cleanup; the base
    ''' class is then always given the chance to clean up.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Instance field reused by most web methods. Each one sets it to Nothing in Finally, so no
    ''' business object is held after a call returns.
    ''' </summary>
    Private apiObj As Albezo.CysaLia.ApiTaskAssignment

    ''' <summary>
    ''' Result wrapper that adds the fetched business object to the error information WSReturnBase
    ''' carries. GetById fills it through its WSException member.
    ''' </summary>
    Public Class WSTaskAssignment
        Inherits WSReturnBase

        Private _value As Albezo.CysaLia.ApiTaskAssignment

        Public Property value() As Albezo.CysaLia.ApiTaskAssignment
            Get
                Return _value
            End Get
            Set(ByVal Value As Albezo.CysaLia.ApiTaskAssignment)
                _value = Value
            End Set
        End Property
    End Class

    <WebMethod()> _
    Public Function GetById(ByVal sId As String) As WSTaskAssignment
        ' A new StackFrame taken here identifies this method as the source of the errors and log
        ' entries gathered in mWSEx.
        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Dim ws As New WSTaskAssignment()
        Try
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, sId, "sId:")

            ' SetError records the problem but does not return, so the lookup below still runs and
            ' any error it raises is copied as well.
            If Not COMUtility.IsValidId(sId) Then
                mWSEx.SetError(CPErrors.CP_E_ParameterValueInvalid, "[sId]")
            End If

            apiObj = New Albezo.CysaLia.ApiTaskAssignment()
            apiObj.CPConnection = getConnection()
            Dim iRet As Integer = apiObj.GetById(sId)
            mWSEx.CopyError(apiObj.CPException)
            ' Zero is taken as success. On any other code value stays Nothing, and the caller must
            ' read WSException to learn why.
            If iRet = 0 Then
                ws.value = apiObj
            End If
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return ws
    End Function

    <WebMethod()> _
    Public Function Add(ByRef sId As String, ByVal oTaskAssignment As Albezo.CysaLia.ApiTaskAssignment) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Dim res As New WSInt32()
        Try
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, sId, "sId:")
            ' The whole incoming object is serialized to XML only so it can be logged.
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, ApiException.SerializeToXML(oTaskAssignment), "oTaskAssignment:")

            ' An empty id is allowed here and only a non-empty id is checked. With And, IsValidId
            ' is still called for an empty string. A Nothing id throws on Length, and the Catch
            ' below records that exception.
            If sId.Length > 0 And Not COMUtility.IsValidId(sId) Then
                mWSEx.SetError(CPErrors.CP_E_ParameterValueInvalid, "[sId]")
            End If

            ' The object deserialized from the request becomes apiObj itself, so the client's
            ' field values are what Add works on.
            apiObj = oTaskAssignment

            apiObj.CPConnection = getConnection()

            ' The integer returned by the business object's Add goes straight back to the client
            ' as the result code.
            res.value = apiObj.Add(sId)

            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            res.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return res
    End Function

    <WebMethod()> _
    Public Function Delete(ByVal sId As String) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Dim res As New WSInt32()

        Try
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, sId, "sId:")

            ' As in GetById, an invalid id is recorded without stopping the Delete call below.
            If Not COMUtility.IsValidId(sId) Then
                mWSEx.SetError(CPErrors.CP_E_ParameterValueInvalid, "[sId]")
            End If

            apiObj = New Albezo.CysaLia.ApiTaskAssignment()
            apiObj.CPConnection = getConnection()

            ' Delete's integer result code is passed through unchanged; its meaning belongs to
            ' ApiTaskAssignment.
            res.value = apiObj.Delete(sId)

            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            res.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return res
    End Function

    <WebMethod()> _
    Public Function Exists(ByVal sId As String) As WSBoolean
        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Dim res As New WSBoolean()

        Try
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, sId, "sId:")

            If Not COMUtility.IsValidId(sId) Then
                mWSEx.SetError(CPErrors.CP_E_ParameterValueInvalid, "[sId]")
            End If

            apiObj = New Albezo.CysaLia.ApiTaskAssignment()
            apiObj.CPConnection = getConnection()

            ' The boolean comes straight from the business object. If an exception is caught,
            ' value keeps whatever default WSBoolean has.
            res.value = apiObj.Exists(sId)

            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            res.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return res
    End Function

    <WebMethod()> _
    Public Function Update(ByVal oTaskAssignment As Albezo.CysaLia.ApiTaskAssignment) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Dim res As New WSInt32()
        Try
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, ApiException.SerializeToXML(oTaskAssignment), "oTaskAssignment:")

            ' No id is validated here. The object the client sends must carry its own identity,
            ' and Update is called on it directly.
            apiObj = oTaskAssignment

            apiObj.CPConnection = getConnection()

            res.value = apiObj.Update()

            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            res.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return res
    End Function

    <WebMethod()> _
    Public Function GetList(ByVal iRetRows As Short) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Dim res As New WSDataSet()

        Try
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, iRetRows, "iRetRows:")

            apiObj = New ApiTaskAssignment()
            apiObj.CPConnection = getConnection()
            ' iRetRows is passed on unchanged; how a row count is applied, including zero, is left
            ' to ApiTaskAssignment.GetList.
            res.value = apiObj.GetList(iRetRows)

            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            res.WSException.CopyError(mWSEx)

            mWSEx.WriteLogs()
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Get the configured udfs for the TaskAssignment actionKind.
    ''' </summary>
    ''' <param name="retOption">XML or HTML fragment</param>
    ''' <param name="entityId">The task assignment Id.</param>
    ''' <param name="actionResourceId">The logged in resource who wants the information.</param>
    ''' <returns>An XML string if successful</returns>
    <WebMethod()> _
        Public Function GetUDF(ByVal entity As CPEntity, ByVal retOption As CPUDFReturnType, ByVal entityId As String, ByVal actionResourceId As String) As WSString

        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim res As New WSString()
        ' UDF work goes through a local ApiLookup instead of the shared apiObj field, so it is
        ' cleared separately in Finally.
        Dim getUDFApiObj As New Albezo.CysaLia.ApiLookup()
        Try
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, retOption, "retOption:")
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, entityId, "entityId:")
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, actionResourceId, "actionResourceId:")

            getUDFApiObj.CPConnection = getConnection()
            ' The entity argument is not used: the call always passes CPEntity.TaskAssignment,
            ' with an empty string in the fourth position.
            res.value = getUDFApiObj.GetUDF(CPEntity.TaskAssignment, retOption, entityId, "", actionResourceId)
            mWSEx.CopyError(getUDFApiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            getUDFApiObj = Nothing
            res.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Save the UDF group data from the taskAssignment form (UDF tab).
    ''' </summary>
    ''' <param name="sxmlUDF">The UDF data to save.</param>	
    ''' <returns>The result code of the save.</returns>		
    <WebMethod()> _
    Public Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32

        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Dim res As New WSInt32()
        Dim saveUdfApiObj As New Albezo.CysaLia.ApiLookup()
        Try
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, sxmlUDF, "sxmlUDF:")
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, needValidate, "needValidate:")
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, bypassMetadata, "bypassMetadata:")

            saveUdfApiObj.CPConnection = getConnection()
            ' needValidate and bypassMetadata are passed unchanged, so the lookup object alone
            ' decides what validation and metadata checks apply to the XML.
            res.value = saveUdfApiObj.SaveUDF(sxmlUDF, needValidate, bypassMetadata)

            mWSEx.CopyError(saveUdfApiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            saveUdfApiObj = Nothing
            res.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return res
    End Function

    ''' <summary>
    ''' The web method sets the status as complete, in progress or reviewed for the Task
    ''' assigned to the resource .
    ''' </summary>
    ''' <param name="sTaskAssignmentId">Task Assign ID</param>
    ''' <param name="dRemainingHours">it will be datatype with "double"</param>
    ''' <param name="dtForecastStart">it will be datatype with "Date"</param>
    ''' <param name="dtForecastFinish">it will be datatype with "Date"</param>
    ''' <param name="dPercentComplete">it will be datatype with "Double"</param>
    ''' <param name="sResComments">it will be datatype with "string"</param>
    ''' <param name="sMgrComments">it will be datatype with "string"</param>
    ''' <returns>return value ,the sucess value will be true or false. based
    ''' on false condition , it display the Error message</returns>
    <WebMethod()> _
    Public Function StatusTask(ByVal sTaskAssignmentId As String, ByVal dRemainingHours As Double, ByVal dtForecastStart As DateTime, ByVal dtForecastFinish As DateTime, ByVal dPercentComplete As Double, ByVal sResComments As String, ByVal sMgrComments As String) As WSBoolean
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim res As New WSBoolean()

        Try

            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, sTaskAssignmentId, "TaskAssignmentId:")
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, dRemainingHours, "RemainingHours:")
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, dtForecastStart, "ForecastStart:")
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, dtForecastFinish, "ForecastFinish:")
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, dPercentComplete, "PercentComplete:")
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, sResComments, "Resource Comments:")
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, sMgrComments, "Manager Comments:")

            apiObj = New ApiTaskAssignment()
            apiObj.CPConnection = getConnection()
            ' The order differs from the web method's signature: both forecast dates come before
            ' remaining hours here. Keep that in mind when editing either list.
            res.value = apiObj.StatusTask(sTaskAssignmentId, dtForecastStart, dtForecastFinish, dRemainingHours, dPercentComplete, sResComments, sMgrComments)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            res.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return res
    End Function

    <WebMethod()> _
    Public Function GetBaselineHistory(ByVal sTaskAssignmentId As String) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Dim res As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, sTaskAssignmentId, "sTaskAssignmentId:")

            apiObj = New ApiTaskAssignment()
            apiObj.CPConnection = getConnection()
            ' Unlike GetById, the id is not checked with IsValidId before the history lookup.
            res.value = apiObj.GetBaselineHistory(sTaskAssignmentId)

            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally

            apiObj = Nothing
            res.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()


        End Try

        Return res
    End Function

    ' Looks up a task assignment Id by the value of one of its UDF text fields.
    <WebMethod()> _
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
        ' One StackFrame is shared, so mWSEx and the returned wrapper's WSException report the
        ' same source.
        Dim oStackFrame As New StackFrame()
        mWSEx.SetSource(oStackFrame)

        Dim objRet As New WSString()
        objRet.WSException.SetSource(oStackFrame)
        ' A local business object is used here instead of the apiObj field, and it is released at
        ' the end of Finally.
        Dim apiTaskAssignment As New ApiTaskAssignment()

        Try
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, sUDFField, "sUDFField:")
            mWSEx.SetLogs(CPLogLevelType.LogDebugDetail, sUDFValue, "sUDFValue:")

            apiTaskAssignment.CPConnection = getConnection()
            objRet.value = apiTaskAssignment.GetIdByUDFText(sUDFField, sUDFValue)
            mWSEx.CopyError(apiTaskAssignment.CPException)
        Catch ex As System.Exception
            mWSEx.CopyError(ex)
            ' After an exception the caller gets an empty string, not Nothing, together with the
            ' error details.
            objRet.value = String.Empty
        Finally
            ' Unlike the other methods, errors are copied into the result only when mWSEx has one,
            ' so a successful call leaves WSException as SetSource left it.
            If (mWSEx.HasError()) Then
                objRet.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()
            apiTaskAssignment = Nothing
        End Try
        Return objRet
    End Function
End Class
