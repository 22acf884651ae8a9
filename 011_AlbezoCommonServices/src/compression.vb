' Compresses bytes, strings, XML documents and files with the framework's deflate and GZip
' streams. Strings are UTF-8 encoded, deflated and Base64 encoded with no length header, so this
' format differs from ZipCompression.ZipString. XML takes the same string path through InnerXml.
' The public file methods trim the paths, skip a missing input and delete an existing output
' before the private GZip helpers run.
Imports System
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml

#Region "Zip Compression Methods"
Public Class Compression
    Private Const BUFFER_SIZE As Integer = 4096

#Region "Stream Methods"
    ''' <summary>
    ''' Closing the deflate stream before ToArray flushes its final block. It also closes
    ''' destStream, and ToArray still works on a closed MemoryStream.
    ''' </summary>
    Private Function CompressBytes(ByVal bytes() As Byte) As Byte()
        Dim destStream As MemoryStream = New MemoryStream()
        Dim sourceStream As DeflateStream = Nothing

        Try
            sourceStream = New DeflateStream(destStream, System.IO.Compression.CompressionMode.Compress)
            sourceStream.Write(bytes, 0, bytes.Length)
            sourceStream.Close()
        Catch ex As Exception
            Throw ex
        Finally
            If (Not sourceStream Is Nothing) Then
                sourceStream.Dispose()
                sourceStream = Nothing
            End If
        End Try
        Return destStream.ToArray()
    End Function

    ''' <summary>
    ''' readLen is both the request size and the count returned, so after a short read the later
    ''' reads ask for no more than that many bytes. The loop stops only when a read returns 0. ReDim
    ''' creates 4097 elements because it takes an upper bound.
    ''' </summary>
    Private Function DecompressBytes(ByVal bytes() As Byte) As Byte()
        Dim sourceStream As DeflateStream = Nothing
        Dim destStream As MemoryStream = New MemoryStream()
        Dim readBytes() As Byte
        Dim readLen As Integer = BUFFER_SIZE

        Try
            ReDim readBytes(readLen)
            sourceStream = New DeflateStream(New MemoryStream(bytes), System.IO.Compression.CompressionMode.Decompress)

            Do
                readLen = sourceStream.Read(readBytes, 0, readLen)
                If readLen <= 0 Then
                    Exit Do
                End If
                destStream.Write(readBytes, 0, readLen)
            Loop

            sourceStream.Close()
        Catch ex As Exception
            Throw ex
        Finally
            If (Not sourceStream Is Nothing) Then
                sourceStream.Dispose()
                sourceStream = Nothing
            End If
        End Try
        Return destStream.ToArray()
    End Function
#End Region

#Region "File Methods"
    ''' <summary>
    ''' Here sourceStream is the GZip writer over the output file and destStream reads the input.
    ''' The whole input is read into one array, so CInt throws OverflowException for files longer
    ''' than Integer.MaxValue bytes.
    ''' </summary>
    Private Sub CompressGZipFile(ByVal sInputFile As String, ByVal sOutputFile As String)
        Dim sourceStream As Stream = Nothing
        Dim destStream As FileStream = Nothing
        Dim bytes() As Byte

        Try
            sourceStream = New GZipStream(File.Create(sOutputFile), System.IO.Compression.CompressionMode.Compress)
            destStream = File.OpenRead(sInputFile)
            ReDim bytes(CInt(destStream.Length()) - 1)
            destStream.Read(bytes, 0, CInt(destStream.Length()))
            sourceStream.Write(bytes, 0, bytes.Length())
            sourceStream.Close()
            destStream.Close()
        Catch ex As Exception
            Throw ex
        Finally
            If (Not sourceStream Is Nothing) Then
                sourceStream.Dispose()
                sourceStream = Nothing
            End If
            If (Not destStream Is Nothing) Then
                destStream.Dispose()
                destStream = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Streams the GZip input to the output file in chunks, with the same shrinking request size as
    ''' DecompressBytes.
    ''' </summary>
    Private Sub DecompressGZipFile(ByVal sInputFile As String, ByVal sOutputFile As String)
        Dim sourceStream As Stream = Nothing
        Dim destStream As FileStream = Nothing
        Dim readBytes() As Byte
        Dim readLen As Integer = BUFFER_SIZE

        Try
            sourceStream = New GZipStream(File.OpenRead(sInputFile), System.IO.Compression.CompressionMode.Decompress)
            destStream = File.Create(sOutputFile)

            ReDim readBytes(readLen)

            Do
                readLen = sourceStream.Read(readBytes, 0, readLen)
                If readLen <= 0 Then
                    Exit Do
                End If
                destStream.Write(readBytes, 0, readLen)
            Loop

            sourceStream.Close()
            destStream.Close()
        Catch ex As Exception
            Throw ex
        Finally
            If (Not sourceStream Is Nothing) Then
                sourceStream.Dispose()
                sourceStream = Nothing
            End If
            If (Not destStream Is Nothing) Then
                destStream.Dispose()
                destStream = Nothing
            End If
        End Try
    End Sub
