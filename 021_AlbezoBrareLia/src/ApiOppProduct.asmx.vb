' Exposes opportunity-product lookups as ASMX web methods that wrap CysaLia.ApiOppProduct,
' following the same sequence as the expense service: set the stack-frame source, log inputs, call
' the API on a fresh connection, merge CPException into mWSEx, and in Finally move any error into
' the returned WSDataSet and write logs.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel


<WebService(Namespace:="http://services.example/erp/BrareLia/OppProduct")> _
Public Class OppProduct
    Inherits WSBase
    ''' <summary>
    ''' Created fresh in each web method and cleared in Finally, so it never holds an API object
    ''' between requests.
    ''' </summary>
    Dim apiObj As CysaLia.ApiOppProduct

#Region " Web 服务设计器生成的代码 "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        '此调用是 Web 服务设计器所必需的。
        InitializeComponent()
    End Sub

    '组件设计器所必需的
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        '切勿删除。
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region

    Public Class WSOppProduct
        Inherits WSReturnBase
        Public Property value As CysaLia.ApiOppProduct
    End Class


    <WebMethod()> _
    Public Function GetList(ByVal sOpportunityId As String, ByVal iRetRows As Short) As WSDataSet
        Dim sc As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(sc)
        Dim wsRet As New WSDataSet
        wsRet.WSException.SetSource(sc)
        Try
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Info, iRetRows, "[iRetRows]:")
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Info, sOpportunityId, "sOpportunityId:")

            ' A malformed opportunity id is recorded as Missing_Invalid_Parameter before the API
            ' is built.
            If Not CysaLia.COMUtility.IsValidId(sOpportunityId, False) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sOpportunityId]", True, "")
            End If

            apiObj = New CysaLia.ApiOppProduct
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.GetList(sOpportunityId, iRetRows)

            ' Pulls any error the API stored in CPException into mWSEx, so the Finally block
            ' reports it through the reply's WSException.
            mWSEx.CopyError(apiObj.CPException, False)
        Catch err As Exception
            mWSEx.CopyError(err, False)
            wsRet.value = Nothing
        Finally
            If mWSEx.HasError Then
                wsRet.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            apiObj = Nothing
        End Try
        Return wsRet
    End Function


    <WebMethod()> _
    Public Function GetProducts(ByVal sSearchString As String) As WSDataSet
        Dim sc As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(sc)
        Dim wsRet As New WSDataSet
        wsRet.WSException.SetSource(sc)

        Try
            ' The search string is only logged, not validated, so an empty or Nothing value
            ' reaches the API unchanged.
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Info, sSearchString, "sSearchString:")

            apiObj = New CysaLia.ApiOppProduct
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.GetProducts(sSearchString)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch err As Exception
            mWSEx.CopyError(err, False)
            wsRet.value = Nothing
        Finally
            ' Errors from the API or from a caught exception reach the caller only through this
            ' copy into the reply.
            If mWSEx.HasError Then
                wsRet.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            apiObj = Nothing
        End Try
        Return wsRet
    End Function

End Class
