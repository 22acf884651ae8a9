' Defines the WCF message contracts for attachment download and upload. Scalar values travel as
' SOAP headers and the file content is the single Stream body member, which is the layout WCF
' streamed transfer requires. RequestUploadDownload takes these requests and builds the responses.
Imports System.ServiceModel
Imports System.IO

Namespace WCF
<MessageContract()> _
Public Class GetAttachmentByIdRequest
  <MessageHeader()> _
  Public UserName As String

  <MessageHeader()> _
  Public sAttachmentId As String

End Class

<MessageContract()> _
Public Class GetAttachmentByIdResponse

  ''' <summary>
  ''' The header name is set explicitly, so on the wire it differs from UploadAttachmentResponse's
  ''' ReturnMessage header. Clients match on these names.
  ''' </summary>
  <MessageHeader(Name:="GetAttachmentByIdResponse_ReturnMessage")> _
  Public ReturnMessage As WSInt32
  <MessageBodyMember()> _
  Public Data As Stream

  ''' <summary>
  ''' Private, so code can build a response only through the constructor that sets both members.
  ''' </summary>
  Private Sub New()
  End Sub

  Public Sub New(wsInt32 As WSInt32, data As Stream)
    Me.ReturnMessage = wsInt32
    Me.Data = data
  End Sub
End Class

<MessageContract()> _
Public Class UploadAttachmentRequest
  <MessageHeader()> _
  Public UserName As String

  <MessageHeader()> _
  Public sRequestId As String

  <MessageHeader()> _
  Public sName As String

  <MessageHeader()> _
  Public sDesc As String

  <MessageHeader()> _
  Public sFileName As String

  <MessageHeader()> _
  Public iShared As Integer

  <MessageBodyMember()> _
  Public Data As Stream
End Class

<MessageContract()> _
Public Class UploadAttachmentResponse
  <MessageHeader(Name:="UploadAttachmentResponse_ReturnMessage")> _
  Public ReturnMessage As WSString

  Private Sub New()
  End Sub

  Public Sub New(wsString As WSString)
    Me.ReturnMessage = wsString
  End Sub
End Class
End Namespace
