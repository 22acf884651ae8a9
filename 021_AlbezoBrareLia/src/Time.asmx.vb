' Exposes time-entry operations as ASMX SOAP web methods, each a thin wrapper around an ApiTime
' business object. The web methods share one pattern: point the base-class error and log object
' mWSEx at the current stack frame, log the inputs, check ids, build or receive an ApiTime, attach
' a connection from getConnection, call the matching ApiTime method, and copy ApiTime.CPException
' into mWSEx. Thrown exceptions are funnelled into mWSEx by each Catch block. Finally copies that
' state into the response wrapper's WSException and writes the gathered logs. Results go back in
' typed wrappers (WSTime, WSString, WSDataSet, WSInt32, WSBoolean) that pair a value with that
' exception.
Option Strict On
Option Explicit On

Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.ServiceModel

Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports Albezo.CysaLia
Imports Albezo.BrareLia.SoapHeaders

'DMS14356
<WebService(Namespace:="http://timeservice.example/webservice/BrareLia/Time")>
Public Class Time

    Inherits WSBase


#Region " Component Designer generated code "

    ''' <summary>
    ''' Runs the designer setup after the WSBase constructor, so Dispose always has a components
    ''' container to release.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    ''' <summary>
    ''' Releases the designer container only on an explicit dispose (disposing True), then always
    ''' passes on to WSBase so base-class resources are released as well.
    ''' </summary>
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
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
    ''' Holds the ApiTime the current web method is working with. Methods assign it, wire its
    ''' connection and read CPException back from it. Every method except Add sets it back to
    ''' Nothing in Finally.
    ''' </summary>
    Dim apiObj As Albezo.CysaLia.ApiTime

#Region " Get[XXX] "
    ''' <summary>
    ''' Returns one time record wrapped in WSTime. ApiTime.GetById loads the data into the ApiTime
    ''' itself and returns a status. On 0 the whole ApiTime becomes the response value; any other
    ''' status becomes the response's error code and value stays empty.
    ''' </summary>
    <WebMethod()> Public Function GetById(ByVal TimeId As String) As WSTime
        Dim oStackFrame As New StackFrame
        ' Pointing mWSEx at this frame first makes errors and logs recorded during the call carry
        ' this method as their source.
        mWSEx.SetSource(oStackFrame)

        Dim oWSReturn As New WSTime
        ' The response's own exception object gets the same frame, so an error set directly on it,
        ' such as a non-zero status below, reports the same source.
        oWSReturn.WSException.SetSource(oStackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, TimeId, "TimeId:")

            'Check Inputs
            If Not Albezo.CysaLia.COMUtility.IsValidId(TimeId) Then
                ' No Exit follows this error, so control still reaches the API call below unless
                ' SetError itself raises, in which case the Catch block takes over.
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[TimeId]", True)
            End If

            'GetById.
            apiObj = New Albezo.CysaLia.ApiTime
            ' The connection is attached before the first ApiTime call; every method that uses the
            ' business object does this before calling it.
            apiObj.CPConnection = getConnection()
            Dim ret As Integer = apiObj.GetById(TimeId)
            ' Errors the business layer recorded without throwing exist only on
            ' apiObj.CPException; copying them into mWSEx is what lets Finally surface them in the
            ' response.
            mWSEx.CopyError(apiObj.CPException)
            ' Example: a status of 0 returns the populated ApiTime. A status of 5 is passed to
            ' SetError on the response with an empty message, and value remains Nothing.
            If ret = 0 Then
                oWSReturn.value = apiObj
            Else
                'Expose error.
                oWSReturn.WSException.SetError(ret, "", False)
            End If
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' After an exception the response carries no record, only the error copied into
            ' WSException in Finally.
            oWSReturn.value = Nothing
        Finally
            ' The copy happens only when mWSEx holds an error, so on a clean run a non-zero status
            ' already set on the response is left as it is.
            If mWSEx.HasError Then
                oWSReturn.WSException.CopyError(mWSEx)
            End If
            ' Logs gathered by SetLogs are written here once, on both the success and the failure
            ' path.
            mWSEx.WriteLogs()

            'Return the Time
            GetById = oWSReturn
            'Clean up objects.
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the string ApiTime.GetByXML builds from sXML and sTimeId; no input is checked before
    ''' the call.
    ''' </summary>
    <WebMethod()> Public Function GetByXML(ByVal sXML As String, ByVal sTimeId As String) As WSString
        Dim oWSReturn As New WSString

        Dim oStackFrame As New StackFrame
        mWSEx.SetSource(oStackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sXML + "," + sTimeId, "sXML, sTimeId:")

            'GetByXML.
            apiObj = New CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.GetByXML(sXML, sTimeId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            'Clean up objects.
            apiObj = Nothing

            ' Unlike GetById, the error state is copied into the response unconditionally, whether
            ' or not mWSEx holds an error.
            oWSReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        'Return the Time XML.
        Return oWSReturn
    End Function


    ''' <summary>
    ''' Returns, as a DataSet, the time rows ApiTime.GetTimeByRes yields for one resource between
    ''' StartDate and EndDate.
    ''' </summary>
    <WebMethod()> Public Function GetTimeByRes(ByVal ResourceId As String, ByVal StartDate As Date, ByVal EndDate As Date) As WSDataSet
        Dim oWSReturn As New WSDataSet

        mWSEx.SetSource(New StackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, ResourceId, "ResourceId")
            ' Dates are logged with ToShortDateString, so the log text follows the server's
            ' current culture and leaves out the time of day.
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, StartDate.ToShortDateString, "StartDate")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, EndDate.ToShortDateString, "EndDate")

            'Check Inputs
            If Not Albezo.CysaLia.COMUtility.IsValidId(ResourceId, True) Then
                ' An id that fails IsValidId records error -10 with no message. As in GetById,
                ' there is no Exit, so control continues to the API call unless SetError raises.
                mWSEx.SetError(-10, "", True)
            End If

            'GetTimeByRes.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.GetTimeByRes(ResourceId, StartDate, EndDate)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            'Clean up objects.
            apiObj = Nothing

            oWSReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        'Return the Time XML.
        Return oWSReturn
    End Function

    ''' <summary>
    ''' Same flow as GetTimeByRes, but keyed by task id and delegating to ApiTime.GetTimeByTask; an
    ''' invalid task id records the same -10 code.
    ''' </summary>
    <WebMethod()> Public Function GetTimeByTask(ByVal TaskId As String, ByVal StartDate As Date, ByVal EndDate As Date) As WSDataSet
        Dim oWSReturn As New WSDataSet

        mWSEx.SetSource(New StackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, TaskId, "TaskId")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, StartDate.ToShortDateString, "StartDate")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, EndDate.ToShortDateString, "EndDate")

            'Check Inputs
            If Not Albezo.CysaLia.COMUtility.IsValidId(TaskId, True) Then
                mWSEx.SetError(-10, "", True)
            End If

            'GetTimeByTask.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.GetTimeByTask(TaskId, StartDate, EndDate)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            'Clean up objects.
            apiObj = Nothing

            oWSReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        'Return the Time XML.
        Return oWSReturn
    End Function
