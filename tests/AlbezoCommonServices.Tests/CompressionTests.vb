Imports System.IO
Imports System.Xml
Imports Xunit

Public Class CompressionTests

    <Fact>
    Public Sub StringsDocumentsAndFilesRoundTrip()
        Dim oCompression As New Compression
        ' Two hundred repeats of one phrase with accented characters give a long, redundant input
        ' that must shrink and keep its non-ASCII text.
        Dim text As String = String.Concat(Enumerable.Repeat("Résumé of project 7; ", 200))
        Dim packed As String = oCompression.CompressString(text)
        Assert.True(packed.Length < text.Length)
        Assert.Equal(text, oCompression.DecompressString(packed))

        Dim doc As New XmlDocument
        doc.LoadXml("<Features><Feature Code=""B073"" /></Features>")
        ' The check compares OuterXml, so the round trip is judged on the serialized form, not on
        ' node identity.
        Assert.Equal(doc.OuterXml, oCompression.DecompressXmlDocument(oCompression.CompressXmlDocument(doc)).OuterXml)

        ' A fresh GUID-named temp folder keeps runs apart, and the Finally deletes it recursively
        ' even when an assertion fails.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        Try
            File.WriteAllText(Path.Combine(dir, "in.txt"), text)
            oCompression.CompressFile(Path.Combine(dir, "in.txt"), Path.Combine(dir, "in.gz"))
            oCompression.DecompressFile(Path.Combine(dir, "in.gz"), Path.Combine(dir, "out.txt"))
            Assert.Equal(text, File.ReadAllText(Path.Combine(dir, "out.txt")))
        Finally
            Directory.Delete(dir, True)
        End Try

        ' Edge cases: empty input compresses to empty, and text that is not Base64 makes
        ' decompression throw FormatException.
        Assert.Equal(String.Empty, oCompression.CompressString(String.Empty))
        Assert.Throws(Of FormatException)(Sub() oCompression.DecompressString("not base64!"))
    End Sub

    <Fact>
    Public Sub ZipArchiveAndZippedStringRoundTrip()
        Dim bytes() As Byte
        Using oZip As New ZipCompression
            oZip.Comments = "Export of 22 Dec"
            oZip.AddTextFiles("report.csv", "Name;Hours" & vbCrLf & "Smith;7.5")
            ' Four bytes of image data, so the entry's uncompressed size read back must be exactly
            ' 4.
            oZip.AddImageFiles("logo.png", New Byte() {137, 80, 78, 71})
            ' A second entry with a name already in the archive is refused with ArgumentException.
            Assert.Throws(Of ArgumentException)(Sub() oZip.AddTextFiles("report.csv", "again"))
            bytes = oZip.OutputToStream()
        End Using

        ' The archive is read back with Ionic.Zip directly, so the output is checked as an
        ' ordinary zip file.
        Using archive As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(New MemoryStream(bytes))
            Assert.Equal("Export of 22 Dec", archive.Comment)
            Using reader As New StreamReader(archive("report.csv").OpenReader())
                Assert.Equal("Name;Hours" & vbCrLf & "Smith;7.5", reader.ReadToEnd())
            End Using
            Assert.Equal(4L, archive("logo.png").UncompressedSize)
        End Using

        Using oZip As New ZipCompression
            Dim text As String = String.Concat(Enumerable.Repeat("Ünïcode text, ", 500))
            Assert.Equal(text, oZip.UnZipString(oZip.ZipString(text)))
        End Using
    End Sub

End Class
