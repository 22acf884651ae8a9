' Exposes opportunity-expense lookups as ASMX web methods, each a thin wrapper that builds a
' CysaLia.ApiOppExpense on the connection from getConnection and returns its data in a WSDataSet.
' Every method keeps the same order: tag mWSEx and the reply's WSException with a stack frame, log
' and check inputs, call the API, merge the API's CPException into mWSEx, then in Finally copy any
' error into the reply, write logs and release apiObj. Exceptions raised inside the Try are
' caught, so callers learn of failures from the returned WSException.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel


<WebService(Namespace:="http://services.example/erp/BrareLia/OppExpense")> _
Public Class OppExpense
    Inherits WSBase
    ''' <summary>
    ''' Lives only for the length of one web method: each method creates it and sets it back to
    ''' Nothing in Finally, so no API state carries from one call to the next.
    ''' </summary>
    Dim apiObj As CysaLia.ApiOppExpense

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

    ''' <summary>
    ''' Return envelope pairing the WSReturnBase members with an ApiOppExpense in value.
    ''' </summary>
    Public Class WSOppExpense
        Inherits WSReturnBase
        Public Property value As CysaLia.ApiOppExpense
    End Class

    <WebMethod()> _
    Public Function GetList(ByVal sOpportunityId As String, ByVal iRetRows As Short) As WSDataSet
        ' The same frame goes to mWSEx and to the reply's exception holder, so both record this
        ' method as their source.
        Dim sc As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(sc)
        Dim wsRet As New WSDataSet
        wsRet.WSException.SetSource(sc)
        Try
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Info, iRetRows, "[iRetRows]:")
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Info, sOpportunityId, "sOpportunityId:")

            ' An invalid id is recorded as Missing_Invalid_Parameter in mWSEx.
            If Not CysaLia.COMUtility.IsValidId(sOpportunityId, False) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sOpportunityId]", True, "")
            End If

            apiObj = New CysaLia.ApiOppExpense
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.GetList(sOpportunityId, iRetRows)
            ' Merges whatever error the API recorded in CPException into mWSEx, where the Finally
            ' block's HasError check will see it.
            mWSEx.CopyError(apiObj.CPException, False)
        Catch err As Exception
            mWSEx.CopyError(err, False)
            ' Drops any partial result, so a reply from a failed call holds no data, only the
            ' error.
            wsRet.value = Nothing
        Finally
            ' Copying only when HasError is set means a successful reply carries no copied error;
            ' this also picks up the parameter error and the API error gathered above.
            If mWSEx.HasError Then
                wsRet.WSException.CopyError(mWSEx, False)
            End If
            ' Runs in Finally so the logged parameters and any error are written on both the
            ' success and the failure path.
            mWSEx.WriteLogs(False)
            apiObj = Nothing
        End Try
        Return wsRet
    End Function

    <WebMethod()> _
    Public Function GetExpenseCategories() As WSDataSet
        Dim sc As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(sc)
        Dim wsRet As New WSDataSet
        wsRet.WSException.SetSource(sc)
        Try
            apiObj = New CysaLia.ApiOppExpense
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.GetExpenseCategories()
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
    Public Function GetExpenseTypesByCategory(ByVal sCategoryId As String) As WSDataSet
        Dim sc As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(sc)
        Dim wsRet As New WSDataSet
        wsRet.WSException.SetSource(sc)

        Try
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Info, sCategoryId, "sCategoryId:")

            ' Same id check as GetList, applied here to the category id.
            If Not CysaLia.COMUtility.IsValidId(sCategoryId, False) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sCategoryId]", True, "")
            End If

            apiObj = New CysaLia.ApiOppExpense
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.GetExpenseTypesByCategory(sCategoryId)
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
End Class
