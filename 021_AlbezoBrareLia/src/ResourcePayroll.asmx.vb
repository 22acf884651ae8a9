' Exposes payroll details of a resource as SOAP operations that read them by resource id, save a
' record sent by the caller, or build one from XML, each delegating to an ApiResourcePayroll
' object. The methods share one pattern and one field: apiObj is set, connected through
' getConnection, called, and cleared in Finally. Errors from the business object and from caught
' exceptions are gathered in mWSEx and handed back on the wrapper's WSException, with logs written
' at the end of every call.
Imports System.Web.Services
Imports Albezo.CysaLia
Imports Albezo.BusinessBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.CPCache
Imports Albezo.UIBase
Imports Albezo.Base.UIBase

<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/ResourcePayroll")> _
Public Class ResourcePayroll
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
    ' ApiResourcePayroll object.
    Private apiObj As Albezo.CysaLia.ApiResourcePayroll

    ''' <summary>
    ''' Wrapper returned to callers, carrying an ApiResourcePayroll in value beside the inherited
    ''' error state.
    ''' </summary>
    Public Class WSResourcePayroll
        Inherits WSReturnBase
        Public Property value() As Albezo.CysaLia.ApiResourcePayroll
    End Class

    <WebMethod()>
    Public Function GetById(ByVal sId As String) As WSResourcePayroll

        Dim resp As New WSResourcePayroll

        'set up the stack for error handling
        mWSEx.SetSource(New StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.Detailed, sId, "sId:")

            apiObj = New Albezo.CysaLia.ApiResourcePayroll
            apiObj.CPConnection = getConnection()

            ' Unlike the address service, the code returned here is not kept: any nonzero result
            ' is reported as -9, so a return of -3 still surfaces as error -9, and the object is
            ' returned regardless.
            If (apiObj.GetById(sId) <> 0) Then
                mWSEx.SetError(-9, "Error retrieving ResourcePayroll data for Resource: " & sId, True, "")
            End If

            resp.value = apiObj

            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)

            ' Errors the business object recorded before the exception are merged in as well.
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If

            ' Callers get no object when an exception occurred.
            resp.value = Nothing
        Finally
            apiObj = Nothing
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return resp

    End Function

    <WebMethod()>
    Public Function Update(ByVal oResourcePayroll As ApiResourcePayroll) As WSInt32
        Dim resp As WSInt32 = New WSInt32()

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)

        Try
            ' Works directly on the object the caller posted, so its properties are saved as sent;
            ' a Nothing argument fails on the next line and is handled by the Catch.
            apiObj = oResourcePayroll
            apiObj.CPConnection = getConnection()
            resp.value = apiObj.Update()
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)

            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If

            ' Returning the error number keeps the integer result consistent with WSException
            ' after a failure.
            resp.value = mWSEx.Number

        Finally
            apiObj = Nothing
            resp.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return resp
    End Function

    <WebMethod()>
    Public Function SetPropertiesByXML(ByVal sXML As String, ByVal bNotInitialize As Boolean) As ResourcePayroll.WSResourcePayroll
        ' Only the numeric code from SetPropertiesByXML goes into resp; the caller receives resp2.
        Dim resp As WSInt32 = New WSInt32()
        Dim resp2 As WSResourcePayroll = New WSResourcePayroll()

        'set up stack for error handling
        mWSEx.SetSource(New StackFrame)

        Try
            mWSEx.SetLogs(CPLogLevelType.Detailed, "ApiResourcePayroll object", "oApiResourcePayroll:")
            mWSEx.SetLogs(CPLogLevelType.Detailed, "sXML", "sXML:")
            mWSEx.SetLogs(CPLogLevelType.Detailed, bNotInitialize, "bNotInitialize:")

            ' An empty string is rejected here; a Nothing string fails on Length and goes to the
            ' Catch.
            If (sXML.Length = 0) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Misssing or invalid parameters", True, "")
            End If

            apiObj = New ApiResourcePayroll
            apiObj.CPConnection = getConnection()
            resp.value = apiObj.SetPropertiesByXML(sXML, bNotInitialize)

            ' value is filled only when the XML was applied with code 0; otherwise the code is
            ' recorded as the error.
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
