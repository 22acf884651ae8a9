Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>Request attachments, sent as WSE clients send them: a DIME message, the SOAP envelope first.</summary>
Public Class AttachmentTests

    ''' <summary>
    ''' Namespace of the Request service: it names the envelope's method element and starts the
    ''' SOAPAction.
    ''' </summary>
    Private Const RequestNs As String = "http://albezo.com/albezo/BrareLia/Request"
    Private Const User As String = "A1B2C3D4-E5F6-4A7B-8C9D-0E1F2A3B4C5E"

    ''' <summary>A DIME message (version 1): each record's header, id, type and data padded to 4 bytes.</summary>
    Private Shared Function Dime(ByVal records As Tuple(Of Integer, String, Byte())()) As Byte()
        Using message As New MemoryStream()
            For i As Integer = 0 To records.Length - 1
                Dim id As Byte() = Encoding.ASCII.GetBytes("uuid:" & Guid.NewGuid().ToString())
                Dim type As Byte() = Encoding.ASCII.GetBytes(records(i).Item2)
                Dim data As Byte() = records(i).Item3
                ' First header byte: DIME version 1 in the top five bits (8), then message-begin
                ' (4) on the first record and message-end (2) on the last, so a lone record gets
                ' 14.
                Dim flags As Integer = 8 Or If(i = 0, 4, 0) Or If(i = records.Length - 1, 2, 0)
                ' Type format goes in the high nibble (1 media type, 2 absolute URI); options
                ' length is zero; id and type lengths fill only the low byte, so each must stay
                ' under 256; data length is big-endian, e.g. 300 gives 0, 0, 1, 44.
                Dim header As Byte() = {CByte(flags), CByte(records(i).Item1 << 4), 0, 0, 0, CByte(id.Length), 0, CByte(type.Length),
                                        CByte(data.Length >> 24), CByte((data.Length >> 16) And 255), CByte((data.Length >> 8) And 255), CByte(data.Length And 255)}
                message.Write(header, 0, header.Length)
                For Each part As Byte() In {id, type, data}
                    message.Write(part, 0, part.Length)
                    ' Pads each part to a 4-byte boundary: 41 bytes gets 3 zeros, 40 gets none;
                    ' three zero bytes cover the largest gap.
                    message.Write(New Byte(2) {}, 0, (4 - part.Length Mod 4) Mod 4)
                Next
            Next
            Return message.ToArray()
        End Using
    End Function

    Private Shared Function Upload(ByVal token As String, ByVal attachment As Byte()) As Xml.XmlDocument
        ' Signed with a username token for the user, against a fresh request id.
        Dim envelope As String = Soap.Envelope(RequestNs, "UploadAttachment", UsernameToken(User, token),
            {"sRequestId", Guid.NewGuid().ToString(), "sName", "notes", "sDesc", "meeting notes", "sFileName", "notes.txt", "iShared", "1"})
        Dim records As New List(Of Tuple(Of Integer, String, Byte()))
        ' The SOAP envelope is always the first record, typed by the envelope's URI.
        records.Add(Tuple.Create(2, "http://schemas.xmlsoap.org/soap/envelope/", Encoding.UTF8.GetBytes(envelope)))
        ' The attachment, when given, follows as a media-typed record.
        If attachment IsNot Nothing Then records.Add(Tuple.Create(1, "application/octet-stream", attachment))
        Dim response = Send("POST", "/Request.asmx", "", Dime(records.ToArray()),
                            New String() {"Content-Type", "application/dime"}, New String() {"SOAPAction", """" & RequestNs & "/UploadAttachment"""})
        Return Load(response.Item3)
    End Function

    <Fact>
    Public Sub UploadTakesTheAttachmentOfTheDimeMessageToTheRequest()
        ' Signs in with the braced user id; the returned token goes into each upload's security
        ' header.
        Dim token As String = SiteHost.Site.LogIn("{" & User & "}", "web password", Date.Now)

        ' Without an attachment there is nothing to hand on: nothing uploaded, and the reply says so (-7).
        Dim nothing_ = Upload(token, Nothing)
        Assert.Equal("true", Value(nothing_, "HaveErrors"))
        Assert.Equal("-7", Value(nothing_, "Number"))

        ' With one, ApiRequest.UploadAttachment stores it, in the database that does not answer here.
        Dim stored = Upload(token, Encoding.UTF8.GetBytes("minutes of the kick-off meeting"))
        Assert.Equal("true", Value(stored, "HaveErrors"))
        Assert.NotEqual("-25", Value(stored, "Number"))
    End Sub

End Class
