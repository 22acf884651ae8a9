Option Strict Off
Imports System.Web.Services
Imports Albezo.Base.UIBase
Imports Albezo.CysaLia

''' <summary>
''' The namespace URI is the XML namespace of this service's SOAP messages. Changing it breaks
''' client proxies generated against it.
''' </summary>
<WebService(Namespace:="http://albezo.com/albezo/BrareLia/EngSplitBillingRule")> _
Public Class EngSplitBillingRule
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
    ''' Shared by this instance's web methods. Each method creates it and clears it in Finally.
    ''' </summary>
    Dim apiObj As ApiEngSplitBillingRule
#End Region
#Region "WS Properties and methods"
#Region "Return Classes"

    ''' <summary>
    ''' Return wrapper holding the loaded rule plus the inherited WSException. The property name
    ''' value is the XML element name on the wire.
    ''' </summary>
    Public Class WSEngSplitBillingRule
        Inherits WSReturnBase

        Private _value As ApiEngSplitBillingRule

        Public Property value() As ApiEngSplitBillingRule
            Get
                Return _value
            End Get
            Set(ByVal Value As ApiEngSplitBillingRule)
                _value = Value
            End Set
        End Property
    End Class

#End Region


#Region " GetById"
    <WebMethod()> _
    Public Function GetById(ByVal sId As String) As WSEngSplitBillingRule
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSEngSplitBillingRule

        Try
            ret.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            If Not COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
            End If
            apiObj = New Albezo.CysaLia.ApiEngSplitBillingRule
            apiObj.CPConnection = getConnection()
            Dim iRet As Int32 = apiObj.GetById(sId)
            mWSEx.CopyError(apiObj.CPException, False)

            ' On a nonzero code the value is cleared and the code is stored in the return's
            ' WSException. The caller gets that code even when the API object reports no error.
            If iRet = 0 Then
                ret.value = apiObj
            Else
                ret.value = Nothing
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
                ' mWSEx is copied only when it holds an error. When it holds none, the code set
                ' above is left as the only error.
                ret.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            apiObj = Nothing
        End Try
        Return ret
    End Function
#End Region

#Region " GetByMainEngagementId"
    <WebMethod()> _
    Public Function GetByMainEngagementId(ByVal sEngagementId As String) As WSString
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSString()

        Try
            ret.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
            'check parameters
            If Not COMUtility.IsValidId(sEngagementId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sEngagementId]", True, "")
            End If

            apiObj = New ApiEngSplitBillingRule
            apiObj.CPConnection = getConnection()
            ret.value = apiObj.GetByMainEngagementId(sEngagementId)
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

#Region " GetSplitEngagementId"
    <WebMethod()> _
    Public Function GetSplitEngagementId(ByVal sEngagementId As String, ByVal sCustomerId As String) As WSString
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSString()

        Try
            ret.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
            mWSEx.SetLogs(CPLogLevelType.Debug, sCustomerId, "sCustomerId:")
            'check parameters
            If Not COMUtility.IsValidId(sEngagementId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sEngagementId]", True, "")
            End If
            If Not COMUtility.IsValidId(sCustomerId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sCustomerId]", True, "")
            End If

            apiObj = New ApiEngSplitBillingRule
            apiObj.CPConnection = getConnection()
            ret.value = apiObj.getSplitEngagementId(sEngagementId, sCustomerId)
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

#Region " GetXMLStructure"
    <WebMethod()> _
    Public Function GetXMLStructure() As WSString
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSString()

        Try
            ret.value = Nothing
            apiObj = New ApiEngSplitBillingRule
            apiObj.CPConnection = getConnection()
            ret.value = apiObj.GetXMLStructure()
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

#Region " Save"
    <WebMethod()> _
    Public Function Save(ByVal sMainEngagementId As String, ByVal sXmlEngSplitBillingRules As String) As WSInt32
        mWSEx.SetSource(New StackFrame)
        Dim ret As New WSInt32()

        Try
            ' Preset to -1 so that a failure before Save returns, including the null check below
            ' throwing, still reports -1.
            ret.value = -1
            mWSEx.SetLogs(CPLogLevelType.Debug, sMainEngagementId, "sMainEngagementId:")
            ' The whole XML payload is logged at Debug level, so log entries grow with the size of
            ' the rule set.
            mWSEx.SetLogs(CPLogLevelType.Debug, sXmlEngSplitBillingRules, "sXmlEngSplitBillingRules:")
            'check parameters
            If Not COMUtility.IsValidId(sMainEngagementId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sMainEngagementId]", True, "")
            End If

            ' A string of only whitespace counts as empty. A null string throws
            ' NullReferenceException on Trim, which the Catch reports.
            If sXmlEngSplitBillingRules.Trim.Length = 0 Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sXmlEngSplitBillingRules]", True, "")
            End If

            apiObj = New ApiEngSplitBillingRule
            apiObj.CPConnection = getConnection()
            ' The XML is handed over exactly as received. Any parse or content errors come back
            ' through Save's CPException copied on the next line.
            ret.value = apiObj.Save(sMainEngagementId, sXmlEngSplitBillingRules)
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
