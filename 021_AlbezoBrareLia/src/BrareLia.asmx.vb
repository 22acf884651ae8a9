' Exposes request-time records as ASMX web methods that delegate to an
' Albezo.CysaLia.ApiRequestTime object and wrap every result in a WS* return type carrying an
' error block. Each method follows the same order: tag the shared mWSEx with the current stack
' frame, log the parameters, validate ids where it checks them, build or take the API object, give
' it a connection from getConnection, call it, then copy the API's CPException into mWSEx.
' Exceptions raised inside each Try block are caught and recorded in mWSEx rather than thrown. The
' Finally block then clears the apiObj field, copies mWSEx into the returned wrapper and writes
' the logs.
Option Strict On
Imports System.Web.Services
Imports System.Web
Imports System.Web.Services.Protocols
Imports Albezo.Utilities
Imports Albezo.BrareLia.Utilities.WebService
Imports Albezo.BrareLia.Utilities.WebService.WebServicesHelper
Imports Albezo.BrareLia.Utilities.XMLHelper

''' <summary>
''' The Namespace value becomes the XML namespace of the SOAP messages and WSDL, so changing it
''' changes the contract that existing clients were generated against.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://vendor.example/BrareLia/RequestTime")> _
Public Class RequestTime
    Inherits WSBase

#Region " Component Designer generated code "

    ''' <summary>
    ''' Runs the designer setup after the WSBase constructor, so the components container exists
    ''' before any web method or Dispose uses it.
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Disposes the designer container only on an explicit dispose, not during finalization, and
    ''' always hands off to WSBase afterwards.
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
    ''' Holds the API object for the current call only: each web method assigns it before calling
    ''' into it and sets it back to Nothing in its Finally block.
    ''' </summary>
    Private apiObj As Albezo.CysaLia.ApiRequestTime

    ''' <summary>
    ''' Inserts the client's deserialized object as a new record; sId is ByRef, so whatever
    ''' apiObj.Add writes into it is sent back to the SOAP caller.
    ''' </summary>
    <WebMethod()> _
    Public Function Add( _
                        ByRef sId As String, _
                        ByVal oRequestTime As Albezo.CysaLia.ApiRequestTime _
                        ) As WSInt32

        ' Captures this method's stack frame so the errors and log lines gathered below are
        ' attributed to Add.
        mWSEx.SetSource(New System.Diagnostics.StackFrame)

        Dim wsOut As New WSInt32
        Try
            ' Sentinel result: if anything below throws before Add returns, the client receives -1
            ' together with the error in WSException.
            wsOut.value = -1
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sId, "sId:")
            ' Logs the whole incoming object as XML, so the parameter log records every field the
            ' client sent, not just the id.
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, Albezo.CysaLia.ApiException.SerializeToXML(oRequestTime), "oRequestTime:")

            ' Uses the client's object directly instead of a new instance, so all its deserialized
            ' properties reach Add unchanged.
            apiObj = oRequestTime
            apiObj.CPConnection = getConnection()
            wsOut.value = apiObj.Add(sId)
            ' Picks up errors the API recorded without throwing; CopyError(..., False) is used
            ' here and in every Catch.
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            ' Clearing the field first means the copy and log steps below run even if the API call
            ' failed, and no object outlives the call.
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return wsOut
    End Function

    ''' <summary>
    ''' Saves the client's object over the stored record; the record to change is taken from the
    ''' object itself, since no id parameter is passed.
    ''' </summary>
    <WebMethod()> _
    Public Function Update( _
                           ByVal oRequestTime As Albezo.CysaLia.ApiRequestTime _
                           ) As WSInt32

        mWSEx.SetSource(New System.Diagnostics.StackFrame)

        Dim wsOut As New WSInt32
        Try
            wsOut.value = -1
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, Albezo.CysaLia.ApiException.SerializeToXML(oRequestTime), "oRequestTime:")

            apiObj = oRequestTime
            apiObj.CPConnection = getConnection()
            ' Update takes no arguments and reads every value from the object assigned to apiObj
            ' just above.
            wsOut.value = apiObj.Update
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsOut
    End Function

    <WebMethod()> _
    Public Function Delete( _
                           ByVal sId As String _
                           ) As WSInt32

        ' Removes one record by id after checking that the id is well formed.
        mWSEx.SetSource(New System.Diagnostics.StackFrame)

        Dim wsOut As New WSInt32
        Try
            wsOut.value = -1
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sId, "sRequestTimeId:")
            ' The id is checked before any API object or connection is created, and the failure is
            ' recorded under the parameter name [sId].
            If Not Albezo.CysaLia.COMUtility.IsValidId(sId, False) Then _
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")

            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()

            wsOut.value = apiObj.Delete(sId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsOut
    End Function

    ''' <summary>
    ''' Reports whether a record exists; the result defaults to False, so a failed call reads as
    ''' "not found" plus an error.
    ''' </summary>
    <WebMethod()> _
    Public Function Exists( _
                           ByVal sId As String _
                           ) As WSBoolean

        mWSEx.SetSource(New System.Diagnostics.StackFrame)

        Dim wsOut As New WSBoolean
        Try
            wsOut.value = False
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sId, "sId:")
            If Not Albezo.CysaLia.COMUtility.IsValidId(sId, False) Then _
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")

            ' A fresh instance is used because only the id matters for this lookup.
            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()

            wsOut.value = apiObj.Exists(sId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsOut
    End Function


    'This class returns a RequestTime object after the call of GetByID
    Public Class WSRequestTime
        Inherits WSReturnBase
        ''' <summary>
        ''' Holds the loaded API object; it stays Nothing unless GetById returns 0.
        ''' </summary>
        Public Property value As Albezo.CysaLia.ApiRequestTime
    End Class

    ''' <summary>
    ''' Loads one record into a new API object and returns that object itself as the result value.
    ''' </summary>
    <WebMethod()> _
    Public Function GetById( _
                             ByVal sId As String _
                             ) As WSRequestTime

        mWSEx.SetSource(New System.Diagnostics.StackFrame)

        Dim wsOut As New WSRequestTime
        Try
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sId, "sId:")
            If Not Albezo.CysaLia.COMUtility.IsValidId(sId, False) Then _
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")

            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()

            Dim lRet As Integer = apiObj.GetById(sId)
            mWSEx.CopyError(apiObj.CPException, False)
            ' Only a return code of 0 publishes the object; any other code leaves value as Nothing
            ' while CPException carries the reason.
            If lRet = 0 Then
                wsOut.value = apiObj
            End If
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            ' Clearing the field does not affect the result, because wsOut.value still refers to
            ' the same loaded object.
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsOut
    End Function

    ''' <summary>
    ''' Returns a DataSet of entries for a request between two dates; an empty sRequestId is passed
    ''' through unchanged.
    ''' </summary>
    <WebMethod()> _
    Public Function GetByRequest( _
                                 ByVal sRequestId As String, _
                                 ByVal daStartDate As Date, _
                                 ByVal daEndDate As Date _
                                 ) As WSDataSet

        mWSEx.SetSource(New System.Diagnostics.StackFrame)

        Dim wsOut As New WSDataSet
        Try
            wsOut.value = Nothing
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sRequestId, "sRequestId:")
            ' CStr formats the date with the current culture, so the log text depends on the
            ' server's regional settings.
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(daStartDate), "daStartDate:")
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(daEndDate), "daEndDate:")
            ' The check runs only for a non-empty id: "" goes straight to the API, while a
            ' non-empty but malformed id records an error. A Nothing id makes .Length throw, which
            ' the Catch turns into an error in the result.
            If (sRequestId.Length > 0) AndAlso Not Albezo.CysaLia.COMUtility.IsValidId(sRequestId, False) Then _
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sRequestId]", True, "")

            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()

            ' The dates are passed as received; no range check is made here, so a start after the
            ' end goes to the API as is.
            wsOut.value = apiObj.GetByRequest(sRequestId, daStartDate, daEndDate)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsOut
    End Function

    ''' <summary>
    ''' Same shape as GetByRequest, but filters on a resource id; an empty id skips validation.
    ''' </summary>
    <WebMethod()> _
    Public Function GetByRes( _
                             ByVal sResourceId As String, _
                             ByVal daStartDate As Date, _
                             ByVal daEndDate As Date _
                             ) As WSDataSet

        mWSEx.SetSource(New System.Diagnostics.StackFrame)

        Dim wsOut As New WSDataSet
        Try
            wsOut.value = Nothing
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sResourceId, "sResourceId:")
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(daStartDate), "daStartDate:")
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(daEndDate), "daEndDate:")
            If (sResourceId.Length > 0) AndAlso Not Albezo.CysaLia.COMUtility.IsValidId(sResourceId, False) Then _
                    mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sResourceId]", True, "")

            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()

            wsOut.value = apiObj.GetByRes(sResourceId, daStartDate, daEndDate)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsOut
    End Function

    ''' <summary>
    ''' Lists record ids between two dates with no parameter validation, so every date pair reaches
    ''' the API.
    ''' </summary>
    <WebMethod()> _
    Public Function GetIdsWithinPeriod( _
                                       ByVal daStartDate As Date, _
                                       ByVal daEndDate As Date _
                                       ) As WSDataSet

        mWSEx.SetSource(New System.Diagnostics.StackFrame)

        Dim wsOut As New WSDataSet
        Try
            wsOut.value = Nothing

            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(daStartDate), "daStartDate:")
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(daEndDate), "daEndDate:")

            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()

            wsOut.value = apiObj.GetIdsWithinPeriod(daStartDate, daEndDate)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsOut
    End Function

    ''' <summary>
    ''' iRetRows is an Int16, so SOAP values outside -32768..32767 are rejected during
    ''' deserialization before this body runs.
    ''' </summary>
    <WebMethod()> _
    Public Function GetList( _
                             ByVal iRetRows As Int16 _
                             ) As WSDataSet

        mWSEx.SetSource(New System.Diagnostics.StackFrame)

        Dim wsOut As New WSDataSet
        Try
            wsOut.value = Nothing
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(iRetRows), "iRetRows:")

            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()

            wsOut.value = apiObj.GetList(iRetRows)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsOut
    End Function

    ''' <summary>
    ''' Submits a resource's entries for the date range; the result defaults to -1 and follows the
    ''' same empty-id rule as GetByRes.
    ''' </summary>
    <WebMethod()> _
    Public Function Submit( _
                           ByVal sResourceId As String, _
                           ByVal daStartDate As Date, _
                           ByVal daEndDate As Date _
                           ) As WSInt32

        mWSEx.SetSource(New System.Diagnostics.StackFrame)

        Dim wsOut As New WSInt32
        Try
            wsOut.value = -1
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sResourceId, "sResourceId:")
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(daStartDate), "daStartDate:")
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(daEndDate), "daEndDate:")
            If (sResourceId.Length > 0) AndAlso Not Albezo.CysaLia.COMUtility.IsValidId(sResourceId, False) Then _
                    mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sResourceId]", True, "")

            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()

            wsOut.value = apiObj.Submit(sResourceId, daStartDate, daEndDate)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsOut
    End Function

    ''' <summary>
    ''' Approves or rejects entries; bAction selects which, and sReason is logged and passed on
    ''' without a check.
    ''' </summary>
    <WebMethod()> _
    Public Function ApproveOrReject( _
                                    ByVal sResourceId As String, _
                                    ByVal sRequestId As String, _
                                    ByVal daStartDate As Date, _
                                    ByVal daEndDate As Date, _
                                    ByVal bAction As Boolean, _
                                    ByVal sReason As String _
                                    ) As WSInt32

        mWSEx.SetSource(New System.Diagnostics.StackFrame)

        Dim wsOut As New WSInt32
        Try
            wsOut.value = -1
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sResourceId, "sResourceId:")
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sRequestId, "sRequestId:")
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(daStartDate), "daStartDate:")
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(daEndDate), "daEndDate:")
            ' CStr of a Boolean yields "True" or "False", which is what appears in the parameter
            ' log.
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(bAction), "bAction:")
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sReason, "sReason:")

            ' None of the ids is validated in this method, so malformed values go straight to the
            ' API.
            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()

            wsOut.value = apiObj.ApproveOrReject(sResourceId, sRequestId, daStartDate, daEndDate, bAction, sReason)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsOut
    End Function
    ''' <summary>
    ''' Returns a string built by the API from sXML and a record id; neither parameter is validated
    ''' here.
    ''' </summary>
    <WebMethod()> _
    Public Function GetByXML( _
                             ByVal sXML As String, _
                             ByVal sRequestTimeId As String _
                             ) As WSString

        Dim wsOut As New WSString
        Dim sfThisFunc As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame
        mWSEx.SetSource(sfThisFunc)
        Try
            ' Both parameters go into one log entry joined by a comma, so a comma inside sXML
            ' makes the split ambiguous when reading logs.
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sXML & "," & sRequestTimeId, "sXML, sRequestTimeId:")

            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()
            wsOut.value = apiObj.GetByXML(sXML, sRequestTimeId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsOut
    End Function

    ''' <summary>
    ''' Returns the XML layout string produced by the API; it takes no input, so nothing is logged
    ''' as a parameter.
    ''' </summary>
    <WebMethod()> _
    Public Function GetXMLStructure() As WSString

        Dim wsOut As New WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()

            wsOut.value = apiObj.GetXMLStructure()
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        ' Assigning to the function name sets the return value, the same as Return wsOut.
        GetXMLStructure = wsOut
    End Function
    ''' <summary>
    ''' Creates a record from XML; sId is ByRef, so the id chosen by CreateByXML is returned to the
    ''' caller alongside the status.
    ''' </summary>
    <WebMethod()> _
    Public Function CreateByXML( _
                                    ByVal sXML As String, _
                                    ByRef sId As String _
                                  ) As WSInt32
        Dim wsOut As New WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Try
            ' Logs a fixed placeholder instead of the XML itself, so the payload is never written
            ' to the parameter log.
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, "sXML String", "sXML:")
            ' Only an empty string is caught here; a Nothing sXML makes .Length throw, and the
            ' Catch records that exception instead.
            If sXML.Length = 0 Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            End If

            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()
            ' Gives the API the client's culture, presumably so its messages come out localized;
            ' Add and Update do not set this.
            apiObj.CPClientCulture = getmessageCulture()
            wsOut.value = apiObj.CreateByXML(sXML, sId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ' After an exception, any error the API had already recorded is also merged, so the
            ' result keeps the API's own error detail.
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError() Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If
            ' On failure, the status becomes the recorded error number instead of staying at the
            ' default, letting callers read the error from value alone.
            wsOut.value = mWSEx.Number
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        CreateByXML = wsOut
    End Function
    ''' <summary>
    ''' Updates a record from XML with the same culture and error-number handling as CreateByXML.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateByXML( _
                                 ByVal sXML As String, _
                                 ByVal sRequestTimeId As String _
                                 ) As WSInt32
        Dim wsOut As New WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Try
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, "XML String", "sXML:")
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, "Value: " & sRequestTimeId, "sRequestTimeId:")

            ' Or and And evaluate every operand, so IsValidId runs even when the id is blank. Only
            ' the trimmed length decides: sXML "" fails, sRequestTimeId "  " passes as blank, and
            ' "abc" fails only if IsValidId rejects it.
            If sXML.Length = 0 Or _
                (Trim(sRequestTimeId).Length > 0 And _
                    Not Albezo.CysaLia.COMUtility.IsValidId(sRequestTimeId, False)) _
            Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            End If

            apiObj = New Albezo.CysaLia.ApiRequestTime
            apiObj.CPConnection = getConnection()
            apiObj.CPClientCulture = getmessageCulture()
            wsOut.value = apiObj.UpdateByXML(sXML, sRequestTimeId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError() Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If
            ' The error number replaces the status here as in CreateByXML, so both XML methods
            ' report failures the same way.
            wsOut.value = mWSEx.Number
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        UpdateByXML = wsOut
    End Function

End Class
