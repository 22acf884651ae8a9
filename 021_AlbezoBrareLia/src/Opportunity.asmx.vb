' Serves opportunity records over ASMX web methods: each method passes its arguments to an
' ApiOpportunity object, or to an ApiLookup for custom fields, and returns the result inside a WS*
' envelope that also carries error details. Most methods follow the same order. They record the
' current stack frame in mWSEx, log the inputs, check any id, attach a connection from
' getConnection, call the API, and then copy any error the API object recorded without throwing. A
' caught exception becomes an error entry, and the typed methods replace the result with an error
' number, Nothing or an empty string. In Finally, errors are copied into the envelope, mWSEx
' writes its logs, and the shared apiObj field is cleared wherever a method used it.
Imports System.Web.Services
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase

''' <summary>
''' The Namespace attribute sets the XML namespace used in this service's SOAP messages and
''' description. getConnection is reached through Me, so it is an inherited member of WSBase.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/Opportunity")> Public Class Opportunity
    Inherits WSBase

    ''' <summary>
    ''' Holds the ApiOpportunity for the call in progress. Methods that use it assign it inside Try
    ''' and set it back to Nothing in Finally, so no instance carries over from one call to the
    ''' next. Because it is a field rather than a local, each Catch block can inspect the same
    ''' object the Try created and pick up the error it recorded.
    ''' </summary>
    Private apiObj As ApiOpportunity

#Region " Web Services Designer Generated Code "
    ''' <summary>
    ''' Designer constructor; InitializeComponent only creates an empty components container, so no
    ''' service state is prepared here.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Container released by Dispose; nothing in this class adds to it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Disposes the components container only when disposing is True, meaning an explicit Dispose
    ''' rather than finalization, and then always calls the base implementation.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' CODEGEN: This procedure is required by the Web Services Designer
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
    ''' Creates an opportunity from the object the caller sends, working on that object directly
    ''' instead of apiObj. sId may be empty, but a non-empty value must pass IsValidId. Because sId
    ''' is ByRef, anything oOpportunity.Add writes into it goes back to the caller. On success,
    ''' value holds what Add returns; after an exception, it holds mWSEx.Number.
    ''' </summary>
    <WebMethod()> Public Function Add(ByRef sId As String, ByVal oOpportunity As ApiOpportunity) As WSInt32
        ' The same frame is given to mWSEx and to the envelope, so errors on either side name this
        ' method as their source.
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSInt32()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sId, "sId:")
            ' The whole input object is serialized to XML for the log, so the entry shows every
            ' field the caller sent.
            mWSEx.SetLogs(CPLogLevelType.Information, ApiException.SerializeToXML(oOpportunity), _
                "[oOpportunity]:")
            ' And does not short-circuit, so both operands run. An empty sId gives Length 0 and
            ' the condition is False, so there is no error. A Nothing sId throws on .Length, and
            ' the Catch below turns that into an error result.
            If (sId.Length > 0 And Not COMUtility.IsValidId(sId, False)) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
            End If
            ' The connection is attached before Add runs, since the API object does its work
            ' through CPConnection.
            oOpportunity.CPConnection = Me.getConnection()
            ws.value = oOpportunity.Add(sId)
            ' Copies errors that the API object recorded without throwing, so a failure reported
            ' only through CPException still reaches the envelope.
            mWSEx.CopyError(oOpportunity.CPException, False)
        Catch ex As Exception
            ' The exception is copied first. Then any error the API object had already recorded is
            ' copied as well, so mWSEx holds both.
            mWSEx.CopyError(ex, False)
            ' The IsNot Nothing test covers a call in which no opportunity object was sent.
            If oOpportunity IsNot Nothing AndAlso oOpportunity.CPException.HasError() Then
                mWSEx.CopyError(oOpportunity.CPException, False)
            End If
            ' The error number replaces the result, so the caller sees the failure in value as
            ' well as in WSException.
            ws.value = mWSEx.Number
        Finally
            ' The envelope's exception is filled only when something failed; on success it is left
            ' as the constructor made it.
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            ' Assigning the function name inside Finally sets the return value on every path,
            ' including after a caught exception.
            Add = ws
        End Try
    End Function

    ''' <summary>
    ''' Creates an opportunity from an XML description. sXML must not be empty. sId is ByRef, so a
    ''' value written by apiObj.CreateByXML reaches the caller.
    ''' </summary>
    <WebMethod()> Public Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32
        Dim ws As New WSInt32()
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            ' Only the placeholder text "XML String" is logged, not the XML itself.
            mWSEx.SetLogs(CPLogLevelType.Information, "XML String", "sXML:")
            ' An empty string sets the parameter error. A Nothing sXML throws on .Length, and the
            ' Catch handles it.
            If sXML.Length = 0 Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.CreateByXML(sXML, sId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)

            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError() Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If
            ws.value = mWSEx.Number
        Finally
            apiObj = Nothing
            ' The envelope's exception is copied whether or not an error occurred; Add copies it
            ' only on error.
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        ' Return follows the Try block, so it runs after Finally has filled the envelope.
        Return ws
    End Function


    ''' <summary>
    ''' Deletes an opportunity by id. Unlike Add and GetById, an empty sId is rejected, because
    ''' IsValidId is checked unconditionally.
    ''' </summary>
    <WebMethod()> Public Function Delete(ByVal sId As String) As WSInt32
        ' StackFrame(True) also captures file and line information when debug symbols are
        ' available; the other methods build their frames without it.
        Dim frame As New System.Diagnostics.StackFrame(True)
        mWSEx.SetSource(frame)
        Dim ws As New WSInt32()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sId, "sId:")
            If Not COMUtility.IsValidId(sId, False) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.Delete(sId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ' Me.apiObj is the same field as apiObj. The Nothing test covers an exception raised
            ' before the object was created.
            If Me.apiObj IsNot Nothing AndAlso Me.apiObj.CPException.HasError() Then
                mWSEx.CopyError(Me.apiObj.CPException, False)
            End If
            ws.value = mWSEx.Number
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            ' The result is assigned before apiObj is cleared; clearing the field only drops this
            ' class's reference.
            Delete = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns sales reps as a data set, filtered by customer, billing office and search text. Each
    ''' argument is logged as its own entry and passed through without an id check.
    ''' </summary>
    <WebMethod()> Public Function GetSalesReps(ByVal sCustomerId As String, ByVal sBillingOfficeId As String, _
        ByVal sSearchString As String) As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sCustomerId, "sCustomerId:")
            mWSEx.SetLogs(CPLogLevelType.Information, sBillingOfficeId, "sBillingOfficeId:")
            mWSEx.SetLogs(CPLogLevelType.Information, sSearchString, "sSearchString:")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetSalesReps(sCustomerId, sBillingOfficeId, sSearchString)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ' A failure returns no data set at all; the caller finds the cause in WSException.
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetSalesReps = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same wrapper shape as GetSalesReps, with the search string as the only input.
    ''' </summary>
    <WebMethod()> Public Function GetRequests(ByVal sSearchString As String) As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sSearchString, "sSearchString:")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetRequests(sSearchString)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetRequests = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Neither workgroup id is checked with IsValidId here, unlike Delete; both are logged and
    ''' passed through as given.
    ''' </summary>
    <WebMethod()> Public Function GetOpportunityTypes(ByVal sGlobalWorkgroupId As String, ByVal sWorkgroupId As String) As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sGlobalWorkgroupId, "sGlobalWorkgroupId:")
            mWSEx.SetLogs(CPLogLevelType.Information, sWorkgroupId, "sWorkgroupId:")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetOpportunityTypes(sGlobalWorkgroupId, sWorkgroupId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetOpportunityTypes = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes no arguments, so there is no input logging step before the API call.
    ''' </summary>
    <WebMethod()> Public Function GetOppPriorities() As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetOppPriorities()
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetOppPriorities = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Billing offices filtered by sales rep, currency and search text. All three are logged and
    ''' passed through unchanged.
    ''' </summary>
    <WebMethod()> Public Function GetBillingOffices(ByVal sSalesRepId As String, ByVal sCurrencyId As String, _
        ByVal sSearchString As String) As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sSalesRepId, "sSalesRepId:")
            mWSEx.SetLogs(CPLogLevelType.Information, sCurrencyId, "sCurrencyId:")
            mWSEx.SetLogs(CPLogLevelType.Information, sSearchString, "sSearchString:")

            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetBillingOffices(sSalesRepId, sCurrencyId, sSearchString)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetBillingOffices = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes a single billing office id, which is logged but not checked with IsValidId before the
    ''' call.
    ''' </summary>
    <WebMethod()> Public Function GetBillingTypes(ByVal sBillingOfficeId As String) As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sBillingOfficeId, "sBillingOfficeId:")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetBillingTypes(sBillingOfficeId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetBillingTypes = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A separate lookup from GetBillingOffices: it takes only search text, with no sales rep or
    ''' currency input.
    ''' </summary>
    <WebMethod()> Public Function GetFPBillingOffices(ByVal sSearchString As String) As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sSearchString, "sSearchString:")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetFPBillingOffices(sSearchString)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetFPBillingOffices = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A parameterless lookup; a failure leaves value as Nothing.
    ''' </summary>
    <WebMethod()> Public Function GetOpportunityStatus() As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetOpportunityStatus()
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetOpportunityStatus = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A parameterless lookup with the same error handling as GetOpportunityStatus.
    ''' </summary>
    <WebMethod()> Public Function GetOpportunityCurrencies() As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetOpportunityCurrencies()
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetOpportunityCurrencies = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A parameterless lookup; the returned data set comes straight from ApiOpportunity.GetSources.
    ''' </summary>
    <WebMethod()> Public Function GetSources() As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetSources()
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetSources = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Contacts for a customer and a resource. Both ids are logged and passed through without
    ''' IsValidId checks.
    ''' </summary>
    <WebMethod()> Public Function GetContacts(ByVal sCustomerId As String, ByVal sResourceId As String) As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sCustomerId, "sCustomerId:")
            mWSEx.SetLogs(CPLogLevelType.Information, sResourceId, "sResourceId:")

            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetContacts(sCustomerId, sResourceId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetContacts = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sales teams for one resource id, which is logged and passed through unchecked.
    ''' </summary>
    <WebMethod()> Public Function GetSalesTeams(ByVal sResourceId As String) As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sResourceId, "sResourceId:")

            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetSalesTeams(sResourceId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetSalesTeams = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A parameterless lookup; on failure, value is Nothing and the error is in WSException.
    ''' </summary>
    <WebMethod()> Public Function GetCompetitors() As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetCompetitors()
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetCompetitors = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A search-text lookup with the same shape as GetRequests.
    ''' </summary>
    <WebMethod()> Public Function GetCostCenters(ByVal sSearchString As String) As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sSearchString, "sSearchString:")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetCostCenters(sSearchString)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetCostCenters = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A search-text lookup; the search string is passed unchanged to
    ''' ApiOpportunity.GetOppProducts.
    ''' </summary>
    <WebMethod()> Public Function GetOppProducts(ByVal sSearchString As String) As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sSearchString, "sSearchString:")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetOppProducts(sSearchString)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetOppProducts = ws
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A search-text lookup for customers; a failure gives a Nothing data set.
    ''' </summary>
    <WebMethod()> Public Function GetCustomers(ByVal sSearchString As String) As WSDataSet
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSDataSet()
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sSearchString, "sSearchString:")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetCustomers(sSearchString)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = Nothing
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetCustomers = ws
            apiObj = Nothing
        End Try
    End Function

#Region " Save Functions "
    ''' <summary>
    ''' Saves one fixed-fee line through the parent opportunity. As a Sub, it returns nothing to the
    ''' caller, so any error is only recorded in mWSEx and written to the log. oOpportunity is
    ''' ByRef, so changes the save makes to the parent can travel back in the response. A Nothing
    ''' oOpportunity throws on the connection assignment, and the Catch records it.
    ''' </summary>
    <WebMethod()> Public Sub SaveOppFixedFee(ByVal oOppFixedFee As ApiOppFixedFee, ByRef oOpportunity As ApiOpportunity)
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Try
            oOpportunity.CPConnection = Me.getConnection()
            oOpportunity.SaveOppFixedFee(oOppFixedFee)
            mWSEx.CopyError(oOpportunity.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            mWSEx.WriteLogs(False)
        End Try
    End Sub

    ''' <summary>
    ''' Saves one expense line through the parent opportunity, with the same connection, error and
    ''' logging steps as SaveOppFixedFee.
    ''' </summary>
    <WebMethod()> Public Sub SaveOppExpense(ByVal oOppExpense As ApiOppExpense, ByRef oOpportunity As ApiOpportunity)
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Try
            oOpportunity.CPConnection = Me.getConnection()
            oOpportunity.SaveOppExpense(oOppExpense)
            mWSEx.CopyError(oOpportunity.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            mWSEx.WriteLogs(False)
        End Try
    End Sub

    ''' <summary>
    ''' Saves one product line through the parent opportunity; errors are logged only, since no
    ''' value is returned.
    ''' </summary>
    <WebMethod()> Public Sub SaveOppProduct(ByVal oOppProduct As ApiOppProduct, ByRef oOpportunity As ApiOpportunity)
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Try
            oOpportunity.CPConnection = Me.getConnection()
            oOpportunity.SaveOppProduct(oOppProduct)
            mWSEx.CopyError(oOpportunity.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            mWSEx.WriteLogs(False)
        End Try
    End Sub

    ''' <summary>
    ''' Saves one service line through the parent opportunity, following the same sequence as the
    ''' other save methods.
    ''' </summary>
    <WebMethod()> Public Sub SaveOppService(ByVal oOppService As ApiOppService, ByRef oOpportunity As ApiOpportunity)
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Try
            oOpportunity.CPConnection = Me.getConnection()
            oOpportunity.SaveOppService(oOppService)
            mWSEx.CopyError(oOpportunity.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            mWSEx.WriteLogs(False)
        End Try
    End Sub
#End Region

#Region " UDF "
    ''' <summary>
    ''' Reads custom field values. The entity type is fixed to CPEntity.Opportunity, and the call goes
    ''' through ApiLookup rather than ApiOpportunity.
    ''' </summary>
    <WebMethod()> Public Function GetUDF(ByVal retOption As CPUDFReturnType, ByVal entityId As String, ByVal actionResourceId As String) As WSString
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSString()
        ws.WSException.SetSource(frame)
        ' lookup is a local variable rather than apiObj, so this method never touches the shared
        ' field.
        Dim lookup As New ApiLookup()
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, retOption, "retOption:")
            mWSEx.SetLogs(CPLogLevelType.Information, entityId, "entityId:")
            mWSEx.SetLogs(CPLogLevelType.Information, actionResourceId, "actionResourceId:")
            lookup.CPConnection = Me.getConnection()

            ' The fourth argument is left out, so the default from GetUDF's declaration applies.
            ' actionResourceId fills the fifth position.
            ws.value = lookup.GetUDF(Albezo.CommonServices.Enumerations.CPEntity.Opportunity, retOption, entityId, , actionResourceId)
            mWSEx.CopyError(lookup.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ' An exception yields an empty string rather than Nothing.
            ws.value = String.Empty
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            GetUDF = ws
            lookup = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the options for one custom code field as a string. Its inputs are the opportunity
    ''' id, the code name and search text.
    ''' </summary>
    <WebMethod()> Public Function GetUDFCodeOptions(ByVal sOpportunityId As String, ByVal sCodeName As String, _
                                                    ByVal sSearchString As String) As WSString
        Dim ws As New WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            ' Each value gets the prefix "Value: ". Concatenating Nothing with & yields just the
            ' prefix, so an absent argument still logs a readable entry.
            mWSEx.SetLogs(CPLogLevelType.Information, "Value: " & sOpportunityId, "sOpportunityId:")
            mWSEx.SetLogs(CPLogLevelType.Information, "Value: " & sCodeName, "sCodeName:")
            mWSEx.SetLogs(CPLogLevelType.Information, "Value: " & sSearchString, "sSearchString:")

            apiObj = New ApiOpportunity
            apiObj.CPConnection = Me.getConnection
            ' The opportunity id is supplied as a property on the API object, not as an argument
            ' to GetUDFCodeOptions.
            apiObj.OpportunityId = sOpportunityId
            ws.value = apiObj.GetUDFCodeOptions(sCodeName, sSearchString)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            ' No fallback value is set here, so value keeps whatever it held when the exception
            ' occurred.
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return ws

    End Function
#End Region

    ''' <summary>
    ''' Updates by using the caller's object directly: apiObj is pointed at oOpportunity instead of
    ''' a new instance. value starts at -1, so a path that never completes apiObj.Update still
    ''' reports a negative result.
    ''' </summary>
    <WebMethod()> Public Function Update(ByVal oOpportunity As ApiOpportunity) As WSInt32
        Dim ws As New WSInt32
        ws.value = -1
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            ' If oOpportunity is Nothing and execution continues past SetError, setting
            ' CPConnection throws. The Catch then records that exception and returns its error
            ' number.
            If oOpportunity Is Nothing Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            apiObj = oOpportunity
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.Update()
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ' The error number replaces the -1 default, so callers can tell one failure from
            ' another by value.
            ws.value = mWSEx.Number
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Updates an opportunity from XML, with its id given separately. The id may be blank.
    ''' </summary>
    <WebMethod()> Public Function UpdateByXML(ByVal sXML As String, ByVal sOpportunityId As String) As WSInt32
        Dim ws As New WSInt32()
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, "XML String", "sXML:")
            mWSEx.SetLogs(CPLogLevelType.Information, "Value: " & sOpportunityId, "sOpportunityId:")
            ' Or and And evaluate every operand. The rule is that sXML must not be empty, and
            ' sOpportunityId may be blank but must be a valid id if it contains non-space text.
            ' For example, an 80-character sXML with sOpportunityId "  " gives Trim length 0, so
            ' the id part is False and no error is set. IsValidId still runs, but its result
            ' cannot change the outcome.
            If (sXML.Length = 0 Or (Trim(sOpportunityId).Length > 0 And Not COMUtility.IsValidId(sOpportunityId, False))) _
            Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.UpdateByXML(sXML, sOpportunityId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)

            ' The Nothing test covers an exception thrown before the API object existed.
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError() Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If
            ws.value = mWSEx.Number
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Looks up an opportunity id by the text stored in a named custom field. After an exception it
    ''' returns String.Empty.
    ''' </summary>
    <WebMethod()> Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSString
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sUDFField, "sUDFField:")
            mWSEx.SetLogs(CPLogLevelType.Information, sUDFValue, "sUDFValue:")
            apiObj = New ApiOpportunity
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetIdByUDFText(sUDFField, sUDFValue)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ' Adds any error the API object had already recorded, so that detail reaches mWSEx
            ' alongside the exception.
            If apiObj.CPException.HasError() Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If
            ws.value = String.Empty
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            apiObj = Nothing
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Requires a valid id, checked unconditionally, and returns the flag from
    ''' ApiOpportunity.Exists. The Catch assigns no value, so after an exception value keeps
    ''' whatever it held.
    ''' </summary>
    <WebMethod()> Public Function Exists(ByVal sOpportunityId As String) As WSBoolean
        Dim ws As New WSBoolean()
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sOpportunityId, "sOpportunityId:")
            If Not COMUtility.IsValidId(sOpportunityId, False) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.Exists(sOpportunityId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Loads one opportunity and returns the ApiOpportunity object itself inside a WSOpportunity
    ''' envelope.
    ''' </summary>
    <WebMethod()> Public Function GetById(ByVal sOpportunityId As String) As WSOpportunity
        Dim ws As New WSOpportunity()
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        ws.WSException.SetSource(frame)
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sOpportunityId, "sOpportunityId:")
            ' AndAlso short-circuits, so an empty id skips IsValidId entirely; only a non-empty
            ' invalid id sets the parameter error.
            If (sOpportunityId.Length > 0 AndAlso Not COMUtility.IsValidId(sOpportunityId, False)) Then _
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ' Any non-zero return from apiObj.GetById counts as failure and is reported with error
            ' number -9, with the id included in the message.
            If apiObj.GetById(sOpportunityId) <> 0 Then mWSEx.SetError(-9, "Error retreiveing data for Opportunity: " & sOpportunityId, True, "")
            ' The envelope holds a reference to the same object, so clearing apiObj in Finally
            ' does not empty value. The caller receives the object as GetById left it, even on the
            ' non-zero path.
            ws.value = apiObj
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            apiObj = Nothing
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Returns a list of opportunities; iRetRows is logged and passed unchanged to
    ''' ApiOpportunity.GetList.
    ''' </summary>
    <WebMethod()> Public Function GetList(ByVal iRetRows As Short) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim ws As New WSDataSet
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, iRetRows, "iRetRows:")
            ' Clearing value first means an exception during the call leaves it Nothing, since the
            ' Catch does not assign it.
            ws.value = Nothing

            apiObj = New ApiOpportunity()
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetList(iRetRows)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Returns the XML structure text from ApiOpportunity, reading GetXMLStructure without
    ''' arguments. It has no inputs to log or check.
    ''' </summary>
    <WebMethod()> Public Function GetXMLStructure() As WSString
        Dim ws As New WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            apiObj = New ApiOpportunity
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetXMLStructure
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Returns opportunity data as an XML string for the given XML input and id. Neither input is
    ''' checked before the call.
    ''' </summary>
    <WebMethod()> Public Function GetByXML(ByVal sXML As String, ByVal sOpportunityId As String) As WSString
        Dim ws As New WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            ' Both inputs go into one log entry joined by a comma. Unlike CreateByXML, the XML
            ' text itself is logged.
            mWSEx.SetLogs(CPLogLevelType.Information, sXML & "," & sOpportunityId, "sXML, sOpportunityId:")
            apiObj = New ApiOpportunity
            apiObj.CPConnection = Me.getConnection()
            ws.value = apiObj.GetByXML(sXML, sOpportunityId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return ws
    End Function

    ''' <summary>
    ''' Saves custom field values from an XML string through ApiLookup, passing the validation flag
    ''' and metadata option through unchanged. value is -1 after an exception; otherwise it is what
    ''' lookup.SaveUDF returns.
    ''' </summary>
    <WebMethod()> Public Function SaveUDF(ByVal sxmlUDF As String, _
        ByVal needValidate As Boolean, ByVal bypassMetadata As CPMetadataCheck) As WSInt32
        Dim frame As New System.Diagnostics.StackFrame()
        mWSEx.SetSource(frame)
        Dim ws As New WSInt32()
        ws.WSException.SetSource(frame)
        Dim lookup As New ApiLookup()
        Try
            mWSEx.SetLogs(CPLogLevelType.Information, sxmlUDF, "sxmlUDF:")
            mWSEx.SetLogs(CPLogLevelType.Information, needValidate, "needValidate:")
            mWSEx.SetLogs(CPLogLevelType.Information, bypassMetadata, "bypassMetadata:")
            lookup.CPConnection = Me.getConnection()

            ws.value = lookup.SaveUDF(sxmlUDF, needValidate, bypassMetadata)
            mWSEx.CopyError(lookup.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ws.value = -1
        Finally
            If mWSEx.HasError() Then
                ws.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            SaveUDF = ws
            lookup = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The return envelope for GetById. WSReturnBase supplies the WSException that GetById fills,
    ''' and value carries the ApiOpportunity, so the opportunity's public data is serialized into
    ''' the response.
    ''' </summary>
    Public Class WSOpportunity
        Inherits WSReturnBase
        Public Property value As ApiOpportunity
    End Class

End Class
