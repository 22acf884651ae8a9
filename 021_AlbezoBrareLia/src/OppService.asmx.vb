' Exposes opportunity lookups as SOAP web methods that all follow one pattern. Each method records
' its stack frame as the error source, logs its inputs and checks its ids. It then builds an
' ApiOppService on the connection from getConnection and wraps the result in a new WSDataSet.
' Errors reported by the API object, or thrown while it runs, are gathered in the inherited mWSEx.
' The Finally block copies any error into the returned data set, writes the logs and clears the
' shared apiObj field.
Option Strict On
Imports System.Web.Services
Imports Albezo.CysaLia
Imports System.Web.Services.Protocols
Imports Albezo.Base.BusinessBase

<WebService(Namespace:="http://vendor.example/webservices/BrareLia/OppService")> _
Public Class OppService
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

''' <summary>
''' Each web method fills this field with a new ApiOppService and sets it back to Nothing in
''' Finally, so no API object is carried from one call to the next.
''' </summary>
Private apiObj As ApiOppService

<WebMethod()> _
Public Function GetList(ByVal sOpportunityId As String, ByVal iRetRows As Short) As WSDataSet
    ' The same StackFrame is given to mWSEx and to the data set's own WSException, so both name
    ' this web method as the source of any error.
    Dim sf As New StackFrame
    mWSEx.SetSource(sf)
    Dim lWS As New WSDataSet
    lWS.WSException.SetSource(sf)
    Try
        ' The short iRetRows is turned into a string because the log takes text; both inputs are
        ' logged at the FullError level.
        mWSEx.SetLogs(Base.UIBase.CPLogLevelType.FullError, CStr(iRetRows), "[iRetRows]:")
        mWSEx.SetLogs(Base.UIBase.CPLogLevelType.FullError, sOpportunityId, "sOpportunityId:")
        ' An id that fails IsValidId records Missing_Invalid_Parameter against mWSEx, with the
        ' parameter name in brackets as the detail.
        If Not CysaLia.COMUtility.IsValidId(sOpportunityId, False) Then
            mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sOpportunityId]", True, "")
        End If
        apiObj = New ApiOppService
        apiObj.CPConnection = getConnection()

        lWS.value = apiObj.GetList(sOpportunityId, iRetRows)
        ' Errors the API object keeps in CPException, rather than throwing, are merged into mWSEx
        ' here so that the Finally block can pass them to the caller.
        mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
        ' A thrown exception leaves value as Nothing, so the caller gets only the error and no
        ' partial data set.
        mWSEx.CopyError(ex, False)
        lWS.value = Nothing
    Finally
        ' This runs on success and on failure, but the returned WSException is filled only when
        ' mWSEx actually holds an error.
        If mWSEx.HasError() Then
            lWS.WSException.CopyError(mWSEx, False)
        End If

        mWSEx.WriteLogs(False)
        apiObj = Nothing
    End Try
    Return lWS
End Function

<WebMethod()> _
Public Function GetFixedFeeList(ByVal sOpportunityId As String) As WSDataSet
    Dim sf As New StackFrame
    mWSEx.SetSource(sf)
    Dim lWS As New WSDataSet
    lWS.WSException.SetSource(sf)
    Try
        mWSEx.SetLogs(Base.UIBase.CPLogLevelType.FullError, sOpportunityId, "sOpportunityId:")
        If Not CysaLia.COMUtility.IsValidId(sOpportunityId, False) Then
            ' Unlike the other methods, this one passes generic text as the error detail instead
            ' of the bracketed parameter name.
            mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
        End If
        apiObj = New ApiOppService
        apiObj.CPConnection = getConnection()

        lWS.value = apiObj.GetFixedFeeList(sOpportunityId)
        mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
        mWSEx.CopyError(ex, False)
        lWS.value = Nothing
    Finally
        If mWSEx.HasError() Then
            lWS.WSException.CopyError(mWSEx, False)
        End If
        mWSEx.WriteLogs(False)
        apiObj = Nothing
    End Try
    Return lWS
End Function

