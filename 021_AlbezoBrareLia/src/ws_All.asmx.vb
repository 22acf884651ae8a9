Option Explicit On 

Imports System.Web
Imports System.Web.Services
Imports Microsoft.Web.Services2.Security
Imports System.Diagnostics
Imports System.ServiceModel
Imports System.Security.Principal

Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.SSO


''' <summary>
''' Web service that exposes lookup queries and user-defined-field operations. Each web method
''' builds a new CysaLia.ApiLookup, gives it the connection from getConnection(), and wraps the
''' result in a WS* envelope. Errors reach the caller through the envelope's WSException, which is
''' used in two styles. Some methods keep a per-call WSException on the envelope. Others record
''' through the inherited mWSEx and copy it onto the envelope at the end.
''' </summary>
<WebService(Namespace:="http://albezo.com/albezo/BrareLia/LookupIds")> _
 Public Class LookupIds
    Inherits WSBase

#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' MyBase.New runs first, as VB requires for an explicit base call. InitializeComponent then
    ''' creates the components container that Dispose later releases.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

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
    ''' The designer container is released only on an explicit Dispose (disposing True), so
    ''' finalization leaves it alone. The base Dispose runs last in both cases, so WSBase cleans up
    ''' after this class.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            ' InitializeComponent always sets components, but the check keeps Dispose from failing
            ' if construction stopped before that call.
            If (Not components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Looks up the code for a description within the named table and returns it as a string. Both
    ''' arguments are required. Len of Nothing is 0 in VB, so a Nothing or empty value in either one
    ''' returns CP_E_ParamNoValue before any connection is opened.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCodeByDescription(ByVal Description As String, ByVal TableName As String) As WSString
        Dim ws As New WSString
        Dim oApiLookup As CysaLia.ApiLookup

        ' StackFrame(True) captures file and line information for this method, so the new
        ' WSException can tag its entries with where they came from. The local reference is
        ' dropped right after.
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        ' The class-wide mWSEx level replaces the envelope's level only when it is above 0; at 0
        ' the new WSException keeps its starting level. Above 2 the incoming parameters are
        ' recorded, and above 0 the log is written at the end. For example, level 3 records P1 and
        ' P2 and writes them, while level 1 writes the log without the parameter entries.
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then
            ws.WSException.SetLogs(CPLogLevelType.Info, "P1=" & Description)
            ws.WSException.SetLogs(CPLogLevelType.Info, "P2=" & TableName)
        End If
        ' Or evaluates both Len calls, and Len returns 0 for Nothing, so neither call throws.
        ' Returning here skips the WriteLogs call at the end, so parameter entries recorded above
        ' are not written in this case.
        If Len(Description) = 0 Or Len(TableName) = 0 Then
            ws.WSException.SetError(CPErrors.CP_E_ParamNoValue)
            Return ws
        End If

        ' An exception from building the API object, getting the connection or running the query
        ' is copied into the envelope's WSException rather than propagated. The caller therefore
        ' always receives a WSString, with ws.value unassigned when the call throws.
        Try
            oApiLookup = New CysaLia.ApiLookup
            oApiLookup.CPConnection = getConnection()
            ' The result goes straight into ws.value with no Nothing check, so a missing code is
            ' never reported as RecordNotFound here.
            ws.value = oApiLookup.GetCodeByDescription(Description, TableName)
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        ' The log is written only when the level is above 0, on both the success and caught-error
        ' paths.
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Returns the DataSet of codes for one code type. A Nothing result is reported as
    ''' CP_E_RecordNotFound only when the log level is above 1. At level 0 or 1 the caller gets an
    ''' envelope with no value and no error, so callers must check value as well as the error.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCodeDetail(ByVal CodeType As String) As WSDataSet
        ' The API result replaces this DataSet. If the API call throws, the DataSet is never
        ' placed in the envelope.
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1=" & CodeType)

        If Len(CodeType) = 0 Then
            ws.WSException.SetError(CPErrors.CP_E_ParamNoValue)
            Return ws
        End If

        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetCodeDetail(CodeType)
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                ' Example: with mWSEx.LogLevel 2, a Nothing DataSet yields RecordNotFound and the
                ' log is written. With LogLevel 1 the log is written but no error is set. An empty
                ' but non-Nothing DataSet always passes through as the value.
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function


    ''' <summary>
    ''' Returns the country list. There is no input, so there is no validation step. The only
    ''' failures are a thrown exception or a Nothing DataSet, handled under the same log-level rules
    ''' as GetCodeDetail.
    ''' </summary>
    <WebMethod()> _
        Public Function GetCountryCode() As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        ' Only fixed text is recorded, since there is no parameter to show.
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, " no parameter defined")


        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetCountryCode
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    'Returns the currency codes matching the entered CurrencyDescription param
    <WebMethod()> _
        Public Function GetCurrencyCodes(ByVal CurrencyDescription As String) As WSDataSet
        ' No emptiness check is made. An empty or Nothing description is passed to GetCurrency as
        ' is, and the API decides what it matches.
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)

        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1=" & CurrencyDescription)


        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetCurrency(CurrencyDescription)
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Returns the provinces for one country code. An empty or Nothing code returns
    ''' CP_E_ParamNoValue before any connection is opened.
    ''' </summary>
    <WebMethod()> _
    Public Function GetProvincesByCountry(ByVal CountryCode As String) As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1=" & CountryCode)

        If Len(CountryCode) = 0 Then
            ws.WSException.SetError(CPErrors.CP_E_ParamNoValue)
            Return ws
        End If

        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetProvincesByCountry(CountryCode)
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Lists every work location group. It uses the same envelope and not-found rules as
    ''' GetCodeDetail, with a fixed log entry in place of a parameter.
    ''' </summary>
    <WebMethod()> _
    Public Function GetWorkLocationGroups() As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1= no parameter defined")


        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetWorkLocationGroups
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Finds work locations by group name through the same GetWorkLocations call that
    ''' GetWorkLocationsByGroupId uses. The name is required, but unlike the id variants it is not
    ''' passed through ValidatedId.
    ''' </summary>
    <WebMethod()> _
    Public Function GetWorkLocationsByGroupName(ByVal WorkLocationGroupName As String) As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1=" & WorkLocationGroupName)
        ' The name is recorded before this check. With a level above 2, an empty name is therefore
        ' recorded, but the early return skips WriteLogs.
        If Len(WorkLocationGroupName) = 0 Then
            ws.WSException.SetError(CPErrors.CP_E_ParamNoValue)
            Return ws
        End If

        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            ' The id slot is left as an empty string so that only the name is supplied.
            ' GetWorkLocationsByGroupId fills the id slot and leaves the name empty.
            rs = oAPI.GetWorkLocations("", WorkLocationGroupName)
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Lists all work code categories. With no input, only an exception or a Nothing DataSet
    ''' produces an error.
    ''' </summary>
    <WebMethod()> _
    Public Function GetWorkCodeCategories() As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1= no parameter defined")
        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetWorkCodeCategories
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Returns the work codes in one category. The category id is passed through
    ''' COMUtility.ValidatedId before it is checked and used.
    ''' </summary>
    <WebMethod()> _
    Public Function GetWorkCodesByCategory(ByVal sWorkCodeCategoryId As String) As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1=" & sWorkCodeCategoryId)

        ' The raw value was recorded above, before this reassignment, so the log shows what the
        ' caller sent rather than the validated id. An empty result from ValidatedId ends the call
        ' with CP_E_InvalidFieldId. This method never reports CP_E_ParamNoValue.
        sWorkCodeCategoryId = COMUtility.ValidatedId(sWorkCodeCategoryId)
        If Len(sWorkCodeCategoryId) = 0 Then
            ws.WSException.SetError(CPErrors.CP_E_InvalidFieldId)
            Return ws
        End If


        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetWorkCodesByCategory(sWorkCodeCategoryId)
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Works like GetWorkLocationsByGroupName, except that the validated id goes in the first
    ''' GetWorkLocations argument and the name slot is empty.
    ''' </summary>
    <WebMethod()> _
    Public Function GetWorkLocationsByGroupId(ByVal sWorkLocationGroupId As String) As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1=" & sWorkLocationGroupId)

        ' As with the category id, a value that ValidatedId turns into an empty string is rejected
        ' with CP_E_InvalidFieldId before any connection is opened.
        sWorkLocationGroupId = COMUtility.ValidatedId(sWorkLocationGroupId)
        If Len(sWorkLocationGroupId) = 0 Then
            ws.WSException.SetError(CPErrors.CP_E_InvalidFieldId)
            Return ws
        End If


        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetWorkLocations(sWorkLocationGroupId, "")
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try

        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Returns billing offices; the id is optional. An empty or Nothing id skips validation and is
    ''' passed to the API unchanged, while a non-empty id must survive ValidatedId. For example, ""
    ''' reaches GetBillingOffices as is, but a non-empty id that ValidatedId reduces to "" returns
    ''' CP_E_InvalidFieldId.
    ''' </summary>
    <WebMethod()> _
    Public Function GetBillingOffices(ByVal sBillingOfficeId As String) As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1=" & sBillingOfficeId)

        If Len(sBillingOfficeId) > 0 Then
            sBillingOfficeId = COMUtility.ValidatedId(sBillingOfficeId)
            If Len(sBillingOfficeId) = 0 Then
                ws.WSException.SetError(CPErrors.CP_E_InvalidFieldId)
                Return ws
            End If
        End If

        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetBillingOffices(sBillingOfficeId)
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Returns lookup codes for a table, scoped by two workgroup ids. Both ids are validated first,
    ''' while the table name is only checked for length.
    ''' </summary>
    <WebMethod()> _
    Public Function GetLookUpCodes(ByVal sTableName As String, ByVal sResourceGWkgpId As String, ByVal sResourceWkgpId As String) As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then
            ws.WSException.SetLogs(CPLogLevelType.Info, "P1=" & sTableName)
            ws.WSException.SetLogs(CPLogLevelType.Info, "P2=" & sResourceGWkgpId)
            ws.WSException.SetLogs(CPLogLevelType.Info, "P3=" & sResourceWkgpId)
        End If

        ' Both ids are validated before the combined check. One bad id is enough to reject the
        ' call.
        sResourceGWkgpId = COMUtility.ValidatedId(sResourceGWkgpId)
        sResourceWkgpId = COMUtility.ValidatedId(sResourceWkgpId)
        ' Any of the three failing produces the same CP_E_InvalidFieldId, so the caller cannot
        ' tell from the code which value was rejected. Or evaluates all three Len calls, none of
        ' which throws on Nothing.
        If Len(sTableName) = 0 Or Len(sResourceGWkgpId) = 0 Or Len(sResourceWkgpId) = 0 Then
            ws.WSException.SetError(CPErrors.CP_E_InvalidFieldId)
            Return ws
        End If

        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetLookUpCodes(sTableName, sResourceGWkgpId, sResourceWkgpId)
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Returns payroll cycle data with no input. A Nothing DataSet is reported as not found only
    ''' above log level 1.
    ''' </summary>
    <WebMethod()> _
    Public Function GetPayrollCycle() As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1= no parameter defined")
        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetPayrollCycle
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Has the same shape as GetPayrollCycle, backed by the API's GetCertificationCycle.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCertificationCycle() As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1= no parameter defined")
        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetCertificationCycle
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try

        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Parameterless list of help desks, following the per-call envelope pattern and its log-level
    ''' thresholds.
    ''' </summary>
    <WebMethod()> _
    Public Function GetHelpDesks() As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1= no parameter defined")
        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetHelpDesks
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Parameterless list of time zones, following the per-call envelope pattern and its log-level
    ''' thresholds.
    ''' </summary>
    <WebMethod()> _
    Public Function GetTimeZones() As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1= no parameter defined")
        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetTimeZones()
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    'This function will return the global work group id corresponding to the passed work group id.
    <WebMethod()> _
    Public Function GetGlobalWorkgroupIds(ByVal WorkgroupId As String) As WSDataSet
        ' This method records through the inherited mWSEx instead of a fresh WSException. The
        ' source is set first so every entry below is attributed to this method. The frame is
        ' built without file information. Because mWSEx is a member of the service instance, its
        ' state is shared with the other methods that use it on that instance.
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Dim ws As New WSDataSet
        ' The API object is created before the Try. If its constructor throws, neither the Catch
        ' nor the Finally below runs for that exception.
        Dim oAPI As New CysaLia.ApiLookup
        Try
            ' No input validation is done; the raw WorkgroupId is recorded and passed straight to
            ' the API.
            mWSEx.SetLogs(CPLogLevelType.Info, WorkgroupId, "WorkgroupId:")
            oAPI.CPConnection = getConnection()
            ws.value = oAPI.GetGlobalWorkgroupIds(WorkgroupId)
            ' The API can report a problem through its own CPException without throwing. That
            ' state is copied into mWSEx after the call, so such errors reach the caller the same
            ' way as thrown ones.
            mWSEx.CopyError(oAPI.CPException)

        Catch x As Exception
            ' A thrown exception lands in mWSEx just like an API-reported error. Both then reach
            ' the envelope through the Finally block.
            mWSEx.CopyError(x)
        Finally
            oAPI = Nothing
            ' Runs after success or a caught exception. The envelope's WSException receives
            ' whatever error mWSEx now holds. Then WriteLogs is called without the LogLevel test
            ' that the per-call methods use.
            ws.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ws
    End Function

    'Returns the workgroups matching the desired workgroup name
    <WebMethod()> _
        Public Function GetWorkgroupIdByName(ByVal WorkgroupName As String) As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)

        ws.WSException = New WSException(sf)
        sf = Nothing
        If mWSEx.LogLevel > 0 Then ws.WSException.LogLevel = mWSEx.LogLevel
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1= " & WorkgroupName)


        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            ' The first GetWorkgroups argument is left empty and the name fills the second. The
            ' name is passed even when it is empty or Nothing, since no check precedes the call.
            rs = oAPI.GetWorkgroups("", WorkgroupName)
            If Not rs Is Nothing Then
                ws.value = rs
            Else
                If ws.WSException.LogLevel > 1 Then ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Returns the features for a role. Unlike the methods above, an empty result is always an
    ''' error: Nothing, no tables, or a first table with no rows each set CP_E_RecordNotFound
    ''' regardless of log level.
    ''' </summary>
    <WebMethod()> _
    Public Function GetFeatures(ByVal RoleId As String) As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        ' mWSEx's level is not copied onto this envelope. Parameter recording and the final
        ' WriteLogs therefore depend only on the level the new WSException starts with.
        If ws.WSException.LogLevel > 2 Then ws.WSException.SetLogs(CPLogLevelType.Info, "P1=" & RoleId)
        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetFeatures(RoleId)
            ' OrElse short-circuits, so Tables(0) is read only once Tables.Count is known to be
            ' above 0. With Or, a DataSet with no tables would throw here. Example: a DataSet
            ' holding one table with zero rows is treated the same as Nothing.
            If (rs Is Nothing) OrElse (rs.Tables.Count = 0) OrElse (rs.Tables(0).Rows.Count = 0) Then
                ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            Else
                ws.value = rs
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Lists all roles with the same empty-result test as GetFeatures. It records no parameter
    ''' entries and does not take mWSEx's log level.
    ''' </summary>
    <WebMethod()> _
    Public Function GetRoles() As WSDataSet
        Dim rs As New DataSet
        Dim ws As New WSDataSet
        Dim sf As New System.Diagnostics.StackFrame(True)
        ws.WSException = New WSException(sf)
        sf = Nothing
        Try
            Dim oAPI As New CysaLia.ApiLookup
            oAPI.CPConnection = getConnection()
            rs = oAPI.GetRoles
            If (rs Is Nothing) OrElse (rs.Tables.Count = 0) OrElse (rs.Tables(0).Rows.Count = 0) Then
                ws.WSException.SetError(CPErrors.CP_E_RecordNotFound)
            Else
                ws.value = rs
            End If
        Catch x As Exception
            ws.WSException.CopyError(x)
        End Try
        If ws.WSException.LogLevel > 0 Then ws.WSException.WriteLogs()
        Return ws
    End Function

    ''' <summary>
    ''' Resolves the name for an id of the given entity type and returns it in a WSIdentity. It
    ''' follows the mWSEx pattern: both arguments are recorded, neither is validated here, and
    ''' API-reported errors are copied after the call.
    ''' </summary>
    <WebMethod()> _
    Public Function GetNameById(ByVal iEntity As Albezo.CommonServices.Enumerations.CPEntity, ByVal sId As String) As WSIdentity
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Dim ws As New WSIdentity
        Dim oAPI As New CysaLia.ApiLookup
        Try
            mWSEx.SetLogs(CPLogLevelType.Info, iEntity, "iEntity:")
            mWSEx.SetLogs(CPLogLevelType.Info, sId, "sId:")
            oAPI.CPConnection = getConnection()
            ws.value = oAPI.GetNameById(iEntity, sId)
            mWSEx.CopyError(oAPI.CPException)

        Catch x As Exception
            mWSEx.CopyError(x)
        Finally
            oAPI = Nothing
            ws.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ws
    End Function


    ' APIs for reporting 
    <WebMethod()> _
    Public Function GetLookupFields(ByVal sTableName As String, ByVal sRetColumn1 As String, ByVal sRetColumn2 As String, ByVal sRetColumn3 As String, ByVal sFilter As String) As WSDataSet
        ' Passes the table name, three return column names and a filter string straight to the API
        ' without checking any of them. All five are recorded first, so the exact request can be
        ' traced in the log.
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Dim ws As New WSDataSet
        Dim oAPI As New CysaLia.ApiLookup
        Try
            mWSEx.SetLogs(CPLogLevelType.Info, sTableName, "sTableName:")
            mWSEx.SetLogs(CPLogLevelType.Info, sRetColumn1, "sRetColumn1:")
            mWSEx.SetLogs(CPLogLevelType.Info, sRetColumn2, "sRetColumn2:")
            mWSEx.SetLogs(CPLogLevelType.Info, sRetColumn3, "sRetColumn3:")
            mWSEx.SetLogs(CPLogLevelType.Info, sFilter, "sFilter:")
            oAPI.CPConnection = getConnection()
            ws.value = oAPI.GetLookupFields(sTableName, sRetColumn1, sRetColumn2, sRetColumn3, sFilter)
            mWSEx.CopyError(oAPI.CPException)

        Catch x As Exception
            mWSEx.CopyError(x)
        Finally
            oAPI = Nothing
            ws.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Returns user-defined-field data for an entity as a string, in the form selected by
    ''' retOption. entityId, additionalId and actionResourceId are forwarded unchanged.
    ''' </summary>
    <WebMethod()> _
    Public Function GetUDF(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity, ByVal retOption As Albezo.Base.UIBase.CPUDFReturnType, ByVal entityId As String, ByVal additionalId As String, ByVal actionResourceId As String) As WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Dim ws As New WSString
        Dim oAPI As New CysaLia.ApiLookup
        Try
            mWSEx.SetLogs(CPLogLevelType.Info, entity, "entity:")
            mWSEx.SetLogs(CPLogLevelType.Info, retOption, "retOption:")
            mWSEx.SetLogs(CPLogLevelType.Info, entityId, "entityId:")
            mWSEx.SetLogs(CPLogLevelType.Info, additionalId, "additionalId:")
            mWSEx.SetLogs(CPLogLevelType.Info, actionResourceId, "actionResourceId:")
            oAPI.CPConnection = getConnection()
            ws.value = oAPI.GetUDF(entity, retOption, entityId, additionalId, actionResourceId)
            mWSEx.CopyError(oAPI.CPException)

        Catch x As Exception
            mWSEx.CopyError(x)
        Finally
            oAPI = Nothing
            ws.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Saves user-defined fields given as an XML string and returns the API's integer result,
    ''' forwarding needValidate and bypassMetadata. The whole XML payload is recorded at Info level,
    ''' so large documents grow the log accordingly.
    ''' </summary>
    <WebMethod()> _
    Public Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Dim ws As New WSInt32
        Dim oAPI As New CysaLia.ApiLookup
        Try
            mWSEx.SetLogs(CPLogLevelType.Info, sxmlUDF, "sxmlUDF:")
            mWSEx.SetLogs(CPLogLevelType.Info, needValidate, "needValidate:")
            mWSEx.SetLogs(CPLogLevelType.Info, bypassMetadata, "bypassMetadata:")
            oAPI.CPConnection = getConnection()
            ws.value = oAPI.SaveUDF(sxmlUDF, needValidate, bypassMetadata)
            mWSEx.CopyError(oAPI.CPException)

        Catch x As Exception
            mWSEx.CopyError(x)
        Finally
            oAPI = Nothing
            ws.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Deletes user-defined-field data for an entity id and returns the API's integer result.
    ''' Errors surface only through the envelope, so callers must inspect WSException as well as the
    ''' number.
    ''' </summary>
    <WebMethod()> _
    Public Function DeleteUDF(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity, ByVal entityId As String, ByVal actionResourceId As String) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Dim ws As New WSInt32
        Dim oAPI As New CysaLia.ApiLookup
        Try
            mWSEx.SetLogs(CPLogLevelType.Info, entity, "entity:")
            mWSEx.SetLogs(CPLogLevelType.Info, entityId, "entityId:")
            mWSEx.SetLogs(CPLogLevelType.Info, actionResourceId, "actionResourceId:")
            oAPI.CPConnection = getConnection()
            ws.value = oAPI.DeleteUDF(entity, entityId, actionResourceId)
            mWSEx.CopyError(oAPI.CPException)

        Catch x As Exception
            mWSEx.CopyError(x)
        Finally
            oAPI = Nothing
            ws.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Passes the UDF XML, the entity ids and the metadata check mode to the API's ValidateUDF and
    ''' returns its integer result. Errors follow the same mWSEx-to-envelope path as SaveUDF.
    ''' </summary>
    <WebMethod()> _
    Public Function ValidateUDF(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity, ByVal sxmlUDF As String, ByVal entityId As String, ByVal additionalId As String, ByVal metadataCheck As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Dim ws As New WSInt32
        Dim oAPI As New CysaLia.ApiLookup
        Try
            mWSEx.SetLogs(CPLogLevelType.Info, entity, "entity:")
            mWSEx.SetLogs(CPLogLevelType.Info, sxmlUDF, "sxmlUDF:")
            mWSEx.SetLogs(CPLogLevelType.Info, entityId, "entityId:")
            mWSEx.SetLogs(CPLogLevelType.Info, additionalId, "additionalId:")
            mWSEx.SetLogs(CPLogLevelType.Info, metadataCheck, "metadataCheck:")
            oAPI.CPConnection = getConnection()
            ws.value = oAPI.ValidateUDF(entity, sxmlUDF, entityId, additionalId, metadataCheck)
            mWSEx.CopyError(oAPI.CPException)

        Catch x As Exception
            mWSEx.CopyError(x)
        Finally
            oAPI = Nothing
            ws.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Returns the selectable options for a UDF code field as a string. It forwards the filter XML
    ''' and search text along with the entity ids.
    ''' </summary>
    <WebMethod()> _
    Public Function GetUDFCodeOptions(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity, ByVal codeName As String, ByVal filterFieldsXML As String, ByVal searchString As String, ByVal entityId As String, ByVal additionalId As String, ByVal actionResourceId As String) As WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Dim ws As New WSString
        Dim oAPI As New CysaLia.ApiLookup
        Try
            mWSEx.SetLogs(CPLogLevelType.Info, entity, "entity:")
            mWSEx.SetLogs(CPLogLevelType.Info, codeName, "codeName:")
            mWSEx.SetLogs(CPLogLevelType.Info, filterFieldsXML, "filterFieldsXML:")
            mWSEx.SetLogs(CPLogLevelType.Info, searchString, "searchString:")
            mWSEx.SetLogs(CPLogLevelType.Info, entityId, "entityId:")
            mWSEx.SetLogs(CPLogLevelType.Info, additionalId, "additionalId:")
            mWSEx.SetLogs(CPLogLevelType.Info, actionResourceId, "actionResourceId:")
            oAPI.CPConnection = getConnection()
            ' The API method takes an eighth argument that this service always sends as an empty
            ' string, so callers of the web method cannot set it.
            ws.value = oAPI.GetUDFCodeOptions(entity, codeName, filterFieldsXML, searchString, entityId, additionalId, actionResourceId, "")
            mWSEx.CopyError(oAPI.CPException)

        Catch x As Exception
            mWSEx.CopyError(x)
        Finally
            oAPI = Nothing
            ws.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Returns the filter fields for a UDF code as a string. It follows the same mWSEx record,
    ''' call, copy and write sequence as the other UDF methods.
    ''' </summary>
    <WebMethod()> _
    Public Function GetUDFFilterFields(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity, ByVal codeName As String, ByVal additionalId As String, ByVal actionResourceId As String) As WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame)
        Dim ws As New WSString
        Dim oAPI As New CysaLia.ApiLookup
        Try
            mWSEx.SetLogs(CPLogLevelType.Info, entity, "entity:")
            mWSEx.SetLogs(CPLogLevelType.Info, codeName, "codeName:")
            mWSEx.SetLogs(CPLogLevelType.Info, additionalId, "additionalId:")
            mWSEx.SetLogs(CPLogLevelType.Info, actionResourceId, "actionResourceId:")
            oAPI.CPConnection = getConnection()
            ws.value = oAPI.GetUDFFilterFields(entity, codeName, additionalId, actionResourceId)
            mWSEx.CopyError(oAPI.CPException)

        Catch x As Exception
            mWSEx.CopyError(x)
        Finally
            oAPI = Nothing
            ws.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Finds an entity id by the text stored in a UDF field. It differs from the other mWSEx
    ''' methods in three ways. The same frame is set as the source on both mWSEx and the envelope. A
    ''' caught exception clears ws.value to an empty string. The error is copied to the envelope
    ''' only when mWSEx reports HasError.
    ''' </summary>
    <WebMethod()> _
    Public Function GetIdByUDFText(ByVal iEntity As Albezo.CommonServices.Enumerations.CPEntity, ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
        Dim sf As New System.Diagnostics.StackFrame
        mWSEx.SetSource(sf)
        Dim ws As New WSString
        ws.WSException.SetSource(sf)
        Dim oAPI As New CysaLia.ApiLookup
        Try
            ' Only the field name and value are recorded; iEntity is passed to the API without a
            ' log entry.
            mWSEx.SetLogs(CPLogLevelType.Info, sUDFField, "sUDFField:")
            mWSEx.SetLogs(CPLogLevelType.Info, sUDFValue, "sUDFValue:")
            oAPI.CPConnection = getConnection()
            ws.value = oAPI.GetIdByUDFText(iEntity, sUDFField, sUDFValue)
            mWSEx.CopyError(oAPI.CPException)

        Catch x As Exception
            mWSEx.CopyError(x)
            ws.value = String.Empty
        Finally
            ' Copying only when HasError is true leaves the envelope's WSException untouched on
            ' success, keeping the source set above. After that, WriteLogs runs and the API
            ' reference is released last.
            If mWSEx.HasError Then
                ws.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()
            oAPI = Nothing
        End Try
        Return ws
    End Function

End Class
