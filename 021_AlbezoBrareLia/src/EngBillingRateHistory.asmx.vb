' Publishes the history records of engagement billing rates as SOAP web methods backed by
' CysaLia.ApiEngBillingRateHistory. Each call logs its inputs, validates them, gives the business
' object a connection from getConnection() and merges the business object's CPException into
' mWSEx. The Finally block of each method then clears apiObj, passes the collected errors to the
' response wrapper and writes the logs. Status values of -1, False or Nothing mean that the call
' stopped early, and WSException carries the reason.
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessBase.Mapi
Imports Albezo.Base.UIBase

<System.Web.Services.WebService(Namespace:="http://webservices.example/BrareLia/EngBillingRateHistory")> _
Public Class EngBillingRateHistory
    Inherits WSBase

#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' Builds the WSBase part first, then creates the components container through
    ''' InitializeComponent.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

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
    ''' Disposes the components container only on an explicit dispose, skipping it when it is
    ''' Nothing, and always finishes with the base Dispose.
    ''' </summary>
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

    ''' <summary>
    ''' Per-call business object, assigned in each web method and reset to Nothing in its Finally
    ''' block.
    ''' </summary>
    Private apiObj As CysaLia.ApiEngBillingRateHistory

    ''' <summary>
    ''' Add method
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Add(ByRef sId As String, ByVal oEngBillingRateHistory As CysaLia.ApiEngBillingRateHistory) As WSInt32
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSInt32
        Try
            wsRet.value = -1
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, CysaLia.ApiException.SerializeToXML(oEngBillingRateHistory), "oEngBillingRateHistory:")
            ' When no object arrives, the result becomes the Missing_Invalid_Parameter number
            ' instead of -1, and no connection is opened.
            If oEngBillingRateHistory Is Nothing Then
                wsRet.value = ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[oEngBillingRateHistory]", True, "")
                Exit Try
            End If
            apiObj = oEngBillingRateHistory
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.Add(sId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            wsRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return wsRet
    End Function

    ''' <summary>
    ''' Exists method
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Exists(ByVal sId As String) As WSBoolean
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSBoolean
        Try
            wsRet.value = False
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")
            ' An invalid id ends the call with False and a Missing_Invalid_Parameter error in
            ' WSException, so False alone does not prove that the record is absent.
            If Not CysaLia.COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
                Exit Try
            End If
            apiObj = New CysaLia.ApiEngBillingRateHistory
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.Exists(sId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            wsRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return wsRet
    End Function

    ''' <summary>
    ''' GetById
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetById(ByVal sId As String) As WSEngBillingRateHistory
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSEngBillingRateHistory
        Dim lRet As Integer
        Try
            wsRet.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")
            If Not CysaLia.COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
                Exit Try
            End If
            apiObj = New CysaLia.ApiEngBillingRateHistory
            apiObj.CPConnection = getConnection()
            lRet = apiObj.GetById(sId)
            mWSEx.CopyError(apiObj.CPException, False)
            ' Only a zero status from GetById publishes the loaded object; any other status
            ' becomes the wrapper's error code and value stays Nothing.
            If lRet = 0 Then
                wsRet.value = apiObj
            Else
                wsRet.WSException.SetError(lRet, "", False)
            End If
        Catch e As Exception
            mWSEx.CopyError(e, False)
            wsRet.value = Nothing
        Finally
            ' The copy is made only when mWSEx has an error, so a status set on wsRet.WSException
            ' just above is kept when the business layer reported nothing.
            If mWSEx.HasError() Then
                wsRet.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            apiObj = Nothing
        End Try
        Return wsRet
    End Function

    ''' <summary>
    ''' GetByBillingRateId
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetByBillingRateId(ByVal sBillingRateId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSDataSet
        Try
            wsRet.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sBillingRateId, "sBillingRateId:")
            If Not CysaLia.COMUtility.IsValidId(sBillingRateId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sBillingRateId]", True, "")
                Exit Try
            End If
            apiObj = New CysaLia.ApiEngBillingRateHistory
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.GetByBillingRateId(sBillingRateId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            wsRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return wsRet
    End Function

    ''' <summary>
    ''' Update method
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Update(ByVal oEngBillingRateHistory As CysaLia.ApiEngBillingRateHistory) As WSInt32
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSInt32
        Try
            wsRet.value = -1
            mWSEx.SetLogs(CPLogLevelType.DEBUG, CysaLia.ApiException.SerializeToXML(oEngBillingRateHistory), "oEngBillingRateHistory:")
            apiObj = oEngBillingRateHistory
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.Update()
            mWSEx.CopyError(apiObj.CPException, False)
        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            wsRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return wsRet
    End Function

    ''' <summary>
    ''' Wrapper for GetById: value holds the history business object, and the error state comes from
    ''' the inherited WSException.
    ''' </summary>
    Public Class WSEngBillingRateHistory
        Inherits WSReturnBase
        Public Sub New()
        End Sub
        Private _value As CysaLia.ApiEngBillingRateHistory
        Public Property value() As CysaLia.ApiEngBillingRateHistory
            Get
                Return _value
            End Get
            Set(ByVal Value As CysaLia.ApiEngBillingRateHistory)
                _value = Value
            End Set
        End Property
    End Class

End Class
