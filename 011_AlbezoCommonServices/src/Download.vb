Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Configuration
Imports System.Text
Imports Albezo.CommonServices.DataAccess.CPProviderFactory
Imports System.Web.Hosting

''' <summary>
''' Sends data to the browser as a file in one of three ways chosen by DownloadType: query results
''' as delimited text, a stored binary attachment, or a file on disk. Callers set SQL and
''' parameters, or FilePathName, plus FileName before calling Download.
''' </summary>
Public Class Download
	'*************************************************
	'Export Type or download file type
	'******************************************************
	Public Enum CPDownloadType
		''' <summary>
		''' Query results are written as delimited text with a header row of column names.
		''' </summary>
		DownloadDataFromDB
		''' <summary>
		''' A single stored file is read from the first row of the query result.
		''' </summary>
		DownloadFileFromDB
		''' <summary>
		''' A file on disk, named by FilePathName, is streamed line by line.
		''' </summary>
		DownloadFromFile
	End Enum

    Private Const CRLF As String = vbNewLine

#Region "   Members  "
    Private _sSQL As String
    ''' <summary>
    ''' Each element is one parameter array. The loop in DownloadDataFromDB shows how its slots are
    ''' used.
    ''' </summary>
    Private _aSQLParameters() As Array
    ''' <summary>
    ''' Index of the last stored parameter. -1 means none, so the parameter count is this value plus
    ''' one.
    ''' </summary>
    Private _iParaCount As Int16
    Private _iDownloadType As CPDownloadType
    Private _sDelimiter As String
    Private _sFileName As String
    Private _sFilePathName As String
    Private _bDeleteFileAfterDownload As Boolean
#End Region

#Region "  Constructor/ Destructor  "
    Public Sub New()
        _iParaCount = -1
        _iDownloadType = CPDownloadType.DownloadDataFromDB
        ' Output is tab-separated unless Delimiter is changed.
        _sDelimiter = vbTab
        _bDeleteFileAfterDownload = False
    End Sub
#End Region

