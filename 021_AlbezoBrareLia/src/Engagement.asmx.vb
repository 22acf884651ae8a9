' Exposes engagement operations as SOAP web methods, each following the same sequence. It sets the
' log source, logs the inputs at Info3 and obtains an ApiEngagement (ApiLookup in SaveUDF). It
' attaches a connection from getConnection, calls the business method of the same name, and copies
' the business object's CPException into mWSEx. Exceptions are caught and copied into mWSEx as
' well. In Finally the accumulated error state is copied onto the return wrapper's WSException and
' the logs are written, so a failure reaches the client inside the wrapper rather than as a SOAP
' fault. The order matters: SetSource must come first so that later logs and errors are attributed
' to the calling method.
Imports Albezo.CysaLia
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Albezo.Base.UIBase
Imports Albezo.Base.WebServices
Imports System.Xml.Serialization

''' <summary>
''' The XML namespace in this attribute qualifies every request and response element of the service,
''' so clients generated against it depend on this exact value.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://webservices.example/BrareLia/Engagement")> _
Public Class Engagement
    Inherits Albezo.BrareLia.WSBase

#Region " Web Services Designer Generated Code "

    'The Web Services Designer requires the following declaration.
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The base constructor runs first, then InitializeComponent creates the components container
    ''' that Dispose releases.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

    End Sub

    'The Web Services Designer requires the following method.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This method is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            ' The container is disposed only on an explicit Dispose (disposing True), not on the
            ' finalizer path, where other managed objects may already be gone.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base Dispose runs on both paths so that WSBase can release its own resources.
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Holds the business object for the method currently running. Methods that use it reassign it
    ''' at the start and set it to Nothing in Finally, so no engagement or connection is kept on the
    ''' service instance between calls.
    ''' </summary>
    Private apiObj As ApiEngagement

    ''' <summary>
    ''' Inserts the engagement sent by the client. Because sId is ByRef, ASMX sends its final value
    ''' back in the response, which lets the client receive the id as left by apiObj.Add.
    ''' </summary>
    <WebMethod()>
    Public Function Add(ByRef sId As String, ByVal oEngagement As ApiEngagement) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSInt32
        Dim tmpStr As String
        Try
            ' Stays -1 if anything throws before apiObj.Add returns, so the client sees -1
            ' together with the error in WSException.
            Ret.value = -1

            mWSEx.SetLogs(CPLogLevelType.Info3, sId, "sId:")
            ' The whole incoming engagement is serialized to XML only for the Info3 log, so large
            ' objects produce large log entries.
            tmpStr = ApiException.SerializeToXML(oEngagement)
            mWSEx.SetLogs(CPLogLevelType.Info3, tmpStr, "oEngagement:")

            ' The deserialized client object is used directly as the business object, so whatever
            ' fields the client filled are what Add works with; only the connection is supplied on
            ' the server.
            apiObj = oEngagement
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.Add(sId)
            ' Business-level errors are reported through CPException rather than thrown, so they
            ' must be copied explicitly after each call.
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            ' Runs on both the success and the exception path, so the wrapper always carries
            ' whatever mWSEx has collected.
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Saves the engagement sent by the client. Unlike Delete, no id check is done here, so
    ''' validation is left to apiObj.Update.
    ''' </summary>
    <WebMethod()>
    Public Function Update(ByVal oEngagement As ApiEngagement) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSInt32
        Dim tmpStr As String
        Try
            Ret.value = -1
            tmpStr = ApiException.SerializeToXML(oEngagement)
            mWSEx.SetLogs(CPLogLevelType.Info3, tmpStr, "oEngagement:")

            apiObj = oEngagement
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.Update()
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Deletes by id. An id rejected by COMUtility.IsValidId is recorded as
    ''' Missing_Invalid_Parameter before the business call.
    ''' </summary>
    <WebMethod()>
    Public Function Delete(ByVal sId As String) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSInt32
        Try
            Ret.value = -1

            mWSEx.SetLogs(CPLogLevelType.Info3, sId, "sId:")
            If Not COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
            End If

            ' A fresh ApiEngagement is needed because only the id comes from the client.
            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.Delete(sId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Reports whether an engagement with the given id exists.
    ''' </summary>
    <WebMethod()>
    Public Function Exists(ByVal sId As String) As WSBoolean
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSBoolean
        Try
            ' The default of False means a failed lookup reads as "does not exist"; callers must
            ' check WSException to tell the two cases apart.
            Ret.value = False

            mWSEx.SetLogs(CPLogLevelType.Info3, sId, "sId:")
            If Not COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
            End If

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.Exists(sId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Loads one engagement and returns the populated business object itself.
    ''' </summary>
    <WebMethod()>
    Public Function GetById(ByVal sId As String) As WSEngagement
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSEngagement
        Dim iError As Integer
        Try

            mWSEx.SetLogs(CPLogLevelType.Info3, sId, "sId:")
            If Not COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
            End If

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            ' GetById fills apiObj in place and returns an error code instead of the data; 0 means
            ' the load succeeded.
            iError = apiObj.GetById(sId)
            mWSEx.CopyError(apiObj.CPException, False)

            ' On a non-zero code value stays unset, so the client gets no engagement, only the
            ' error copied from CPException.
            If iError = 0 Then
                ' Ret keeps its own reference to the object, so clearing apiObj in Finally does
                ' not empty the returned value.
                Ret.value = apiObj
            End If

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Returns a list of engagements as a DataSet. iRetRows is passed through unchanged and is
    ''' converted to text only for the log.
    ''' </summary>
    <WebMethod()>
    Public Function GetList(ByVal iRetRows As Short) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSDataSet
        Try
            ' Nothing is the result whenever the business call does not complete, so callers
            ' should test value before reading tables.
            Ret.value = Nothing

            mWSEx.SetLogs(CPLogLevelType.Info3, CStr(iRetRows), "iRetRows:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetList(iRetRows)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' The DataSet lookups from here on pass their argument straight to the business object without
    ''' the IsValidId check used by Delete, Exists and GetById.
    ''' </summary>
    <WebMethod()>
    Public Function GetBillingOffice(ByVal sBillingOfficeId As String) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSDataSet
        Try
            Ret.value = Nothing

            mWSEx.SetLogs(CPLogLevelType.Info3, sBillingOfficeId, "sBillingOfficeId:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetBillingOffice(sBillingOfficeId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Finds engagements by customer id.
    ''' </summary>
    <WebMethod()>
    Public Function GetByCustomerId(ByVal sCustomerId As String) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSDataSet
        Try
            Ret.value = Nothing

            mWSEx.SetLogs(CPLogLevelType.Info3, sCustomerId, "sCustomerId:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetByCustomerId(sCustomerId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Finds engagements by customer name.
    ''' </summary>
    <WebMethod()>
    Public Function GetByCustomerName(ByVal sCustomerName As String) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSDataSet
        Try
            Ret.value = Nothing

            mWSEx.SetLogs(CPLogLevelType.Info3, sCustomerName, "sCustomerName:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetByCustomerName(sCustomerName)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Finds engagements by engagement name.
    ''' </summary>
    <WebMethod()>
    Public Function GetByName(ByVal sName As String) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSDataSet
        Try
            Ret.value = Nothing

            mWSEx.SetLogs(CPLogLevelType.Info3, sName, "sName:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetByName(sName)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Same pattern as GetById, but the key is the user-defined engagement id. A non-zero code from
    ''' the business call leaves value as Nothing.
    ''' </summary>
    <WebMethod()>
    Public Function GetByUserDefinedId(ByVal sUserDefinedEngagementId As String) As WSEngagement
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSEngagement
        Dim iError As Integer
        Try
            Ret.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.Info3, sUserDefinedEngagementId, "sName:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            iError = apiObj.GetByUserDefinedId(sUserDefinedEngagementId)
            mWSEx.CopyError(apiObj.CPException, False)

            If iError = 0 Then
                Ret.value = apiObj
            End If
        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Returns customer data as a DataSet for the given id.
    ''' </summary>
    <WebMethod()>
    Public Function GetCustomerById(ByVal sId As String) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSDataSet
        Try
            Ret.value = Nothing

            mWSEx.SetLogs(CPLogLevelType.Info3, sId, "sId:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetCustomerById(sId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Takes no parameters, so nothing is logged before the call.
    ''' </summary>
    <WebMethod()>
    Public Function GetCustomers() As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSDataSet
        Try
            Ret.value = Nothing

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetCustomers()
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Both ids are logged separately, then passed in the same order to the business method.
    ''' </summary>
    <WebMethod()>
    Public Function GetPreferredResources(ByVal sEngagementId As String, ByVal sResourceId As String) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSDataSet
        Try
            Ret.value = Nothing

            mWSEx.SetLogs(CPLogLevelType.Info3, sEngagementId, "sEngagementId:")
            mWSEx.SetLogs(CPLogLevelType.Info3, sResourceId, "sResourceId:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetPreferredResources(sEngagementId, sResourceId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Takes no parameters and returns the DataSet produced by the business object.
    ''' </summary>
    <WebMethod()>
    Public Function GetResourcesWithEngAccess() As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSDataSet
        Try
            Ret.value = Nothing

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetResourcesWithEngAccess()
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function


    ''' <summary>
    ''' Looks up statuses for one billing office.
    ''' </summary>
    <WebMethod()>
    Public Function GetStatusByBillingOfficeId(ByVal sBillingOfficeId As String) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSDataSet
        Try
            Ret.value = Nothing

            mWSEx.SetLogs(CPLogLevelType.Info3, sBillingOfficeId, "sBillingOfficeId:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetStatusByBillingOfficeId(sBillingOfficeId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Returns user-defined field data as a string, in the shape selected by retOption.
    ''' </summary>
    <WebMethod()>
    Public Function GetUDF(ByVal sEngagementId As String, ByVal sBillingOfficeId As String, ByVal retOption As CPUDFReturnType) As WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSString
        ' value is never given a default here, so on failure it keeps whatever WSString starts
        ' with.
        Try
            mWSEx.SetLogs(CPLogLevelType.Info3, sEngagementId, "sEngagementId:")
            mWSEx.SetLogs(CPLogLevelType.Info3, sBillingOfficeId, "sBillingOfficeId:")
            mWSEx.SetLogs(CPLogLevelType.Info3, CStr(retOption), "retOption:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            ' GetUDF takes only the return option and reads the engagement and billing office from
            ' the object, so both must be set before the call.
            apiObj.EngagementId = sEngagementId
            ' This relies on BillingOffice already existing after construction. If it were
            ' Nothing, the NullReferenceException would be reported through Catch.
            apiObj.BillingOffice.Id = sBillingOfficeId
            Ret.value = apiObj.GetUDF(retOption)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Returns the options for one user-defined code field, filtered by searchString, for the given
    ''' engagement and billing office.
    ''' </summary>
    <WebMethod()>
    Public Function GetUDFCodeOptions(ByVal sEngagementId As String, ByVal sBillingOfficeId As String,
                                 ByVal codeName As String, ByVal searchString As String) As WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSString
        Try
            mWSEx.SetLogs(CPLogLevelType.Info3, sEngagementId, "sEngagementId:")
            mWSEx.SetLogs(CPLogLevelType.Info3, sBillingOfficeId, "sBillingOfficeId:")
            mWSEx.SetLogs(CPLogLevelType.Info3, codeName, "codeName:")
            mWSEx.SetLogs(CPLogLevelType.Info3, searchString, "searchString:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            ' As in GetUDF, the context travels on the object rather than as arguments, so these
            ' two assignments must precede the call.
            apiObj.EngagementId = sEngagementId
            apiObj.BillingOffice.Id = sBillingOfficeId
            Ret.value = apiObj.GetUDFCodeOptions(codeName, searchString)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Returns work defaults for the engagement id as a DataSet.
    ''' </summary>
    <WebMethod()>
    Public Function GetWorkDefaults(ByVal sId As String) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSDataSet
        Try
            Ret.value = Nothing

            mWSEx.SetLogs(CPLogLevelType.Info3, sId, "sId:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetWorkDefaults(sId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Asks the business object whether the engagement has a P2A invoice; a failure reads as False
    ''' plus an error.
    ''' </summary>
    <WebMethod()>
    Public Function HasP2AInvoice(ByVal sId As String) As WSBoolean
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSBoolean
        Try
            Ret.value = False

            mWSEx.SetLogs(CPLogLevelType.Info3, sId, "sId:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.HasP2AInvoice(sId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Sets or clears the lock on an engagement according to bLock. CStr logs the flag as "True" or
    ''' "False".
    ''' </summary>
    <WebMethod()>
    Public Function LockEngagement(ByVal sEngagementId As String, ByVal bLock As Boolean) As WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSString
        Try
            mWSEx.SetLogs(CPLogLevelType.Info3, sEngagementId, "sEngagementId:")
            mWSEx.SetLogs(CPLogLevelType.Info3, CStr(bLock), "bLock:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.LockEngagement(sEngagementId, bLock)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Returns the string produced by the business object for the customer, contact and address
    ''' number given.
    ''' </summary>
    <WebMethod()>
    Public Function PrintBillingAddress(ByVal sCustomerId As String, ByVal sContactID As String, ByVal iAddress As Integer) As WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSString
        Try

            mWSEx.SetLogs(CPLogLevelType.Info3, sCustomerId, "sCustomerId:")
            mWSEx.SetLogs(CPLogLevelType.Info3, sContactID, "sContactID:")
            mWSEx.SetLogs(CPLogLevelType.Info3, CStr(iAddress), "iAddress:")

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.PrintBillingAddress(sCustomerId, sContactID, iAddress)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Saves user-defined field data through ApiLookup rather than ApiEngagement, always passing
    ''' True as the second argument and the caller's metadata-check option as the third.
    ''' </summary>
    <WebMethod()>
    Public Function SaveUDF(ByVal sxmlUDF As String, ByVal bypassMetadata As CPMetadataCheck) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSInt32
        ' The object is created before Try, so a failure in its constructor is not converted into
        ' a wrapped error.
        Dim oApi As New ApiLookup
        Try
            Ret.value = -1

            mWSEx.SetLogs(CPLogLevelType.Info3, sxmlUDF, "sxmlUDF:")
            mWSEx.SetLogs(CPLogLevelType.Info3, CStr(bypassMetadata), "bypassMetadata:")

            oApi.CPConnection = getConnection()
            Ret.value = oApi.SaveUDF(sxmlUDF, True, bypassMetadata)
            mWSEx.CopyError(oApi.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            oApi = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function


    ''' <summary>
    ''' Looks up an engagement id by the text value of a user-defined field. It differs from the
    ''' other methods in how it reports errors.
    ''' </summary>
    <WebMethod()>
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
        ' One StackFrame is shared by mWSEx and the wrapper's own WSException, so both name this
        ' method as the source.
        Dim st As New StackFrame()
        mWSEx.SetSource(st)
        Dim Ret As New WSString()
        Ret.WSException.SetSource(st)
        ' Uses a local object instead of the apiObj field, so the shared field is untouched by
        ' this method.
        Dim oApi As New ApiEngagement
        Try
            mWSEx.SetLogs(CPLogLevelType.Info3, sUDFField, "sUDFField:")
            mWSEx.SetLogs(CPLogLevelType.Info3, sUDFValue, "sUDFValue:")

            oApi.CPConnection = getConnection()
            Ret.value = oApi.GetIdByUDFText(sUDFField, sUDFValue)
            mWSEx.CopyError(oApi.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
            ' An exception forces an empty string, so a partly computed value is never returned.
            Ret.value = String.Empty
        Finally
            ' The error is copied onto the wrapper only when mWSEx reports one; the other methods
            ' copy unconditionally.
            If mWSEx.HasError() Then
                Ret.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            oApi = Nothing
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Creates an engagement from an XML string. sId is ByRef, so the id set by the business call
    ''' is returned to the client in the response.
    ''' </summary>
    <WebMethod()>
    Public Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32
        Dim Ret As New WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.Info3, sXML, "sXML String:")
            ' An empty string is recorded as an invalid parameter. A Nothing string throws on
            ' .Length and is reported through Catch instead.
            If sXML.Length = 0 Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            End If

            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.CreateByXML(sXML, sId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
            ' An exception thrown inside CreateByXML skips the CPException copy in Try, so any
            ' business errors already recorded are copied here. The Nothing check covers a throw
            ' before apiObj is created.
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
            ' The failure result is always -1, whatever the business call may have set.
            Ret.value = -1
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Updates an engagement from XML. Its validation allows a blank engagement id.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateByXML(ByVal sXML As String, ByVal sEngagementId As String) As WSInt32
        Dim Ret As New WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            ' Only a fixed label is logged, not the XML content.
            mWSEx.SetLogs(CPLogLevelType.Info3, "XML String", "sXML:")
            mWSEx.SetLogs(CPLogLevelType.Info3, "Value: " & sEngagementId, "sEngagementId:")
            ' The request is flagged when the XML is empty, or when the id is non-blank and
            ' invalid. For example, an id of "   " trims to length 0, so it passes and reaches
            ' UpdateByXML unchanged. Or and And do not short-circuit, so IsValidId runs even for a
            ' blank id.
            If sXML.Length = 0 Or (Trim(sEngagementId).Length > 0 And Not COMUtility.IsValidId(sEngagementId, False)) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            End If
            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.UpdateByXML(sXML, sEngagementId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
            ' As in CreateByXML, business errors recorded before the exception are copied so the
            ' client sees them along with the exception.
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
            Ret.value = -1
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Returns a string built by the business object from sXML for the given engagement id.
    ''' </summary>
    <WebMethod()>
    Public Function GetByXML(ByVal sXML As String, ByVal sEngagementId As String) As WSString
        Dim Ret As New WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            ' Both inputs are joined with a comma into a single log entry.
            mWSEx.SetLogs(CPLogLevelType.Info3, sXML + "," + sEngagementId, "sXML, sEngagementId:")
            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetByXML(sXML, sEngagementId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)

        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Returns the XML layout the business object uses, with no input.
    ''' </summary>
    <WebMethod()>
    Public Function GetXMLStructure() As WSString
        Dim Ret As New WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetXMLStructure()
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Returns billing office data as a DataSet for the given id.
    ''' </summary>
    <WebMethod>
    Public Function GetBillingOffices(ByVal sBillingOfficeId As String) As WSDataSet
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim Ret As New WSDataSet
        Try
            Ret.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.Info3, sBillingOfficeId, "sBillingOfficeId:")
            apiObj = New ApiEngagement()
            apiObj.CPConnection = getConnection()
            Ret.value = apiObj.GetBillingOffices(sBillingOfficeId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch e As Exception
            ' In this method, business errors are copied before the exception, so they appear
            ' ahead of it in mWSEx.
            If apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            Ret.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Return wrapper for single-engagement lookups. It pairs the ApiEngagement with the
    ''' WSException inherited from WSReturnBase that every method fills in Finally.
    ''' </summary>
    Public Class WSEngagement
        Inherits WSReturnBase
        ''' <summary>
        ''' ASMX serializes this public property with the XmlSerializer, so the engagement's public
        ''' members make up the response body.
        ''' </summary>
        Public Property value As ApiEngagement
    End Class

End Class
