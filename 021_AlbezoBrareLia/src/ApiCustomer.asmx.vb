' Exposes customer operations as SOAP web methods that wrap the ApiCustomer and ApiLookup business
' objects. Each method follows the same path. It records a StackFrame as the error source, logs
' its inputs at DEBUG through mWSEx and checks parameters. It then gives the business object a
' connection from getConnection, calls it, and copies the object's CPException into mWSEx. A
' caught exception becomes an error in mWSEx plus a failure value. In Finally the collected error
' is copied onto the returned WS wrapper and the logs are written. The class field apiObj holds
' the working business object during a call.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports Albezo.CysaLia

Imports System.IdentityModel.Tokens
Imports System.Security.Principal
Imports System.ServiceModel
Imports Microsoft.Web.Services2
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

''' <summary>
''' The namespace qualifies the SOAP messages and WSDL for every method here, so changing it changes
''' the contract that clients were built against.
''' </summary>
<WebService(Namespace:="http://albezo.com/albezo/BrareLia/Customer")>
Public Class Customer
    Inherits Albezo.BrareLia.WSBase

#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' The WSBase constructor runs first, so any state the base sets up exists before the designer
    ''' container is created.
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
        components = New System.ComponentModel.Container
    End Sub

    ''' <summary>
    ''' The designer container is disposed only on an explicit dispose; WSBase always gets its own
    ''' Dispose call.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
    ''' Working business object for the call in progress. Each method that uses it creates a new
    ''' ApiCustomer and sets it back to Nothing in Finally, so no reference outlives the call.
    ''' </summary>
    Dim apiObj As ApiCustomer

    ''' <summary>
    ''' sId is ByRef, so the caller gets whatever value it holds when the method ends. The reply's
    ''' value is the result of ApiCustomer.Add, or -1 when an exception is caught.
    ''' </summary>
    <WebMethod()>
    Public Function Add _
    (ByRef sId As String _
    , ByVal oCustomer As ApiCustomer) As WSInt32

        ' The frame is set on both mWSEx and the reply wrapper, so errors reported by either one
        ' point at this method.
        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSInt32
        aReturn.WSException.SetSource(_StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")
            ' The customer is serialised to XML here only to produce the log entry.
            mWSEx.SetLogs(CPLogLevelType.DEBUG, ApiException.SerializeToXML(oCustomer), "[oCustomer]:")

            'CALL sId validation
            If sId.Length > 0 And Not COMUtility.IsValidId(sId, False) Then
                ' A blank sId skips validation, so Add accepts an empty id and only a non-empty
                ' one must pass IsValidId. A null sId throws on Length and ends in the Catch with
                ' -1.
                mWSEx.SetError(CPErrorMessagesEnum.MISSING_OR_INVALID_PARAMETER, "[sId]", True, "")
            End If

            ' The customer object arrives from the SOAP request, so the connection is attached
            ' here before the object's own Add runs.
            oCustomer.CPConnection = getConnection()

            aReturn.value = oCustomer.Add(sId)

            'Map APIException details into a external exception. Clears error from API
            mWSEx.CopyError(oCustomer.CPException, False)

        Catch ex As Exception

            ' Any exception, including one raised by a null argument, is recorded in mWSEx, and -1
            ' marks the failure in value.
            mWSEx.CopyError(ex, False)

            aReturn.value = -1
        Finally
            ' By now mWSEx holds errors from validation, the business object or an exception.
            ' Copying only when HasError leaves a successful reply's WSException untouched.
            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If

            ' Logs are written in Finally, so the DEBUG entries above are flushed on success and
            ' on failure alike.
            mWSEx.WriteLogs(False)

            ' Assigning the function name inside Finally sets the result on every path, including
            ' after an exception.
            Add = aReturn
        End Try

    End Function

    <WebMethod()>
    Public Function Delete _
    (ByVal sId As String) As WSInt32

        ' StackFrame(True) also captures file and line details, unlike the parameterless frames
        ' used by the other methods.
        Dim _StackFrame As New StackFrame(True)
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSInt32
        aReturn.WSException.SetSource(_StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")

            'CALL sId validation
            If Not COMUtility.IsValidId(sId, False) Then
                ' Here sId must pass IsValidId even when blank, unlike Add, which lets an empty id
                ' through.
                mWSEx.SetError(CPErrorMessagesEnum.MISSING_OR_INVALID_PARAMETER, "[sId]", True, "")
            End If

            apiObj = New ApiCustomer

            apiObj.CPConnection = getConnection()

            ' The integer returned by ApiCustomer.Delete becomes value; -1 is used only when an
            ' exception is caught.
            aReturn.value = apiObj.Delete(sId)

            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception

            mWSEx.CopyError(ex, False)
            aReturn.value = -1

        Finally

            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)

            Delete = aReturn
            apiObj = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns a WSBoolean. False can mean either that the customer was not found or that the call
    ''' failed, so callers must read WSException to tell these apart.
    ''' </summary>
    <WebMethod()>
    Public Function Exists _
    (ByVal sId As String) As WSBoolean

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSBoolean
        aReturn.WSException.SetSource(_StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")

            'CALL sId validation
            If Not COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(CPErrorMessagesEnum.MISSING_OR_INVALID_PARAMETER, "[sId]", True, "")
            End If

            apiObj = New ApiCustomer
            apiObj.CPConnection = getConnection()
            aReturn.value = apiObj.Exists(sId)

            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception

            mWSEx.CopyError(ex, False)
            ' On an exception the answer falls back to False, the same value a normal miss gives.
            aReturn.value = False

        Finally
            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)

            Exists = aReturn
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes no input. value is the DataSet from ApiCustomer.GetCampaigns, or Nothing after an
    ''' exception.
    ''' </summary>
    <WebMethod()>
    Public Function GetCampaigns() As WSDataSet

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSDataSet
        aReturn.WSException.SetSource(_StackFrame)

        Try
            apiObj = New ApiCustomer

            apiObj.CPConnection = getConnection()

            aReturn.value = apiObj.GetCampaigns()

            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception

            mWSEx.CopyError(ex, False)

            aReturn.value = Nothing

        Finally
            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)

            GetCampaigns = aReturn
            apiObj = Nothing
        End Try

    End Function


    <WebMethod()>
    Public Function GetById _
    (ByVal sId As String) As WSCustomer

        Dim _StackFrame As New StackFrame()
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSCustomer
        aReturn.WSException.SetSource(_StackFrame)

        ' iError receives the status code from ApiCustomer.GetById. The object loads its own
        ' properties instead of returning a new instance.
        Dim iError As Integer

        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")

            'CALL sId validation
            If Not COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(CPErrorMessagesEnum.MISSING_OR_INVALID_PARAMETER, "[sId]", True, "")
            End If

            apiObj = New ApiCustomer

            apiObj.CPConnection = getConnection()

            iError = apiObj.GetById(sId)

            mWSEx.CopyError(apiObj.CPException, False)
            ' Only NO_ERROR publishes the loaded object as value. Any other code is set on the
            ' reply's WSException and value stays unset; Finally may then add mWSEx's errors as
            ' well.
            If iError = CPErrorMessagesEnum.NO_ERROR Then
                aReturn.value = apiObj
            Else
                aReturn.WSException.SetError(iError, "", False)
            End If


        Catch ex As Exception

            mWSEx.CopyError(ex, False)

            aReturn.value = Nothing

        Finally
            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)

            GetById = aReturn
            apiObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' iRetRows is passed unchanged to ApiCustomer.GetList with no range check here, so how zero or
    ''' negative counts behave depends on the business object.
    ''' </summary>
    <WebMethod()>
    Public Function GetList _
    (ByVal iRetRows As Short) As WSDataSet

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSDataSet
        aReturn.WSException.SetSource(_StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, iRetRows, "[iRetRows]:")

            apiObj = New ApiCustomer

            apiObj.CPConnection = getConnection()

            aReturn.value = apiObj.GetList(iRetRows)

            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception

            mWSEx.CopyError(ex, False)

            aReturn.value = Nothing

        Finally

            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If

            mWSEx.WriteLogs(False)

            GetList = aReturn

            apiObj = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike the id-based methods, sUserDefinedId is not checked here and goes straight to the
    ''' business object.
    ''' </summary>
    <WebMethod()>
    Public Function GetResourcesByUserDefinedId _
   (ByVal sUserDefinedId As String) As WSDataSet

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSDataSet
        aReturn.WSException.SetSource(_StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sUserDefinedId, "[sUserDefinedId]:")
            apiObj = New ApiCustomer

            apiObj.CPConnection = getConnection()

            aReturn.value = apiObj.GetResourcesByUserDefinedId(sUserDefinedId)

            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception

            mWSEx.CopyError(ex, False)

            aReturn.value = Nothing

        Finally

            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If

            mWSEx.WriteLogs(False)

            GetResourcesByUserDefinedId = aReturn

            apiObj = Nothing
        End Try

    End Function

    ''' <summary>
    ''' retDataSet is ByRef and receives the DataSet from the business call, while the reply's value
    ''' carries the customer object itself.
    ''' </summary>
    <WebMethod()>
    Public Function GetByUserDefinedId _
    (ByVal userDefinedCusomertId As String _
    , ByRef retDataSet As DataSet) As WSCustomer

        ' If entity is timeframed, the retDataSet return all the revisions specified by UserDefinedId
        ' It will be up to the user to process of DataSet returned

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSCustomer
        aReturn.WSException.SetSource(_StackFrame)
        ' value starts as Nothing, so an early exit from the Try returns a reply with no customer.
        aReturn.value = Nothing

        ' iError starts at NO_ERROR and is passed to GetByUserDefinedId, which reports its status
        ' through it.
        Dim iError As Integer = CPErrorMessagesEnum.NO_ERROR

        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, userDefinedCusomertId, "[userDefinedCusomertId]:")

            ' Len returns 0 for Nothing as well as for an empty string, so a null id is caught
            ' here without an exception.
            If Len(userDefinedCusomertId) = 0 Then
                mWSEx.SetError(CPErrorMessagesEnum.MISSING_OR_INVALID_PARAMETER, "[userDefinedCusomertId]", False, "")
                ' This check passes False to SetError and leaves the Try itself with Exit Try.
                ' Finally still runs, so the error reaches the reply and the logs are written;
                ' retDataSet keeps whatever the caller sent.
                Exit Try
            End If

            apiObj = New ApiCustomer

            apiObj.CPConnection = getConnection()

            retDataSet = apiObj.GetByUserDefinedId(userDefinedCusomertId, iError)

            mWSEx.CopyError(apiObj.CPException, False)
            If iError > CPErrorMessagesEnum.NO_ERROR Then
                aReturn.value = apiObj
            Else
                aReturn.WSException.SetError(iError, "", False)
            End If


        Catch ex As Exception

            mWSEx.CopyError(ex, False)

            aReturn.value = Nothing

        Finally

            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If

            mWSEx.WriteLogs(False)

            GetByUserDefinedId = aReturn

            apiObj = Nothing
        End Try
    End Function


    ''' <summary>
    ''' No input checks are made. On an exception value becomes 0 rather than -1, so callers should
    ''' read WSException rather than the sign of value.
    ''' </summary>
    <WebMethod()>
    Public Function Update _
    (ByVal oCustomer As ApiCustomer) As WSInt32

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSInt32
        aReturn.WSException.SetSource(_StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, ApiException.SerializeToXML(oCustomer), "[oCustomer]:")

            oCustomer.CPConnection = getConnection()

            aReturn.value = oCustomer.Update()

            mWSEx.CopyError(oCustomer.CPException, False)

        Catch ex As Exception

            mWSEx.CopyError(ex, False)

            aReturn.value = 0

        Finally
            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)

            Update = aReturn
            apiObj = Nothing
        End Try

    End Function


    ''' <summary>
    ''' User-defined field reads go through ApiLookup rather than ApiCustomer, with the entity fixed
    ''' to CPEntity.CUSTOMER.
    ''' </summary>
    <WebMethod()>
    Public Function GetUDF(ByVal retOption As CPUDFReturnType, _
                          ByVal entityId As String, ByVal actionResourceId As String) As WSString

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSString
        aReturn.WSException.SetSource(_StackFrame)
        ' mAPI is local to this method and is created before the Try, so it exists in Finally on
        ' every path.
        Dim mAPI As New ApiLookup

        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, retOption, "retOption:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, entityId, "entityId:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, actionResourceId, "actionResourceId:")

            mAPI.CPConnection = getConnection()

            ' The fourth argument is always String.Empty; retOption, entityId and actionResourceId
            ' are passed exactly as the caller sent them.
            aReturn.value = mAPI.GetUDF(CPEntity.CUSTOMER, retOption, entityId, String.Empty, actionResourceId)

            mWSEx.CopyError(mAPI.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            aReturn.value = String.Empty
        Finally

            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If

            mWSEx.WriteLogs(False)

            GetUDF = aReturn

            mAPI = Nothing
        End Try
    End Function

    <WebMethod()>
    Public Function GetUDFCodeOptions(ByVal sCustomerId As String, ByVal codeName As String, ByVal searchString As String) As WSString
        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        ' This reply's WSException gets no source frame, unlike most methods here.
        Dim aReturn As New WSString

        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sCustomerId, "sCustomerId:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, codeName, "codeName:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, searchString, "searchString:")


            apiObj = New ApiCustomer
            apiObj.CPConnection = getConnection()

            ' The customer id is set on the object before the lookup, so GetUDFCodeOptions runs
            ' for that customer.
            apiObj.CustomerId = sCustomerId
            aReturn.value = apiObj.GetUDFCodeOptions(codeName, searchString)

            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            ' No fallback value is set here, so after an exception value keeps its default.
            mWSEx.CopyError(ex, False)
        Finally

            apiObj = Nothing
            ' The copy runs without a HasError check, so the reply takes mWSEx's state whether or
            ' not an error occurred.
            aReturn.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)

        End Try

        Return aReturn
    End Function

    ''' <summary>
    ''' The XML string is passed whole to ApiLookup.SaveUDF together with needValidate and
    ''' bypassMetadata; -1 marks a caught exception.
    ''' </summary>
    <WebMethod()>
    Public Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As CPMetadataCheck) As WSInt32

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSInt32
        aReturn.WSException.SetSource(_StackFrame)

        Dim mAPI As New ApiLookup

        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sxmlUDF, "sxmlUDF:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, needValidate, "needValidate:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, bypassMetadata, "bypassMetadata:")

            mAPI.CPConnection = getConnection()

            aReturn.value = mAPI.SaveUDF(sxmlUDF, needValidate, bypassMetadata)

            mWSEx.CopyError(mAPI.CPException, False)

        Catch ex As Exception

            mWSEx.CopyError(ex, False)

            aReturn.value = -1

        Finally

            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If

            mWSEx.WriteLogs(False)

            SaveUDF = aReturn

            mAPI = Nothing

        End Try

    End Function

    <WebMethod()>
    Public Function SetPropertiesByXml(ByVal sXML As String) As WSCustomer

        ' aReturn is only a local holder for the status code of SetPropertiesByXML; the method
        ' returns retValue.
        Dim aReturn As New WSInt32
        ' Starting at ERR_NUMBER_DEFAULT keeps the status from reading as success until the call
        ' assigns a real code.
        aReturn.value = CPErrorMessagesEnum.ERR_NUMBER_DEFAULT

        Dim retValue As New WSCustomer
        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sXML, "sXML:")
            If Trim(sXML).Length = 0 Then
                mWSEx.SetError(CPErrorMessagesEnum.MISSING_OR_INVALID_PARAMETER, "[sXML]", True, "")
            End If

            apiObj = New ApiCustomer
            apiObj.CPConnection = getConnection()

            'SetPropertiesByXML for the object:
            aReturn.value = apiObj.SetPropertiesByXML(sXML, True)

            'Set property values to return object, if no error in loading the object
            If aReturn.value = CPErrorMessagesEnum.NO_ERROR Then
                ' On NO_ERROR the populated object becomes the reply's value. Any other code is
                ' raised in mWSEx with that code and the message text, and value stays unset.
                retValue.value = apiObj
            Else
                mWSEx.SetError(aReturn.value, "Error in SetPropertiesByXML", True, "")
            End If

            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ' retValue, not aReturn, receives mWSEx's errors because it is the object sent back to
            ' the caller.
            retValue.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return retValue
    End Function


    ''' <summary>
    ''' Returns the XML structure string from ApiCustomer.GetXMLStructure. This reply's WSException
    ''' gets no source frame.
    ''' </summary>
    <WebMethod()>
    Public Function GetXMLStructure() As WSString

        Dim aReturn As New WSString
        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Try

            apiObj = New ApiCustomer
            apiObj.CPConnection = getConnection()

            aReturn.value = apiObj.GetXMLStructure()

            'Copy BUS Obj opbjects Error to ws obj
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            aReturn.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return aReturn
    End Function

    <WebMethod()>
    Public Function GetContactsByCustomerId _
    (ByVal sId As String) As WSDataSet

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSDataSet
        aReturn.WSException.SetSource(_StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sId, "sId:")
            'CALL sId validation
            If Not COMUtility.IsValidId(sId, False) Then
                ' The id must pass IsValidId before the contacts lookup, just as in Delete and
                ' Exists.
                mWSEx.SetError(CPErrorMessagesEnum.MISSING_OR_INVALID_PARAMETER, "[sId]", True, "")
            End If

            apiObj = New ApiCustomer

            apiObj.CPConnection = getConnection()

            aReturn.value = apiObj.GetContactsByCustomerId(sId)

            'Map APIException details into a external exception. Clears error from API
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception

            mWSEx.CopyError(ex, False)

            aReturn.value = Nothing

        Finally
            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)

            GetContactsByCustomerId = aReturn
            apiObj = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Only customerName is required. Blank first or last names are passed on as given, so the
    ''' business object decides how they narrow the search.
    ''' </summary>
    <WebMethod()>
    Public Function GetContactsbyCustomerName _
   (ByVal customerName As String _
    , ByVal contactFirstName As String _
    , ByVal contactLastName As String) _
    As WSDataSet

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSDataSet
        aReturn.WSException.SetSource(_StackFrame)
        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, customerName, "customerName:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, contactFirstName, "contactFirstName:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, contactLastName, "contactLastName:")

            'CALL sName_Id validation
            If Trim(customerName).Length = 0 Then
                mWSEx.SetError(CPErrorMessagesEnum.MISSING_OR_INVALID_PARAMETER, "[customerName]", True, "")
            End If

            apiObj = New ApiCustomer

            apiObj.CPConnection = getConnection()

            aReturn.value = apiObj.GetContactsbyCustomerName(customerName, contactFirstName, contactLastName)

            'Map APIException details into a external exception. Clears error from API
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception

            mWSEx.CopyError(ex, False)

            aReturn.value = Nothing

        Finally
            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)

            GetContactsbyCustomerName = aReturn
            apiObj = Nothing

        End Try
    End Function

    ''' <summary>
    ''' sId is ByRef, so the id assigned during ApiCustomer.CreateByXML goes back to the caller
    ''' along with the status.
    ''' </summary>
    <WebMethod()>
    Public Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32

        Dim aReturn As New WSInt32

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sXML, "sXML String:")

            ' A null sXML throws on Length and is handled by the Catch, which gives -1.
            If sXML.Length = 0 Then
                mWSEx.SetError(CPErrorMessagesEnum.MISSING_OR_INVALID_PARAMETER, "Missing or invalid parameter", True, "")
            End If

            apiObj = New ApiCustomer
            apiObj.CPConnection = getConnection()

            aReturn.value = apiObj.CreateByXML(sXML, sId)

            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)

            ' If the exception struck before the business object's CPException was copied, that
            ' error is copied here too. The IsNot Nothing guard covers failures before apiObj was
            ' created.
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
            aReturn.value = -1
        Finally
            apiObj = Nothing
            aReturn.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return aReturn
    End Function

    <WebMethod()>
    Public Function UpdateByXML(ByVal sXML As String _
                               , ByVal sCustomerId As String) As WSInt32
        Dim aReturn As New WSInt32
        Dim _StackFrame As New StackFrame()
        mWSEx.SetSource(_StackFrame)

        Try

            ' Only a fixed label is logged, not the XML content.
            mWSEx.SetLogs(CPLogLevelType.DEBUG, "XML String", "sXML:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, "Value: " & sCustomerId, "sCustomerId:")

            ' A blank sCustomerId is allowed, but a non-blank one must pass IsValidId. Or and And
            ' do not short-circuit, so both sides are always evaluated. Example: sXML "<x/>" with
            ' sCustomerId "" passes, while an empty sXML fails whatever the id.
            If (sXML.Length = 0) Or (Trim(sCustomerId).Length > 0 And Not COMUtility.IsValidId(sCustomerId, False)) Then
                mWSEx.SetError(CPErrorMessagesEnum.MISSING_OR_INVALID_PARAMETER, "Missing or invalid parameter", True, "")
            End If

            apiObj = New ApiCustomer
            apiObj.CPConnection = getConnection()

            aReturn.value = apiObj.UpdateByXML(sXML, sCustomerId)

            'Map Bus Obj errors to service 
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)

            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException, False)
            aReturn.value = -1
        Finally
            apiObj = Nothing
            aReturn.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return aReturn
    End Function

    ''' <summary>
    ''' Looks up a customer id by matching text in a user-defined field; String.Empty is returned
    ''' after an exception.
    ''' </summary>
    <WebMethod()>
    Public Function GetIdByUDFText(ByVal sUDFField As String _
                , ByVal sUDFValue As String) As WSString

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Dim aReturn As New WSString
        aReturn.WSException.SetSource(_StackFrame)
        ' A local object created before the Try lets the Catch read its CPException without a null
        ' check.
        Dim mAPI As New ApiCustomer

        Try
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sUDFField, "sUDFField:")
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sUDFValue, "sUDFValue:")
            mAPI.CPConnection = getConnection()

            aReturn.value = mAPI.GetIdByUDFText(sUDFField, sUDFValue)

            mWSEx.CopyError(mAPI.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ' This recovers the business object's own error if the exception came before the copy
            ' above.
            If mAPI.CPException.HasError Then mWSEx.CopyError(mAPI.CPException, False)
            aReturn.value = String.Empty
        Finally

            If mWSEx.HasError Then
                aReturn.WSException.CopyError(mWSEx, False)
            End If

            mWSEx.WriteLogs(False)

            mAPI = Nothing
        End Try

        ' The reply is returned after the Try rather than assigned in Finally, with the same
        ' result on every path.
        Return aReturn
    End Function

    <WebMethod()>
    Public Function GetByXML(ByVal sXML As String, ByVal sCustomerId As String) As WSString

        Dim aReturn As New WSString

        Dim _StackFrame As New StackFrame
        mWSEx.SetSource(_StackFrame)

        Try

            ' Both inputs are logged as one comma-joined entry.
            mWSEx.SetLogs(CPLogLevelType.DEBUG, sXML & "," & sCustomerId, "sXML, sCustomerId:")
            apiObj = New ApiCustomer
            apiObj.CPConnection = getConnection()

            aReturn.value = apiObj.GetByXML(sXML, sCustomerId)

            'Map APIException details into a external exception. Clears error from API
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            aReturn.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return aReturn
    End Function

    ''' <summary>
    ''' Reply type for methods that return a customer. value carries the ApiCustomer, and the
    ''' inherited WSException carries any error.
    ''' </summary>
    Public Class WSCustomer
        Inherits Albezo.BrareLia.WSReturnBase

        Public Property value As ApiCustomer

    End Class

End Class
