Option Explicit On
Imports System.Web.Services
Imports System.ComponentModel
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports Albezo.WSLibUtility

''' <summary>
''' SOAP endpoint for tasks. Every web method follows one pattern: set the log source, log the
''' inputs, call an API object over a connection built from the request, then in Finally copy
''' errors into the reply and write the logs. Exceptions thrown in the Try therefore come back
''' in WSException rather than as SOAP faults.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://vendor.example/BrareLia/Task")> _
Public Class Task
	Inherits WSBase

#Region " Component Designer generated code "

	Public Sub New()
		MyBase.New()

		'This call is required by the Component Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

	End Sub

	'Required by the Component Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Component Designer
	'It can be modified using the Component Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		components = New System.ComponentModel.Container
	End Sub

	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		'Do not add your code to this procedure
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

#End Region

#Region " private data "
	''' <summary>
	''' Working object for the current call. ASMX creates a new service instance per request, so
	''' it is not shared between calls; each method resets it to Nothing in Finally.
	''' </summary>
	Private apiObj As ApiTask
#End Region

#Region " return types "
	''' <summary>
	''' Reply for GetById. value carries the loaded task and WSException carries any error.
	''' </summary>
	Public Class WSTask
		Inherits WSReturnBase
		Public Property value As ApiTask

	End Class
