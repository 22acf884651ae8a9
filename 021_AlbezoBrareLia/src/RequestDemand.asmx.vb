Imports System.Web.Services
Imports Albezo.Base
Imports Albezo.CysaLia

<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/RequestDemand")> _
Public Class RequestDemand
    Inherits WSBase
#Region " Web Services Designer Generated Code "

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

    Dim apiObj As ApiRequestDemand

    <WebMethod()> Public Function GetList(ByVal iRetRows As Short) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Dim dsWS As New WSDataSet

        Try
            mWSEx.SetLogs(UIBase.CPLogLevelType.Entry, iRetRows, "iRetRows:")

            dsWS.value = Nothing

            apiObj = New ApiRequestDemand
            apiObj.CPConnection = getConnection()
            dsWS.value = apiObj.GetList(iRetRows)

            ' Errors the API records in CPException are kept alongside any exception thrown.
            mWSEx.CopyError(apiObj.CPException)

        Catch e As Exception
            mWSEx.CopyError(e)
        Finally
            apiObj = Nothing
            ' Runs on every path, so API and exception errors reach the caller inside the returned
            ' object.
            dsWS.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return dsWS
    End Function

    <WebMethod()> Public Function GetByRequestId(ByVal sRequestId As String) As WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Dim stgWS As New WSString
        GetByRequestId = Nothing

        Try
            stgWS.value = ""

            mWSEx.SetLogs(UIBase.CPLogLevelType.Entry, sRequestId, "sRequestId:")

            ' An empty id skips the check and goes on to the API call; a Nothing id throws here
            ' and is reported through the Catch.
            If sRequestId.Length > 0 AndAlso Not COMUtility.IsValidId(sRequestId) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sRequestId]", True)
                ' Exit Function still runs the Finally block, so the error is logged, but the
                ' function returns the Nothing assigned to GetByRequestId above, not stgWS.
                Exit Function
            End If

            apiObj = New ApiRequestDemand
            apiObj.CPConnection = getConnection()
            stgWS.value = apiObj.GetByRequestID(sRequestId)

            mWSEx.CopyError(apiObj.CPException)

        Catch e As Exception
            mWSEx.CopyError(e)
        Finally
            apiObj = Nothing
            stgWS.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return stgWS
    End Function

End Class