#End Region

#Region " Add/Update[XXX] "
    ''' <summary>
    ''' Inserts the caller-supplied ApiTime and returns ApiTime.Add's integer result. sId is ByRef,
    ''' which ASMX publishes as an in/out SOAP parameter, so the value sId holds when the method
    ''' ends is sent back to the client.
    ''' </summary>
    <WebMethod()> Public Function Add(ByRef sId As String, ByVal oTime As ApiTime) As WSInt32
        Dim oStackFrame As New StackFrame
        mWSEx.SetSource(oStackFrame)

        Dim oWSReturn As New WSInt32
        oWSReturn.WSException.SetSource(oStackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sId, "sId:")
            ' The whole incoming object is serialized to XML for the log before it is used,
            ' recording what the client sent.
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, ApiException.SerializeToXML(oTime), "[oTime]:")

            'Check inputs
            If sId.Length > 0 And Not Albezo.CysaLia.COMUtility.IsValidId(sId) Then
                ' The length test lets an empty sId through without an error. A Nothing sId makes
                ' .Length throw, which lands in Catch.
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True)
            End If

            ' The client's deserialized object itself becomes apiObj instead of a fresh ApiTime,
            ' so its fields are the data Add works with.
            apiObj = oTime
            apiObj.CPConnection = getConnection()

            ' Logs a fixed marker string, not connection details, just before the insert.
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, "ApiTime.Add oTime.CPConnection", "ApiTime.Add oTime.CPConnection:")
            oWSReturn.value = apiObj.Add(sId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' After an exception, errors the business object had already recorded are copied as
            ' well, provided apiObj was assigned before the failure.
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException)
            ' The result is replaced by mWSEx.Number, so a failed Add reports its error code in
            ' value as well as in WSException.
            oWSReturn.value = mWSEx.Number
        Finally
            If mWSEx.HasError Then oWSReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()

            Add = oWSReturn
        End Try
    End Function

    ''' <summary>
    ''' Approves or rejects a resource's times on a task for a date range and returns
    ''' ApiTime.ApproveRejectTimes's integer result. A bAction of False is the case that requires a
    ''' Reason.
    ''' </summary>
    <WebMethod()> Public Function ApproveRejectTimes(ByVal ResourceId As String, ByVal TaskId As String, ByVal StartDate As Date, ByVal EndDate As Date, ByVal bAction As Boolean, ByVal Reason As String) As WSInt32
        Dim oWSReturn As New WSInt32
        mWSEx.SetSource(New StackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, ResourceId, "ResourceId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, TaskId, "TaskId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, StartDate.ToShortDateString, "StartDate:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, EndDate.ToShortDateString, "EndDate:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, bAction.ToString, "bAction:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, Reason, "Reason:")

            'Check Inputs
            If Not Albezo.CysaLia.COMUtility.IsValidId(ResourceId, True) OrElse Not Albezo.CysaLia.COMUtility.IsValidId(TaskId, True) Then
                ' The -10 stored here is overwritten by the API result whenever the call below is
                ' reached.
                oWSReturn.value = -10
                mWSEx.SetError(-10, "", True)
            End If
            ' A False bAction with an empty or Nothing Reason is refused, since Len returns 0 for
            ' both. No business object or connection is created in that case.
            If bAction = False And Len(Reason) = 0 Then
                mWSEx.SetError(-527, "", False)
                oWSReturn.value = -527
                ' Exit Try jumps straight to Finally, so the error is still copied into the
                ' response and the logs are written. Example: bAction=False and Reason="" return
                ' value -527.
                Exit Try
            End If

            'ApproveRejectTimes.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.ApproveRejectTimes(ResourceId, TaskId, StartDate, EndDate, bAction, Reason)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            'Clean up objects.
            apiObj = Nothing

            oWSReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        'Return the approved Times.
        Return oWSReturn
    End Function

    ''' <summary>
    ''' Returns, as a DataSet, the time codes ApiTime.GetTimeCodes yields for a global workgroup, a
    ''' workgroup and a code type. An empty CodeType counts as invalid input.
    ''' </summary>
    <WebMethod()> Public Function GetTimeCodes(ByVal GlobalWorkgroupId As String, ByVal WorkgroupId As String, ByVal CodeType As String) As WSDataSet
        Dim oWSReturn As New WSDataSet

        mWSEx.SetSource(New StackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, GlobalWorkgroupId, "GlobalWorkgroupId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, WorkgroupId, "WorkgroupId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, CodeType, "CodeType:")

            'Check Inputs
            If Not Albezo.CysaLia.COMUtility.IsValidId(GlobalWorkgroupId, True) OrElse Not Albezo.CysaLia.COMUtility.IsValidId(WorkgroupId, True) OrElse Len(CodeType) = 0 Then
                ' This error is set on the response directly rather than on mWSEx. mWSEx.HasError
                ' is therefore not raised by it, and the API call below still runs with the
                ' rejected inputs.
                oWSReturn.WSException.SetError(-10, "", True)
            End If

            'Get Time codes.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.GetTimeCodes(GlobalWorkgroupId, WorkgroupId, CodeType)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            'Clean up objects.
            apiObj = Nothing

            oWSReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        'Return the time codes.
        Return oWSReturn
    End Function

    ''' <summary>
    ''' Returns, as a DataSet, what ApiTime.GetTimeIdsWithinPeriod yields for the date range; no
    ''' resource or task filter is applied here.
    ''' </summary>
    <WebMethod()> Public Function GetTimeIdsWithinPeriod(ByVal StartDate As Date, ByVal EndDate As Date) As WSDataSet
        Dim oWSReturn As New WSDataSet

        mWSEx.SetSource(New StackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, StartDate.ToShortDateString, "SartDate:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, EndDate.ToShortDateString, "EndDate:")


            'Check Inputs
            If Not IsDate(StartDate) OrElse Not IsDate(EndDate) Then
                mWSEx.SetError(-10, "", True)
            End If

            'Get TimeIdsWithinPeriod.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.GetTimeIdsWithinPeriod(StartDate, EndDate)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            'Clean up objects.
            apiObj = Nothing

            oWSReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        'Return the Time XML.
        Return oWSReturn
    End Function

    ''' <summary>
    ''' Same shape as GetTimeIdsWithinPeriod, delegating to ApiTime.GetTasksWithinPeriod for the
    ''' date range.
    ''' </summary>
    <WebMethod()> Public Function GetTasksWithinPeriod(ByVal StartDate As Date, ByVal EndDate As Date) As WSDataSet
        Dim oWSReturn As New WSDataSet

        mWSEx.SetSource(New StackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, StartDate.ToShortDateString, "SartDate:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, EndDate.ToShortDateString, "EndDate:")


            'Check Inputs
            If Not IsDate(StartDate) OrElse Not IsDate(EndDate) Then
                mWSEx.SetError(-10, "", True)
            End If

            'Get TasksWithinPeriod.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.GetTasksWithinPeriod(StartDate, EndDate)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            'Clean up objects.
            apiObj = Nothing

            oWSReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        'Return the Time XML.
        Return oWSReturn
    End Function


    ''' <summary>
    ''' Submits a resource's times on a task for a date range and returns ApiTime.SubmitTimes's
    ''' integer result.
    ''' </summary>
    <WebMethod()> Public Function SubmitTimes(ByVal ResourceId As String, ByVal TaskId As String, ByVal StartDate As Date, ByVal EndDate As Date) As WSInt32
        Dim oWSReturn As New WSInt32

        mWSEx.SetSource(New StackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, ResourceId, "ResourceId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, TaskId, "TaskId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, StartDate.ToShortDateString, "SartDate:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, EndDate.ToShortDateString, "EndDate:")

            'Check Inputs
            If Not Albezo.CysaLia.COMUtility.IsValidId(ResourceId, True) OrElse Not Albezo.CysaLia.COMUtility.IsValidId(TaskId, True) _
               OrElse Not IsDate(StartDate) OrElse Not IsDate(EndDate) Then
                ' -10 is placed both in value and on the response's exception. The value is
                ' replaced by SubmitTimes' result if the call below is reached.
                oWSReturn.value = -10
                oWSReturn.WSException.SetError(-10, "", True)
            End If

            'SubmitTimes.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.SubmitTimes(ResourceId, TaskId, StartDate, EndDate)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            'Clean up objects.
            apiObj = Nothing

            oWSReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oWSReturn
    End Function

    ''' <summary>
    ''' The caller's ApiTime is updated directly. An exception, or an error recorded on
    ''' oTime.CPException, reaches the response.
    ''' </summary>
    <WebMethod()> Public Function Update(ByVal oTime As ApiTime) As WSInt32
        Dim oStackFrame As New StackFrame
        mWSEx.SetSource(oStackFrame)

        Dim oWSReturn As New WSInt32
        oWSReturn.WSException.SetSource(oStackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, ApiException.SerializeToXML(oTime), "[oTime]:")

            ' The incoming oTime is used directly and apiObj is never assigned in this method, so
            ' the connection goes onto the client's object.
            oTime.CPConnection = getConnection()
            oWSReturn.value = oTime.Update()
            mWSEx.CopyError(oTime.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' After an exception the result is cleared, and the failure is reported only through
            ' WSException.
            oWSReturn.value = Nothing
        Finally
            If mWSEx.HasError Then
                oWSReturn.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()

            'Return any error.
            Update = oWSReturn
            'Clean up objects.
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a time record from XML and returns ApiTime.CreateByXML's integer result. sId is
    ''' ByRef, so the value it holds when the method ends is returned to the SOAP client.
    ''' </summary>
    <WebMethod()> Public Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32
        Dim oWSReturn As New WSInt32

        mWSEx.SetSource(New StackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, "sXML String", "sXML:")

            'Check Inputs
            If sXML.Length = 0 Then
                ' An empty sXML is flagged here. A Nothing sXML makes .Length throw and ends in
                ' Catch instead.
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True)
            End If

            'Add.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            ' The client's message culture is handed to the business object; of all the methods,
            ' only CreateByXML and UpdateByXML set CPClientCulture.
            apiObj.CPClientCulture = getmessageCulture()
            oWSReturn.value = apiObj.CreateByXML(sXML, sId)
            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException)
            ' As in Add, a failed create returns mWSEx.Number as its value, after any errors
            ' already on apiObj have been merged in.
            oWSReturn.value = mWSEx.Number
        Finally
            'Clean up objects.
            apiObj = Nothing

            'Report error.
            oWSReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oWSReturn
    End Function

    ''' <summary>
    ''' Updates a time record from XML, with the record id passed separately, and returns
    ''' ApiTime.UpdateByXML's integer result.
    ''' </summary>
    <WebMethod()> Public Function UpdateByXML(ByVal sXML As String, ByVal sTimeId As String) As WSInt32
        Dim oWSReturn As New WSInt32

        mWSEx.SetSource(New StackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, "XML String", "sXML:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, "Value: " & sTimeId, "sTimeId:")

            'Check Inputs
            If sXML.Length = 0 Or Trim(sTimeId).Length > 0 And Not Albezo.CysaLia.COMUtility.IsValidId(sTimeId) Then
                ' And binds tighter than Or, so the test reads: empty XML, or a non-blank id that
                ' fails IsValidId. Trim returns an empty string for Nothing, so a blank or missing
                ' id passes. For example, sXML="<t/>" with sTimeId="  " raises no error, while a
                ' non-blank sTimeId is validated.
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True)
            End If

            'Update
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            apiObj.CPClientCulture = getmessageCulture()
            oWSReturn.value = apiObj.UpdateByXML(sXML, sTimeId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException)
            ' On an exception the value becomes the error code in mWSEx, matching CreateByXML and
            ' Add.
            oWSReturn.value = mWSEx.Number
        Finally
            'Clean up objects.
            apiObj = Nothing

            'Report error.
            oWSReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oWSReturn
    End Function

    ''' <summary>
    ''' Returns the string ApiTime.GetXMLStructure produces. There are no inputs, so nothing is
    ''' logged or validated before the call.
    ''' </summary>
    <WebMethod()> Public Function GetXMLStructure() As WSString
        Dim oWSReturn As New WSString

        mWSEx.SetSource(New StackFrame)
        Try
            'GetXMLStructure.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.GetXMLStructure()
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            'Clean up objects.
            apiObj = Nothing

            oWSReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        'Return the Time XML.
        Return oWSReturn
    End Function
#End Region

#Region " Delete[XXX] "
    ''' <summary>
    ''' Deletes one time record by id and returns ApiTime.Delete's integer result.
    ''' </summary>
    <WebMethod()> Public Function Delete(ByVal sId As String) As WSInt32
        Dim oStackFrame As New StackFrame(True) 'True = CaptureFilename (very expensive).
        mWSEx.SetSource(oStackFrame)

        Dim oWSReturn As New WSInt32
        oWSReturn.WSException.SetSource(oStackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sId, "sId:")

            'Check Id.
            If Not Albezo.CysaLia.COMUtility.IsValidId(sId) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True)
            End If

            'Delete the Time.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.Delete(sId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' An exception yields -1 in value, so a failure shows in value as well as in
            ' WSException.
            oWSReturn.value = -1
        Finally
            If mWSEx.HasError Then
                oWSReturn.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()

            'Return any error.
            Delete = oWSReturn
            'Clean up objects.
            apiObj = Nothing
        End Try
    End Function
#End Region

#Region " Get[XXX]ById "
    ''' <summary>
    ''' Passes iRetRows unchanged to ApiTime.GetList and returns its DataSet; no range check is made
    ''' here.
    ''' </summary>
    <WebMethod()> Public Function GetList(ByVal iRetRows As Short) As WSDataSet
        Dim oStackFrame As New StackFrame
        mWSEx.SetSource(oStackFrame)

        Dim oWSReturn As New WSDataSet
        oWSReturn.WSException.SetSource(oStackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, CStr(iRetRows), "[iRetRows]:")

            'Get list.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.GetList(iRetRows)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' After an exception the DataSet is cleared and only WSException describes the
            ' failure.
            oWSReturn.value = Nothing
        Finally
            If mWSEx.HasError Then
                oWSReturn.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()

            'Return any error.
            GetList = oWSReturn
            'Clean up objects.
            apiObj = Nothing
        End Try
    End Function
#End Region

#Region "Select Menu Options"

    ''' <summary>
    ''' Returns work code categories for a resource and task. sSearchString is passed through to
    ''' ApiTime unchecked and is not logged.
    ''' </summary>
    <WebMethod()>
    Public Function GetWorkCodeCategories(ByVal sResourceId As String, ByVal sTaskId As String, ByVal sSearchString As String) As WSDataSet
        Dim oStackFrame As New StackFrame
        mWSEx.SetSource(oStackFrame)

        Dim oWSReturn As New WSDataSet
        oWSReturn.WSException.SetSource(oStackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sResourceId, "sResourceId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sTaskId, "sTaskId:")
            'Get WorkCodeCategories.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.GetWorkCodeCategories(sResourceId, sTaskId, sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            oWSReturn.value = Nothing
        Finally
            If mWSEx.HasError Then
                oWSReturn.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()

            'Return any error.
            GetWorkCodeCategories = oWSReturn
            'Clean up objects.
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns work codes for a resource, task and work code category. As with the categories, the
    ''' search string is passed through unlogged and no id is validated.
    ''' </summary>
    <WebMethod()>
    Public Function GetWorkCodes(ByVal sResourceId As String, ByVal sTaskId As String, ByVal sWorkCodeCategoryId As String, ByVal sSearchString As String) As WSDataSet
        Dim oStackFrame As New StackFrame
        mWSEx.SetSource(oStackFrame)

        Dim oWSReturn As New WSDataSet
        oWSReturn.WSException.SetSource(oStackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sResourceId, "sProjectId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sTaskId, "sTaskId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sWorkCodeCategoryId, "sWorkCodeCategoryId:")
            'Get WorkCodes.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.GetWorkCodes(sResourceId, sTaskId, sWorkCodeCategoryId, sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            oWSReturn.value = Nothing
        Finally
            If mWSEx.HasError Then
                oWSReturn.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()

            'Return any error.
            GetWorkCodes = oWSReturn
            'Clean up objects.
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns work location groups for a resource and task, with the same pass-through handling of
    ''' sSearchString as the work code lookups.
    ''' </summary>
    <WebMethod()>
    Public Function GetWorkLocationGroups(ByVal sResourceId As String, ByVal sTaskId As String, ByVal sSearchString As String) As WSDataSet
        Dim oStackFrame As New StackFrame
        mWSEx.SetSource(oStackFrame)

        Dim oWSReturn As New WSDataSet
        oWSReturn.WSException.SetSource(oStackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sResourceId, "sResourceId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sTaskId, "sTaskId:")
            'Get WorkLocationGroups.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.GetWorkLocationGroups(sResourceId, sTaskId, sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            oWSReturn.value = Nothing
        Finally
            If mWSEx.HasError Then
                oWSReturn.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()

            'Return any error.
            GetWorkLocationGroups = oWSReturn
            'Clean up objects.
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns work locations within one location group for a resource and task; none of the ids is
    ''' validated before the call.
    ''' </summary>
    <WebMethod()>
    Public Function GetWorkLocations(ByVal sResourceId As String, ByVal sTaskId As String, ByVal sWorkLocationGroupId As String, ByVal sSearchString As String) As WSDataSet
        Dim oStackFrame As New StackFrame
        mWSEx.SetSource(oStackFrame)

        Dim oWSReturn As New WSDataSet
        oWSReturn.WSException.SetSource(oStackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sResourceId, "sResourceId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sTaskId, "sTaskId:")
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sWorkLocationGroupId, "sWorkLocationGroupId:")
            'Get WorkLocations.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.GetWorkLocations(sResourceId, sTaskId, sWorkLocationGroupId, sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            oWSReturn.value = Nothing
        Finally
            If mWSEx.HasError Then
                oWSReturn.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()

            'Return any error.
            GetWorkLocations = oWSReturn
            'Clean up objects.
            apiObj = Nothing
        End Try
    End Function
#End Region

#Region " Exists "
    ''' <summary>
    ''' Reports whether ApiTime.Exists finds a record for sId.
    ''' </summary>
    <WebMethod()> Public Function [Exists](ByVal sId As String) As WSBoolean
        Dim oStackFrame As New StackFrame
        mWSEx.SetSource(oStackFrame)

        Dim oWSReturn As New WSBoolean
        oWSReturn.WSException.SetSource(oStackFrame)

        Try
            'Log inputs
            mWSEx.SetLogs(CPLogLevelType.CPLogInfo, sId, "sId:")

            'Check Id.
            If Not Albezo.CysaLia.COMUtility.IsValidId(sId) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True)
            End If

            'Exists.
            apiObj = New Albezo.CysaLia.ApiTime
            apiObj.CPConnection = getConnection()
            oWSReturn.value = apiObj.Exists(sId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' An exception yields False with the error in WSException, so callers must check
            ' WSException to tell a missing record from a failed lookup.
            oWSReturn.value = False
        Finally
            If mWSEx.HasError Then
                oWSReturn.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()

            'Return any error.
            [Exists] = oWSReturn
            'Clean up objects.
            apiObj = Nothing
        End Try
    End Function
#End Region

#Region "Public Return Class"

    ''' <summary>
    ''' Response wrapper used by GetById, pairing an ApiTime value with the WSException that the web
    ''' methods read from WSReturnBase.
    ''' </summary>
    Public Class WSTime
        Inherits WSReturnBase

        ''' <summary>
        ''' Backing field for value; stays Nothing unless GetById stores the ApiTime returned for a
        ''' status of 0.
        ''' </summary>
        Dim _value As Albezo.CysaLia.ApiTime
        Public Property value() As Albezo.CysaLia.ApiTime
            Get
                Return _value
            End Get
            Set(ByVal Value As Albezo.CysaLia.ApiTime)
                _value = Value
            End Set
        End Property
    End Class
#End Region

End Class
