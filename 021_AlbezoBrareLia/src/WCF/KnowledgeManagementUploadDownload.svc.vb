' Exposes a WCF service that reads and writes knowledge management records, with the file
' attachment carried as a stream instead of inside the record. Reads look the record up by name or
' id through ApiKnowledgeManagement on the caller's connection, move a byte array attachment into
' a MemoryStream body and clear it from the record. Writes copy the request stream into a byte
' array, put it on the record sent in the header and return an integer result. Each operation sets
' its source, logs its inputs, gathers errors in the inherited mWSEx, copies them into the
' response wrapper's WSException in Finally, then writes the logs. The message contracts put
' metadata in SOAP headers and the binary payload in a single body member.
Imports Albezo.CommonServices.MemCache
Imports System.ServiceModel
Imports Albezo.CysaLia

Namespace WCF

    ''' <summary>
    ''' getConnection and mWSEx come from WcfBase; every operation here uses mWSEx as its one error
    ''' and log collector, and those errors reach the caller only through the copy into the response
    ''' wrapper in each Finally block.
    ''' </summary>
    Public Class KnowledgeManagementUploadDownload
        Inherits WcfBase
        Implements IKnowledgeManagementUploadDownload


        ''' <summary>
        ''' A whitespace-only or Nothing name counts as blank, since VB Trim returns an empty string
        ''' for Nothing, and gets Missing_Invalid_Parameter.
        ''' </summary>
        Public Function GetKMByName(requestMessage As GetKMByNameRequest) As GetKMByNameResponse Implements IKnowledgeManagementUploadDownload.GetKMByName
            Dim oKM As New Albezo.CysaLia.ApiKnowledgeManagement
            Dim oWSKM As New BrareLia.KnowledgeManagement.WSKnowledgeManagement
            Dim tmpKM As Albezo.CysaLia.ApiKnowledgeManagement
            ' Starts as an empty stream, so the response has a body even when no record or no byte
            ' array attachment is found, or an exception is caught.
            Dim oMemoryStream As New System.IO.MemoryStream

            ' The new StackFrame captures the current method as the source for the error and log
            ' entries recorded later in this call.
            mWSEx.SetSource(New System.Diagnostics.StackFrame)
            Try
                mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Medium, requestMessage.KMName, "KMName")
                If Trim(requestMessage.KMName).Length = 0 Then
                    mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "", True, "")
                End If

                tmpKM = New Albezo.CysaLia.ApiKnowledgeManagement()

                ' Set SSO information
                tmpKM.CPConnection = Me.getConnection

                ' When the lookup returns Nothing, oWSKM.value stays unset and only errors from
                ' tmpKM.CPException and mWSEx reach the response.
                oKM = tmpKM.GetKMByName(requestMessage.KMName)
                If Not IsNothing(oKM) Then
                    ' OperationContext.Current is set only while running inside a WCF operation;
                    ' otherwise error -9 is recorded and no record is returned.
                    If Not IsNothing(System.ServiceModel.OperationContext.Current) Then
                        ' IsArray only proves an array; the DirectCast then needs a Byte() or
                        ' throws InvalidCastException, which the Catch turns into an error. For
                        ' example, a 2,048-byte attachment becomes a 2,048-byte stream at position
                        ' 0 wrapping that array.
                        If IsArray(oKM.attachment) Then
                            oMemoryStream = New System.IO.MemoryStream(DirectCast(oKM.attachment, Byte()))
                            'Set KM.Attachment to nothing otherwise passing the attachment through the wcf call will fail
                            oKM.attachment = Nothing
                        End If

                        oWSKM.value = oKM
                    Else
                        mWSEx.SetError(-9, " This Knowledge Attachment could only run on a soap site", False, "")
                    End If
                End If
                ' The API object's own errors are merged after the lookup, so a failed lookup
                ' shows up in the response even though it threw nothing.
                mWSEx.CopyError(tmpKM.CPException, False)
            Catch oEx As Exception
                mWSEx.CopyError(oEx, False)
            Finally
                ' Finally runs on both the normal and the exception path, so the wrapper always
                ' gets the gathered errors before the response is built below.
                tmpKM = Nothing
                'copy the error from the wrapper class to ensure the error message is passed to the user
                oWSKM.WSException.CopyError(mWSEx, False)
                mWSEx.WriteLogs(False)
            End Try

            'populate our response from our wcf service and attachment
            Return New GetKMByNameResponse(oWSKM, oMemoryStream)

        End Function

        ''' <summary>
        ''' Same flow as GetKMByName, but the id is first replaced by its validated form, and the
        ''' parameter and -9 errors are set on the response wrapper directly.
        ''' </summary>
        Public Function GetKMById(requestMessage As GetKMByIdRequest) As GetKMByIdResponse Implements IKnowledgeManagementUploadDownload.GetKMById
            Dim oKM As New Albezo.CysaLia.ApiKnowledgeManagement
            Dim oWSKM As New BrareLia.KnowledgeManagement.WSKnowledgeManagement
            Dim tmpKM As Albezo.CysaLia.ApiKnowledgeManagement
            Dim oMemoryStream As New System.IO.MemoryStream
            mWSEx.SetSource(New System.Diagnostics.StackFrame)
            Try
                mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Medium, requestMessage.KMId, "KMId")
                ' ValidatedId overwrites the request's id; an empty result, or Nothing since Len
                ' of Nothing is 0, is treated as a missing parameter.
                requestMessage.KMId = CysaLia.COMUtility.ValidatedId(requestMessage.KMId, False, False)
                If Len(requestMessage.KMId) = 0 Then
                    ' Set on oWSKM.WSException rather than mWSEx; the copy from mWSEx in Finally
                    ' adds to this same wrapper.
                    oWSKM.WSException.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "", False)
                End If

                ' Load KM Object
                tmpKM = New Albezo.CysaLia.ApiKnowledgeManagement()

                ' Set SSO information
                tmpKM.CPConnection = Me.getConnection

                oKM = tmpKM.GetKMById(requestMessage.KMId)
                If Not IsNothing(System.ServiceModel.OperationContext.Current) Then
                    If IsArray(oKM.attachment) Then
                        oMemoryStream = New System.IO.MemoryStream(DirectCast(oKM.attachment, Byte()))
                        'Set KM.Attachment to nothing otherwise passing the attachment through the wcf call will fail
                        oKM.attachment = Nothing
                    End If
                    oWSKM.value = oKM
                Else
                    oWSKM.WSException.SetError(-9, " This Knowledge Attachment could only run on a soap site", False)
                End If
                mWSEx.CopyError(tmpKM.CPException, False)
            Catch oEx As Exception
                mWSEx.CopyError(oEx, False)
            Finally
                tmpKM = Nothing
                'copy the error from the wrapper class to ensure the error message is passed to the user
                oWSKM.WSException.CopyError(mWSEx, False)
                mWSEx.WriteLogs(False)
            End Try

            'populate our response from our wcf service and attachment
            Return New GetKMByIdResponse(oWSKM, oMemoryStream)

        End Function


        ''' <summary>
        ''' The record arrives as a header and the file as the streamed body; the response holds the
        ''' integer from ApiKnowledgeManagement.CreateKM, or -1 when no record was sent.
        ''' </summary>
        Public Function CreateKM(requestMessage As CreateKMRequest) As CreateKMResponse Implements IKnowledgeManagementUploadDownload.CreateKM
            Dim wsInt32 As New WSInt32
            Dim tObject As ApiKnowledgeManagement
            Dim thebytearray As Byte() = Nothing

            mWSEx.SetSource(New System.Diagnostics.StackFrame)
            Try
                ' The response wrapper takes the service's log level only when logging is on.
                If mWSEx.LogLevel > Base.UIBase.CPLogLevelType.None Then
                    wsInt32.WSException.LogLevel = mWSEx.LogLevel
                End If
                ' The full XML form of the record is logged only above Low.
                If mWSEx.LogLevel > Base.UIBase.CPLogLevelType.Low Then
                    mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Medium, "KM = " & vbCrLf & CysaLia.ApiException.SerializeToXML(requestMessage.km), "KM")
                End If

                ' Sets -1 as the response value before the error, so a missing record leaves -1
                ' when no later assignment replaces it.
                If IsNothing(requestMessage.km) Then
                    wsInt32.value = -1
                    mWSEx.SetError(-1, "", True, "")
                End If

                tObject = New ApiKnowledgeManagement

                ' tObject now refers to the record deserialized from the request header, so the
                ' connection and attachment below are set on the caller's own object.
                tObject = requestMessage.km

                ' Set SSO information
                tObject.CPConnection = Me.getConnection

                'Get the stream for the request message(requestMessage.Attachment, which contain the file/attachment to be uploaded
                Utility.CopyStream(requestMessage.Attachment, thebytearray)

                'once we have the array, we can convert it to bytes and copy to the api object attachment property
                If thebytearray.Length > 0 Then
                    ' An empty stream leaves the record's attachment as sent in the header, and
                    ' the upload goes on with only a Low-level log entry.
                    tObject.attachment = thebytearray
                Else
                    mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Low, "Error reading attachment", "Attachment Error")
                End If

                ' CreateKM is called on the record with itself as the argument; its return value
                ' replaces the earlier -1.
                wsInt32.value = tObject.CreateKM(tObject)

                ' Errors the API object recorded without throwing are merged here, before the
                ' Finally copy into wsInt32.
                mWSEx.CopyError(tObject.CPException, False)
            Catch oEx As Exception
                mWSEx.CopyError(oEx, False)
            Finally
                tObject = Nothing
                wsInt32.WSException.CopyError(mWSEx, False)
                mWSEx.WriteLogs(False)
            End Try

            Return New CreateKMResponse(wsInt32)

        End Function

        ''' <summary>
        ''' Follows CreateKM's steps, but the header name selects which record is updated, and a
        ''' blank name gets error -10 instead of Missing_Invalid_Parameter.
        ''' </summary>
        Public Function UpdateKMByName(requestMessage As UpdateKMByNameRequest) As UpdateKMByNameResponse Implements IKnowledgeManagementUploadDownload.UpdateKMByName

            Dim wsInt32 As New WSInt32
            Dim tObject As ApiKnowledgeManagement
            Dim thebytearray As Byte() = Nothing

            mWSEx.SetSource(New System.Diagnostics.StackFrame)
            Try
                ' The name is logged before it is checked, so a blank name still appears in the
                ' logs.
                mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Medium, requestMessage.kmName, "KMName")
                If mWSEx.LogLevel > Base.UIBase.CPLogLevelType.Low Then
                    mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Medium, CysaLia.ApiException.SerializeToXML(requestMessage.km), "KM")
                Else
                    ' At Low level or below only the record's ToString text is logged instead of
                    ' the serialized XML.
                    mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Medium, "CPKnowledgeManagement object: " & requestMessage.km.ToString(), "KM")
                End If
                If Trim(requestMessage.kmName).Length = 0 Then
                    mWSEx.SetError(-10, "Invalid or missing parameter", True, "")
                End If

                tObject = New ApiKnowledgeManagement
                tObject = requestMessage.km

                ' Set SSO information
                tObject.CPConnection = Me.getConnection

                'Get the stream for the request message(requestMessage.Attachment, which contain the file/attachment to be uploaded
                Utility.CopyStream(requestMessage.Attachment, thebytearray)

                'once we have the array, we can convert it to bytes and copy to the api object attachment property
                If thebytearray.Length > 0 Then
                    tObject.attachment = thebytearray
                Else
                    mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Low, "Error reading attachment", "Attachment Error")
                End If

                ' The header name picks the stored record to change, and tObject carries the new
                ' values and attachment.
                wsInt32.value = tObject.UpdateKMByName(requestMessage.kmName, tObject)
                mWSEx.CopyError(tObject.CPException, False)
            Catch oEx As Exception
                mWSEx.CopyError(oEx, False)
            Finally
                tObject = Nothing
                wsInt32.WSException.CopyError(mWSEx, False)
                mWSEx.WriteLogs(False)
            End Try

            Return New UpdateKMByNameResponse(wsInt32)

        End Function

        ''' <summary>
        ''' Unlike GetKMById, the id is only tested with IsValidId and not replaced, so the value
        ''' passed to UpdateKMById is the caller's original string.
        ''' </summary>
        Public Function UpdateKMById(requestMessage As UpdateKMByIdRequest) As UpdateKMByIdResponse Implements IKnowledgeManagementUploadDownload.UpdateKMById

            Dim wsInt32 As New WSInt32
            Dim tObject As ApiKnowledgeManagement
            Dim thebytearray As Byte() = Nothing

            mWSEx.SetSource(New System.Diagnostics.StackFrame)
            Try
                mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Medium, requestMessage.kmId, "KMId")
                If mWSEx.LogLevel > Base.UIBase.CPLogLevelType.Low Then
                    mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Medium, CysaLia.ApiException.SerializeToXML(requestMessage.km), "KM")
                Else
                    mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Medium, "CPKnowledgeManagement object: " & requestMessage.km.ToString(), "KM")
                End If
                ' A failed IsValidId check gets error -10 with the same text as the blank-name
                ' case in UpdateKMByName.
                If Not CysaLia.COMUtility.IsValidId(requestMessage.kmId, True) Then
                    mWSEx.SetError(-10, "Invalid or missing parameter", True, "")
                End If

                tObject = New ApiKnowledgeManagement
                tObject = requestMessage.km

                ' Set SSO information
                tObject.CPConnection = Me.getConnection

                'Get the stream for the request message(requestMessage.Attachment, which contain the file/attachment to be uploaded
                Utility.CopyStream(requestMessage.Attachment, thebytearray)

                'once we have the array, we can convert it to bytes and copy to the api object attachment property
                If thebytearray.Length > 0 Then
                    tObject.attachment = thebytearray
                Else
                    mWSEx.SetLogs(Base.UIBase.CPLogLevelType.Low, "Error reading attachment", "Attachment Error")
                End If

                ' The header id picks the stored record and tObject supplies the new field values.
                wsInt32.value = tObject.UpdateKMById(requestMessage.kmId, tObject)
                mWSEx.CopyError(tObject.CPException, False)
            Catch oEx As Exception
                mWSEx.CopyError(oEx, False)
            Finally
                tObject = Nothing
                wsInt32.WSException.CopyError(mWSEx, False)
                mWSEx.WriteLogs(False)
            End Try

            Return New UpdateKMByIdResponse(wsInt32)

        End Function

    End Class

    ''' <summary>
    ''' Both fields are SOAP headers, so the request has no body.
    ''' </summary>
    <MessageContract()>
    Public Class GetKMByNameRequest

        <MessageHeader()>
        Public UserName As String

        <MessageHeader()>
        Public KMName As String

    End Class

    ''' <summary>
    ''' The stream is the only body member, as WCF streamed messages need, and the record wrapper
    ''' travels as a header.
    ''' </summary>
    <MessageContract()>
    Public Class GetKMByNameResponse

        ''' <summary>
        ''' The explicit header name makes the wire name differ from the field name ReturnMessage.
        ''' </summary>
        <MessageHeader(Name:="GetKMByNameResponse_ReturnMessage")>
        Public ReturnMessage As BrareLia.KnowledgeManagement.WSKnowledgeManagement

        <MessageBodyMember()>
        Public Data As System.IO.Stream

        ''' <summary>
        ''' Being private, this constructor leaves the two-argument one as the only public way to
        ''' build the response.
        ''' </summary>
        Private Sub New()

        End Sub

        Sub New(wsKnowledgeManagement As BrareLia.KnowledgeManagement.WSKnowledgeManagement, data As System.IO.Stream)
            Me.ReturnMessage = wsKnowledgeManagement
            Me.Data = data
        End Sub
    End Class

    ''' <summary>
    ''' The record id is sent as a header, like the name in GetKMByNameRequest.
    ''' </summary>
    <MessageContract()>
    Public Class GetKMByIdRequest

        <MessageHeader()>
        Public UserName As String

        <MessageHeader()>
        Public KMId As String

    End Class

    ''' <summary>
    ''' Same layout as GetKMByNameResponse, with its own header name for the record wrapper.
    ''' </summary>
    <MessageContract()>
    Public Class GetKMByIdResponse

        <MessageHeader(Name:="GetKMByIdResponse_ReturnMessage")>
        Public ReturnMessage As BrareLia.KnowledgeManagement.WSKnowledgeManagement

        <MessageBodyMember()>
        Public Data As System.IO.Stream

        Private Sub New()

        End Sub

        Sub New(wsKnowledgeManagement As BrareLia.KnowledgeManagement.WSKnowledgeManagement, data As System.IO.Stream)
            Me.ReturnMessage = wsKnowledgeManagement
            Me.Data = data
        End Sub

    End Class

    ''' <summary>
    ''' Identifies a version by sVerId in a header; the request has no body.
    ''' </summary>
    <MessageContract()>
    Public Class LoadKMArticleHistRequest

        <MessageHeader()>
        Public UserName As String

        <MessageHeader()>
        Public sVerId As String

    End Class

    ''' <summary>
    ''' This header has no explicit Name, so its wire name is the field name ReturnMessage, unlike
    ''' the other responses here.
    ''' </summary>
    <MessageContract()>
    Public Class LoadKMArticleHistResponse

        <MessageHeader()>
        Public ReturnMessage As BrareLia.KMVersion.WSKMVersion


        <MessageBodyMember()>
        Public Data As System.IO.Stream

        Private Sub New()

        End Sub

        Sub New(wsKMVersion As BrareLia.KMVersion.WSKMVersion, data As System.IO.Stream)
            Me.ReturnMessage = wsKMVersion
            Me.Data = data
        End Sub

    End Class

    ''' <summary>
    ''' The record is a header and the file is the only body member, so CreateKM reads the upload as
    ''' a stream.
    ''' </summary>
    <MessageContract()>
    Public Class CreateKMRequest

        <MessageHeader()>
        Public UserName As String

        <MessageHeader()>
        Public km As ApiKnowledgeManagement

        <MessageBodyMember()>
        Public Attachment As System.IO.Stream

    End Class

    ''' <summary>
    ''' Only a header is declared, so the response body is empty and the integer result travels in
    ''' the wrapper header.
    ''' </summary>
    <MessageContract()>
    Public Class CreateKMResponse

        <MessageHeader(Name:="CreateKMResponse_ReturnMessage")>
        Public ReturnMessage As WSInt32

        Private Sub New()

        End Sub

        Sub New(wsInt32 As WSInt32)
            Me.ReturnMessage = wsInt32
        End Sub

    End Class

    ''' <summary>
    ''' The name that selects the record is a separate header from the record holding the new
    ''' values.
    ''' </summary>
    <MessageContract()>
    Public Class UpdateKMByNameRequest

        <MessageHeader()>
        Public UserName As String

        <MessageHeader()>
        Public kmName As String

        <MessageHeader()>
        Public km As ApiKnowledgeManagement

        <MessageBodyMember()>
        Public Attachment As System.IO.Stream

    End Class

    <MessageContract()>
    Public Class UpdateKMByNameResponse

        <MessageHeader(Name:="UpdateKMByNameResponse_ReturnMessage")>
        Public ReturnMessage As WSInt32

        Private Sub New()

        End Sub

        Sub New(wsInt32 As WSInt32)
            Me.ReturnMessage = wsInt32
        End Sub

    End Class

    ''' <summary>
    ''' The id that selects the record is a separate header from the record holding the new values.
    ''' </summary>
    <MessageContract()>
    Public Class UpdateKMByIdRequest

        <MessageHeader()>
        Public UserName As String

        <MessageHeader()>
        Public kmId As String

        <MessageHeader()>
        Public km As ApiKnowledgeManagement

        <MessageBodyMember()>
        Public Attachment As System.IO.Stream

    End Class

    <MessageContract()>
    Public Class UpdateKMByIdResponse
        <MessageHeader(Name:="UpdateKMByIdResponse_ReturnMessage")>
        Public ReturnMessage As WSInt32

        Private Sub New()

        End Sub

        Sub New(wsInt32 As WSInt32)
            Me.ReturnMessage = wsInt32
        End Sub

    End Class


    ''' <summary>
    ''' With no body member, any attachment change can only travel inside the ApiKMVersion header;
    ''' AttachUpdate is a plain boolean header.
    ''' </summary>
    <MessageContract()>
    Public Class KMUpdateVersionRequest

        <MessageHeader()>
        Public UserName As String

        <MessageHeader()>
        Public mKM As ApiKMVersion

        <MessageHeader()>
        Public AttachUpdate As Boolean

    End Class

    ''' <summary>
    ''' Carries only a WSInt32 result in an explicitly named header, like the create and update
    ''' responses.
    ''' </summary>
    <MessageContract()>
    Public Class KMUpdateVersionResponse

        <MessageHeader(Name:="KMUpdateVersionResponse_ReturnMessage")>
        Public ReturnMessage As WSInt32


        Private Sub New()

        End Sub

        Sub New(wsKnowledgeManagement As WSInt32)
            Me.ReturnMessage = wsKnowledgeManagement
        End Sub
    End Class

End Namespace
