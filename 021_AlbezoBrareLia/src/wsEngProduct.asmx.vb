' Exposes engagement product operations as ASMX web methods over ApiEngProduct: add, update,
' delete and existence checks on one product, reading one product by id, and data-set queries for
' a row-limited list, all products, a product's price in a currency, and the projects or products
' of an engagement. Each method records the call site in mWSEx, logs its inputs and validates some
' of them, gives an API object the connection from getConnection, calls it and copies its
' CPException into mWSEx. Add and Update use the object the caller sends instead of a new one. In
' Finally every method clears apiObj, copies mWSEx onto the returned wrapper's WSException and
' writes the logs, so errors and logs are reported the same way whether the call returned or
' threw.
Imports System.Web.Services
Imports Albezo.CysaLia
Imports System.ComponentModel
Imports Albezo.CysaLia.COMUtility
Imports Albezo.Base.UIBase
Imports Albezo.Base.UIBase.Logging

<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/EngProduct")> _
Public Class EngProduct
Inherits WSBase

Private components As System.ComponentModel.IContainer
''' <summary>
''' Holds the API object only while a call is in progress; every web method sets it and clears it in
''' Finally.
''' </summary>
Private apiObj As ApiEngProduct

''' <summary>
''' Return wrapper for GetById, pairing the loaded ApiEngProduct with the inherited WSException.
''' </summary>
Public Class WSEngProduct
    Inherits WSReturnBase

    Private _value As ApiEngProduct
    Public Property value() As ApiEngProduct
        Get
            Return _value
        End Get
        Set(ByVal Value As ApiEngProduct)
            _value = Value
        End Set
    End Property
End Class

Public Sub New()
    MyBase.New()
    InitializeComponent()
End Sub

'CodeGen: The following procedure is required by the Web Services Designer
'Do not modify it using the code editor.
<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    components = New System.ComponentModel.Container
End Sub
''' <summary>
''' The designer container is disposed only on an explicit Dispose(True); the flag is passed on to
''' WSBase either way.
''' </summary>
Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso Not (components Is Nothing) Then
        components.Dispose()
    End If
    MyBase.Dispose(disposing)
End Sub

#Region "EngagementProductItem"
''' <summary>
''' sId is passed ByRef, so whatever value it holds after apiObj.Add is sent back to the caller
''' along with the status code.
''' </summary>
<WebMethod()> Public Function Add(ByRef sId As String, ByVal oEngProduct As ApiEngProduct) As WSInt32
    mWSEx.SetSource(New System.Diagnostics.StackFrame())
    Dim rv As New WSInt32
    Try
        ' Preset to cpFailure so an exception anywhere in the Try still returns a failure code.
        rv.value = CPErrorType.cpFailure
        mWSEx.SetLogs(CPLogLevelType.ttvINFO, sId, "sId:")
        ' The product is serialized to XML only to write it to the log.
        mWSEx.SetLogs(CPLogLevelType.ttvINFO, ApiException.SerializeToXML(oEngProduct), "oEngProduct:")

        ' A missing product returns cpInvalidParam instead of cpFailure; Exit Try skips the API
        ' call but still runs Finally, so the error reaches the wrapper and the logs are written.
        If (oEngProduct Is Nothing) Then
            rv.value = CPErrorType.cpInvalidParam
            mWSEx.SetError(CPErrorType.cpInvalidParam, "[oEngProduct]", True)
            Exit Try
        End If

        ' The caller's deserialized object is used directly as the API object and only receives
        ' the connection before Add is called.
        apiObj = oEngProduct
        apiObj.CPConnection = getConnection()
        rv.value = apiObj.Add(sId)
        mWSEx.CopyError(apiObj.CPException)

    Catch ex As Exception
        mWSEx.CopyError(ex)

    Finally
        apiObj = Nothing
        rv.WSException.CopyError(mWSEx)
        Me.mWSEx.WriteLogs()
    End Try
    Return rv
End Function

<WebMethod()> _
Public Function Update(ByVal oEngProduct As ApiEngProduct) As WSInt32
    mWSEx.SetSource(New System.Diagnostics.StackFrame())
    Dim rv As New WSInt32

    Try
        rv.value = CPErrorType.cpFailure
        mWSEx.SetLogs(CPLogLevelType.ttvINFO, ApiException.SerializeToXML(oEngProduct), "oEngProduct:")

        ' apiObj.Update takes no arguments, so the product to change and its new values come from
        ' the received object itself.
        apiObj = oEngProduct
        apiObj.CPConnection = getConnection()
        rv.value = apiObj.Update()
        mWSEx.CopyError(apiObj.CPException)

    Catch ex As Exception
        mWSEx.CopyError(ex)

    Finally
        apiObj = Nothing
        rv.WSException.CopyError(mWSEx)
        Me.mWSEx.WriteLogs()
    End Try
    Return rv
End Function

<WebMethod()> _
Public Function Delete(ByVal sId As String) As WSInt32
    mWSEx.SetSource(New System.Diagnostics.StackFrame())
    Dim rv As New WSInt32
    Try
        rv.value = CPErrorType.cpFailure
        mWSEx.SetLogs(CPLogLevelType.ttvINFO, sId, "sId:")

        If (IsValidId(sId) = False) Then mWSEx.SetError(CPErrorType.cpInvalidParam, "[sId]", True)

        apiObj = New ApiEngProduct()
        apiObj.CPConnection = Me.getConnection()
        rv.value = apiObj.Delete(sId)
        mWSEx.CopyError(apiObj.CPException)
    Catch ex As Exception
        mWSEx.CopyError(ex)
    Finally
        apiObj = Nothing
        rv.WSException.CopyError(mWSEx)
        Me.mWSEx.WriteLogs()
    End Try
    Return rv
End Function


<WebMethod()> _
Public Function Exists(ByVal sId As String) As WSBoolean
    mWSEx.SetSource(New System.Diagnostics.StackFrame())
    Dim rv As New WSBoolean

    Try
        rv.value = False
        mWSEx.SetLogs(CPLogLevelType.ttvINFO, sId, "sId:")

        If (IsValidId(sId) = False) Then mWSEx.SetError(CPErrorType.cpInvalidParam, "[sId]", True)
        apiObj = New ApiEngProduct()
        apiObj.CPConnection = getConnection()
        ' If anything throws before Exists returns, the preset False is what the caller gets, with
        ' the error in WSException.
        rv.value = apiObj.Exists(sId)
        mWSEx.CopyError(apiObj.CPException)

    Catch ex As Exception
        mWSEx.CopyError(ex)
    Finally
        apiObj = Nothing
        rv.WSException.CopyError(mWSEx)
        Me.mWSEx.WriteLogs()
    End Try
    Return rv
End Function

<WebMethod()> _
Public Function GetById(ByVal sId As String) As EngProduct.WSEngProduct
    mWSEx.SetSource(New System.Diagnostics.StackFrame())
    Dim rv As New EngProduct.WSEngProduct

    Try
        mWSEx.SetLogs(CPLogLevelType.ttvINFO, sId, "sId:")

        If (IsValidId(sId) = False) Then mWSEx.SetError(CPErrorType.cpInvalidParam, "[sId]", True)

        apiObj = New ApiEngProduct()
        apiObj.CPConnection = getConnection()
        ' GetById fills apiObj and returns a status; only cpSuccess publishes the object, so with
        ' any other code value stays Nothing and the error arrives through WSException.
        Dim i As Integer = apiObj.GetById(sId)
        mWSEx.CopyError(apiObj.CPException)

        If (i = CPErrorType.cpSuccess) Then
            rv.value = apiObj
        End If
    Catch ex As Exception
        mWSEx.CopyError(ex)
    Finally
        apiObj = Nothing
        rv.WSException.CopyError(mWSEx)
        Me.mWSEx.WriteLogs()
    End Try
    Return rv
End Function

<WebMethod()> _
Public Function GetList(ByVal iRetRows As Int16) As WSDataSet
    mWSEx.SetSource(New System.Diagnostics.StackFrame())
    Dim rv As New WSDataSet

    Try
        rv.value = Nothing
        ' iRetRows is an Int16, so the requested row count is limited to that range (up to 32767);
        ' CStr turns it into text for the log.
        mWSEx.SetLogs(CPLogLevelType.ttvINFO, CStr(iRetRows), "iRetRows:")

        apiObj = New ApiEngProduct
        apiObj.CPConnection = getConnection()
        rv.value = apiObj.GetList(iRetRows)
        mWSEx.CopyError(apiObj.CPException)
    Catch ex As Exception
        mWSEx.CopyError(ex)
    Finally
        apiObj = Nothing
        rv.WSException.CopyError(mWSEx)
        Me.mWSEx.WriteLogs()
    End Try

    Return rv
End Function

<WebMethod()> _
Public Function GetProducts() As WSDataSet
    mWSEx.SetSource(New System.Diagnostics.StackFrame())
    Dim rv As New WSDataSet

    Try
        rv.value = Nothing
        apiObj = New ApiEngProduct
        apiObj.CPConnection = getConnection()
        ' This method takes no input, so nothing is logged or validated before the query.
        rv.value = apiObj.GetProducts()
        mWSEx.CopyError(apiObj.CPException)
    Catch ex As Exception
        mWSEx.CopyError(ex)
    Finally
        apiObj = Nothing
        rv.WSException.CopyError(mWSEx)
        Me.mWSEx.WriteLogs()
    End Try

    Return rv
End Function

<WebMethod()> _
Public Function GetProductPrice(ByVal sProductId As String, ByVal sCurrency As String) As WSDataSet
    mWSEx.SetSource(New System.Diagnostics.StackFrame())
    Dim rv As New WSDataSet
    Try
        rv.value = Nothing
        mWSEx.SetLogs(CPLogLevelType.ttvINFO, sProductId, "sProductId:")
        mWSEx.SetLogs(CPLogLevelType.ttvINFO, sCurrency, "sCurrency:")

        ' Only the product id is validated; sCurrency is logged and passed to the API as received.
        If (IsValidId(sProductId) = False) Then mWSEx.SetError(CPErrorType.cpInvalidParam, "[sProductId]", True)

        apiObj = New ApiEngProduct
        apiObj.CPConnection = getConnection()
        rv.value = apiObj.GetProductPrice(sProductId, sCurrency)
        mWSEx.CopyError(apiObj.CPException)
    Catch ex As Exception
        mWSEx.CopyError(ex)
    Finally
        apiObj = Nothing
        rv.WSException.CopyError(mWSEx)
        Me.mWSEx.WriteLogs()
    End Try
    Return rv
End Function

<WebMethod()> _
Public Function GetProjects(ByVal sEngagementId As String) As WSDataSet
    mWSEx.SetSource(New System.Diagnostics.StackFrame())
    Dim rv As New WSDataSet

    Try
        rv.value = Nothing
        mWSEx.SetLogs(CPLogLevelType.ttvINFO, sEngagementId, "sEngagementId:")

        If (IsValidId(sEngagementId) = False) Then mWSEx.SetError(CPErrorType.cpInvalidParam, "[sEngagementId]", True)

        apiObj = New ApiEngProduct
        apiObj.CPConnection = getConnection()
        ' GetProjects and GetByEngagementId check the engagement id the same way but call
        ' different API queries, each of which returns its own data set.
        rv.value = apiObj.GetProjects(sEngagementId)
        mWSEx.CopyError(apiObj.CPException)
    Catch ex As Exception
        mWSEx.CopyError(ex)
    Finally
        apiObj = Nothing
        rv.WSException.CopyError(mWSEx)
        Me.mWSEx.WriteLogs()
    End Try
    Return rv
End Function


<WebMethod()> _
Public Function GetByEngagementId(ByVal sEngagementId As String) As WSDataSet
    mWSEx.SetSource(New System.Diagnostics.StackFrame())
    Dim rv As New WSDataSet

    Try
        rv.value = Nothing
        mWSEx.SetLogs(CPLogLevelType.ttvINFO, sEngagementId, "sEngagementId:")


        If (IsValidId(sEngagementId) = False) Then mWSEx.SetError(CPErrorType.cpInvalidParam, "[sEngagementId]", True)
        apiObj = New ApiEngProduct()

        'Set the connection for the object
        apiObj.CPConnection = getConnection()
        rv.value = apiObj.GetByEngagementId(sEngagementId)
        mWSEx.CopyError(apiObj.CPException)

    Catch ex As Exception
        mWSEx.CopyError(ex)
    Finally
        apiObj = Nothing
        rv.WSException.CopyError(mWSEx)
        Me.mWSEx.WriteLogs()
    End Try
    Return rv
End Function

#End Region

End Class