#End Region

	<WebMethod()> _
	Public Function GetById(ByVal sId As String) As WSTask
		' this line must be the first of each call of web-service method
		mWSEx.SetSource(New Diagnostics.StackFrame)

		Dim ret As New WSTask

		Try

			mWSEx.SetLogs(CPLogLevelType.clInfo, sId, "sId:")

			If Not COMUtility.IsValidId(sId) Then
				mWSEx.SetError(CPExceptionTypeEnum.CP_E_MISSINGPARAMETER, "[sId]")
			End If

			' Create instance
			apiObj = New ApiTask
			' ALWAYS Connect to calling service!::Create connection from HTTP header variables to call CP API Web Services
			apiObj.CPConnection = getConnection()
			' Call the API method
			Dim retCode As Integer = apiObj.GetById(sId)

			' copy exception from API object
			mWSEx.CopyError(apiObj.CPException)

			' value stays Nothing on any nonzero return code, so callers must check
			' WSException rather than expect a task.
			If retCode = 0 Then
				ret.value = apiObj
			End If

		Catch ex As Exception
			mWSEx.CopyError(ex)
		Finally
			apiObj = Nothing
			' Errors are copied into the reply before WriteLogs, which runs last on both
			' success and failure.
			ret.WSException.CopyError(mWSEx)
			mWSEx.WriteLogs()
		End Try

		Return ret
	End Function

	<WebMethod()> _
	Public Function Add(ByRef sId As String, ByVal oTask As ApiTask) As WSInt32
		' this line must be the first of each call of web-service method
		mWSEx.SetSource(New Diagnostics.StackFrame)

		Dim ret As New WSInt32

		Try

			mWSEx.SetLogs(CPLogLevelType.clInfo, sId, "sId:")
			mWSEx.SetLogs(CPLogLevelType.clInfo, ApiException.SerializeToXML(oTask), "oTask:")

			' An empty sId skips the id check, so Add accepts a blank id and only a non-empty
			' one must be valid. A Nothing sId throws on Length and is reported through the
			' Catch.
			If sId.Length > 0 And Not COMUtility.IsValidId(sId) Then
				mWSEx.SetError(CPExceptionTypeEnum.CP_E_MISSINGPARAMETER, "[sId]")
			End If

			' The caller's deserialized task is used directly as the API object, so its fields
			' are what get added. The connection is attached to it here.
			apiObj = oTask
			' ALWAYS Connect to calling service!::Create connection from HTTP header variables to call CP API Web Services
			apiObj.CPConnection = getConnection()
			' Call the API method
			ret.value = apiObj.Add(sId)

			' copy exception from API object
			mWSEx.CopyError(apiObj.CPException)

		Catch ex As Exception
			mWSEx.CopyError(ex)
		Finally
			apiObj = Nothing
			ret.WSException.CopyError(mWSEx)
			mWSEx.WriteLogs()
		End Try

		Return ret
	End Function

	<WebMethod()> _
	Public Function Delete(ByVal sId As String) As WSInt32
		' this line must be the first of each call of web-service method
		mWSEx.SetSource(New Diagnostics.StackFrame)

		Dim ret As New WSInt32


		Try

			mWSEx.SetLogs(CPLogLevelType.clInfo, sId, "sId:")

			If Not COMUtility.IsValidId(sId) Then
				mWSEx.SetError(CPExceptionTypeEnum.CP_E_MISSINGPARAMETER, "[sId]")
			End If

			' Create instance
			apiObj = New ApiTask
			' ALWAYS Connect to calling service!::Create connection from HTTP header variables to call CP API Web Services
			apiObj.CPConnection = getConnection()
			' Call the API method
			ret.value = apiObj.Delete(sId)

			' copy exception from API object
			mWSEx.CopyError(apiObj.CPException)

		Catch ex As Exception
			mWSEx.CopyError(ex)
		Finally
			apiObj = Nothing
			ret.WSException.CopyError(mWSEx)
			mWSEx.WriteLogs()
		End Try

		Return ret
	End Function

	<WebMethod()> _
	Public Function Exists(ByVal sId As String) As WSBoolean
		' this line must be the first of each call of web-service method
		mWSEx.SetSource(New Diagnostics.StackFrame)

		Dim ret As New WSBoolean

		Try

			mWSEx.SetLogs(CPLogLevelType.clInfo, sId, "sId:")

			If Not COMUtility.IsValidId(sId) Then
				mWSEx.SetError(CPExceptionTypeEnum.CP_E_MISSINGPARAMETER, "[sId]")
			End If

			' Create instance
			apiObj = New ApiTask
			' ALWAYS Connect to calling service!::Create connection from HTTP header variables to call CP API Web Services
			apiObj.CPConnection = getConnection()
			' Call the API method
			ret.value = apiObj.Exists(sId)

			' copy exception from API object
			mWSEx.CopyError(apiObj.CPException)

		Catch ex As Exception
			mWSEx.CopyError(ex)
		Finally
			apiObj = Nothing
			ret.WSException.CopyError(mWSEx)
			mWSEx.WriteLogs()
		End Try

		Return ret
	End Function

	<WebMethod()> _
	Public Function Update(ByVal oTask As ApiTask) As WSInt32
		' this line must be the first of each call of web-service method
		mWSEx.SetSource(New Diagnostics.StackFrame)

		Dim ret As New WSInt32

		Try

			mWSEx.SetLogs(CPLogLevelType.clInfo, ApiException.SerializeToXML(oTask), "oTask:")

			' As in Add, the caller's task object is itself updated, with the connection
			' attached to it.
			apiObj = oTask
			' ALWAYS Connect to calling service!::Create connection from HTTP header variables to call CP API Web Services
			apiObj.CPConnection = getConnection()
			' Call the API method
			ret.value = apiObj.Update()

			' copy exception from API object
			mWSEx.CopyError(apiObj.CPException)

		Catch ex As Exception
			mWSEx.CopyError(ex)
		Finally
			apiObj = Nothing
			ret.WSException.CopyError(mWSEx)
			mWSEx.WriteLogs()
		End Try

		Return ret
	End Function

	<WebMethod()> _
	Public Function GetList(ByVal iRetRows As Short) As WSDataSet
		' this line must be the first of each call of web-service method
		mWSEx.SetSource(New Diagnostics.StackFrame)

		Dim ret As New WSDataSet

		Try

			' iRetRows is a Short, so the row limit cannot exceed 32767.
			mWSEx.SetLogs(CPLogLevelType.clInfo, CStr(iRetRows), "iRetRows:")

			' Create instance
			apiObj = New ApiTask
			' ALWAYS Connect to calling service!::Create connection from HTTP header variables to call CP API Web Services
			apiObj.CPConnection = getConnection()
			' Call the API method
			ret.value = apiObj.GetList(iRetRows)

			' copy exception from API object
			mWSEx.CopyError(apiObj.CPException)

		Catch ex As Exception
			mWSEx.CopyError(ex)
		Finally
			apiObj = Nothing
			ret.WSException.CopyError(mWSEx)
			mWSEx.WriteLogs()
		End Try

		Return ret
	End Function

	<WebMethod()> _
	Public Function HasAssignments(ByVal sId As String) As WSBoolean
		' this line must be the first of each call of web-service method
		mWSEx.SetSource(New Diagnostics.StackFrame)

		Dim ret As New WSBoolean

		Try

			mWSEx.SetLogs(CPLogLevelType.clInfo, sId, "sId:")

			' Create instance
			apiObj = New ApiTask
			' ALWAYS Connect to calling service!::Create connection from HTTP header variables to call CP API Web Services
			apiObj.CPConnection = getConnection()
			' Call the API method
			ret.value = apiObj.HasAssignments(sId)

			' copy exception from API object
			mWSEx.CopyError(apiObj.CPException)

		Catch ex As Exception
			mWSEx.CopyError(ex)
		Finally
			apiObj = Nothing
			ret.WSException.CopyError(mWSEx)
			mWSEx.WriteLogs()
		End Try

		Return ret
	End Function

	<WebMethod()> _
	Public Function GetUDF(ByVal entity As CPEntity, ByVal retOption As CPUDFReturnType, ByVal entityId As String, ByVal actionResourceId As String) As WSString
		' this line must be the first of each call of web-service method
		mWSEx.SetSource(New Diagnostics.StackFrame)

		Dim ret As New WSString

		' This local ApiLookup shadows the apiObj field, so this method leaves the field
		' untouched.
		Dim apiObj As ApiLookup = New ApiLookup

		Try

			mWSEx.SetLogs(CPLogLevelType.clInfo, CStr(retOption), "retOption:")
			mWSEx.SetLogs(CPLogLevelType.clInfo, entityId, "entityId:")
			mWSEx.SetLogs(CPLogLevelType.clInfo, actionResourceId, "actionResourceId:")

			' ALWAYS Connect to calling service!::Create connection from HTTP header variables to call CP API Web Services
			apiObj.CPConnection = getConnection()
			' Call the API method
			ret.value = apiObj.GetUDF(CPEntity.Task, retOption, entityId, "", actionResourceId)

			' copy exception from API object
			mWSEx.CopyError(apiObj.CPException)

		Catch ex As Exception
			mWSEx.CopyError(ex)
		Finally
			' Only the local lookup object is cleared here.
			apiObj = Nothing
			ret.WSException.CopyError(mWSEx)
			mWSEx.WriteLogs()
		End Try

		Return ret
	End Function

	<WebMethod()> _
	Public Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean _
							   , ByVal bypassMetadata As CPMetadataCheck) As WSInt32
		' this line must be the first of each call of web-service method
		mWSEx.SetSource(New Diagnostics.StackFrame)

		Dim ret As New WSInt32

		' This local ApiLookup shadows the apiObj field, as in GetUDF.
		Dim apiObj As ApiLookup = New ApiLookup

		Try

			mWSEx.SetLogs(CPLogLevelType.clInfo, sxmlUDF, "sxmlUDF:")
			mWSEx.SetLogs(CPLogLevelType.clInfo, CStr(needValidate), "needValidate:")
			mWSEx.SetLogs(CPLogLevelType.clInfo, CStr(bypassMetadata), "bypassMetadata:")

			' ALWAYS Connect to calling service!::Create connection from HTTP header variables to call CP API Web Services
			apiObj.CPConnection = getConnection()
			' Call the API method
			ret.value = apiObj.SaveUDF(sxmlUDF, needValidate, bypassMetadata)

			' copy exception from API object
			mWSEx.CopyError(apiObj.CPException)

		Catch ex As Exception
			mWSEx.CopyError(ex)
		Finally
			apiObj = Nothing
			ret.WSException.CopyError(mWSEx)
			mWSEx.WriteLogs()
		End Try

		Return ret
	End Function

	<WebMethod()> _
	Public Function GetBaselineHistory(ByVal sTaskId As String) As WSDataSet
		' this line must be the first of each call of web-service method
		mWSEx.SetSource(New Diagnostics.StackFrame)

		Dim ret As New WSDataSet

		Try

			mWSEx.SetLogs(CPLogLevelType.clInfo, sTaskId, "sTaskId:")

			' Create instance
			apiObj = New ApiTask
			' ALWAYS Connect to calling service!::Create connection from HTTP header variables to call CP API Web Services
			apiObj.CPConnection = getConnection()
			' Call the API method
			ret.value = apiObj.GetBaselineHistory(sTaskId)

			' copy exception from API object
			mWSEx.CopyError(apiObj.CPException)

		Catch ex As Exception
			mWSEx.CopyError(ex)
		Finally
			apiObj = Nothing
			ret.WSException.CopyError(mWSEx)
			mWSEx.WriteLogs()
		End Try

		Return ret
	End Function

	<WebMethod()> _
	Public Function SaveBaseline(ByVal sTaskId As String) As WSInt32
		' this line must be the first of each call of web-service method
		mWSEx.SetSource(New Diagnostics.StackFrame)

		Dim ret As New WSInt32

		Try

			mWSEx.SetLogs(CPLogLevelType.clInfo, sTaskId, "sTaskId:")

			' Create instance
			apiObj = New ApiTask
			' ALWAYS Connect to calling service!::Create connection from HTTP header variables to call CP API Web Services
			apiObj.CPConnection = getConnection()
			' Call the API method
			ret.value = apiObj.SaveBaseline(sTaskId)

			' copy exception from API object
			mWSEx.CopyError(apiObj.CPException)

		Catch ex As Exception
			mWSEx.CopyError(ex)
		Finally
			apiObj = Nothing
			ret.WSException.CopyError(mWSEx)
			mWSEx.WriteLogs()
		End Try

		Return ret
	End Function

	<WebMethod()> _
	Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
		' this line must be the first of each call of web-service method
		Dim ssf As New Diagnostics.StackFrame : mWSEx.SetSource(ssf)

		Dim result As New WSString
		' The reply's exception gets the same source frame as the log, so both name this
		' method.
		result.WSException.SetSource(ssf)

		' This local ApiTask shadows the apiObj field, so the field is not used by this
		' method.
		Dim apiObj As New ApiTask
		Try
			mWSEx.SetLogs(CPLogLevelType.clInfo, sUDFField, "sUDFField:")
			mWSEx.SetLogs(CPLogLevelType.clInfo, sUDFValue, "sUDFValue:")

			apiObj.CPConnection = getConnection()
			result.value = apiObj.GetIdByUDFText(sUDFField, sUDFValue)
			mWSEx.CopyError(apiObj.CPException)

		Catch ex As Exception
			mWSEx.CopyError(ex)
			' On an exception the caller gets an empty id, not a partial result.
			result.value = String.Empty
		Finally
			' The reply's exception is filled only when something failed.
			If mWSEx.HasError() Then
				result.WSException.CopyError(mWSEx)
			End If
			mWSEx.WriteLogs()
			apiObj = Nothing
		End Try
		Return result
	End Function

	<WebMethod()> _
	Public Function UpdateByXML(ByVal xml As String, ByVal taskId As String) As WSInt32
		Dim result As New WSInt32
		Dim ssf As New Diagnostics.StackFrame : mWSEx.SetSource(ssf)
		Try
			mWSEx.SetLogs(CPLogLevelType.clInfo, "XML String:" + xml, "XML:")
			mWSEx.SetLogs(CPLogLevelType.clInfo, "Value: " + taskId, "TaskId:")

			' Only xml is required. A blank or whitespace-only taskId skips the id check, and
			' Trim treats a Nothing taskId as empty. A Nothing xml throws on Length and is
			' reported through the Catch.
			If xml.Length = 0 OrElse (Trim(taskId).Length > 0 AndAlso Not COMUtility.IsValidId(taskId)) Then
				mWSEx.SetError(CPExceptionTypeEnum.CP_E_MISSINGPARAMETER, "Missing or invalid parameter")
			End If

			apiObj = New ApiTask
			' ALWAYS Connect to calling service!::Create connection from HTTP header variables to call CP API Web Services
			apiObj.CPConnection = getConnection()
			result.value = apiObj.UpdateByXML(xml, taskId)
			mWSEx.CopyError(apiObj.CPException)

		Catch ex As Exception
			mWSEx.CopyError(ex)
			' The API object may hold its own error from before the throw, so that error is
			' copied too. apiObj is Nothing when the throw came before it was created.
			If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError() Then mWSEx.CopyError(apiObj.CPException)
			' -1 tells the caller the update failed.
			result.value = -1
		Finally
			apiObj = Nothing
			result.WSException.CopyError(mWSEx)
			mWSEx.WriteLogs()
		End Try
		Return result
	End Function

End Class
