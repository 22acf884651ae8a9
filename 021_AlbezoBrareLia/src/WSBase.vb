Imports System.ComponentModel
Imports System.ServiceModel
Imports System.Web.Services
Imports albezo
<WebService(Namespace:="http://albezo.example/albezo/BrareLia/WSBase")>
Public MustInherit Class WSBase
    Inherits WebService

    Private components As IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call
        Me.mWSEx = New CysaLia.ApiException(Base.UIBase.CPAppType.BrareLia)
    End Sub

    'Required by the Web Services Designer
    <DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub


    'COMMENT: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not remove it.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " General Properties "
    Protected mConn As CysaLia.ApiConnection
    Protected mWSEx As CysaLia.ApiException

#End Region


#Region " Functions "

    Protected Function getConnection() As CysaLia.ApiConnection
        mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Standard, "WSBase getConnection Start", "WSBase getConnection")
        Dim oWSConn As WSConnection
        oWSConn = New WSConnection
        getConnection = Nothing
        Try
            ' If Connect throws, mConn keeps whatever it held before this call.
            mConn = oWSConn.Connect
            mConn.MaxSearchResult = oWSConn._MaxSearchResult
            mConn.ServerSettings.CommandTimeOut = oWSConn._CommandTimeOut

        Catch ex As Exception
            mWSEx.CopyError(oWSConn.mEx)
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Standard, "WSBase getConnection Exception", "")
            Call mWSEx.SetError(-25)

        Finally
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Standard, "WSBase getConnection Finally", "WSBase getConnection Finally:")
            ' Logs are written in Finally so they are flushed whether or not Connect threw.
            mWSEx.WriteLogs()
            ' The caller gets Nothing, with error -25 set, unless the connection exists and
            ' reports Connected.
            If Not (mConn Is Nothing) Then
                If mConn.Connected Then
                    getConnection = mConn
                Else
                    Call mWSEx.SetError(-25)
                End If
            Else
                Call mWSEx.SetError(-25)
            End If
            oWSConn = Nothing
        End Try
    End Function

    Protected Function getmessageCulture() As String
        mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Standard, "WSBase getmessageCulture Start", "WSBase getmessageCulture")
        getmessageCulture = String.Empty

        Try
            ' Reads header "Identity" in namespace "lang"; a missing header or any other failure
            ' yields String.Empty.
            getmessageCulture = OperationContext.Current.IncomingMessageHeaders.GetHeader(Of String)("Identity", "lang")
        Catch ex As Exception
            getmessageCulture = String.Empty
        End Try

    End Function

#End Region


End Class
