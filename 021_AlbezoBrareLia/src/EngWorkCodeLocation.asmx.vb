' Exposes web methods that read, describe and save the work code and the work location of an
' engagement. Every method follows the same sequence. It names itself as the source on the shared
' mWSEx, builds or receives an Albezo.CysaLia API object, and gives it a connection from
' getConnection. It then calls the object and copies the object's CPException into mWSEx. In
' Finally it moves any collected error into the reply wrapper, writes the logs and clears the API
' field.
Imports System.Web.Services
Imports Albezo.Base
Imports Albezo.BrareLia.mBrareLia
Imports Albezo.CysaLia

<System.Web.Services.WebService(Namespace:="http://albezo.example/albezo/BrareLia/EngWorkCodeLocation")> _
Public Class EngWorkCodeLocation
    Inherits WSBase

#Region " Web Services Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()
    End Sub

    'This call is required by the Web Services Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub
    ''' <summary>
    ''' Holds designer-created components; Dispose releases them only when disposing is True, then
    ''' lets WSBase dispose.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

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

    ''' <summary>
    ''' Working objects for the current call. Each method that sets one also sets it back to Nothing
    ''' in Finally, so no record is left on the service instance after a request.
    ''' </summary>
    Private apiObj_EngWorkCode As Albezo.CysaLia.ApiEngWorkCode
    Private apiObj_EngWorkLocation As Albezo.CysaLia.ApiEngWorkLocation

#Region "  Work Code WebMethod  "
    ''' <summary>
    ''' get single work code object by sEngagementId in Xml format
    ''' </summary>
    ''' <param name="sEngagementId"></param>
    ''' <returns>ApiEngWorkCode Xml</returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Function GetWorkCode(ByVal sEngagementId As String) As WSEngWorkCode
        ' The current stack frame is handed to mWSEx so that errors and log lines from this call
        ' are attributed to this method.
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim oReturn As New WSEngWorkCode
        Dim iResult As Integer

        Try
            ' Starting at Nothing means the reply carries no record unless the lookup below
            ' succeeds.
            oReturn.value = Nothing
            mWSEx.SetLogs(UIBase.CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
            ' An invalid id is recorded on mWSEx as Missing_Invalid_Parameter with the parameter
            ' name; Finally passes it on to the reply.
            If Not COMUtility.IsValidId(sEngagementId) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sEngagementId]", True)
            End If

            apiObj_EngWorkCode = New ApiEngWorkCode
            apiObj_EngWorkCode.CPConnection = getConnection()
            ' GetById returns 0 on success; any other value is put on the reply as its error code
            ' instead of returning the object.
            iResult = apiObj_EngWorkCode.GetById(sEngagementId)
            ' Errors held inside the API object are merged before the result is checked, so they
            ' reach the reply even when the result code is 0.
            mWSEx.CopyError(apiObj_EngWorkCode.CPException)

            If iResult = 0 Then
                oReturn.value = apiObj_EngWorkCode
            Else
                oReturn.WSException.SetError(iResult)
            End If
        Catch ex As Exception
            mWSEx.CopyError(ex)
            oReturn.value = Nothing
        Finally
            ' Errors are copied only if mWSEx holds one, so a result-code error already set on the
            ' reply is not touched on a clean call.
            If mWSEx.HasError Then
                oReturn.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()

            ' Cleared after logging so the shared field does not keep the loaded record or its
            ' connection.
            apiObj_EngWorkCode = Nothing
        End Try

        Return oReturn
    End Function


    ''' <summary>
    ''' GetXmlStructure function of the WorkCode object.
    ''' </summary>
    ''' <returns>Empty ApiEngWorkCode Xml</returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Function GetWorkCodeXmlStructure() As WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim oReturn As New WSString

        Try
            oReturn.value = Nothing

            ' No id is needed for the structure, but a connected object is still built the same
            ' way as for a lookup.
            apiObj_EngWorkCode = New ApiEngWorkCode
            apiObj_EngWorkCode.CPConnection = getConnection()
            oReturn.value = apiObj_EngWorkCode.GetXMLStructure()

            mWSEx.CopyError(apiObj_EngWorkCode.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            oReturn.value = Nothing
        Finally
            If mWSEx.HasError Then
                oReturn.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()

            apiObj_EngWorkCode = Nothing
        End Try

        Return oReturn
    End Function

    ''' <summary>
    ''' Save WorkCode API object using CPDataset
    ''' </summary>
    ''' <param name="oApiEngWorkCode">Albezo.CysaLia.ApiEngWorkCode</param>
    ''' <returns>0 - success, else failed </returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Function SaveWorkCode(ByVal oApiEngWorkCode As ApiEngWorkCode) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim oReturn As New WSInt32

        Try
            ' -1 remains the result if anything fails before Save returns; per the method's
            ' contract, 0 means success.
            oReturn.value = -1
            ' The incoming object is serialized to XML only for the debug log, before it is used.
            mWSEx.SetLogs(UIBase.CPLogLevelType.Debug, ApiException.SerializeToXML(oApiEngWorkCode), "oApiEngWorkCode:")
            ' The caller's own object is saved directly after being given this service's
            ' connection.
            apiObj_EngWorkCode = oApiEngWorkCode
            apiObj_EngWorkCode.CPConnection = getConnection()
            oReturn.value = apiObj_EngWorkCode.Save()
            mWSEx.CopyError(apiObj_EngWorkCode.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj_EngWorkCode = Nothing

            ' Unlike the Get methods, the error state is copied into the reply unconditionally.
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return oReturn
    End Function
#End Region

#Region "  Work Location WebMethod  "
    ''' <summary>
    ''' get single work locationid object by sEngagementId
    ''' </summary>
    ''' <param name="sEngagementId">This is the eng_engagementid</param>
    ''' <returns>ApiEngWorkLocation Xml</returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Function GetWorkLocation(ByVal sEngagementId As String) As WSEngWorkLocation
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim oReturn As New WSEngWorkLocation
        Dim iResult As Integer

        Try
            oReturn.value = Nothing
            mWSEx.SetLogs(UIBase.CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
            ' Same id check as the work-code lookup; the error is reported through mWSEx.
            If Not COMUtility.IsValidId(sEngagementId) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "[sEngagementId]", True)
            End If

            apiObj_EngWorkLocation = New ApiEngWorkLocation
            apiObj_EngWorkLocation.CPConnection = getConnection()
            ' As with work codes, 0 means found and any other value becomes the reply's error
            ' code.
            iResult = apiObj_EngWorkLocation.GetById(sEngagementId)
            mWSEx.CopyError(apiObj_EngWorkLocation.CPException)

            If iResult = 0 Then
                oReturn.value = apiObj_EngWorkLocation
            Else
                oReturn.WSException.SetError(iResult)
            End If
        Catch ex As Exception
            mWSEx.CopyError(ex)
            oReturn.value = Nothing
        Finally
            ' Copied only when an error was collected, so a non-zero GetById code set above stays
            ' in place.
            If mWSEx.HasError Then
                oReturn.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()

            apiObj_EngWorkLocation = Nothing
        End Try

        Return oReturn
    End Function


    ''' <summary>
    ''' GetXmlStructure function of the WorkLocation object.
    ''' </summary>
    ''' <returns>Empty ApiEngWorkLocation Xml</returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Function GetWorkLocationXmlStructure() As WSString
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim oReturn As New WSString

        Try
            oReturn.value = Nothing

            ' Built and connected only to read the XML layout of a work location.
            apiObj_EngWorkLocation = New ApiEngWorkLocation
            apiObj_EngWorkLocation.CPConnection = getConnection()
            oReturn.value = apiObj_EngWorkLocation.GetXMLStructure()

            mWSEx.CopyError(apiObj_EngWorkLocation.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            oReturn.value = Nothing
        Finally
            If mWSEx.HasError Then
                oReturn.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()

            apiObj_EngWorkLocation = Nothing
        End Try

        Return oReturn
    End Function

    ''' <summary>
    ''' Save WorkLocation API object using CPDataset
    ''' </summary>
    ''' <param name="oApiEngWorkLocation">Albezo.CysaLia.ApiEngWorkLocation</param>
    ''' <returns>0 - success, else failed </returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Function SaveWorkLocation(ByVal oApiEngWorkLocation As ApiEngWorkLocation) As WSInt32
        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Dim oReturn As New WSInt32

        Try
            ' -1 marks failure until Save returns its own code.
            oReturn.value = -1
            mWSEx.SetLogs(UIBase.CPLogLevelType.Debug, ApiException.SerializeToXML(oApiEngWorkLocation), "oApiEngWorkLocation:")
            apiObj_EngWorkLocation = oApiEngWorkLocation
            apiObj_EngWorkLocation.CPConnection = getConnection()
            oReturn.value = apiObj_EngWorkLocation.Save()
            mWSEx.CopyError(apiObj_EngWorkLocation.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj_EngWorkLocation = Nothing

            ' Always copied, matching SaveWorkCode.
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return oReturn
    End Function
#End Region

    ''' <summary>
    ''' Reply wrapper for GetWorkCode: value is set only when GetById returned 0, and error details
    ''' come through WSReturnBase.
    ''' </summary>
    Public Class WSEngWorkCode
        Inherits WSReturnBase

        Private _value As ApiEngWorkCode

        Public Property value() As ApiEngWorkCode
            Get
                Return _value
            End Get
            Set(ByVal Value As ApiEngWorkCode)
                _value = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Reply wrapper for GetWorkLocation, filled on the same rule as WSEngWorkCode.
    ''' </summary>
    Public Class WSEngWorkLocation
        Inherits WSReturnBase

        Private _value As ApiEngWorkLocation

        Public Property value() As ApiEngWorkLocation
            Get
                Return _value
            End Get
            Set(ByVal Value As ApiEngWorkLocation)
                _value = Value
            End Set
        End Property
    End Class

End Class
