Option Strict Off
Imports System.Web.Services
Imports Albezo.Base.UIBase
Imports Albezo.CysaLia

''' <summary>
''' The namespace URI is the XML namespace of this service's SOAP messages. Changing it breaks
''' client proxies generated against it.
''' </summary>
<WebService(Namespace:="http://albezo.com/albezo/BrareLia/EngRequestSLA")> _
Public Class EngRequestSLA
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
    ''' Shared by this instance's web methods. Add and Update work on the object passed in and never
    ''' assign this field.
    ''' </summary>
    Dim apiObj As ApiEngRequestSLA
#End Region
#Region "WS Properties and methods"
#Region "Return Classes"

    ''' <summary>
    ''' Return wrapper holding the loaded API object plus the inherited WSException. The property
    ''' name value is the XML element name on the wire.
    ''' </summary>
    Public Class WSEngRequestSLA
        Inherits WSReturnBase

        Private _value As ApiEngRequestSLA

        Public Property value() As ApiEngRequestSLA
            Get
                Return _value
            End Get
            Set(ByVal Value As ApiEngRequestSLA)
                _value = Value
            End Set
        End Property
    End Class

#End Region


#Region " Add"
    <WebMethod()> _
    Public Function Add(ByRef sId As String, ByVal oEngRequestSLA As ApiEngRequestSLA) As WSInt32
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSInt32()

        Try
            ' Preset to -1 so that an exception before Add returns still reports -1.
            ret.value = -1
            mWSEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            mWSEx.SetLogs(CPLogLevelType.Debug, ApiException.SerializeToXML(oEngRequestSLA), "oEngRequestSLA:")
            ' A missing object returns -7, the same code used for invalid ids. Exit Try skips the
            ' Add call, but Finally still copies the error and writes the log.
            If oEngRequestSLA Is Nothing Then
                ret.value = ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[oEngRequestSLA]", True, "")
                Exit Try
            End If
            oEngRequestSLA.CPConnection = getConnection()
            ret.value = oEngRequestSLA.Add(sId)
            mWSEx.CopyError(oEngRequestSLA.CPException, False)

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

#Region " Delete"
    <WebMethod()> _
    Public Function Delete(ByVal sId As String) As WSInt32
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSInt32()

        Try
            ' Preset to -1. On success this becomes Delete's own return code, passed through
            ' unchanged.
            ret.value = -1
            mWSEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            'check parameters
            If Not COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
            End If
            apiObj = New ApiEngRequestSLA
            apiObj.CPConnection = getConnection()
            ret.value = apiObj.Delete(sId)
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

#Region " Exists"
    <WebMethod()> _
    Public Function Exists(ByVal sId As String) As WSBoolean
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSBoolean()

        Try
            ' False is returned both when the record is absent and when the check fails. Only
            ' WSException tells the two apart.
            ret.value = False
            mWSEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            'check parameters
            If Not COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
            End If

            apiObj = New ApiEngRequestSLA
            apiObj.CPConnection = getConnection()
            ret.value = apiObj.Exists(sId)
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

#Region " GetByEngagementId"
    <WebMethod()> _
    Public Function GetByEngagementId(ByVal sEngagementId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSDataSet()

        Try
            ' value stays Nothing on any failure, so callers must check WSException before reading
            ' it.
            ret.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
            'check parameters
            If Not COMUtility.IsValidId(sEngagementId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sEngagementId]", True, "")
            End If

            apiObj = New ApiEngRequestSLA
            apiObj.CPConnection = getConnection()
            ret.value = apiObj.GetByEngagementId(sEngagementId)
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

#Region " GetById"
    <WebMethod()> _
    Public Function GetById(ByVal sId As String) As WSEngRequestSLA
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSEngRequestSLA

        Try
            ret.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            If Not COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
            End If
            apiObj = New Albezo.CysaLia.ApiEngRequestSLA
            apiObj.CPConnection = getConnection()
            Dim iRet As Int32 = apiObj.GetById(sId)
            mWSEx.CopyError(apiObj.CPException, False)

            ' Unlike the other reads, a nonzero code is also stored in ret.WSException here. A
            ' failed lookup therefore carries its code even when the API object reports no error.
            If iRet = 0 Then
                ret.value = apiObj
            Else
                ret.WSException.SetError(iRet, "", False)
            End If

        Catch e As Exception
            mWSEx.CopyError(e, False)
            ' Clears any value that may have been set before the exception.
            ret.value = Nothing
        Finally
            'add in the errors from this method.  if the error were
            'reported then we wouldn't be here
            If mWSEx.HasError() Then
                ret.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            ' Clearing the field does not affect the result; ret.value still refers to the loaded
            ' object.
            apiObj = Nothing
        End Try
        Return ret
    End Function
#End Region

#Region " GetList"
    <WebMethod()> _
    Public Function GetList(ByVal iRetRows As Short) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSDataSet()

        Try
            ret.value = Nothing
            ' iRetRows is passed straight to GetList with no range check in this method.
            mWSEx.SetLogs(CPLogLevelType.Debug, iRetRows, "iRetRows:")
            apiObj = New ApiEngRequestSLA
            apiObj.CPConnection = getConnection()
            ret.value = apiObj.GetList(iRetRows)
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

#Region " GetProducts"
    <WebMethod()> _
    Public Function GetProducts() As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSDataSet()

        Try
            ret.value = Nothing
            ' With no parameters to log, only the method name is written, at Methods level.
            mWSEx.SetLogs(CPLogLevelType.Methods, "GetProducts", "")

            apiObj = New ApiEngRequestSLA
            apiObj.CPConnection = getConnection()
            ret.value = apiObj.GetProducts()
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
    Public Function Update(ByVal oEngRequestSLA As ApiEngRequestSLA) As WSInt32
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSInt32()

        Try
            ret.value = -1
            mWSEx.SetLogs(CPLogLevelType.Debug, ApiException.SerializeToXML(oEngRequestSLA), "oEngRequestSLA:")
            ' Same rule as Add: a missing object returns -7, and Exit Try skips the Update call
            ' but still runs Finally.
            If oEngRequestSLA Is Nothing Then
                ret.value = ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[oEngRequestSLA]", True, "")
                Exit Try
            End If
            oEngRequestSLA.CPConnection = getConnection()
            ret.value = oEngRequestSLA.Update()
            mWSEx.CopyError(oEngRequestSLA.CPException, False)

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
