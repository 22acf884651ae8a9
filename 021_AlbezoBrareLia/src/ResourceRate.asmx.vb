' Manages resource rate records over SOAP: add or update a record the caller sends, load one by
' rate id and resource id, build one from XML, and return the XML layout the business object
' expects. Each call places an ApiResourceRate in the apiObj field, attaches a connection from
' getConnection where data access is needed, and merges its CPException into mWSEx. Finally blocks
' clear apiObj, copy mWSEx onto the returned object's WSException and write the logs, so caught
' failures travel back in the response.
Imports System.Web.Services
Imports Albezo.CysaLia
Imports Albezo.BusinessBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.CPCache
Imports Albezo.UIBase
Imports Albezo.Base.UIBase

<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/ResourceRate")> _
Public Class ResourceRate
    Inherits WSBase


#Region "  Web service designer generated code  "

    'NOTE: The following procedure is required by the Web Services Designer
    'Do not modify it using the code editor.
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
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

    ' declare an actual
    ' ApiResourceRate object.
    Private apiObj As Albezo.CysaLia.ApiResourceRate

    ''' <summary>
    ''' Response wrapper carrying an ApiResourceRate in value along with inherited error state.
    ''' </summary>
    Public Class WSResourceRate
        Inherits WSReturnBase
        Public Property value() As Albezo.CysaLia.ApiResourceRate
    End Class

    ''' <summary>
    ''' sId is declared ByRef, so whatever value it holds when the call ends is sent back to the
    ''' caller with the result; the business object's Add receives an empty string as its first
    ''' argument and sId as its second.
    ''' </summary>
    <WebMethod()> _
    Public Function Add(ByRef sId As String, ByVal oResourceRate As ApiResourceRate) As WSInt32
        Dim resp As WSInt32 = New WSInt32()

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.Detailed, sId, "sId:")

            ' A missing rate object is flagged here before the business object is touched.
            If (oResourceRate Is Nothing) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            End If

            apiObj = oResourceRate
            apiObj.CPConnection = getConnection()

            resp.value = apiObj.Add("", sId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)

            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If

            ' On failure the error number is also returned as the integer result.
            resp.value = mWSEx.Number

        Finally
            apiObj = Nothing
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return resp
    End Function

    <WebMethod()> _
    Public Function GetById(ByVal sId As String, ByVal sResourceId As String) As ResourceRate.WSResourceRate
        Dim resp As New WSResourceRate

        'set up the stack for error handling
        mWSEx.SetSource(New StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.Detailed, "sId", "sId:")

            apiObj = New Albezo.CysaLia.ApiResourceRate
            apiObj.CPConnection = getConnection()

            ' Both ids are passed to the business object; any nonzero result is reported as -9
            ' whatever the real code, and the object is still returned, so callers should read
            ' WSException before trusting value.
            If (apiObj.GetById(sId, sResourceId) <> 0) Then
                mWSEx.SetError(-9, "Error retrieving Rate data for ResourceRateId: " & sId, True, "")
            End If

            resp.value = apiObj

            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)

            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If

            ' An exception leaves the caller with no object.
            resp.value = Nothing
        Finally
            apiObj = Nothing
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return resp

    End Function

    <WebMethod()> _
    Public Function Update(ByVal oResourceRate As ApiResourceRate) As WSInt32
        Dim resp As WSInt32 = New WSInt32()

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)

        Try
            ' The posted object is saved as is; when it is Nothing, the CPConnection assignment
            ' throws and the Catch returns the error number as the result.
            apiObj = oResourceRate
            apiObj.CPConnection = getConnection()
            resp.value = apiObj.Update()
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)

            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If

            resp.value = mWSEx.Number

        Finally
            apiObj = Nothing
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return resp
    End Function

    <WebMethod()> _
    Public Function SetPropertiesByXML(ByVal sXML As String, ByVal bNotInitialize As Boolean) As ResourceRate.WSResourceRate
        ' resp keeps the numeric code internally; only resp2 leaves this method.
        Dim resp As WSInt32 = New WSInt32()
        Dim resp2 As WSResourceRate = New WSResourceRate()

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.Detailed, "ApiResourceRate object", "oApiResourceRate:")
            mWSEx.SetLogs(CPLogLevelType.Detailed, "sXML", "sXML:")
            mWSEx.SetLogs(CPLogLevelType.Detailed, bNotInitialize, "bNotInitialize:")

            ' An empty XML string is rejected here; Nothing instead fails on Length and reaches
            ' the Catch.
            If (sXML.Length = 0) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Misssing or invalid parameters", True, "")
            End If

            apiObj = New ApiResourceRate
            apiObj.CPConnection = getConnection()
            resp.value = apiObj.SetPropertiesByXML(sXML, bNotInitialize)

            ' For code 0 the filled object is returned; a nonzero code, say 2, is recorded as
            ' error 2 and value stays empty.
            If resp.value = 0 Then
                resp2.value = apiObj
            Else
                mWSEx.SetError(resp.value, "Error in SetPropertiesByXML", True, "")
            End If

            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)

            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If

            resp.value = mWSEx.Number

        Finally
            apiObj = Nothing
            resp2.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return resp2
    End Function

    ''' <summary>
    ''' Reads the XML layout from a new ApiResourceRate; no connection is attached and no parameter
    ''' is logged, so any error comes only from the object or a caught exception.
    ''' </summary>
    <WebMethod()> _
    Public Function GetXMLStructure() As WSString
        Dim resp As New WSString

        'set up the stack for error handling
        mWSEx.SetSource(New StackFrame)
        Try
            apiObj = New Albezo.CysaLia.ApiResourceRate
            resp.value = apiObj.GetXMLStructure
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return resp
    End Function

End Class
