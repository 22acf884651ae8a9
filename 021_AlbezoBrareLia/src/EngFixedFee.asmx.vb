' Serves engagement fixed-fee records over SOAP, delegating each operation to a
' CysaLia.ApiEngFixedFee object that receives its connection from getConnection(). Add and Update
' act on the object sent by the caller. Delete, Exists and the lookups build a new object and pass
' it only an id. In every method the Finally block merges mWSEx into the response wrapper and
' writes the logs, so business-layer errors and caught exceptions both reach the caller through
' WSException, next to a default result of -1, False or Nothing.
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessBase.Mapi
Imports Albezo.Base.UIBase

<System.Web.Services.WebService(Namespace:="http://webservices.example/BrareLia/EngFixedFee")> _
Public Class EngFixedFee
    Inherits WSBase

#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' Calls the WSBase constructor, then InitializeComponent to create the components container.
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
    ''' Frees the components container on an explicit dispose when it exists, then lets the base
    ''' class finish disposal.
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
    ''' Business object for the current call; each method sets it and then clears it in Finally, so
    ''' nothing from one request stays in the field.
    ''' </summary>
    Private apiObj As CysaLia.ApiEngFixedFee

    ''' <summary>
    ''' Add method
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Add(ByRef sId As String, ByVal oEngFixedFee As CysaLia.ApiEngFixedFee) As WSInt32
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSInt32
        Try
            wsRet.value = -1
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, CysaLia.ApiException.SerializeToXML(oEngFixedFee), "oEngFixedFee:")
            ' A Nothing argument turns the result into the Missing_Invalid_Parameter number and
            ' skips to Finally without opening a connection.
            If oEngFixedFee Is Nothing Then
                wsRet.value = ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[oEngFixedFee]", True, "")
                Exit Try
            End If
            apiObj = oEngFixedFee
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
    ''' Update method
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Update(ByVal oEngFixedFee As CysaLia.ApiEngFixedFee) As WSInt32
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSInt32
        Try
            wsRet.value = -1
            mWSEx.SetLogs(CPLogLevelType.DEBUG, CysaLia.ApiException.SerializeToXML(oEngFixedFee), "oEngFixedFee:")
            apiObj = oEngFixedFee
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
    ''' Delete method
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Delete(ByVal sId As String) As WSInt32
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSInt32
        Try
            wsRet.value = -1
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")
            ' An id that fails IsValidId keeps the result at -1 and sends the parameter error only
            ' through WSException; no delete is attempted.
            If Not CysaLia.COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
                Exit Try
            End If
            apiObj = New CysaLia.ApiEngFixedFee
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.Delete(sId)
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
            ' On a rejected id, the default False is returned next to the parameter error, so
            ' callers must check WSException before they treat False as "not found".
            If Not CysaLia.COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
                Exit Try
            End If
            apiObj = New CysaLia.ApiEngFixedFee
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
    Public Function GetById(ByVal sId As String) As WSEngFixedFee
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSEngFixedFee
        Dim lRet As Integer
        Try
            wsRet.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")
            If Not CysaLia.COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
                Exit Try
            End If
            apiObj = New CysaLia.ApiEngFixedFee
            apiObj.CPConnection = getConnection()
            lRet = apiObj.GetById(sId)
            mWSEx.CopyError(apiObj.CPException, False)
            ' A zero status publishes the loaded object; any other status is set as the wrapper's
            ' error code and value stays Nothing.
            If lRet = 0 Then
                wsRet.value = apiObj
            Else
                wsRet.WSException.SetError(lRet, "", False)
            End If
        Catch e As Exception
            mWSEx.CopyError(e, False)
            ' Any half-loaded object is discarded when an exception is caught.
            wsRet.value = Nothing
        Finally
            ' The copy is made only when mWSEx has an error, so it leaves the status set on
            ' wsRet.WSException above in place when mWSEx is empty.
            If mWSEx.HasError() Then
                wsRet.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            apiObj = Nothing
        End Try
        Return wsRet
    End Function

    ''' <summary>
    ''' GetList
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetList(ByVal iRetRows As Short) As WSDataSet
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSDataSet
        Try
            wsRet.value = Nothing
            ' CStr turns the Short into text only so that it can be logged.
            mWSEx.SetLogs(CPLogLevelType.DEBUG, CStr(iRetRows), "iRetRows:")
            apiObj = New CysaLia.ApiEngFixedFee
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.GetList(iRetRows)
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
    ''' GetByEngagementId
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetByEngagementId(ByVal sEngagementId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSDataSet
        Try
            wsRet.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sEngagementId, "sEngagementId:")
            If Not CysaLia.COMUtility.IsValidId(sEngagementId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sEngagementId]", True, "")
                Exit Try
            End If
            apiObj = New CysaLia.ApiEngFixedFee
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.GetByEngagementId(sEngagementId)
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
    ''' Result type for GetById: value carries the fixed-fee business object, and errors travel in
    ''' the inherited WSException.
    ''' </summary>
    Public Class WSEngFixedFee
        Inherits WSReturnBase
        Public Sub New()
        End Sub
        Private _value As CysaLia.ApiEngFixedFee
        Public Property value() As CysaLia.ApiEngFixedFee
            Get
                Return _value
            End Get
            Set(ByVal Value As CysaLia.ApiEngFixedFee)
                _value = Value
            End Set
        End Property
    End Class

End Class