#End Region

#Region "Public Method"
    Public Function CompressXmlDocument(ByVal xmlDoc As XmlDocument) As String
        Dim sOutputString As String = String.Empty

        Try
            sOutputString = CompressString(xmlDoc.InnerXml())
        Catch ex As Exception
            Throw ex
        End Try

        Return sOutputString
    End Function

    ''' <summary>
    ''' An empty input string decompresses to an empty string, which LoadXml rejects with an
    ''' XmlException.
    ''' </summary>
    Public Function DecompressXmlDocument(ByVal sInputString As String) As XmlDocument
        Dim xmlDoc As XmlDocument = New XmlDocument()

        Try
            xmlDoc.LoadXml(DecompressString(sInputString))
        Catch ex As Exception
            Throw ex
        End Try

        Return xmlDoc
    End Function

    ''' <summary>
    ''' Empty input returns an empty string without compressing, and Nothing throws at the Length
    ''' check. For example, 100 ASCII characters give 100 UTF-8 bytes before deflating. Base64 then
    ''' uses 4 characters for every 3 compressed bytes, rounded up.
    ''' </summary>
    Public Function CompressString(ByVal sInputString As String) As String
        Dim bCompressed() As Byte
        Dim sOutputString As String = String.Empty

        If sInputString.Length = 0 Then
            Return sOutputString
        End If

        Try
            ' Convert string to Compress bytes
            bCompressed = Encoding.UTF8.GetBytes(sInputString)
            bCompressed = CompressBytes(bCompressed)

            ' Convert Compress bytes to string
            sOutputString = Convert.ToBase64String(bCompressed)
        Catch ex As Exception
            Throw ex
        End Try

        Return sOutputString
    End Function

    ''' <summary>
    ''' Reverses CompressString by Base64 decoding, inflating, then UTF-8 decoding. Input that is
    ''' not valid Base64 throws FormatException.
    ''' </summary>
    Public Function DecompressString(ByVal sInputString As String) As String
        Dim bDecompressed() As Byte
        Dim sOutputString As String = String.Empty

        If sInputString.Length = 0 Then
            Return sOutputString
        End If

        Try
            ' Convert string to Compress bytes
            bDecompressed = Convert.FromBase64String(sInputString)
            bDecompressed = DecompressBytes(bDecompressed)

            ' Convert DeCompress bytes to string
            sOutputString = Encoding.UTF8.GetString(bDecompressed)
        Catch ex As Exception
            Throw ex
        End Try

        Return sOutputString
    End Function

    ''' <summary>
    ''' A missing input file makes this return silently with no output written, so that case looks
    ''' the same as success to a caller.
    ''' </summary>
    Public Sub CompressFile(ByVal sInputFile As String, ByVal sOutputFile As String)
        Try
            sInputFile = sInputFile.Trim()
            sOutputFile = sOutputFile.Trim()

            If (Not File.Exists(sInputFile)) Then
                Exit Sub
            End If

            If File.Exists(sOutputFile) Then
                File.Delete(sOutputFile)
            End If

            CompressGZipFile(sInputFile, sOutputFile)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same checks as CompressFile. The input must be GZip data, or the GZip stream throws
    ''' InvalidDataException while reading.
    ''' </summary>
    Public Sub DecompressFile(ByVal sInputFile As String, ByVal sOutputFile As String)
        Try
            sInputFile = sInputFile.Trim()
            sOutputFile = sOutputFile.Trim()

            If (Not File.Exists(sInputFile)) Then
                Exit Sub
            End If

            If (File.Exists(sOutputFile)) Then
                File.Delete(sOutputFile)
            End If

            DecompressGZipFile(sInputFile, sOutputFile)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region
End Class
#End Region
