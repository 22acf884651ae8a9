' Serves resource address records over SOAP: load one by id, save a record the caller sends, or
' build one from an XML string, each through an ApiResourceAddress business object. Every method
' records its stack frame on mWSEx, gives the business object a connection from getConnection,
' calls it and merges its CPException into mWSEx. The Finally blocks clear apiObj, copy mWSEx onto
' the returned wrapper's WSException and write the logs, so exceptions raised inside Try reach
' callers through the response rather than escaping the method.
Imports System.Web.Services
Imports System.IdentityModel
Imports System.ServiceModel

Imports Albezo.CysaLia
Imports Albezo.BusinessBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.CPCache
Imports Albezo.UIBase
Imports Albezo.Base.UIBase

<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/ResourceAddress")> _
Public Class ResourceAddress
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
    ' ApiResourceAddress object.
    Private apiObj As Albezo.CysaLia.ApiResourceAddress

    ''' <summary>
    ''' Response type that pairs an ApiResourceAddress with the error state inherited from
    ''' WSReturnBase.
    ''' </summary>
    Public Class WSResourceAddress
        Inherits WSReturnBase
        Public Property value() As Albezo.CysaLia.ApiResourceAddress
    End Class

    <WebMethod()>
    Public Function GetById(ByVal sId As String) As WSResourceAddress

        Dim resp As New WSResourceAddress, nRet As Integer = -9

        'set up the stack for error handling
        mWSEx.SetSource(New StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.Detailed, sId, "sID:")

            apiObj = New Albezo.CysaLia.ApiResourceAddress
            apiObj.CPConnection = getConnection()
            nRet = apiObj.GetById(sId)

            ' A nonzero code is recorded under that same number, but the object is still returned
            ' below, so callers must check WSException and not only whether value is set.
            If nRet <> 0 Then
                mWSEx.SetError(nRet, "Error retrieving Address data for Resource: " & sId, True, "")
            End If

            resp.value = apiObj

            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)

            ' Any error the business object had already recorded before the exception is merged as
            ' well, so its detail is not lost.
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If

            ' No partially loaded object is returned after an exception.
            resp.value = Nothing
        Finally
            apiObj = Nothing
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return resp

    End Function

    <WebMethod()>
    Public Function Update(ByVal oResourceAddress As ApiResourceAddress) As WSInt32
        Dim resp As WSInt32 = New WSInt32()

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)

        Try
            ' The caller's own object is saved; if it is Nothing, setting CPConnection raises a
            ' NullReferenceException, the Catch skips the apiObj check and returns the error
            ' number.
            apiObj = oResourceAddress
            apiObj.CPConnection = getConnection()
            resp.value = apiObj.Update()
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)

            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If

            ' The error number doubles as the result, so a failed update reports it in value too.
            resp.value = mWSEx.Number

        Finally
            apiObj = Nothing
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return resp
    End Function

    <WebMethod()>
    Public Function SetPropertiesByXML(ByVal sXML As String, ByVal bNotInitialize As Boolean) As ResourceAddress.WSResourceAddress
        ' resp only holds the numeric code inside this method; resp2 is what the caller receives.
        Dim resp As WSInt32 = New WSInt32()
        Dim resp2 As WSResourceAddress = New WSResourceAddress()

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.Detailed, "ApiResourceAddress object", "oApiResourceAddress:")
            mWSEx.SetLogs(CPLogLevelType.Detailed, "sXML", "sXML:")
            mWSEx.SetLogs(CPLogLevelType.Detailed, bNotInitialize, "bNotInitialize:")

            If (sXML.Length = 0) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Misssing or invalid parameters", True, "")
            End If

            apiObj = New ApiResourceAddress
            apiObj.CPConnection = getConnection()
            resp.value = apiObj.SetPropertiesByXML(sXML, bNotInitialize)

            ' The filled object is returned only for code 0; any other code leaves value empty and
            ' becomes the error number, so a code of 5 is recorded as error 5.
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
End Class