''' rev 24619 added custom searchCriteria on LaunchOpportunity Business 
<WebMethod()> _
Public Function GetBillingOfficeList(ByVal sSaleRepId As String, ByVal searchCriteria As String) As WSDataSet
    Dim sf As New StackFrame
    mWSEx.SetSource(sf)
    Dim lWS As New WSDataSet
    lWS.WSException.SetSource(sf)
    Try
        mWSEx.SetLogs(Base.UIBase.CPLogLevelType.FullError, searchCriteria, "[searchCriteria]:")
        apiObj = New ApiOppService
        apiObj.CPConnection = getConnection()
        ' An empty sales rep id is replaced by the Guid.Empty string, so "" becomes
        ' "00000000-0000-0000-0000-000000000000". Because VB treats Nothing as equal to
        ' String.Empty, Nothing is replaced too. Only searchCriteria is logged, and neither
        ' argument is checked as an id.
        lWS.value = apiObj.GetBillingOfficeList(CStr(IIf(sSaleRepId = String.Empty, (System.Guid.Empty.ToString()), sSaleRepId)), searchCriteria)
        mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
        mWSEx.CopyError(ex, False)
        lWS.value = Nothing
    Finally
        If mWSEx.HasError() Then
            lWS.WSException.CopyError(mWSEx, False)
        End If
        mWSEx.WriteLogs(False)
        apiObj = Nothing
    End Try
    Return lWS
End Function

''' rev 24619 searchCriteria on New Opp Billing page for Person field
<WebMethod()> _
Public Function GetResourceList(ByVal searchCriteria As String) As WSDataSet
    Dim sf As New StackFrame
    mWSEx.SetSource(sf)
    Dim lWS As New WSDataSet
    lWS.WSException.SetSource(sf)
    Try
        ' The search text goes to the API unchanged, with no logging or validation.
        apiObj = New ApiOppService
        apiObj.CPConnection = getConnection()
        lWS.value = apiObj.GetResourceList(searchCriteria)
        mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
        mWSEx.CopyError(ex, False)
        lWS.value = Nothing
    Finally
        If mWSEx.HasError() Then
            lWS.WSException.CopyError(mWSEx, False)
        End If
        mWSEx.WriteLogs(False)
        apiObj = Nothing
    End Try
    Return lWS
End Function

<WebMethod()> _
Public Function GetBillingRoleList(ByVal billingOfficeId As String) As WSDataSet
    Dim sf As New StackFrame
    mWSEx.SetSource(sf)
    Dim lWS As New WSDataSet
    lWS.WSException.SetSource(sf)
    Try
        mWSEx.SetLogs(Base.UIBase.CPLogLevelType.FullError, billingOfficeId, "billingOfficeId:")
        ' An empty billingOfficeId skips the id check and is passed to the API as it is. A Nothing
        ' value makes Length throw, and the Catch then returns that as the error.
        If billingOfficeId.Length > 0 Then
            If Not CysaLia.COMUtility.IsValidId(billingOfficeId, False) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[billingOfficeId]", True, "")
            End If
        End If
        apiObj = New ApiOppService
        apiObj.CPConnection = getConnection()
        lWS.value = apiObj.GetBillingRoleList(billingOfficeId)
        mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
        mWSEx.CopyError(ex, False)
        lWS.value = Nothing
    Finally
        If mWSEx.HasError() Then
            lWS.WSException.CopyError(mWSEx, False)
        End If
        mWSEx.WriteLogs(False)
        apiObj = Nothing
    End Try
    Return lWS
End Function

<WebMethod()> _
Public Function GetCurrencyByBillingRoleList(ByVal billingRoleId As String, ByVal effectivedate As Date) As WSDataSet
    Dim sf As New StackFrame
    mWSEx.SetSource(sf)
    Dim lWS As New WSDataSet
    lWS.WSException.SetSource(sf)
    Try
        mWSEx.SetLogs(Base.UIBase.CPLogLevelType.FullError, billingRoleId, "billingRoleId:")
        ' Only billingRoleId is checked and logged; effectivedate is passed through without
        ' either.
        If Not CysaLia.COMUtility.IsValidId(billingRoleId, False) Then
            mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[billingRoleId]", True, "")
        End If
        apiObj = New ApiOppService
        apiObj.CPConnection = getConnection()
        lWS.value = apiObj.GetCurrencyByBillingRoleList(billingRoleId, effectivedate)
        mWSEx.CopyError(apiObj.CPException, False)
    Catch ex As Exception
        mWSEx.CopyError(ex, False)
        lWS.value = Nothing
    Finally
        If mWSEx.HasError() Then
            lWS.WSException.CopyError(mWSEx, False)
        End If
        mWSEx.WriteLogs(False)
        apiObj = Nothing
    End Try
    Return lWS
End Function

''' <summary>
''' This nested return type derives from WSReturnBase and uses Overloads to give value the type
''' ApiOppService in place of the base member.
''' </summary>
Public Class WSOppService
    Inherits WSReturnBase
    Public Overloads Property value() As ApiOppService
End Class

End Class
