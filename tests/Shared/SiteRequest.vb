Imports System.IO
Imports System.Threading
Imports System.Web

''' <summary>
''' Test helper shared by the VB site tests (linked into their projects): one request handed to
''' HttpRuntime in a site's application domain, as a web host hands it. Status, content type and body
''' are kept; EndOfRequest sets Done.
''' </summary>
Friend NotInheritable Class SiteRequest
    Inherits HttpWorkerRequest

    Private ReadOnly _verb, _path, _query As String
    ''' <summary>
    ''' Each header is a two-element array of name and value; lookups compare names
    ''' case-insensitively.
    ''' </summary>
    Private ReadOnly _headers As String()()
    Private ReadOnly _body As Byte()
    ''' <summary>
    ''' EndOfRequest sets Done, so a caller can wait on it for the runtime to finish the response.
    ''' </summary>
    Public ReadOnly Done As New ManualResetEvent(False)
    Public ReadOnly Output As New MemoryStream()
    ''' <summary>
    ''' Stays 200 when the runtime never calls SendStatus.
    ''' </summary>
    Public Status As Integer = 200
    Public ContentType As String = String.Empty

    Public Sub New(ByVal verb As String, ByVal path As String, ByVal query As String, ByVal headers As String()(), ByVal body As Byte())
        _verb = verb
        _path = path
        _query = query
        _headers = headers
        _body = body
    End Sub

    ' A path such as /Service.asmx/Method names the file /Service.asmx and the path info /Method.
    Private Function FilePart() As String
        ' For /Service.asmx/Method the segments are "", Service.asmx and Method; i runs only to 1,
        ' trying /Service.asmx, which is returned if that file exists under the app path;
        ' otherwise the whole path is the file.
        Dim segments As String() = _path.Split("/"c)
        For i As Integer = 1 To segments.Length - 2
            Dim prefix As String = String.Join("/", segments, 0, i + 1)
            If File.Exists(MapPath(prefix)) Then Return prefix
        Next
        ' An empty path splits into one segment, so the loop is skipped and "" is returned.
        Return _path
    End Function

    Public Overrides Function GetUriPath() As String
        Return _path
    End Function
    Public Overrides Function GetQueryString() As String
        Return _query
    End Function
    Public Overrides Function GetRawUrl() As String
        ' "?" is added only for a non-empty query; the query must not be Nothing.
        Return If(_query.Length > 0, _path & "?" & _query, _path)
    End Function
    Public Overrides Function GetHttpVerbName() As String
        Return _verb
    End Function
    Public Overrides Function GetHttpVersion() As String
        Return "HTTP/1.1"
    End Function
    Public Overrides Function GetRemoteAddress() As String
        Return "127.0.0.1"
    End Function
    Public Overrides Function GetRemotePort() As Integer
        Return 40000
    End Function
    Public Overrides Function GetLocalAddress() As String
        Return "127.0.0.1"
    End Function
    Public Overrides Function GetLocalPort() As Integer
        Return 80
    End Function
    Public Overrides Function GetServerName() As String
        Return "127.0.0.1"
    End Function
    Public Overrides Function GetAppPath() As String
        ' Both app paths come from the runtime of the current application domain, so the request
        ' must run inside the site's domain.
        Return HttpRuntime.AppDomainAppVirtualPath
    End Function
    Public Overrides Function GetAppPathTranslated() As String
        Return HttpRuntime.AppDomainAppPath
    End Function
    Public Overrides Function GetFilePath() As String
        Return FilePart()
    End Function
    Public Overrides Function GetFilePathTranslated() As String
        Return MapPath(FilePart())
    End Function
    Public Overrides Function GetPathInfo() As String
        ' The path info is whatever follows the file part, and it is empty when the whole path is
        ' the file.
        Return _path.Substring(FilePart().Length)
    End Function
    Public Overrides Function MapPath(ByVal virtualPath As String) As String
        ' Virtual paths are taken relative to the app root: /App_Data/a.xml maps to the app path
        ' joined with App_Data and a.xml using the platform separator.
        Return Path.Combine(HttpRuntime.AppDomainAppPath, virtualPath.TrimStart("/"c).Replace("/"c, Path.DirectorySeparatorChar))
    End Function
    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        ' Known headers are looked up by name through the same lookup, so one header list serves
        ' both kinds.
        Return GetUnknownRequestHeader(GetKnownRequestHeaderName(index))
    End Function
    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        ' Content-Length always comes from the body and Host is fixed, whatever the header list
        ' holds; an absent header gives Nothing.
        If String.Equals(name, "Content-Length", StringComparison.OrdinalIgnoreCase) Then Return _body.Length.ToString()
        If String.Equals(name, "Host", StringComparison.OrdinalIgnoreCase) Then Return "127.0.0.1"
        Return _headers.Where(Function(h) String.Equals(h(0), name, StringComparison.OrdinalIgnoreCase)).Select(Function(h) h(1)).FirstOrDefault()
    End Function
    Public Overrides Function GetUnknownRequestHeaders() As String()()
        ' Known headers are excluded here because the runtime reads them by index.
        Return _headers.Where(Function(h) GetKnownRequestHeaderIndex(h(0)) < 0).ToArray()
    End Function
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return _body
    End Function
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        ' The whole body is preloaded, so the runtime never asks to read more of it.
        Return True
    End Function
    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        Status = statusCode
    End Sub
    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub
    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        ' Only Content-Type is kept; other response headers are dropped.
        If String.Equals(name, "Content-Type", StringComparison.OrdinalIgnoreCase) Then ContentType = value
    End Sub
    Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        Output.Write(data, 0, length)
    End Sub
    Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
        Dim data As Byte() = File.ReadAllBytes(filename)
        ' A negative length means to the end of the file: with offset 10 in a 100-byte file, 90
        ' bytes are written.
        Output.Write(data, CInt(offset), CInt(If(length < 0, data.Length - offset, length)))
    End Sub
    Public Overrides Sub SendResponseFromFile(ByVal handle As IntPtr, ByVal offset As Long, ByVal length As Long)
        Throw New NotSupportedException()
    End Sub
    ''' <summary>
    ''' Nothing is buffered here, because every write already went to Output.
    ''' </summary>
    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
    End Sub
    Public Overrides Sub EndOfRequest()
        Done.Set()
    End Sub
End Class
