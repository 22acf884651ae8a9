' Serves knowledge-article history and version updates through message-contract requests and
' responses. LoadKMArticleHist does its own work: it validates the version id, loads the record
' through ApiKMVersion, and moves the attachment bytes into a stream sent beside the record.
' Errors and logs go into the inherited mWSEx. KMUpdateVersion passes the request fields to a
' KMVersion object and wraps its result.
Imports System.ServiceModel
Imports System.IO
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase

Namespace WCF
Public Class KMVersionUploadDownload
    Inherits WcfBase
    Implements IKMVersionUploadDownload
    Private ReadOnly _kmVersion As New Albezo.BrareLia.KMVersion

    Public Function LoadKMArticleHist(requestMessage As LoadKMArticleHistRequest) As LoadKMArticleHistResponse Implements IKMVersionUploadDownload.LoadKMArticleHist

        Dim ResponseMsg As New Albezo.BrareLia.KMVersion.WSKMVersion
        Dim ApiResV As Albezo.CysaLia.ApiKMVersion
        ' Starts as an empty stream, so the response carries a stream even when there are no bytes
        ' or an error occurred.
        Dim MemStream As New MemoryStream

        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.Info, requestMessage.sVerId.ToString, "sVerId")
            If Not Albezo.CysaLia.COMUtility.IsValidId(requestMessage.sVerId, True) Then mWSEx.SetError(Albezo.CysaLia.ApiError.InvalidVersionId, "", True, "")

            ApiResV = New Albezo.CysaLia.ApiKMVersion()
            ApiResV.CPConnection = getConnection()
            ResponseMsg.value = ApiResV.LoadKMArticleHist(requestMessage.sVerId)
            ' OperationContext.Current is set only while WCF is handling a call, so the attachment
            ' is streamed only in that case; otherwise an error is recorded instead.
            If Not IsNothing(OperationContext.Current) Then
                If IsArray(ResponseMsg.value.attachment) Then
                    MemStream = New MemoryStream(CType(ResponseMsg.value.attachment, Byte()))
                    ' Cleared after copying, so the bytes go out once in the stream and not again
                    ' inside the serialized record.
                    ResponseMsg.value.attachment = Nothing
                End If
            Else
                mWSEx.SetError(ApiError.KMSoapOnly, " This Knowledge Attachment can only run on a soap site", False, "")
            End If

            mWSEx.CopyError(ApiResV.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            ApiResV = Nothing
            ' Runs in Finally, so the response carries whatever mWSEx gathered from validation,
            ' ApiResV.CPException or a caught exception.
            ResponseMsg.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return New LoadKMArticleHistResponse(ResponseMsg, CType(MemStream, Stream))
    End Function

    Public Function KMUpdateVersion(requestMessage As KMUpdateVersionRequest) As KMUpdateVersionResponse Implements IKMVersionUploadDownload.KMUpdateVersion
        Return New KMUpdateVersionResponse(_kmVersion.KMUpdateVersion(requestMessage.mKM, requestMessage.AttachUpdate))
    End Function

End Class
End Namespace
