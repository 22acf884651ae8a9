' Exposes engagement billing rate records as SOAP web methods, and each method hands the real work
' to a CysaLia.ApiEngBillingRate object. Every method runs the same steps in order: give mWSEx the
' stack frame, set a default result, log the inputs, validate them, attach getConnection() to the
' business object, call it, then merge its CPException into mWSEx. Each Finally block clears
' apiObj, copies the gathered errors into the returned wrapper and writes the logs. As a result,
' exceptions raised inside the Try reach the caller through the wrapper's WSException instead of
' escaping the method.
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessBase.Mapi
Imports Albezo.Base.UIBase

<System.Web.Services.WebService(Namespace:="http://webservices.example/BrareLia/EngBillingRate")> _
Public Class EngBillingRate
    Inherits WSBase

#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' Runs the WSBase constructor first, then InitializeComponent, which creates the components
    ''' container that Dispose later releases.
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
    ''' Releases components only when disposing is True; the Nothing check covers an instance whose
    ''' container was never created, and the base Dispose runs in both cases.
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
    ''' Holds the business object for the call in progress; every web method assigns it, uses it and
    ''' sets it back to Nothing in Finally, so no record is carried from one call into the next.
    ''' </summary>
    Private apiObj As CysaLia.ApiEngBillingRate

    ''' <summary>
    ''' Add method
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Add(ByRef sId As String, ByVal oEngBillingRate As CysaLia.ApiEngBillingRate) As WSInt32
        ' Hands mWSEx this method's stack frame before any log or error is recorded in the call.
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSInt32
        Try
            ' -1 stays as the result whenever the call stops before apiObj.Add returns, including
            ' when an exception is caught.
            wsRet.value = -1
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, CysaLia.ApiException.SerializeToXML(oEngBillingRate), "oEngBillingRate:")
            ' A missing object makes the result the Missing_Invalid_Parameter error number itself
            ' rather than -1, and Exit Try jumps straight to Finally.
            If oEngBillingRate Is Nothing Then
                wsRet.value = ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[oEngBillingRate]", True, "")
                Exit Try
            End If
            apiObj = oEngBillingRate
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.Add(sId)
            ' Errors the business object recorded on CPException are merged into mWSEx, so the
            ' Finally block reports them together with any caught exception.
            mWSEx.CopyError(apiObj.CPException, False)
        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            ' Finally also runs after Exit Try, so the wrapper gets mWSEx's errors and the logs
            ' are written on the validation path, the success path and the exception path alike.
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
            ' An id rejected by IsValidId leaves the result at -1, reports
            ' Missing_Invalid_Parameter only through WSException and creates no business object.
            If Not CysaLia.COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
                Exit Try
            End If
            ' A fresh business object is built here because Delete, Exists and the lookups need
            ' only an id, not a caller-supplied record.
            apiObj = New CysaLia.ApiEngBillingRate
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
            ' False is also the answer when validation fails or an exception is caught, so callers
            ' must read WSException to tell "does not exist" apart from "could not be checked".
            wsRet.value = False
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")
            If Not CysaLia.COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
                Exit Try
            End If
            apiObj = New CysaLia.ApiEngBillingRate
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
    Public Function GetById(ByVal sId As String) As WSEngBillingRate
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSEngBillingRate
        Dim lRet As Integer
        Try
            wsRet.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")
            If Not CysaLia.COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
                Exit Try
            End If
            apiObj = New CysaLia.ApiEngBillingRate
            apiObj.CPConnection = getConnection()
            ' A status of 0 counts as success; any other number is treated as an error code.
            lRet = apiObj.GetById(sId)
            mWSEx.CopyError(apiObj.CPException, False)
            ' Only a zero status publishes apiObj. A status of 5, for example, leaves value as
            ' Nothing and puts 5 straight into wsRet.WSException, while mWSEx may still hold the
            ' CPException details.
            If lRet = 0 Then
                wsRet.value = apiObj
            Else
                wsRet.WSException.SetError(lRet, "", False)
            End If
        Catch e As Exception
            mWSEx.CopyError(e, False)
            ' Drops a possibly half-loaded object, so a caught exception returns no partial data.
            wsRet.value = Nothing
        Finally
            ' The copy depends on mWSEx.HasError(), so a status set directly on wsRet.WSException
            ' above is left in place when mWSEx has nothing to report.
            If mWSEx.HasError() Then
                wsRet.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            ' Clearing the field after logging does not empty the result, because wsRet.value
            ' still refers to the same object.
            apiObj = Nothing
        End Try
        Return wsRet
    End Function

    ''' <summary>
    ''' GetBillingRoles
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetBillingRoles(ByVal sBillingOfficeId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim wsRet As New WSDataSet
        Try
            wsRet.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sBillingOfficeId, "sBillingOfficeId:")
            If Not CysaLia.COMUtility.IsValidId(sBillingOfficeId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sBillingOfficeId]", True, "")
                Exit Try
            End If
            apiObj = New CysaLia.ApiEngBillingRate
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.GetBillingRoles(sBillingOfficeId)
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
            apiObj = New CysaLia.ApiEngBillingRate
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
    ''' GetEngagementInfo
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetEngagementInfo(ByVal sEngagementId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSDataSet
        Try
            wsRet.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sEngagementId, "sEngagementId:")
            If Not CysaLia.COMUtility.IsValidId(sEngagementId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sEngagementId]", True, "")
                Exit Try
            End If
            apiObj = New CysaLia.ApiEngBillingRate
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.GetEngagementInfo(sEngagementId)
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
    ''' UpdateEngagementInfo
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function UpdateEngagementInfo(ByVal oEngBillingRate As CysaLia.ApiEngBillingRate) As WSInt32
        mWSEx.SetSource(New StackFrame())
        Dim wsRet As New WSInt32
        Try
            wsRet.value = -1
            mWSEx.SetLogs(CPLogLevelType.DEBUG, CysaLia.ApiException.SerializeToXML(oEngBillingRate), "oEngBillingRate:")
            apiObj = oEngBillingRate
            apiObj.CPConnection = getConnection()
            wsRet.value = apiObj.UpdateEngagementInfo()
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
    ''' Typed result for GetById: value carries the loaded business object and the inherited
    ''' WSException carries any error, so the response holds the full record rather than a DataSet.
    ''' </summary>
    Public Class WSEngBillingRate
        Inherits WSReturnBase
        Public Sub New()
        End Sub
        Private _value As CysaLia.ApiEngBillingRate
        Public Property value() As CysaLia.ApiEngBillingRate
            Get
                Return _value
            End Get
            Set(ByVal Value As CysaLia.ApiEngBillingRate)
                _value = Value
            End Set
        End Property
    End Class

End Class
