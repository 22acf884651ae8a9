' Publishes expense operations as ASMX web methods, each of which forwards to an ApiExpense
' business object, or to an ApiLookup object for the user-defined-field calls. Every method
' follows the same path. It registers a fresh StackFrame as the error source on mWSEx, logs its
' inputs, creates the business object (or takes the caller's), attaches a connection from
' getConnection and calls the matching method. It then copies the object's CPException into mWSEx.
' Catch blocks copy the exception and put a failure value into the wrapper. Finally blocks move
' mWSEx errors onto the returned wrapper's WSException and write the logs. The apiObj field is
' shared by the instance's methods and is cleared in most Finally blocks, while the Culture read
' in the constructor is handed to some business objects as CPClientCulture.
Imports System.Web.Services

Imports System.Xml
Imports System.Xml.Serialization
Imports Albezo.CysaLia
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports System.ServiceModel

''' <summary>
''' The Namespace given here qualifies the SOAP messages and the generated WSDL, so clients already
''' bound to the service depend on it staying the same.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/Expense")> _
Public Class Expense
    Inherits WSBase

#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' Builds the designer container, then tries to read the caller's culture from the incoming
    ''' message headers before any web method runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()
        ' Reads a String header named "Identity" in the "lang" namespace. If there is no current
        ' OperationContext, or the header is absent, the call throws, and the Catch leaves Culture
        ' empty.
        Try
            Me.Culture = OperationContext.Current().IncomingMessageHeaders.GetHeader(Of String)("Identity", "lang")

        Catch ex As Exception
            ' An empty Culture is the fallback. It is still passed on as CPClientCulture by the
            ' methods that set it, so the business layer receives an empty string rather than
            ' Nothing.
            Me.Culture = String.Empty
        End Try
        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Releases the designer container only on an explicit dispose (disposing True), and always
    ''' hands on to the base class so WSBase can release its own resources.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing as Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            ' The container is created in InitializeComponent. The Nothing check covers a
            ' constructor that failed before that point.
            If Not (components is Nothing) Then
                components.Dispose
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    'Declaring strCulture at this level is necessary
    'to maintain client culture value between calls
    Private strCulture As String = String.Empty
    ''' <summary>
    ''' Read by CreateByXML, UpdateByXML, GetById, PopulateCreditCardTable and GetUDF, which copy it
    ''' into the business object's CPClientCulture. The other methods leave the business object's
    ''' culture unset.
    ''' </summary>
    Private Property Culture() As String
        Get
            Return Me.strCulture
        End Get
        Set(ByVal Value As String)
            Me.strCulture = Value
        End Set
    End Property

    Private Sub setCulture()
    End Sub
    ''' <summary>
    ''' Shared by all web methods of this instance. Each method overwrites it before use, and the
    ''' Catch blocks of several methods read it to collect errors the business object recorded
    ''' before the exception. Add stores the caller's own object here rather than a new one.
    ''' </summary>
    Dim apiObj As ApiExpense
    <WebMethod()> _
    Public Function Add(ByRef sId As String, ByVal oExpense As Albezo.CysaLia.ApiExpense) As WSInt32
        ' The StackFrame identifies this method as the source of any error or log entry. It is
        ' given to both mWSEx and the return wrapper so both report the same origin.
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New WSInt32

        '----- the class level apiObj holds the incoming values for serialize method.
        retVal.WSException.SetSource(mSF)
        Try
            ' Inputs are logged before validation, so rejected calls still leave a trace at the
            ' procedure-call log level.
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sId, "sId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, Albezo.CysaLia.ApiException. _
                                                                     SerializeToXML(oExpense), "[oExpense]:")

            ' An empty sId skips the id check entirely; only a non-empty id must pass IsValidId.
            ' Because And does not short-circuit, a Nothing sId throws on Length here and lands in
            ' the Catch.
            If sId.Length > 0 And Not COMUtility.IsValidId(sId) Then
                mWSEx.SetError(ERROR_CODES.CP_E_MISSING_PARAMETER, "[sId]")
            End If

            ' The deserialized request object itself becomes the business object, so its fields
            ' arrive as the caller set them, and the connection is attached to it directly.
            apiObj = oExpense
            apiObj.CPConnection = Me.getConnection()
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, "ApiExpense.Add oExpense.CPConnection", "ApiExpense.Add oExpense.CPConnection:")
            retVal.value = apiObj.Add(sId)
            ' Business errors are reported through CPException rather than exceptions, so they are
            ' copied even when Add returns normally.
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)

            ' The exception is copied first, then any error the business object had already
            ' recorded. The IsNot Nothing check covers an exception thrown before apiObj was
            ' assigned on the first call.
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException)
            End If
            ' On an exception the error number itself becomes the returned value. A caller cannot
            ' tell it from a normal return value without checking WSException.
            retVal.value = mWSEx.Number
        Finally
            ' Errors reach the wrapper only when mWSEx holds one, so a successful call returns a
            ' wrapper whose WSException only carries the source frame.
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()

            ' Assigning the function name inside Finally sets the result on both the normal and
            ' the exception path, since the method has no Return statement.
            Add = retVal
        End Try
    End Function

    <WebMethod()> _
    Public Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32
        Dim mSF As StackFrame = New StackFrame
        Dim retVal As New WSInt32
        mWSEx.SetSource(mSF)

        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, "sXML String", "sXML:")
            ' A Nothing sXML throws on Length and goes to the Catch. An empty string is flagged as
            ' a missing parameter before the business object is built.
            If sXML.Length() = 0 Then
                mWSEx.SetError(ERROR_CODES.CP_E_MISSING_PARAMETER, "Missing or invalid parameter")
            End If

            ' A new ApiExpense is created here, unlike Add, which uses the caller's object. The
            ' connection and culture must be set before CreateByXML is called.
            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            apiObj.CPClientCulture = Culture
            retVal.value = apiObj.CreateByXML(sXML, sId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException)
            End If
            ' As in Add, the returned value becomes the error number when an exception occurs.
            retVal.value = mWSEx.Number
        Finally
            ' Clearing apiObj first means no later call can pick up this call's object or its
            ' errors. The error copy that follows is unconditional, unlike the HasError-guarded
            ' copy in most other methods.
            apiObj = Nothing
            retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return retVal
    End Function

    <WebMethod()> _
    Public Function UpdateByXML(ByVal sXML As String, ByVal sExpenseId As String) As WSInt32
        Dim mSF As StackFrame = New StackFrame
        Dim retVal As New WSInt32
        mWSEx.SetSource(mSF)

        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, "XML String", "sXML:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, "Value: " & sExpenseId, "sExpenseId:")
            ' The parameter is rejected when the XML is empty, or when the id is non-blank but
            ' fails IsValidId. For example, an id of three spaces trims to length 0, so the id
            ' check is skipped. Or and And evaluate both sides, so a Nothing argument throws here
            ' instead of being flagged.
            If sXML.Length() = 0 Or (Trim(sExpenseId).Length() > 0 And Not COMUtility.IsValidId(sExpenseId)) Then
                mWSEx.SetError(ERROR_CODES.CP_E_MISSING_PARAMETER, "Missing or invalid parameter")
            End If

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            apiObj.CPClientCulture = Culture
            retVal.value = apiObj.UpdateByXML(sXML, sExpenseId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException)
            End If
            ' On an exception the error number is returned as the value, matching CreateByXML.
            retVal.value = mWSEx.Number
        Finally
            apiObj = Nothing
            retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return retVal
    End Function

    <WebMethod()> _
    Public Function Delete(ByVal sId As String) As WSInt32
        ' The True argument asks the StackFrame to capture file and line information, which no
        ' other method in this service requests.
        Dim mSF As StackFrame = New StackFrame(True)
        Dim retVal As New WSInt32
        mWSEx.SetSource(mSF)

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sId, "sId:")
            If Not COMUtility.IsValidId(sId) Then
                mWSEx.SetError(ERROR_CODES.CP_E_MISSING_PARAMETER, "[sId]")
            End If

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.Delete(sId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)

            ' -1 is used here instead of the error number that Add and CreateByXML return, so
            ' callers of Delete see a fixed failure value.
            retVal.value = -1
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            ' The result is set in Finally, so it is returned on both paths. apiObj is cleared
            ' afterwards; retVal does not depend on it.
            Delete = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As wsString
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsString
        retVal.WSException.SetSource(mSF)

        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sUDFField, "sUDFField:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sUDFValue, "sUDFValue:")
            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetIdByUDFText(sUDFField, sUDFValue)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            If apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException)
            End If
            retVal.value = String.Empty
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            apiObj = Nothing
        End Try

        ' The result is assigned after the Try block, so it runs on both the normal and the
        ' exception path.
        GetIdByUDFText = retVal
    End Function

    <WebMethod()> _
    Public Function Exists(ByVal sId As String) As WSBoolean
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New WSBoolean
        retVal.WSException.SetSource(mSF)

        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sId, "sId:")
            If Not COMUtility.IsValidId(sId) Then
                mWSEx.SetError(ERROR_CODES.CP_E_MISSING_PARAMETER, "[sId]")
            End If

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.Exists(sId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = False
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            Exists = retVal
            apiObj = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Wraps a single ApiExpense with the error information from WSReturnBase so GetById can return
    ''' the whole business object. value stays Nothing unless the lookup succeeds.
    ''' </summary>
    Public Class WSExpense : Inherits WSReturnBase
        Public Property value() As Albezo.CysaLia.ApiExpense
    End Class

    <WebMethod()> _
    Public Function GetById(ByVal sId As String) As WSExpense
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New WSExpense

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sId, "sId:")
            If Not COMUtility.IsValidId(sId) Then
                mWSEx.SetError(ERROR_CODES.CP_E_MISSING_PARAMETER, "[sId]")
            End If

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            apiObj.CPClientCulture = Culture
            ' The business object fills itself and returns a status code rather than the data. The
            ' data is read from apiObj afterwards.
            Dim nStatus As Integer = apiObj.GetById(sId)
            mWSEx.CopyError(apiObj.CPException)

            ' Only CP_S_OK returns the object. Any other status is written into the wrapper's
            ' WSException as the error number, and value stays Nothing.
            If nStatus = ERROR_CODES.CP_S_OK Then
                retVal.value = apiObj
            Else
                retVal.WSException.SetError(nStatus)
            End If

        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetById = retVal
            ' Clearing the field does not affect retVal.value, which keeps its own reference to
            ' the loaded object.
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetList(ByVal iRetRows As Short) As WSDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New WSDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, iRetRows, "[iRetRows]:")
            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection
            retVal.value = apiObj.GetList(iRetRows)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetList = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetMetadataMandatoryEntityFields() As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, "Expense", "[Entity]:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetMetadataMandatoryEntityFields()
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.wsException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetMetadataMandatoryEntityFields = retVal
            apiObj = Nothing
        End Try
    End Function
    <WebMethod()> _
    Public Function GetMetadataHiddenEntityFields() As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, "Expense", "[Entity]:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetMetadataHiddenEntityFields()
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.wsException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetMetadataHiddenEntityFields = retVal
            apiObj = Nothing
        End Try
    End Function
    <WebMethod()> _
    Public Function GetExpenseList(ByVal iRetRows As Short, ByVal sCustomerId As String, _
                    ByVal sEngagementId As String, ByVal sProjectId As String, ByVal sResourceId As String) As WSDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New WSDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, iRetRows, "[iRetRows]:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sCustomerId, "sCustomerId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sEngagementId, "sEngagementId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sProjectId, "sProjectId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sResourceId, "sResourceId:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection
            retVal.value = apiObj.GetExpenseList(iRetRows, sCustomerId, sEngagementId, sProjectId, sResourceId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetExpenseList = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetXMLStructure() As WSString
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New WSString

        Try
            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection
            retVal.value = apiObj.GetXMLStructure()
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return retVal
    End Function

    <WebMethod()> _
    Public Function GetByXML(ByVal sXML As String, ByVal sExpenseId As String) As WSString
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New WSString

        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sXML & "," & sExpenseId, "sXML, sExpenseId:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection
            retVal.value = apiObj.GetByXML(sXML, sExpenseId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        GetByXML = retVal
    End Function

    <WebMethod()> _
    Public Function Update(ByVal oExpense As Albezo.CysaLia.ApiExpense) As WSInt32
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New WSInt32

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, Albezo.CysaLia.ApiException. _
                                                                     SerializeToXML(oExpense), "[oExpense]:")
            oExpense.CPConnection = Me.getConnection()
            retVal.value = oExpense.Update()
            mWSEx.CopyError(oExpense.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = 0
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            Update = retVal
            ' apiObj is not used by this method. Clearing it only drops whatever object an earlier
            ' call left in the field.
            apiObj = Nothing
        End Try
    End Function

    <WebMethod()> _
    Public Function GetCategories(ByVal sSearchString As String) As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sSearchString, "sSearchString:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetCategories(sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetCategories = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetTypes(ByVal sCategoryId As String, ByVal sSearchString As String) As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sCategoryId, "sCategoryId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sSearchString, "sSearchString:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetTypes(sCategoryId, sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetTypes = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetWorkLocationGroups(ByVal sProjectId As String, ByVal sSearchString As String) As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sProjectId, "sProjectId:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
                retVal.value = apiObj.GetWorkLocationGroups(sProjectId, sSearchString)
                mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetWorkLocationGroups = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetWorkLocations(ByVal sProjectId As String, ByVal sWorkLocationGroupId As String, ByVal sSearchString As String) As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sProjectId, "sProjectId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sWorkLocationGroupId, "sWorkLocationGroupId:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
                retVal.value = apiObj.GetWorkLocations(sProjectId, sWorkLocationGroupId, sSearchString)
                mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetWorkLocations = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetWorkCodeCategories(ByVal sProjectId As String, ByVal sSearchString As String) As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sProjectId, "sProjectId:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
                retVal.value = apiObj.GetWorkCodeCategories(sProjectId, sSearchString)
                mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetWorkCodeCategories = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetWorkCodes(ByVal sProjectId As String, ByVal sWorkCodeCategoryId As String, ByVal sSearchString As String) As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sProjectId, "sProjectId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sWorkCodeCategoryId, "sWorkCodeCategoryId:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
                retVal.value = apiObj.GetWorkCodes(sProjectId, sWorkCodeCategoryId, sSearchString)
                mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetWorkCodes = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetCustomers(ByVal sResourceId As String, ByVal sSearchString As String) As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sResourceId, "sResourceId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sSearchString, "sSearchString:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetCustomers(sResourceId, sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetCustomers = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetEngagements(ByVal sResourceId As String, ByVal sCustomerId As String, ByVal sSearchString As String) As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sResourceId, "sResourceId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sCustomerId, "sCustomerId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sSearchString, "sSearchString:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetEngagements(sResourceId, sCustomerId, sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetEngagements = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetProjects(ByVal sResourceId As String, ByVal sEngagementId As String, ByVal sSearchString As String) As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sResourceId, "sResourceId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sEngagementId, "sEngagementId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sSearchString, "sSearchString:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetProjects(sResourceId, sEngagementId, sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetProjects = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetAssociatedTasks(ByVal sResourceId As String, ByVal sProjectId As String, ByVal sSearchString As String) As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sResourceId, "sResourceId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sProjectId, "sProjectId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sSearchString, "sSearchString:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetAssociatedTasks(sResourceId, sProjectId, sSearchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetAssociatedTasks = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetFixedFees(ByVal sEngagementId As String) As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sEngagementId, "sEngagementId:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetFixedFees(sEngagementId)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetFixedFees = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetCurrency() As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetCurrency()
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetCurrency = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetAllEntityLists() As WSDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetAllEntityLists()
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetAllEntityLists = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetAllWorkCategoriesAndWorkCodes() As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetAllWorkCategoriesAndWorkCodes()
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetAllWorkCategoriesAndWorkCodes = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function GetAllWorkLocGroupsAndWorkLocs() As wsDataSet
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsDataSet

        retVal.WSException.SetSource(mSF)
        Try
            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetAllWorkLocGroupsAndWorkLocs()
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            retVal.value = Nothing
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetAllWorkLocGroupsAndWorkLocs = retVal
            apiObj = Nothing
        End Try

    End Function

    <WebMethod()> _
    Public Function PopulateCreditCardTable(ByVal CreditCardTransactions As String, ByRef sErrorXml As String) As WSInt32
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New WSInt32

        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, CreditCardTransactions, "CreditCardTransactions:")
            ' A Nothing argument throws on Length and goes to the Catch. An empty string is
            ' flagged as a missing parameter.
            If CreditCardTransactions.Length() = 0 Then
                mWSEx.SetError(ERROR_CODES.CP_E_MISSING_PARAMETER, "Missing or invalid parameter")
            End If

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            apiObj.CPClientCulture = Culture
            retVal.value = apiObj.PopulateCreditCardTable(CreditCardTransactions, sErrorXml)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException)
            End If
            ' As in CreateByXML, the error number becomes the returned value on an exception.
            retVal.value = mWSEx.Number
        Finally
            apiObj = Nothing
            retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        PopulateCreditCardTable = retVal
    End Function
    <WebMethod()> _
    Public Function GetUDF(retOption As CPUDFReturnType, entityId As String, actionResourceId As String) As wsString
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsString
        retVal.WSException.SetSource(mSF)
        ' The lookup object is created outside the Try, so a failure while constructing it is not
        ' logged or converted into the wrapper's error fields.
        Dim apiLookupObj As New ApiLookup
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, retOption, "retOption:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, entityId, "entityId:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, actionResourceId, "actionResourceId:")

            apiLookupObj.CPConnection = Me.getConnection()
            apiLookupObj.CPClientCulture = Culture
            ' The entity is always CPEntity.Expense in this service. Only the return option,
            ' entity id and action resource id come from the caller.
            retVal.value = apiLookupObj.GetUDF(CPEntity.Expense, retOption, entityId, String.Empty, actionResourceId)
            mWSEx.CopyError(apiLookupObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' An empty string is returned on an exception, with the error carried in WSException.
            retVal.value = String.Empty
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetUDF = retVal
            apiLookupObj = Nothing
        End Try
    End Function
    <WebMethod()> _
     Public Function GetUDFCodeOptions(ByVal codeName As String, ByVal searchString As String) As WSString
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New WSString
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, codeName, "codeName:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, searchString, "searchString:")

            apiObj = New ApiExpense()
            apiObj.CPConnection = Me.getConnection()
            retVal.value = apiObj.GetUDFCodeOptions(codeName, searchString)
            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return retVal
    End Function
    <WebMethod()> _
    Public Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, bypassMetadata As CPMetadataCheck) As wsInt32
        Dim mSF As StackFrame = New StackFrame
        mWSEx.SetSource(mSF)
        Dim retVal As New wsInt32

        retVal.WSException.SetSource(mSF)
        ' Created outside the Try, as in GetUDF, so a construction failure escapes the error
        ' handling below.
        Dim apiLookupObj As New ApiLookup
        Try
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, sxmlUDF, "sxmlUDF:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, needValidate, "needValidate:")
            mWSEx.SetLogs(CP_LOG_LEVEL.CP_LOG_PROCEDURECALLS, bypassMetadata, "bypassMetadata:")

            apiLookupObj.CPConnection = Me.getConnection()
            retVal.value = apiLookupObj.SaveUDF(sxmlUDF, needValidate, bypassMetadata)
            mWSEx.CopyError(apiLookupObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' -1 marks failure. On success the value comes from apiLookupObj.SaveUDF.
            retVal.value = -1
        Finally
            If mWSEx.HasError Then retVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            SaveUDF = retVal
            ' The local is cleared after the result is set. It holds no state that the returned
            ' wrapper depends on.
            apiLookupObj = Nothing
        End Try
    End Function
End Class
