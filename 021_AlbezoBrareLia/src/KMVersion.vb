Option Strict On
Option Explicit On

Imports System.Web.Services
Imports System.ComponentModel
Imports System.Web
Imports Albezo.CysaLia
Imports Microsoft.Web.Services2
Imports Microsoft.Web.Services2.Dime
Imports System.IO
Imports System.Xml.Serialization
''' <summary>
''' Each web method follows the same pattern: record the stack frame, log and check the inputs, call
''' the matching ApiKMVersion method on a connection from getConnection, then copy errors into the
''' returned wrapper and write the logs in Finally.
''' </summary>
<WebService([Namespace]:="http://albezo.com/albezo/BrareLia/KMVersion")> _
Public Class KMVersion
    Inherits WSBase

#Region " Component Designer generated code "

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
        components = New System.ComponentModel.Container()
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer 
        'Do not modify it using the code editor.
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region
    '****************************************************************************************************************************
    'Description:        This WebService Module is in order to execute all methods related Version KM  in KMVersion 
    '****************************************************************************************************************************
    <WebMethod()> _
    Public Function GetVersionControl(ByVal sAttachmentId As String) As WSDataSet
        ' The wrapper is created before Try so it exists to be returned and to receive errors even
        ' when everything inside Try fails.
        Dim oReturn As New WSDataSet
        ' A parameterless StackFrame describes the current method, and SetSource runs outside Try
        ' so the source is set before any logging or error recording.
        Dim mySF As New StackFrame()
        mWSEx.SetSource(mySF)
        Try
            ' Inputs are logged under their parameter names before validation, so an invalid value
            ' still shows in the logs.
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Entry, sAttachmentId, "sAttachmentId")
            ' A failed check records Missing_Invalid_Parameter in mWSEx; this method does not
            ' branch on it, and the recorded error reaches the caller through the copy in Finally.
            If Not COMUtility.IsValidId(sAttachmentId) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter value")
            End If
            ' apiObj is the class-level field, so it is assigned here rather than declared
            ' locally, and Finally clears it again.
            apiObj = New ApiKMVersion
            CType(apiObj, APIBase).CPConnection = getConnection()
            oReturn.value = apiObj.GetVersionControl(sAttachmentId)
            ' Errors the API recorded without throwing are read from CPException after the call
            ' and merged into mWSEx.
            mWSEx.CopyError(CType(apiObj, APIBase).CPException)
        Catch ex As Exception
            ' Any exception, including one from the cast or the API call, becomes an error entry
            ' in mWSEx rather than leaving the method.
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            ' Finally runs on success and failure alike, so the response carries whatever mWSEx
            ' collected and the logs are written once per call.
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function
    <WebMethod()> _
    Public Function KMDeleteBatchVersionItems(ByVal sAttachmentId As String, ByVal sCategory As String, ByVal bDeleteAllFlag As Boolean) As WSInt32
        Dim oReturn As New WSInt32
        Dim mySF As New StackFrame()
        mWSEx.SetSource(mySF)
        Try
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Entry, sAttachmentId, "sAttachmentId")
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Entry, sCategory, "sCategory")
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Entry, CStr(bDeleteAllFlag), "bDeleteAllFlag")
            If Not COMUtility.IsValidId(sAttachmentId) Then mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter value")
            ' With both ids invalid, SetError is called twice on the same mWSEx.
            If Not COMUtility.IsValidId(sCategory) Then mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter value")

            apiObj = New ApiKMVersion
            CType(apiObj, APIBase).CPConnection = getConnection()
            oReturn.value = apiObj.KMDeleteBatchVersionItems(sAttachmentId, sCategory, bDeleteAllFlag)

            mWSEx.CopyError(CType(apiObj, APIBase).CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function
    <WebMethod()> _
    Public Function KMDeleteVersionItem(ByVal sAttachmentId As String, ByVal sVersionid As String) As WSInt32
        Dim oReturn As New WSInt32
        Dim mySF As New StackFrame()
        mWSEx.SetSource(mySF)
        Try
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Entry, sAttachmentId, "sAttachmentId")
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Entry, sVersionid, "sVersionid")
            If Not COMUtility.IsValidId(sAttachmentId) Then mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter value")
            ' The version id uses the two-argument IsValidId form, while the attachment id uses
            ' the one-argument form.
            If Not COMUtility.IsValidId(sVersionid, True) Then mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter value")

            apiObj = New ApiKMVersion
            CType(apiObj, APIBase).CPConnection = getConnection()
            oReturn.value = apiObj.KMDeleteVersionItem(sAttachmentId, sVersionid)
            mWSEx.CopyError(CType(apiObj, APIBase).CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function
    <WebMethod()> _
    Public Function KMResetCheckedout(ByVal sAttachmentId As String) As WSInt32
        Dim oReturn As New WSInt32
        Dim mySF As New StackFrame()
        mWSEx.SetSource(mySF)
        Try
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Entry, sAttachmentId, "sAttachmentId")
            ' Here the attachment id uses the two-argument IsValidId form, and SetError gets no
            ' message text.
            If Not COMUtility.IsValidId(sAttachmentId, True) Then mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter)

            apiObj = New ApiKMVersion
            CType(apiObj, APIBase).CPConnection = getConnection()
            oReturn.value = apiObj.KMResetCheckedout(sAttachmentId)
            mWSEx.CopyError(CType(apiObj, APIBase).CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function
    <WebMethod()> _
    Public Function KMUpdateVersion(ByVal mKM As ApiKMVersion, ByVal AttachUpdate As Boolean) As WSInt32
        Dim oReturn As New WSInt32
        Dim mySF As New StackFrame()
        mWSEx.SetSource(mySF)
        Try
            ' Convert.ToString returns an empty string for Nothing, so logging a missing mKM does
            ' not throw.
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Entry, Convert.ToString(mKM), "mKM")
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Entry, AttachUpdate.ToString, "AttachUpdate")
            ' If SetError returns here, the mKM.Title access below throws on Nothing, and the
            ' Catch records that exception.
            If mKM Is Nothing Then mWSEx.SetError(-1, , True)
            apiObj = New ApiKMVersion
            CType(apiObj, APIBase).CPConnection = getConnection()

            ' Title, Category and SubCategory are checked in that order with codes -1001, -1002
            ' and -1003, after the connection has already been set.
            If Not COMUtility.IsValidateString(mKM.Title) Then mWSEx.SetError(-1001)
            If Not COMUtility.IsValidId(mKM.Category) Then mWSEx.SetError(-1002)
            If Not COMUtility.IsValidId(mKM.SubCategory) Then mWSEx.SetError(-1003)

            oReturn.value = apiObj.KMUpdateVersion(mKM, AttachUpdate)
            mWSEx.CopyError(CType(apiObj, APIBase).CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function
    <WebMethod()> _
    Public Function LoadKMArticleHist(ByVal sVerId As String) As WSKMVersion
        Dim oReturn As New WSKMVersion
        Dim mySF As New StackFrame()
        mWSEx.SetSource(mySF)
        Try
            mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Entry, sVerId, "sVerId")
            If Not COMUtility.IsValidId(sVerId, True) Then mWSEx.SetError(-10)

            apiObj = New ApiKMVersion
            CType(apiObj, APIBase).CPConnection = getConnection()
            oReturn.value = apiObj.LoadKMArticleHist(sVerId)

            ' ResponseSoapContext.Current is Nothing outside a WSE SOAP response; in that case no
            ' attachment can be added and error -9 is recorded instead.
            If Not IsNothing(ResponseSoapContext.Current) Then
                WriteToDimeAttachment(ResponseSoapContext.Current, oReturn.value)
            Else
                mWSEx.SetError(-9, " This Knowledge Attachment can only run on a soap site", False)
            End If
            ' API errors are copied after the attachment step, so both -9 and the API's own error
            ' can end up in mWSEx.
            mWSEx.CopyError(CType(apiObj, APIBase).CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            oReturn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Returns 0 when the object's attachment is an array and has been attached, or -1 otherwise;
    ''' both parameters are ByRef, but neither is reassigned.
    ''' </summary>
    Private Function WriteToDimeAttachment(ByRef myContext As SoapContext, ByRef oKM As ApiKMVersion) As Integer
        Dim retCode As Integer
        Dim binaryAttachment As DimeAttachment
        Dim myKM As ApiKMVersion = oKM
        With myKM
            ' IsArray guards the CType below, so a Nothing or non-array attachment takes the -1
            ' branch.
            If IsArray(.attachment) Then
                Dim bMemIn As Byte() = CType(.attachment, Byte())
                ' MemoryStream wraps the existing byte array without copying it, so the DIME
                ' attachment reads the same bytes the API object holds.
                Dim mStreamIn As New MemoryStream(bMemIn)
                binaryAttachment = New DimeAttachment("application/octet-stream", TypeFormat.MediaType, mStreamIn)
                ' Clearing first leaves this attachment as the only one in the response context.
                myContext.Attachments.Clear()
                ' Then add this attachment to the SoapContext for this response
                myContext.Attachments.Add(binaryAttachment)

                retCode = 0 ' Return code of 0 means success
            Else
                retCode = -1 ' -1 indicates failure.
            End If
        End With
        Return retCode
    End Function
    Private Function ReplaceDBNullToEmpty(ByVal s As String) As String
        ' Len returns 0 for Nothing, so the first test already covers both cases, and the
        ' non-short-circuit Or is harmless because Is Nothing never throws; for example, Nothing
        ' or "" gives "", while "abc" comes back unchanged.
        If Len(s) = 0 Or s Is Nothing Then
            Return ""
        Else
            Return s
        End If
    End Function
    '********************************************************************************************************
    Public Class WSKMVersion : Inherits WSReturnBase
        '********************************************************************************************************
        Private _myKMVersion As ApiKMVersion

        ''' <summary>
        ''' value holds the payload of the response, while error details travel in the WSException
        ''' that WSKMVersion inherits from WSReturnBase.
        ''' </summary>
        Public Property value() As ApiKMVersion
            Get
                Return _myKMVersion
            End Get
            Set(ByVal Value As ApiKMVersion)
                _myKMVersion = Value
            End Set

        End Property
        '********************************************************************************************************
    End Class
    ''' <summary>
    ''' Shared by all web methods of an instance: each method assigns a new ApiKMVersion before use
    ''' and sets it to Nothing in Finally.
    ''' </summary>
    Dim apiObj As ApiKMVersion

End Class
