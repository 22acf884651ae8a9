' Provides two separate compression helpers built on the Ionic libraries. One collects named
' entries, from byte arrays or strings, into a ZIP archive held in memory; OutputToStream saves it
' with the current comment at best compression into a byte array, and Dispose frees it. The other
' turns a string into Base64 text, a 4-byte length prefix followed by raw deflate data, which
' UnZipString reverses.
Imports Ionic.Zip
Imports Ionic.Zlib
Imports System.IO
Imports System.Text

Public Class ZipCompression
    Implements IDisposable
    Private disposedValue As Boolean

    Private _comment As String = String.Empty
    Private _zipFile As ZipFile = New ZipFile()

    Property Comments() As String
        Get
            Return _comment
        End Get
        Set(ByVal value As String)
            _comment = value
        End Set
    End Property
    Public Sub AddImageFiles(ByVal sFileName As String, ByVal oImageBytes() As Byte)
        _zipFile.AddEntry(sFileName, oImageBytes)
    End Sub
    Public Sub AddTextFiles(ByVal sFileName As String, ByVal strContent As String)
        _zipFile.AddEntry(sFileName, strContent)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Function OutputToStream() As Byte()
        _zipFile.Comment = _comment
        _zipFile.CompressionLevel = CompressionLevel.BestCompression
        Dim stream As MemoryStream = New MemoryStream()
        _zipFile.Save(stream)
        Return stream.ToArray()
    End Function

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _zipFile.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' The text is encoded as UTF-16, two bytes per character, so "abc" gives 6 bytes. The result
    ''' is 4 length bytes from BitConverter, in machine byte order, followed by the compressed data.
    ''' </summary>
    Public Function ZipString(ByVal text As String) As String
        Dim textBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(text)

        Using memStream As MemoryStream = New MemoryStream()
            ' leaveOpen is True and this Using ends before memStream is read, because disposing
            ' the deflate stream flushes its last block into memStream.
            Using zStream As DeflateStream = New DeflateStream(memStream, CompressionMode.Compress, True)
                zStream.Write(textBytes, 0, textBytes.Length)
            End Using

            memStream.Position = 0
            Dim compressedData As Byte() = New Byte(CInt(memStream.Length - 1)) {}
            memStream.Read(compressedData, 0, compressedData.Length)
            Dim gzBuffer As Byte() = New Byte(compressedData.Length + 3) {}
            System.Buffer.BlockCopy(compressedData, 0, gzBuffer, 4, compressedData.Length)
            System.Buffer.BlockCopy(BitConverter.GetBytes(textBytes.Length), 0, gzBuffer, 0, 4)
            Return Convert.ToBase64String(gzBuffer)
        End Using
    End Function

    ''' <summary>
    ''' Expects ZipString output. It reads the length prefix, sizes the buffer from it, and reads
    ''' until the buffer is full or the stream ends; a short stream leaves trailing zero bytes.
    ''' </summary>
    Public Function UnZipString(ByVal compressedText As String) As String
        Dim gzBuffer As Byte() = Convert.FromBase64String(compressedText)

        Using memStream As MemoryStream = New MemoryStream()
            Dim dataLength As Integer = BitConverter.ToInt32(gzBuffer, 0)
            memStream.Write(gzBuffer, 4, gzBuffer.Length - 4)
            Dim textBytes As Byte() = New Byte(dataLength - 1) {}
            memStream.Position = 0

            Using zStream As DeflateStream = New DeflateStream(memStream, CompressionMode.Decompress, True)
                Dim offset As Integer = 0
                Do While offset < textBytes.Length
                    Dim bytesRead As Integer = zStream.Read(textBytes, offset, textBytes.Length - offset)
                    If bytesRead = 0 Then Exit Do
                    offset += bytesRead
                Loop
            End Using

            Return System.Text.Encoding.Unicode.GetString(textBytes, 0, textBytes.Length)
        End Using
    End Function
End Class
