' Exposes SOAP web methods for version reporting, database version info, user login and a
' connection check. Each method wraps its result in a WS result object. Except for GetVersion,
' each method copies the errors gathered in the inherited mWSEx into that result in a Finally
' block and then writes the logs, so callers receive the error state alongside the value. The
' stack frames passed to mWSEx.SetSource identify which method the logged entries came from.
Imports System.ComponentModel
Imports System.Web.Services
Imports Albezo.CysaLia
Imports Microsoft.Web.Services2
Imports CPUtilities
Imports Albezo.CommonServices.Crypto.CPCrypto
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

<WebServiceAttribute(Namespace:="http://albezo.com/albezo/BrareLia/WSLogin")>
Public Class WSLogin
    Inherits Albezo.BrareLia.WSBase

    'Required by the Web Services Designer 
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call
    End Sub

    'Required by the Web Services Designer
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    'Required by the Web Services Designer
    Protected Overrides Sub Dispose(ByVal disposing As [Boolean])
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <WebMethod()>
    Public Function GetVersion() As String
        ' Joins the service version from WSConnection with the API version from a fresh connection
        ' stored in mConn; this method records no errors and writes no logs.
        Dim obj As New WSConnection()
        mConn = New ApiConnection(CPAppType.Web)

        Return "Welcome to Albezo Web Service. " _
            & "Web Service version " & obj.WSVersion _
            & ", Albezo API version " & mConn.ApiVersion
    End Function


    <WebMethod()>
    Public Function GetDBVersionInfo() As WSDataSet
        Dim ret As New WSDataSet
        ' A StackFrame built here describes this method and gives mWSEx the source for later log
        ' entries; the local is dropped right after.
        Dim sf As New System.Diagnostics.StackFrame
        mWSEx.SetSource(sf)
        sf = Nothing

        Dim oApiConnection = New ApiConnection(CPAppType.Web)

        Try
            ret.value = oApiConnection.GetDBVersionInfo
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            ' Errors are copied into the result before WriteLogs runs, so the returned data set
            ' carries whatever the Catch recorded.
            ret.WSException.CopyError(mWSEx)
            oApiConnection = Nothing
            mWSEx.WriteLogs(False)
        End Try


        Return ret
    End Function

    <WebMethod()>
    Public Function Login(ByVal userLoginId As String) As WSUser
        Dim ret As New WSUser

        Dim sf As New System.Diagnostics.StackFrame
        mWSEx.SetSource(sf)
        sf = Nothing
        Dim obj As WSConnection = New Albezo.BrareLia.WSConnection()

        Try
            mWSEx.SetLogs(CPLogLevelType.Info, userLoginId, "userLoginId:")
            ' Requests that have no SOAP context, or whose context carries no security tokens, get
            ' error -9 with the throw flag set; any exception raised there goes to the Catch below
            ' instead of reaching obj.Login.
            If RequestSoapContext.Current Is Nothing OrElse RequestSoapContext.Current.Security.Tokens.Count = 0 Then
                mWSEx.SetError(-9, "Can't login from Non-SOAP request", True, "")
            End If
            ret.value = obj.Login(userLoginId)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            ret.WSException.CopyError(mWSEx)
            obj = Nothing
            mWSEx.WriteLogs(False)
        End Try

        Return ret
    End Function


    <WebMethod()>
    Public Function TestConnection() As WSString
        Dim ret As New WSString
        Dim retCode As Integer

        Try
            mConn = New ApiConnection(CPAppType.Web)
            retCode = mConn.ValidateConnection()
            If retCode <> 0 Then
                mWSEx.CopyError(mConn.CPException, False)
            End If
        Catch ex As Exception
            ' Setting retCode to -1 sends the Finally down the failure branch, so it does not read
            ' mConn.ServerSettings after a failed construction or validation; the -1 stored in
            ' ret.value is replaced there.
            retCode = -1
            ret.value = CStr(-1)
            mWSEx.CopyError(ex, False)
        Finally
            ' A zero code means ValidateConnection succeeded; for a nonzero code, the connection's
            ' own error was already copied into mWSEx above.
            If retCode = 0 Then
                ret.value = String.Format("TestConnection succeeded, connected to Database: {0} on Server: {1}", mConn.ServerSettings.DatabaseName, mConn.ServerSettings.ServerName)
            Else
                ret.value = "TestConnection failed."
            End If
            ret.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs(False)
        End Try

        Return ret
    End Function
End Class 'WSLogin
