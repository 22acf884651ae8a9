Option Strict On
Option Explicit On 

Imports Albezo.CysaLia
Imports System.Web.Services
Imports System.ComponentModel
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports System.Diagnostics
Imports Microsoft.Web.Services2.Dime

''' <summary>
''' Exposes request-record operations as SOAP web methods, each a thin wrapper that delegates to an
''' ApiRequest business object and packages the result and error state into a WS* return wrapper.
''' Most methods follow the same sequence: stamp mWSEx with a StackFrame, log the inputs verbosely,
''' record parameter errors with SetError, build or take an ApiRequest, attach a connection from
''' getConnection, call the matching ApiRequest method, then copy the object's CPException into
''' mWSEx. Any exception raised inside Try is folded into mWSEx by Catch. Finally clears the shared
''' apiObj field, copies mWSEx onto the wrapper's WSException and writes the logs, so callers read
''' the outcome from the wrapper. Attachment content travels through the WSE 2 DIME attachment
''' collections of the current request and response SOAP contexts rather than through method
''' parameters.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/Request")> _
Public Class Request
    Inherits WSBase

#Region " Component Designer generated code "

    ''' <summary>
    ''' Base construction runs first, then designer setup creates the components container that
    ''' Dispose later releases.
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
        components = New System.ComponentModel.Container
    End Sub

    ''' <summary>
    ''' The designer container is released only on explicit disposal, when disposing is True. The
    ''' base class Dispose always runs last, whichever way this is called.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            ' components stays Nothing only if InitializeComponent never ran, and this guard keeps
            ' Dispose from throwing in that case.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Holds the ApiRequest for the call in progress. Each method that uses it assigns it inside
    ''' Try and sets it back to Nothing in Finally, so no business object stays attached to the
    ''' service instance once a call has returned.
    ''' </summary>
    Private apiObj As ApiRequest

    ''' <summary>
    ''' Inserts the caller-supplied ApiRequest. sId is ByRef, which makes it an in/out SOAP
    ''' parameter: it is handed to ApiRequest.Add and its value afterwards goes back to the caller.
    ''' </summary>
    <WebMethod()> _
    Public Function Add(ByRef sId As String, ByVal oApiRequest As ApiRequest) As WSInt32
        Dim oReturn As New WSInt32
        ' -1 is the result if nothing later assigns one. In Catch it is replaced by the error
        ' number.
        oReturn.value = -1
        ' SetSource is given a StackFrame created inside this method, so later errors and log
        ' entries are tied to this web method.
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sId, "sId:")
            ' A null argument means the SOAP body carried no request object. The error is recorded
            ' here, and any exception that follows from using the null object below is caught and
            ' folded into mWSEx as well.
            If oApiRequest Is Nothing Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = oApiRequest
            ' The object comes from the SOAP body, so it is given a connection from getConnection
            ' before Add runs.
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.Add(sId)
            ' ApiRequest keeps its own error state in CPException. Copying it here is how a failed
            ' Add that did not throw reaches the response.
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' The numeric error code doubles as the return value, so callers see the same number
            ' in value and in WSException.
            oReturn.value = mWSEx.Number
        Finally
            ' Finally runs on success and on failure, in a fixed order: release apiObj, publish
            ' mWSEx onto the wrapper, then flush the logs. Copying before WriteLogs means the
            ' wrapper gets the error state of this call.
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function
    ''' <summary>
    ''' Creates a request from an XML document. sId is an in/out SOAP parameter that passes through
    ''' ApiRequest.CreateByXML and back to the caller.
    ''' </summary>
    <WebMethod()> _
    Public Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32
        Dim oReturn As New WSInt32
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sXML, "sXML String:")
            ' Only an empty string is rejected here. A Nothing sXML throws on .Length, and Catch
            ' handles that.
            If sXML.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.CreateByXML(sXML, sId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' apiObj is still Nothing if the exception came before the object was created, hence
            ' the guard. When the object exists and has recorded an error, its CPException is
            ' copied after the exception so that the business error also reaches mWSEx.
            If Not apiObj Is Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException)
            End If
            oReturn.value = mWSEx.Number
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Deletes the request identified by sId. It returns ApiRequest.Delete's status code, or the
    ''' error number if an exception escapes.
    ''' </summary>
    <WebMethod()> _
    Public Function Delete(ByVal sId As String) As WSInt32
        Dim oReturn As New WSInt32
        oReturn.value = -1
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sId, "sId:")
            ' AndAlso short-circuits, so an empty id skips the format check. For example, "" goes
            ' on to ApiRequest.Delete, while a non-empty id that fails IsValidId records the
            ' parameter error.
            If sId.Length > 0 AndAlso Not COMUtility.IsValidId(sId) Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If

            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.Delete(sId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            oReturn.value = mWSEx.Number
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Answers whether a request exists. Unlike Delete, an empty id gets no exemption: every value
    ''' must pass IsValidId. Catch does not touch value, so on failure the caller relies on
    ''' WSException.
    ''' </summary>
    <WebMethod()> _
    Public Function Exists(ByVal sRequestId As String) As WSBoolean
        Dim oReturn As New WSBoolean
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sRequestId, "sRequestId:")
            If Not COMUtility.IsValidId(sRequestId) Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.Exists(sRequestId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Loads a request and returns the populated ApiRequest itself inside a WSRequest, so the whole
    ''' business object is serialized back to the caller.
    ''' </summary>
    <WebMethod()> _
    Public Function GetById(ByVal sRequestId As String) As WSRequest
        Dim oReturn As New WSRequest
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sRequestId, "sRequestNumber:")
            If sRequestId.Length > 0 AndAlso Not COMUtility.IsValidId(sRequestId) Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            ' Any status other than CP_SUCCESS becomes error -9, with the id in the message. The
            ' object is still placed in the wrapper below, so a present value alone does not mean
            ' the load succeeded.
            If apiObj.GetById(sRequestId) <> CPErrorEnum.CP_SUCCESS Then
                mWSEx.SetError(-9, "Error retreiveing data for Request: " & sRequestId)
            End If
            ' oReturn.value holds its own reference to the object, so setting apiObj to Nothing in
            ' Finally does not empty the response.
            oReturn.value = apiObj
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Returns a DataSet of requests, passing iRetRows straight to ApiRequest.GetList. The row
    ''' count is not range-checked here; it is only converted with CStr for logging.
    ''' </summary>
    <WebMethod()> _
    Public Function GetList(ByVal iRetRows As Short) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, CStr(iRetRows), "iRetRows:")
            ' value is explicitly Nothing before the call, so a failure before the assignment
            ' below leaves Nothing in the response.
            oReturn.value = Nothing
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetList(iRetRows)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Saves changes held in a caller-supplied ApiRequest. The object is used as sent, with only a
    ''' connection attached. Update takes no arguments, so all data comes from the object's own
    ''' properties, and no inputs are logged.
    ''' </summary>
    <WebMethod()> _
    Public Function Update(ByVal oRequest As ApiRequest) As WSInt32
        Dim oReturn As New WSInt32
        oReturn.value = -1
        mWSEx.SetSource(New StackFrame)
        Try
            ' As in Add, a null object is recorded as a parameter error. Any exception from
            ' dereferencing it below ends up in mWSEx through Catch.
            If oRequest Is Nothing Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If

            apiObj = oRequest
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.Update()
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            oReturn.value = mWSEx.Number
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Passes a type string to ApiRequest.DemandNecessary and returns its Boolean.
    ''' </summary>
    <WebMethod()> _
    Public Function DemandNecessary(ByVal sType As String) As WSBoolean
        Dim oReturn As New WSBoolean
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sType, "sType:")
            ' Len returns 0 for Nothing as well as for "". Unlike the .Length checks elsewhere,
            ' this test cannot throw on a missing argument.
            If Len(sType) = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.DemandNecessary(sType)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Deletes one attachment by id and returns the API status code, with -1 left in place when an
    ''' exception occurs.
    ''' </summary>
    <WebMethod()> _
    Public Function DeleteAttachmentById(ByVal sAttachmentId As String) As WSInt32
        Dim oReturn As New WSInt32
        oReturn.value = -1
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sAttachmentId, "sAttachmentId:")
            ' Or evaluates both operands, so IsValidId is called even for an empty id; the empty
            ' case alone already makes the condition True.
            If sAttachmentId.Length = 0 Or Not COMUtility.IsValidId(sAttachmentId) Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.DeleteAttachmentById(sAttachmentId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Deletes by request number. No validation is done here, so any string, empty included, is
    ''' handed to ApiRequest.DeleteByNumber.
    ''' </summary>
    <WebMethod()> _
    Public Function DeleteByNumber(ByVal sRequestNumber As String) As WSInt32
        Dim oReturn As New WSInt32
        oReturn.value = -1
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sRequestNumber, "sRequestNumber:")
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.DeleteByNumber(sRequestNumber)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            oReturn.value = mWSEx.Number
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Looks up a request by its number and returns the resulting DataSet. As in DeleteByNumber,
    ''' the number is passed on without a check.
    ''' </summary>
    <WebMethod()> _
    Public Function GetByNumber(ByVal sNumber As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sNumber, "sNumber:")
            oReturn.value = Nothing
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetByNumber(sNumber)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Searches assignees by free text. An empty search string is a parameter error, since Length
    ''' &lt; 1 is the same test as Length = 0.
    ''' </summary>
    <WebMethod()> _
    Public Function GetAssignees(ByVal sSearchString As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sSearchString, "sSearchString:")
            oReturn.value = Nothing
            If sSearchString.Length < 1 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetAssignees(sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Lists the assignees of a support desk. sId gets neither a length check nor a format check
    ''' before it reaches ApiRequest.
    ''' </summary>
    <WebMethod()> _
    Public Function GetAssigneesBySupportDeskId(ByVal sId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sId, "sId:")
            oReturn.value = Nothing
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetAssigneesBySupportDeskId(sId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Sends the attachment content out of band as a DIME attachment on the SOAP response. The
    ''' WSInt32 carries only a status: CP_SUCCESS, CP_E_GET_ATTACHMENT, the parameter error code, or
    ''' -1 if an exception arrives first.
    ''' </summary>
    <WebMethod()> _
    Public Function GetAttachmentById(ByVal sAttachmentId As String) As WSInt32
        Dim oReturn As New WSInt32
        Dim Bytes As Byte()
        oReturn.value = -1
        mWSEx.SetSource(New StackFrame)
        Try

            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sAttachmentId, "sAttachmentId:")

            ' An invalid non-empty id sets the return code directly as well as recording the
            ' error. An empty id skips the check.
            If sAttachmentId.Length > 0 AndAlso Not COMUtility.IsValidId(sAttachmentId) Then
                oReturn.value = CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            Bytes = apiObj.GetAttachmentById(sAttachmentId)
            ' Only Nothing counts as failure here. An empty byte array still counts as found and
            ' is sent as a zero-length attachment.
            If Not Bytes Is Nothing Then
                Dim mstream As New IO.MemoryStream(Bytes)
                ' The content is labelled with a generic binary media type. No file name or
                ' specific type travels with it.
                Dim attachment As New DimeAttachment("application/octet-stream", TypeFormat.MediaType, mstream)
                ' Clearing first means the response carries only this one attachment.
                Microsoft.Web.Services2.ResponseSoapContext.Current.Attachments.Clear()
                Microsoft.Web.Services2.ResponseSoapContext.Current.Attachments.Add(attachment)
                oReturn.value = CPErrorEnum.CP_SUCCESS
            Else
                oReturn.value = CPErrorEnum.CP_E_GET_ATTACHMENT
                mWSEx.SetError(CPErrorEnum.CP_E_GET_ATTACHMENT)
            End If
        Catch ex As Exception
            ' value is not updated here, so after an exception it keeps whatever was last
            ' assigned: -1, the parameter code, or a status set before the failure.
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Lists attachments as a DataSet. The single argument follows the same rule as GetById: empty
    ''' is accepted, and a non-empty value must pass IsValidId.
    ''' </summary>
    <WebMethod()> _
    Public Function GetAttachments(ByVal sAttachmentId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try

            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sAttachmentId, "sAttachmentId:")
            oReturn.value = Nothing
            If sAttachmentId.Length > 0 AndAlso Not COMUtility.IsValidId(sAttachmentId) Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetAttachments(sAttachmentId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function


    ''' <summary>
    ''' Returns the string that ApiRequest.GetByXML builds from sXML and the request id. sXML is not
    ''' checked.
    ''' </summary>
    <WebMethod()> _
    Public Function GetByXML(ByVal sXML As String, ByVal sRequestId As String) As WSString
        Dim oReturn As New WSString
        mWSEx.SetSource(New StackFrame)
        Try
            ' Both inputs are logged as one comma-joined value. A Nothing on either side
            ' concatenates as empty.
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sXML & "," & sRequestId, "sXML, sRequestId:")
            ' Under VB string comparison, Nothing = "" is True, so a missing id is reported as a
            ' parameter error rather than throwing.
            If sRequestId = "" Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetByXML(sXML, sRequestId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Applies an XML update to a request. It returns ApiRequest.UpdateByXML's status, or
    ''' mWSEx.Number after an exception, with the same late CPException merge as CreateByXML.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateByXML(ByVal sXML As String, ByVal sRequestId As String) As WSInt32
        Dim oReturn As New WSInt32
        oReturn.value = -1
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sXML & "," & sRequestId, "sXML, sRequestId:")

            ' The XML must be non-empty. The id may be blank after Trim, but if present it must
            ' pass IsValidId. Or and And evaluate every operand. Example: sXML "<x/>" with
            ' sRequestId "  " gives False Or (False And …), which is False, so no error is
            ' recorded.
            If sXML.Length = 0 Or (Trim(sRequestId).Length > 0 And Not COMUtility.IsValidId(sRequestId)) Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.UpdateByXML(sXML, sRequestId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            If Not apiObj Is Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException)
            End If
            oReturn.value = mWSEx.Number
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Lists the categories of a request type id, which must be 1 to 3 characters long. "" and
    ''' "ABCD" record a parameter error; "AB" passes.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCategories(ByVal sRequestTypeId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sRequestTypeId, "sRequestTypeId:")
            oReturn.value = Nothing
            ' Or evaluates both length tests. A Nothing id throws on .Length before either result
            ' is used.
            If sRequestTypeId.Length > 3 Or sRequestTypeId.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetCategories(sRequestTypeId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Searches companies for an initiator. The search text is unchecked. The initiator id may be
    ''' empty, but if present it must pass IsValidId.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCompanies(ByVal sSearchString As String, ByVal sInitiatorid As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sSearchString, "sRequestTypeId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sInitiatorid, "sInitiatorid:")
            oReturn.value = Nothing
            If sInitiatorid.Length > 0 AndAlso Not COMUtility.IsValidId(sInitiatorid) Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetCompanies(sSearchString, sInitiatorid)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Lists the engagements of a company. Only an empty company id is rejected; its format is not
    ''' checked.
    ''' </summary>
    <WebMethod()> _
    Public Function GetEngagements(ByVal sCompanyId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sCompanyId, "sCompanyId:")
            oReturn.value = Nothing
            If sCompanyId.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetEngagements(sCompanyId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Returns an initiator's name as a string. An empty id is the only input rejected.
    ''' </summary>
    <WebMethod()> _
     Public Function GetInitiatorName(ByVal sInitiatorId As String) As WSString
        Dim oReturn As New WSString
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sInitiatorId, "sInitiatorId:")
            If sInitiatorId.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetInitiatorName(sInitiatorId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Searches initiators by text. An empty search string records a parameter error.
    ''' </summary>
    <WebMethod()> _
    Public Function GetInitiators(ByVal sSearchString As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sSearchString, "sSearchString:")
            oReturn.value = Nothing
            If sSearchString.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetInitiators(sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Lists priorities. Only the engagement id is required; sProductId is passed through even when
    ''' empty.
    ''' </summary>
    <WebMethod()> _
    Public Function GetPriorities(ByVal sEngagementId As String, ByVal sProductId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sEngagementId, "sEngagementId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sProductId, "sProductId:")
            oReturn.value = Nothing
            If sEngagementId.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetPriorities(sEngagementId, sProductId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Lists the products of an engagement. The id is required but not format-checked.
    ''' </summary>
    <WebMethod()> _
    Public Function GetProducts(ByVal sEngagementId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sEngagementId, "sEngagementId:")
            oReturn.value = Nothing
            If sEngagementId.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetProducts(sEngagementId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Returns a product name for a product id. An empty id is rejected.
    ''' </summary>
    <WebMethod()> _
    Public Function GetProductNameById(ByVal sProductId As String) As WSString
        Dim oReturn As New WSString
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sProductId, "sProductId:")
            If sProductId.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetProductNameById(sProductId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Lists projects of an engagement, optionally filtered by search text. The engagement id is
    ''' required and checked with the two-argument IsValidId(…, True). Because Or evaluates both
    ''' sides, IsValidId also runs on an empty id.
    ''' </summary>
    <WebMethod()> _
    Public Function GetProjects(ByVal sEngagementId As String, ByVal sSearchString As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sEngagementId, "sEngagementId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sSearchString, "sSearchString:")
            oReturn.value = Nothing
            If sEngagementId.Length = 0 Or Not COMUtility.IsValidId(sEngagementId, True) Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetProjects(sEngagementId, sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function
    ''' <summary>
    ''' Returns a DataSet for a request code. The code must be non-empty.
    ''' </summary>
    <WebMethod()> _
    Public Function GetRDSetInfo(ByVal sReqCode As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sReqCode, "sReqCode:")
            oReturn.value = Nothing
            If sReqCode.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetRDSetInfo(sReqCode)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Searches responsibles with no validation. An empty or Nothing search string goes straight to
    ''' ApiRequest.GetResponsibles.
    ''' </summary>
    <WebMethod()> _
    Public Function GetResponsibles(ByVal sSearchString As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sSearchString, "sSearchString:")
            oReturn.value = Nothing

            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetResponsibles(sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Searches requests by twelve filters, passed through positionally in the order declared. None
    ''' is validated, so any combination, including all empty, reaches ApiRequest.GetRequests. Each
    ''' filter is logged separately before the call.
    ''' </summary>
    <WebMethod()> _
     Public Function GetRequests(ByVal sCustomerName As String, ByVal sCustomerId As String, ByVal sProductName As String, ByVal sProductId As String, ByVal sEngagementName As String, ByVal sEngagementId As String, ByVal sProjectName As String, ByVal sProjectId As String, ByVal sRequestType As String, ByVal sPriorityId As String, ByVal sCategoryId As String, ByVal sSubCategoryId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try

            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sCustomerName, "sCustomerName")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sCustomerId, "sCustomerId")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sProductName, "sProductName")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sProductId, "sProductId")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sEngagementName, "sEngagementName")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sEngagementId, "sEngagementId")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sProjectName, "sProjectName")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sProjectId, "sProjectId")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sRequestType, "sRequestType")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sPriorityId, "sPriorityId")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sCategoryId, "sCategoryId")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sSubCategoryId, "sSubCategoryId")


            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetRequests(sCustomerName, sCustomerId, sProductName, sProductId, sEngagementName, sEngagementId, sProjectName, sProjectId, sRequestType, sPriorityId, sCategoryId, sSubCategoryId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function


    ''' <summary>
    ''' Needs at least one of the two inputs; the error is recorded only when both are empty. For
    ''' example, ("", "X") passes and ("", "") fails.
    ''' </summary>
    <WebMethod()> _
    Public Function GetStatuses(ByVal sRequestId As String, ByVal sActionResource As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sRequestId, "sRequestId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sActionResource, "sActionResource:")
            oReturn.value = Nothing

            If sRequestId.Length = 0 AndAlso sActionResource.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetStatuses(sRequestId, sActionResource)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Lists the subcategories of a category. An empty category id is rejected.
    ''' </summary>
    <WebMethod()> _
    Public Function GetSubCategories(ByVal sRequestCategoryId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sRequestCategoryId, "sRequestCategoryId:")
            oReturn.value = Nothing
            If sRequestCategoryId.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetSubCategories(sRequestCategoryId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' sDefaultId and iAllowOverride are ByRef, which makes them in/out SOAP parameters. Their
    ''' incoming values are logged, then both are handed to ApiRequest.GetSupportDesks along with
    ''' the required engagement id. Whatever they hold afterwards is returned to the caller
    ''' alongside the DataSet.
    ''' </summary>
    <WebMethod()> _
    Public Function GetSupportDesks(ByVal sEngagementId As String, ByRef sDefaultId As String, ByRef iAllowOverride As Integer) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sEngagementId, "sEngagementId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sDefaultId, "sDefaultId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & iAllowOverride.ToString, "iAllowOverride:")
            oReturn.value = Nothing
            If sEngagementId.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetSupportDesks(sEngagementId, sDefaultId, iAllowOverride)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Lists request types for an engagement. No inputs are logged or validated, and the id is
    ''' passed on as given.
    ''' </summary>
    <WebMethod()> _
    Public Function GetTypes(ByVal sEngagementId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim oReturn As New WSDataSet
        Try
            oReturn.value = Nothing
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.GetTypes(sEngagementId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Unlike most methods, this one sets the query up through properties. RequestId and
    ''' RequestType, the latter wrapped in an Identity, are assigned on the fresh ApiRequest before
    ''' GetUDF is called with only the return-format option. Neither id is validated.
    ''' </summary>
    <WebMethod()> _
     Public Function GetUDF(ByVal sRequestId As String, ByVal sReqType As String, ByVal UDFOption As CPUDFReturnType) As WSString
        Dim oReturn As New WSString
        mWSEx.SetSource(New StackFrame)
        Try
            ' CStr of an enum gives its numeric value, so the log shows the option as a number.
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & CStr(UDFOption), "UDFOption:")
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            apiObj.RequestId = sRequestId
            apiObj.RequestType = New Identity(sReqType)
            oReturn.value = apiObj.GetUDF(UDFOption)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Looks up the options of a UDF code within a request type. The code name must be non-empty,
    ''' and the type must be 1 to 3 characters, the same length rule as GetCategories. The type is
    ''' set as an Identity property rather than passed as an argument.
    ''' </summary>
    <WebMethod()> _
    Public Function GetUDFCodeOptions(ByVal sReqType As String, ByVal sCodeName As String, ByVal sSearchString As String) As WSString
        Dim oReturn As New WSString
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sCodeName, "sCodeName:")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "Value: " & sSearchString, "sSearchString:")
            ' Or evaluates all three tests, so a Nothing sCodeName or sReqType throws here and is
            ' handled by Catch.
            If sCodeName.Length = 0 Or sReqType.Length = 0 Or sReqType.Length > 3 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameters")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            apiObj.RequestType = New Identity(sReqType)
            oReturn.value = apiObj.GetUDFCodeOptions(sCodeName, sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Returns the UDF XML structure for a request type. The type is both set on the object and
    ''' passed to GetUDFXMLStructure.
    ''' </summary>
    <WebMethod()> _
     Public Function GetUDFXMLStructure(ByVal sReqType As String) As WSString
        Dim oReturn As New WSString
        mWSEx.SetSource(New StackFrame)
        Try
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            ' Here the connection is obtained before validation. A length outside 1 to 3 records
            ' error -9 rather than the parameter error code used elsewhere.
            If sReqType.Length = 0 Or sReqType.Length > 3 Then
                mWSEx.SetError(-9, "No request type specified, required to retrieve UDF structure.")
            End If
            apiObj.RequestType = New Identity(sReqType)
            oReturn.value = apiObj.GetUDFXMLStructure(sReqType)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Saves UDF values from XML, forwarding bypassMetadata to ApiRequest.SaveUDF. Only a fixed
    ''' placeholder is logged for sXML, so the XML body never reaches the verbose log.
    ''' </summary>
    <WebMethod()> _
     Public Function SaveUDF(ByVal sXML As String, ByVal bypassMetadata As CPMetadataCheck) As WSInt32
        Dim oReturn As New WSInt32
        oReturn.value = -1
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "UDF XML String", "sXML:")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, CStr(bypassMetadata), "bypassMetadata:")
            If sXML.Length = 0 Then
                ' The parameter code is stored in value at once. SaveUDF's result overwrites it if
                ' execution reaches that call.
                oReturn.value = CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            oReturn.value = apiObj.SaveUDF(sXML, bypassMetadata)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            oReturn.value = mWSEx.Number
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Stores a file against a request id. The metadata arrives as parameters and the content as a
    ''' DIME attachment on the incoming SOAP request. Returns ApiRequest.UploadAttachment's string,
    ''' with errors in WSException.
    ''' </summary>
    <WebMethod()> _
    Public Function UploadAttachment(ByVal sRequestId As String, ByVal sName As String, ByVal sDesc As String, ByVal sFileName As String, ByVal iShared As Integer) As WSString
        Dim oReturn As New WSString
        mWSEx.SetSource(New StackFrame)
        Try
            ' The id must pass IsValidId, with no exemption for empty. Name and file name must be
            ' non-empty; sDesc and iShared are not checked. Or evaluates every operand.
            If (Not COMUtility.IsValidId(sRequestId)) Or sName.Length = 0 Or sFileName.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameters")
            End If

            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()

            ' Only the first attachment is read. With none, the upload is reported as failed and
            ' ApiRequest.UploadAttachment is never called.
            If Microsoft.Web.Services2.RequestSoapContext.Current.Attachments.Count > 0 Then
                ' The whole stream is read in one ReadBytes call sized from Stream.Length. CInt
                ' throws OverflowException for a stream longer than Integer.MaxValue bytes, and
                ' Catch records it.
                Dim bytes() As Byte = New System.IO.BinaryReader(Microsoft.Web.Services2.RequestSoapContext.Current.Attachments(0).Stream).ReadBytes(CInt(Microsoft.Web.Services2.RequestSoapContext.Current.Attachments(0).Stream.Length))
                ' Clearing after the read drops any further attachments the request carried.
                Microsoft.Web.Services2.RequestSoapContext.Current.Attachments.Clear()

                oReturn.value = apiObj.UploadAttachment(sRequestId, sName, sDesc, sFileName, iShared, bytes)
                mWSEx.CopyError(apiObj.CPException)
            Else
                ' This entry is logged on the wrapper's own WSException. The error is also set on
                ' mWSEx, which Finally copies onto the same wrapper.
                oReturn.WSException.SetLogs(CPLogLevelType.CPLogError, "No Attachments found to upload.", "Upload Failed")
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "No Attachments found to upload.")
            End If
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function
    ''' <summary>
    ''' Parses XML into a new ApiRequest and returns the populated object. oReturn is only a local
    ''' holder for the status code. The WSRequest oReq is what is returned, and it carries the
    ''' errors.
    ''' </summary>
    <WebMethod()> _
    Public Function SetPropertiesByXml(ByVal sXML As String, ByVal bNotInitialize As Boolean) As WSRequest
        Dim oReturn As New WSInt32
        oReturn.value = -1
        Dim oReq As New WSRequest
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, "ApiRequest object", "oApiRequest:")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sXML, "sXML:")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, CStr(bNotInitialize), "bNotInitialize:")
            If sXML.Length = 0 Then
                mWSEx.SetError(CPErrorEnum.CP_E_MISSING_OR_INVALID_PARAMETERS, "Missing or invalid parameter")
            End If
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()
            ' bNotInitialize is forwarded unchanged. Its effect is decided inside
            ' SetPropertiesByXML.
            oReturn.value = apiObj.SetPropertiesByXML(sXML, bNotInitialize)
            ' The object is handed back only on CP_SUCCESS. Any other status becomes the error
            ' number, and oReq.value stays Nothing.
            If oReturn.value = CPErrorEnum.CP_SUCCESS Then
                oReq.value = apiObj
            Else
                mWSEx.SetError(oReturn.value, "Error in SetPropertiesByXML")
            End If

            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            ' Errors go onto oReq, the returned wrapper, not onto oReturn, whose WSException is
            ' never sent.
            oReq.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReq
    End Function

    ''' <summary>
    ''' Takes no input and returns ApiRequest.GetXMLStructure's string. Failures can come only from
    ''' the connection, the call itself or CPException.
    ''' </summary>
    <WebMethod()> _
    Public Function GetXMLStructure() As WSString
        Dim oReturn As New WSString
        mWSEx.SetSource(New StackFrame)
        Try
            apiObj = New ApiRequest()
            apiObj.CPConnection = getConnection()

            oReturn.value = apiObj.GetXMLStructure()
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Finds a request id by a UDF field value. It uses a local ApiRequest instead of the apiObj
    ''' field. One StackFrame is shared, so mWSEx and the wrapper's WSException record the same
    ''' source.
    ''' </summary>
    <WebMethod()> _
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
        Dim oStackFrame As New StackFrame
        mWSEx.SetSource(oStackFrame)
        Dim oReturn As New WSString()
        oReturn.WSException.SetSource(oStackFrame)
        Dim oApi As New ApiRequest()

        Try
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sUDFField, "sUDFField:")
            mWSEx.SetLogs(CPLogLevelType.CPLogVerbose, sUDFValue, "sUDFValue:")
            oApi.CPConnection = Me.getConnection()
            oReturn.value = oApi.GetIdByUDFText(sUDFField, sUDFValue)
            mWSEx.CopyError(oApi.CPException)
        Catch eX As Exception
            mWSEx.CopyError(eX)
            ' An exception yields an empty string, so an empty value alone does not say why;
            ' callers must read WSException.
            oReturn.value = String.Empty
        Finally
            ' The error is copied onto the wrapper only when mWSEx holds one, unlike the
            ' unconditional copy in the other methods.
            If mWSEx.HasError Then oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            oApi = Nothing
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Return wrapper for calls that hand back a whole ApiRequest. The WSException used on it is
    ''' inherited from WSReturnBase, and value holds the business object that is serialized to the
    ''' caller.
    ''' </summary>
    Public Class WSRequest
        Inherits WSReturnBase

#Region "Private Variables"

        ''' <summary>
        ''' Starts as Nothing, which is what callers receive when a call fails before assigning it.
        ''' </summary>
        Private _value As ApiRequest

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Plain pass-through accessors. Declared Overloads, so this ApiRequest-typed value hides a
        ''' same-named base member by signature only.
        ''' </summary>
        Public Overloads Property value() As ApiRequest
            Get
                Return _value
            End Get
            Set(ByVal newValue As ApiRequest)
                _value = newValue
            End Set
        End Property

#End Region

    End Class

End Class
