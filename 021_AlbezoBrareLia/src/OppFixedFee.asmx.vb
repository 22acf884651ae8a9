Option Strict On
Imports System.Web.Services
Imports Albezo.CysaLia
Imports System.Web.Services.Protocols
Imports Albezo.Base.BusinessBase

<WebService(Namespace:="http://vendor.example/webservices/BrareLia/OppFixedFee")> _
Public Class OppFixedFee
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
<System.Diagnostics.DebuggerStepThrough()> _
Private Sub InitializeComponent()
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
    'Add your own Dispose logic here.
End Sub

#End Region


Private apiObj As ApiOppFixedFee

''' <summary>
''' Returns the fixed fees for one opportunity. An exception raised inside Try is not rethrown;
''' it comes back in WSException beside the data.
''' </summary>
<WebMethod()> _
Public Function GetList(ByVal sOpportunityId As String, ByVal iRetRows As Short) As WSDataSet
    ' A StackFrame created here names this method, so both the shared mWSEx and the returned
    ' exception report it as the source.
    Dim sf As New StackFrame
    mWSEx.SetSource(sf)
    Dim lWS As New WSDataSet
    lWS.WSException.SetSource(sf)
    Try
        ' Option Strict On requires the CStr. Parameters are logged before validation, so
        ' rejected values still reach the log.
        mWSEx.SetLogs(Base.UIBase.CPLogLevelType.FullError, CStr(iRetRows), "[iRetRows]:")
        mWSEx.SetLogs(Base.UIBase.CPLogLevelType.FullError, sOpportunityId, "sOpportunityId:")
        If Not CysaLia.COMUtility.IsValidId(sOpportunityId, False) Then
            mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sOpportunityId]", True, "")
        End If
        apiObj = New ApiOppFixedFee
        apiObj.CPConnection = getConnection()

        lWS.value = apiObj.GetList(sOpportunityId, iRetRows)
        mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
        mWSEx.CopyError(ex, False)
        ' Clears the data so a caller never gets a partial result alongside an exception.
        lWS.value = Nothing
    Finally
        If mWSEx.HasError() Then
            lWS.WSException.CopyError(mWSEx, False)
        End If
        mWSEx.WriteLogs(False)
        ' apiObj is an instance field. Clearing it releases the object that holds the
        ' connection after every call.
        apiObj = Nothing
    End Try
    Return lWS
End Function


Public Class WSOppFixedFee
    Inherits WSReturnBase
    Public Overloads Property value() As ApiOppFixedFee
End Class

End Class
