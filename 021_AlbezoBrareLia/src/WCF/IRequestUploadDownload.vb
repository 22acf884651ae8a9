' Declares the WCF contract for moving request attachments. Each operation takes one request
' object and returns one response object, so any new field belongs inside those types rather than
' as an extra parameter.
Imports System.ServiceModel

Namespace WCF
    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/RequestUploadDownload")>
    Public Interface IRequestUploadDownload

        <OperationContract()>
        Function GetAttachmentById(ByVal requestMessage As GetAttachmentByIdRequest) As GetAttachmentByIdResponse

        <OperationContract()>
        Function UploadAttachment(ByVal requestMessage As UploadAttachmentRequest) As UploadAttachmentResponse

    End Interface

End Namespace
