' Exposes fixed-fee item operations as ASMX web methods, each backed by a fresh
' ApiEngFixedFeeItem: read one item by id, read items by parent fixed fee or by engagement, fetch
' the XML structure, and save items from XML. Each method records the call site in mWSEx, logs and
' checks any input, gives the API object the connection from getConnection, calls it, and copies
' its CPException into mWSEx. In Finally the collected error goes onto the returned wrapper's
' WSException, the logs are written and apiObj is cleared, so the field holds an object only
' during one call.
Option Strict On
Imports System.Web.Services
Imports Albezo.CysaLia
Imports System.ComponentModel
Imports Albezo.Base.UIBase
Imports Albezo.CysaLia.COMUtility

<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/EngFixedFeeItem")> _
Public Class EngFixedFeeItem
    Inherits WSBase

    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Shared by all web methods of the instance; each method assigns it, uses it and sets it to
    ''' Nothing in Finally.
    ''' </summary>
    Private apiObj As ApiEngFixedFeeItem

    ''' <summary>
    ''' Return wrapper for GetById that carries the loaded ApiEngFixedFeeItem in value next to the
    ''' WSException inherited from WSReturnBase.
    ''' </summary>
    Public Class WSEngFixedFeeItem
        Inherits WSReturnBase

        Private _value As ApiEngFixedFeeItem
        Public Property value() As ApiEngFixedFeeItem
            Get
                Return _value
            End Get
            Set(ByVal Value As ApiEngFixedFeeItem)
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
    ''' The designer container is disposed only on an explicit Dispose(True); the flag is then
    ''' passed on to WSBase either way.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not (components Is Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub


#Region "Get"

    <WebMethod()> _
    Public Function GetById(ByVal sId As String) As EngFixedFeeItem.WSEngFixedFeeItem

        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim rv As New EngFixedFeeItem.WSEngFixedFeeItem

        Try

            rv.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.ttvINFO, sId, "sId:")

            If (IsValidId(sId) = False) Then mWSEx.SetError(CPErrorType.cpInvalidParam, "[sId]", True, "")
            apiObj = New ApiEngFixedFeeItem()
            'Set the connection for the object
            apiObj.CPConnection = Me.getConnection()

            ' GetById loads the item into apiObj itself and returns only a status code, so the
            ' object, not the return value, becomes the result.
            Dim iRet As Integer = apiObj.GetById(sId)
            mWSEx.CopyError(apiObj.CPException)

            ' On cpSuccess the loaded API object is returned; any other code leaves value Nothing
            ' and puts that same code on the wrapper's WSException, so the caller sees the load's
            ' status instead of an item.
            If (iRet = CPErrorType.cpSuccess) Then
                rv.value = apiObj
            Else
                rv.value = Nothing
                rv.WSException.SetError(iRet, "", False)
            End If

        Catch ex As Exception
            mWSEx.CopyError(ex)
            rv.value = Nothing
        Finally
            ' Unlike the other methods here, mWSEx is copied onto the wrapper only when HasError
            ' reports an error, so when it has none the code set in the non-success branch stays
            ' as it is.
            If mWSEx.HasError() Then rv.WSException.CopyError(mWSEx)
            Me.mWSEx.WriteLogs()
            apiObj = Nothing
        End Try
        Return rv
    End Function

    <WebMethod()> _
    Public Function GetByParentFixedFeeId(ByVal sFixedFeeId As String) As WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim rv As New WSString

        Try

            rv.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.ttvINFO, sFixedFeeId, "sFixedFeeId:")

            If (IsValidId(sFixedFeeId) = False) Then mWSEx.SetError(CPErrorType.cpInvalidParam, "[sFixedFeeId]", True, "")
            apiObj = New ApiEngFixedFeeItem()
            apiObj.CPConnection = getConnection()
            ' The API's string result is returned as is in WSString.value, together with any error
            ' copied in Finally.
            rv.value = apiObj.GetByParentFixedFeeId(sFixedFeeId)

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
    Public Function GetXMLStructure() As WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim rv As New WSString

        Try

            rv.value = Nothing
            apiObj = New ApiEngFixedFeeItem()
            apiObj.CPConnection = getConnection()
            ' This method takes no input, so nothing is logged or checked before the call.
            rv.value = apiObj.GetXMLStructure()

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

#Region "Save"
    <WebMethod()> _
        Public Function Save(ByVal sXmlFixedFeeItems As String) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim rv As New WSInt32

        Try

            ' Preset to cpFailure so that an exception before or inside apiObj.Save still returns
            ' a failure code.
            rv.value = CPErrorType.cpFailure
            mWSEx.SetLogs(CPLogLevelType.ttvINFO, sXmlFixedFeeItems, "sXmlFixedFeeItems:")

            ' A blank or whitespace-only XML string is flagged as cpInvalidParam; a Nothing
            ' argument throws at Trim, is recorded by the Catch, and the result stays cpFailure.
            If (sXmlFixedFeeItems.Trim().Length = 0) Then mWSEx.SetError(CPErrorType.cpInvalidParam, "[sXmlFixedFeeItems]", True, "")
            apiObj = New ApiEngFixedFeeItem()
            apiObj.CPConnection = getConnection()
            rv.value = apiObj.Save(sXmlFixedFeeItems)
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

#Region "GetByEngagementId"

    <WebMethod()> _
    Public Function GetByEngagementId(ByVal sEngagementId As String) As WSDataSet

        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim rv As New WSDataSet

        Try

            rv.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.ttvINFO, sEngagementId, "sEngagementId:")

            If (IsValidId(sEngagementId) = False) Then mWSEx.SetError(CPErrorType.cpInvalidParam, "[sEngagementId]", True, "")
            apiObj = New ApiEngFixedFeeItem()
            'Set the connection for the object
            apiObj.CPConnection = Me.getConnection()
            ' The engagement's fixed-fee items come back as a data set in WSDataSet.value.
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