#Region "  Properties   "

    Public WriteOnly Property DeleteFileAfterDownload() As Boolean
        Set(ByVal Value As Boolean)
            _bDeleteFileAfterDownload = Value
        End Set
    End Property

    Public Property FilePathName() As String
        Get
            Return _sFilePathName
        End Get
        Set(ByVal Value As String)
            _sFilePathName = Value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return _sFileName
        End Get
        Set(ByVal Value As String)
            _sFileName = Value
        End Set
    End Property

    Public Property Delimiter() As String
        Get
            Return _sDelimiter
        End Get
        Set(ByVal Value As String)
            _sDelimiter = Value
        End Set
    End Property

    Public Property DownloadType() As CPDownloadType
        Get
            Return _iDownloadType
        End Get
        Set(ByVal Value As CPDownloadType)
            _iDownloadType = Value
        End Set
    End Property

    Public Property SQL() As String
        Get
            Return _sSQL
        End Get
        Set(ByVal Value As String)
            _sSQL = Value
        End Set
    End Property

    ''' <summary>
    ''' Grows the array by one slot per call and keeps earlier entries, so after three calls
    ''' _iParaCount is 2 and slots 0 to 2 are filled. The reference to Para is stored, and the
    ''' result is always True.
    ''' </summary>
    Public Function AddSQLParameter(ByRef Para As Array) As Boolean
        _iParaCount = _iParaCount + 1
        ReDim Preserve _aSQLParameters(_iParaCount)
        _aSQLParameters(_iParaCount) = Para
        Return True
    End Function
#End Region

#Region "  Public Functions  "
    Public Function Download(ByRef Response As HttpResponse, Optional ByVal IsTabletDevice As Boolean = False) As Boolean

        ' There is no Case Else, so a value outside the enumeration returns the function's default
        ' result, False.
        Select Case _iDownloadType
            Case CPDownloadType.DownloadDataFromDB
                Return DownloadDataFromDB(Response)
            Case CPDownloadType.DownloadFileFromDB
                Return DownloadAttachmentFromDB(Response, IsTabletDevice)
            Case CPDownloadType.DownloadFromFile
                Return DownloadFromFile(Response)
        End Select
    End Function
#End Region

#Region "  Private Functions  "

#Region "  Non-Attachement Data Download  "
    Private Function DownloadDataFromDB(ByRef Response As HttpResponse) As Boolean
        ' The provider name and connection string both come from application settings, so the
        ' "Provider" and "SQLSettings" keys must exist in the configuration.
        Dim oCPfactory As New DataAccess.CPProviderFactory(ConfigurationManager.AppSettings.Item("Provider"))
        Dim sDBConnection As String = ConfigurationManager.AppSettings.Item("SQLSettings")
        Dim oConn As IDbConnection = Nothing
        Dim oCmd As IDbCommand = Nothing
        Dim oReader As IDataReader = Nothing
        Dim output As New StringBuilder
        Dim index As Integer
        Dim sActionName As String = String.Empty

        oConn = oCPfactory.CreateConnection(sDBConnection)
        Try
        oConn.Open()
        oCmd = oCPfactory.CreateCommand(_sSQL, oConn)

        If _iParaCount > -1 Then
            For index = 0 To _iParaCount
                ' Each parameter array supplies slots 0, 1 and 3 as AddParameter's arguments, and
                ' slot 2 is assigned to the returned parameter's Direction. Every stored array
                ' therefore needs at least four slots.
                oCPfactory.AddParameter(oCmd, _aSQLParameters(index)(0), _aSQLParameters(index)(1), _aSQLParameters(index)(3)).Direction = _aSQLParameters(index)(2)
            Next
        End If

        ' The whole result is buffered in the StringBuilder because the reader and connection are
        ' closed in Finally before anything is written to the response.
        oReader = oCmd.ExecuteReader()
        'set the header
        For index = 0 To oReader.FieldCount - 1
            output.Append(oReader.GetName(index))
            ' Every name and value is followed by the delimiter, so each line ends with one. Two
            ' columns Id and Name with a tab give "Id<tab>Name<tab>" and then a newline.
            output.Append(_sDelimiter)
        Next
        output.Append(CRLF)

        While oReader.Read
            For index = 0 To oReader.FieldCount - 1
                ' Values go through ToString, so a database null becomes an empty field.
                ' Delimiters inside values are neither quoted nor escaped.
                output.Append(oReader.GetValue(index).ToString())
                output.Append(_sDelimiter)
            Next
            output.Append(CRLF)
        End While

        Finally
            If oReader IsNot Nothing Then oReader.Close()
            oConn.Close()
        End Try
        oCmd = Nothing
        oConn = Nothing
        oReader = Nothing
        oCPfactory = Nothing

        Response.ContentEncoding = New System.Text.UTF8Encoding()
        Response.ContentType = "application/octet-stream"
        Response.AppendHeader("Connection", "keep-alive")
        sActionName = ""
        ' With no FileName set, the Content-Disposition header carries an empty filename.
        If _sFileName IsNot Nothing Then
            sActionName = Me.GetEncodeSafeFileName(_sFileName)
        End If
        Response.AppendHeader("Content-Disposition", " attachment; filename=" + sActionName)
        Response.Write(output.ToString)
        Return True
    End Function
#End Region

#Region "  Attachment Downlaod  "
    Private Function DownloadAttachmentFromDB(ByRef Response As HttpResponse, IsTabletDevice As Boolean) As Boolean
        Dim oCPfactory As New DataAccess.CPProviderFactory(ConfigurationManager.AppSettings.Item("Provider"))
        Dim sDBConnection As String = ConfigurationManager.AppSettings.Item("SQLSettings")
        Dim oConn As IDbConnection = Nothing
        Dim lngIndex As Integer
        Dim dsReaderResult As New DataSet
        Dim oCmd As IDbCommand = Nothing
        Dim sFileName As String = String.Empty
        Dim sExt As String = String.Empty
        Dim lExtIndex As Integer = 0
        Dim lLength As Integer
        Dim sContentType As String = "application/octet-stream"
        Dim sContentDisposition = "attachment"
        Dim bytes() As Byte

        oConn = oCPfactory.CreateConnection(sDBConnection)
        Try
        oConn.Open()
        oCmd = oCPfactory.CreateCommand(_sSQL, oConn)

        If _iParaCount > -1 Then
            For lngIndex = 0 To _iParaCount
                oCPfactory.AddParameter(oCmd, _aSQLParameters(lngIndex)(0), _aSQLParameters(lngIndex)(1), _aSQLParameters(lngIndex)(3)).Direction = _aSQLParameters(lngIndex)(2)
            Next
        End If

        ' The adapter fills a DataSet from the command. Only the first table and its first row are
        ' used below.
        oCPfactory.CreateDataAdapter(oCmd).Fill(dsReaderResult)
        Finally
            oConn.Close()
        End Try

        ' No rows means nothing is written to the response and False is returned.
        If dsReaderResult.Tables(0).Rows.Count < 1 Then
            Return False
        Else
            ' Column 1 holds the file name and column 0 the contents, which must be a byte array
            ' for the cast to succeed.
            sFileName = dsReaderResult.Tables(0).Rows(0).Item(1)
            bytes = CType(dsReaderResult.Tables(0).Rows(0).Item(0), Byte())
            lLength = bytes.Length
            ' Only tablet requests get a content type from the extension. All other requests get
            ' octet-stream as an attachment.
            If (IsTabletDevice) Then
                ' The test lExtIndex > 0 leaves names that start with a dot, such as ".png",
                ' without an extension. For example, "report.PDF" has its dot at 6 and length 10,
                ' so Right takes 3 characters, "PDF", which lowercases to "pdf".
                lExtIndex = sFileName.LastIndexOf(".")
                If (lExtIndex > 0) Then
                    sExt = Microsoft.VisualBasic.Right(sFileName, Len(sFileName) - lExtIndex - 1)
                End If

                Select Case sExt.ToLower
                    Case "jpg", "jpeg"
                        sContentType = "image/jpeg"
                        sContentDisposition = "inline"
                    Case "png"
                        sContentType = "image/png"
                        sContentDisposition = "inline"
                    Case "txt"
                        sContentType = "text/plain"
                        sContentDisposition = "inline"
                    Case "htm", "html"
                        sContentType = "text/html"
                        ' HTML is still sent as an attachment rather than shown inline.
                        sContentDisposition = "attachment"
                    Case "xml"
                        sContentType = "text/xml"
                        sContentDisposition = "inline"
                    Case "pdf"
                        ' PDF gets its own type but keeps the default attachment disposition.
                        sContentType = "application/pdf"
                End Select
            End If

            Response.ContentEncoding = New System.Text.UTF8Encoding()
            Response.ContentType = sContentType
            Response.AppendHeader("Connection", "keep-alive")
            ' The file name is URL-encoded and quoted. Content-Length is the exact byte count of
            ' the stored contents.
            Response.AddHeader("Content-Disposition", sContentDisposition & " ; filename=""" & Utility.CP_encodeURL(sFileName) & """")
            Response.AddHeader("Content-Length", lLength.ToString)
            Response.BinaryWrite(bytes)
            Response.Flush()
            ' Ends the request after the flushed body, so no further page output is appended to
            ' the file.
            Response.End()

            oCmd = Nothing
            oConn.Close()
            oConn = Nothing
            oCPfactory = Nothing
            Return True
        End If
    End Function

#Region "  private function to format the filename for downloading  "
    Private Function GetEncodeSafeFileName(ByRef sFileName As String) As String
        Dim sBaseName As String
        Dim sExt As String
        Dim lExtIndex As Integer
        Dim strNewFileName As String = ""
        If sFileName IsNot Nothing Then
            ' Splits at the last dot so only the final extension is separated, e.g. "a.b.csv"
            ' gives base "a.b" and extension "csv".
            lExtIndex = sFileName.LastIndexOf(".")
            'Limit the encoded file length to allow download
            If (lExtIndex = -1) Then
                sBaseName = sFileName
                sExt = ""
            Else
                sBaseName = sFileName.Substring(0, lExtIndex)
                sExt = sFileName.Substring(lExtIndex + 1, sFileName.Length - lExtIndex - 1)
            End If

            ' Base and extension are encoded separately so the joining dot stays literal. Any "+"
            ' produced by the encoder is replaced by %20.
            Dim sEncodedFileName = Utility.CP_encodeURL(sBaseName)
            sEncodedFileName = sEncodedFileName.Replace("+", "%20")
            Dim sEncodedFileExt = Utility.CP_encodeURL(sExt)
            sEncodedFileExt = sEncodedFileExt.Replace("+", "%20")
            If sExt.Length > 0 Then
                strNewFileName = sEncodedFileName & "." & sEncodedFileExt
            Else
                strNewFileName = sEncodedFileName
            End If
            ' Each pass trims one character from the unencoded base and re-encodes it, so an
            ' escape sequence is never cut in half. This repeats until the encoded name is under
            ' 157 characters. Once the base is down to one character, the extension is trimmed
            ' instead.
            While strNewFileName.Length >= 157
                If (sBaseName.Length > 1) Then
                    sBaseName = sBaseName.Substring(0, sBaseName.Length - 1)
                    sEncodedFileName = Utility.CP_encodeURL(sBaseName)
                    sEncodedFileName = sEncodedFileName.Replace("+", "%20")
                Else
                    sExt = sExt.Substring(0, sExt.Length - 1)
                    sEncodedFileExt = Utility.CP_encodeURL(sExt)
                    sEncodedFileExt = sEncodedFileExt.Replace("+", "%20")
                End If
                If sExt.Length > 0 Then
                    strNewFileName = sEncodedFileName & "." & sEncodedFileExt
                Else
                    strNewFileName = sEncodedFileName
                End If
            End While
        End If


        Return strNewFileName
    End Function
#End Region
#End Region

#Region "  Export All Downlaod  "
    Private Function DownloadFromFile(ByRef Response As HttpResponse) As Boolean
        Dim strLine As String = String.Empty
        Dim reader As IO.StreamReader
        Dim strActionName = String.Empty

        ' A missing file ends the response with no body and returns False.
        If (System.IO.File.Exists(_sFilePathName) = False) Then
            ' No Files Exists Return From Here
            Response.End()
            Return False
        End If

        reader = IO.File.OpenText(_sFilePathName)
        Try
        Response.ContentEncoding = New System.Text.UTF8Encoding()
        Response.ContentType = "application/octet-stream"
        Response.AppendHeader("Connection", "keep-alive")
        strActionName = ""
        If _sFileName IsNot Nothing Then
            strActionName = Me.GetEncodeSafeFileName(_sFileName)
        End If
        Response.AppendHeader("Content-Disposition", " attachment; filename=" + strActionName)

        strLine = String.Empty
        strLine = reader.ReadLine
        ' Each line is written followed by vbNewLine, so line endings are normalized and the last
        ' line always ends with one.
        While strLine IsNot Nothing
            Response.Write(strLine + CRLF)
            strLine = reader.ReadLine
        End While
        Finally
            reader.Close()
        End Try
        ' Runs after the reader is closed in Finally, so the file is no longer held open when it
        ' is deleted.
        If (_bDeleteFileAfterDownload) Then
            System.IO.File.Delete(_sFilePathName)  ' Delete temp file after downloading
        End If

        Return True
    End Function

#End Region

#End Region

End Class
