Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports Xunit

Public Class WebTests

    ''' <summary>
    ''' Splits a "major.minor" version, so the version must contain a dot or parts(1) fails. "11.0"
    ''' gives majorversion "11" and minorversion ".0".
    ''' </summary>
    Private Shared Function Browser(ByVal name As String, ByVal version As String) As HttpBrowserCapabilities
        Dim parts() As String = version.Split("."c)
        Return New HttpBrowserCapabilities With {
            .Capabilities = New Hashtable(StringComparer.OrdinalIgnoreCase) From {
                {"browser", name}, {"version", version}, {"majorversion", parts(0)}, {"minorversion", "." & parts(1)}}}
    End Function

    <Fact>
    Public Sub BrowserIsRecognisedAndItsLevelLookedUpInTheDatabase()
        ' The second argument is the user-agent string, given alongside the capabilities.
        Dim ie As New BrowserSupport(Browser("InternetExplorer", "11.0"), "Mozilla/5.0 (Windows NT 10.0; Trident/7.0; rv:11.0)")
        Assert.True(ie.IsIe())
        ' This constructor form takes no user agent, and a Chrome name is not taken for IE.
        Assert.False(New BrowserSupport(Browser("Chrome", "120.0")).IsIe())

        ' The supported versions stand in the BrowserSupport table.
        Assert.Throws(Of SqlException)(Sub() ie.IsBrowserSupported())
    End Sub

    <Fact>
    Public Sub FileIsSentAsAnAttachmentUnderASafeName()
        ' A real file on disk, since the download type reads from FilePathName.
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllLines(file, {"Name" & vbTab & "Hours", "Smith" & vbTab & "7.5"})
        StartWebRuntime()
        Dim body As New StringWriter
        Dim response As New HttpResponse(body)

        Dim oDownload As New Download With {
            .DownloadType = Download.CPDownloadType.DownloadFromFile,
            .FilePathName = file,
            .FileName = "Hours Q1+Q2 été.txt",
            .DeleteFileAfterDownload = True}
        ' Download writes the file into the response and reports success with True.
        Assert.True(oDownload.Download(response))

        ' The body holds the file's bytes exactly, including the CRLF line ends that WriteAllLines
        ' wrote.
        Assert.Equal("Name" & vbTab & "Hours" & vbCrLf & "Smith" & vbTab & "7.5" & vbCrLf, body.ToString())
        Assert.Equal("application/octet-stream", response.ContentType)
        ' The file name is percent-encoded as UTF-8: a space is %20, "+" is %2B and "é" is %C3%A9.
        ' The header value starts with a space.
        Assert.Equal(" attachment; filename=Hours%20Q1%2BQ2%20%C3%A9t%C3%A9.txt", response.Headers("Content-Disposition"))
        ' DeleteFileAfterDownload removes the file once it has been sent.
        Assert.False(IO.File.Exists(file))
    End Sub

End Class
