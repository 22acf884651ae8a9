Option Strict Off
Imports System.Web.Services
Imports Albezo.Base.UIBase
Imports Albezo.CysaLia

''' <summary>
''' The namespace URI is the XML namespace of this service's SOAP messages. Client proxies generated
''' against it depend on it, so changing it breaks them.
''' </summary>
<WebService(Namespace:="http://albezo.com/albezo/BrareLia/EngRevRec")> _
Public Class EngRevRec
    Inherits WSBase

#Region " Web Services Designer Generated Code "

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
    ''' The designer container is released before the base class disposes.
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


#Region "API Object"
    ''' <summary>
    ''' Every web method of this instance shares this field. Each method creates or assigns it and
    ''' clears it in Finally.
    ''' </summary>
    Dim apiObj As ApiEngRevRec
#End Region

#Region "WS Properties and methods"


#Region "Return Classes"
    ''' <summary>
    ''' Return wrapper holding the loaded API object plus the WSException inherited from
    ''' WSReturnBase. The property name value becomes the XML element name, so renaming it changes
    ''' the wire format.
    ''' </summary>
    Public Class WSEngRevRec
        Inherits WSReturnBase

        Private _value As ApiEngRevRec

        Public Property value() As ApiEngRevRec
            Get
                Return _value
            End Get
            Set(ByVal Value As ApiEngRevRec)
                _value = Value
            End Set
        End Property
    End Class


#End Region

#Region " GetById"
    <WebMethod()> _
    Public Function GetById(ByVal sId As String) As WSEngRevRec

        ' Records this method as the source of the errors and log entries gathered below.
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSEngRevRec

        Try
            mWSEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            'check parameters
            If Not COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
            End If
            apiObj = New ApiEngRevRec
            apiObj.CPConnection = getConnection()
            Dim iRet As Int32 = apiObj.GetById(sId)
            mWSEx.CopyError(apiObj.CPException, False)

            ' value is set only on a zero result. Any other code leaves it Nothing, and the caller
            ' has to rely on WSException.
            If iRet = 0 Then

                ret.value = apiObj

            End If

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            'add in the errors from this method.  if the error were
            'reported then we wouldn't be here
            apiObj = Nothing
            ' Success, API error and exception all end here, so the caller always gets the
            ' gathered errors and the log is written once.
            ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return ret
    End Function
#End Region

#Region " GetDeliverableAmount"
    <WebMethod()> _
    Public Function GetDeliverableAmount(ByVal sEngagementId As String) As WSDecimal

        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSDecimal()

        Try
            mWSEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
            'check parameters
            If Not COMUtility.IsValidId(sEngagementId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[EngagementId]", True, "")
            End If
            apiObj = New ApiEngRevRec
            apiObj.CPConnection = getConnection()
            ret.value = apiObj.GetDeliverableAmount(sEngagementId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            'add in the errors from this method.  if the error were
            'reported then we wouldn't be here
            apiObj = Nothing
            ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return ret
    End Function
#End Region

#Region " Update"
    <WebMethod()> _
    Public Function Update(ByVal oEngRevRec As ApiEngRevRec) As WSInt32

        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSInt32()

        Try
            ' Preset to -1 so that a failure before Update returns still reports -1.
            ret.value = -1
            mWSEx.SetLogs(CPLogLevelType.Debug, ApiException.SerializeToXML(oEngRevRec), "oEngRevRec:")
            apiObj = oEngRevRec
            apiObj.CPConnection = getConnection()
            ret.value = apiObj.Update()
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            'add in the errors from this method.  if the error were
            'reported then we wouldn't be here
            apiObj = Nothing
            ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return ret
    End Function
#End Region

#End Region

End Class
