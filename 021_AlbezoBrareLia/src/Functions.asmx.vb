Imports System.Web.Services
Imports Albezo.CysaLia
Imports Albezo.BusinessBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.CPCache
Imports Albezo.UIBase
Imports Albezo.Base.UIBase

''' <summary>
''' SOAP service for function descriptions and their link to billing roles. Add and Update
''' remove the shared cached function list whenever they succeed.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/Functions")> _
Public Class Functions
    Inherits WSBase

#Region " Web Services Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Component Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Component Designer
    'It can be modified using the Web Services Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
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

    ' declare an actual Functions (my object)
    Private apiObj As Albezo.CysaLia.ApiFunctionDescription

    ''' <summary>
    ''' Response wrapper holding one function description, plus the error details inherited from
    ''' WSReturnBase.
    ''' </summary>
    Public Class WSFunction
        Inherits WSReturnBase
        Public Property value() As Albezo.CysaLia.ApiFunctionDescription
    End Class

    <WebMethod()> _
    Public Function Add(ByVal myFunctionDescription As ApiFunctionDescription) As WSString
        Dim resp As New WSString

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)
        ' The object is serialized to XML only at log levels above 2, so lower levels skip
        ' that cost.
        If (mWSEx.LogLevel > 2) Then
            mWSEx.SetLogs(CPLogLevelType.Detailed, "myFunctionDescription = " & vbCrLf & ApiException.SerializeToXML(myFunctionDescription), "myFunctionDescription")
        End If

        Try
            'input validation
            If IsNothing(myFunctionDescription) Then
                mWSEx.SetError(-10, "Invalid or missing parameter.", True, "")
            End If

            'instantiate object
            apiObj = New Albezo.CysaLia.ApiFunctionDescription
            apiObj.CPConnection = getConnection()

            resp.value = apiObj.Add(myFunctionDescription)
            ' A non-empty result counts as success. Only then is the shared function name list
            ' removed from the cache, so it is not served stale after the add.
            If resp.value.Length > 0 Then
                CPCache.MemCache.CacheRemove(CacheKeys.FunctionNameValueList, CacheRegion.Shared, True)
            End If

            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            ' Only the exception is recorded here. Errors the API object held before the
            ' exception are not copied on this path.
            mWSEx.CopyError(ex, False)
        Finally
            'destroy object
            apiObj = Nothing

            'puts the error on the stack and logs it.
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return resp

    End Function

    <WebMethod()> _
    Public Function Update(ByVal myFunctionDescription As ApiFunctionDescription) As WSInt32
        ' The return code starts at 0 and stays at the API result unless an exception occurs.
        ' Unlike the Update methods on the other services, the Catch does not set it to the
        ' error number.
        Dim resp As New WSInt32
        ' Create instance of the method's StackFrame.
        Dim myStackFrame As New System.Diagnostics.StackFrame(True)

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)
        If (mWSEx.LogLevel > 2) Then
            mWSEx.SetLogs(CPLogLevelType.Detailed, "myFunctionDescription = " & vbCrLf & ApiException.SerializeToXML(myFunctionDescription), "myFunctionDescription")
        End If

        Try
            'input validation
            If IsNothing(myFunctionDescription) Then
                resp.value = -10
                mWSEx.SetError(-10, "Invalid or missing parameter.", True, "")
            End If

            'instantiate object
            apiObj = New Albezo.CysaLia.ApiFunctionDescription
            apiObj.CPConnection = getConnection()

            resp.value = apiObj.Update(myFunctionDescription)

            ' The cached function name list is removed only on a 0 result, so a failed update
            ' leaves it in place.
            If resp.value = 0 Then
                CPCache.MemCache.CacheRemove(CacheKeys.FunctionNameValueList, CacheRegion.Shared, True)
            End If

            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            'destroy object
            apiObj = Nothing

            'puts the error on the stack and logs it.
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return resp
    End Function

    <WebMethod()> _
    Public Function GetFunctions() As WSDataSet
        Dim resp As New WSDataSet

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)

        Try
            'instantiate object
            apiObj = New Albezo.CysaLia.ApiFunctionDescription
            apiObj.CPConnection = getConnection()
            ' The result comes back as a DataSet in WSDataSet.value. It is Nothing if an
            ' exception occurs before assignment.
            resp.value = apiObj.GetFunctions()
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            'destroy object
            apiObj = Nothing

            'puts the error on the stack and logs it.
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return resp
    End Function

    <WebMethod()> _
    Public Function GetFunction(ByVal sFunctionId As String) As WSFunction
        Dim resp As New WSFunction

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Detailed, sFunctionId, "sFunctionId")

            'input validation
            If Not COMUtility.IsValidId(sFunctionId, False) Then
                mWSEx.SetError(-10, "Invalid or missing parameter", True, "")
            End If
            'instantiate object
            apiObj = New Albezo.CysaLia.ApiFunctionDescription
            apiObj.CPConnection = getConnection()
            ' The returned description becomes the response value. API errors arrive through
            ' CPException on the next line.
            resp.value = apiObj.GetFunction(sFunctionId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            'destroy object
            apiObj = Nothing

            'puts the error on the stack and logs it.
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return resp
    End Function


    ''' <summary>
    ''' Returns the function linked to a billing role as a string, not as a full description
    ''' object.
    ''' </summary>
    <WebMethod()> _
Public Function GetFunctionByBillingRole(ByVal sBillingRoleId As String) As WSString
        Dim resp As New WSString

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Detailed, sBillingRoleId, "sBillingRoleId")

            'input validation
            If Not COMUtility.IsValidId(sBillingRoleId, False) Then
                mWSEx.SetError(-10, "Invalid or missing parameter", True, "")
            End If
            'instantiate object
            apiObj = New Albezo.CysaLia.ApiFunctionDescription
            apiObj.CPConnection = getConnection()
            resp.value = apiObj.GetFunctionByBillingRole(sBillingRoleId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            'destroy object
            apiObj = Nothing

            'puts the error on the stack and logs it.
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return resp
    End Function

    <WebMethod()> _
    Public Function UptBillingRoleWithFunction(ByVal sBillingRoleId As String, ByVal sFunctionId As String) As WSInt32
        Dim resp As New WSInt32

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Detailed, sBillingRoleId, "sBillingRoleId")
            mWSEx.SetLogs(CPLogLevelType.Detailed, sFunctionId, "sFunctionId")

            'input validation
            If Not COMUtility.IsValidId(sBillingRoleId, False) OrElse Not COMUtility.IsValidId(sFunctionId, False) Then
                resp.value = -10
                mWSEx.SetError(-10, "Invalid or missing parameters", True, "")
            End If
            'instantiate object
            apiObj = New Albezo.CysaLia.ApiFunctionDescription
            apiObj.CPConnection = getConnection()
            ' This links the function to the billing role. The cached function list is not
            ' removed here.
            resp.value = apiObj.UptBillingRoleWithFunction(sBillingRoleId, sFunctionId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            'destroy object
            apiObj = Nothing

            'puts the error on the stack and logs it.
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return resp
    End Function

End Class
