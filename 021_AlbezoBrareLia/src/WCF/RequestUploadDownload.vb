' Moves attachment file content for requests. Download reads the attachment bytes and returns them
' as a stream; upload copies the incoming stream into a byte array and stores it. Both open a
' CysaLia.ApiRequest on getConnection() and log through the inherited mWSEx. In Finally they copy
' mWSEx's errors into the returned WS value before writing logs, so a caught exception still
' produces a normal response.
Imports System.IO

Namespace WCF
Public Class RequestUploadDownload
  Inherits WcfBase
  Implements IRequestUploadDownload

  Public Function GetAttachmentById(messageRequest As GetAttachmentByIdRequest) As GetAttachmentByIdResponse Implements IRequestUploadDownload.GetAttachmentById

    Dim tempBytes As Byte()
    Dim wsBool As New WSInt32
    ' -1 stays if an exception is caught before a branch below sets 0 or -10.
    wsBool.value = -1
    Dim data = New MemoryStream()

    mWSEx.SetSource(New System.Diagnostics.StackFrame)

    Try
      mWSEx.SetLogs(Base.UIBase.CPLogLevelType.INFO_, messageRequest.sAttachmentId, "sAttachmentId:")
      ' An empty id skips validation and goes on to the lookup. A null id throws here and is
      ' recorded by the Catch.
      If messageRequest.sAttachmentId.Length > 0 AndAlso Not CysaLia.COMUtility.IsValidId(messageRequest.sAttachmentId, False) Then
        wsBool.value = -7
        mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
      End If
      Dim myRequest As New CysaLia.ApiRequest
      myRequest.CPConnection = getConnection()

      tempBytes = myRequest.GetAttachmentById(messageRequest.sAttachmentId)
      ' Nothing gives -10 with the empty stream. A 4-byte array gives 0 with a 4-byte stream.
      If tempBytes IsNot Nothing Then
        data = New MemoryStream(tempBytes)
        wsBool.value = 0
      Else
        wsBool.value = -10
        mWSEx.SetError(-10, "", True, "")
      End If

    Catch ex As Exception
      mWSEx.CopyError(ex, False)
    Finally
      wsBool.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try

    ' Send the file stream back
    Return New GetAttachmentByIdResponse(wsBool, data)

  End Function

  Public Function UploadAttachment(requestMessage As UploadAttachmentRequest) As UploadAttachmentResponse Implements IRequestUploadDownload.UploadAttachment

    Dim wsBool As New WSString
    Dim tempBytes As Byte() = Nothing

    mWSEx.SetSource(New System.Diagnostics.StackFrame)
    Dim oAppRequest As CysaLia.ApiRequest

    Try
      ' Or evaluates all three tests. A null sName or sFileName therefore throws even when the id
      ' is invalid, and the Catch records it.
      If Not CysaLia.COMUtility.IsValidId(requestMessage.sRequestId, False) Or requestMessage.sName.Length = 0 Or requestMessage.sFileName.Length = 0 Then
        mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameters", True, "")
      End If
      oAppRequest = New CysaLia.ApiRequest
      oAppRequest.CPConnection = getConnection()

      ' tempBytes starts as Nothing, so the Length test below depends on CopyStream filling it.
      Utility.CopyStream(requestMessage.Data, tempBytes)
      If tempBytes.Length > 0 Then
        wsBool.value = oAppRequest.UploadAttachment(requestMessage.sRequestId, requestMessage.sName, requestMessage.sDesc, requestMessage.sFileName,
                                                    requestMessage.iShared, tempBytes)
      Else
        wsBool.WSException.SetLogs(Base.UIBase.CPLogLevelType.ERROR_, "No Attachments found to upload.", "Upload Failed")
      End If
    Catch ex As Exception
      mWSEx.CopyError(ex, False)
    Finally
      oAppRequest = Nothing
      wsBool.WSException.CopyError(mWSEx, False)
      mWSEx.WriteLogs(False)
    End Try

    Return New UploadAttachmentResponse(wsBool)

  End Function

End Class
End Namespace
