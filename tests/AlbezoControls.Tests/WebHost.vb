Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Xml
Imports Xunit

' One ASP.NET application domain for all tests; the cache and the thread culture are shared: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helper: an ASP.NET application domain set up as the example site (014_AlbezoControls/example: its pages
''' and web.config, this test's assemblies as bin/), as the web host sets one up. A scenario page (a method of
''' Scenarios, by name) goes through a page's whole life; a path of the site goes through HttpRuntime. No SQL
''' Server: before each request the cache holds the unilingual setting ("All") and Utility holds the HTML white
''' list, as a read of the database leaves them; GlobalDebug is on, so strings are the placeholders X-&lt;id&gt;.
''' </summary>
Friend Module WebHost

    Friend Const Desktop As String = "Mozilla/5.0 (X11; Linux x86_64; rv:115.0) Gecko/20100101 Firefox/115.0"
    Friend Const Phone As String = "Mozilla/5.0 (iPhone; CPU iPhone OS 16_0 like Mac OS X) Mobile/15E148"

    Private _site As Runner

    Private ReadOnly Property Site As Runner
        Get
            If _site Is Nothing Then _site = StartSite()
            Return _site
        End Get
    End Property

    ''' <summary>The HTML a page holding the scenario's controls renders.</summary>
    Friend Function Render(ByVal scenario As String, Optional ByVal userAgent As String = Desktop) As String
        Return Encoding.UTF8.GetString(Site.Render(scenario, userAgent))
    End Function

    ''' <summary>The bytes a page holding the scenario's controls sends.</summary>
    Friend Function RenderBytes(ByVal scenario As String) As Byte()
        Return Site.Render(scenario, Desktop)
    End Function

    ''' <summary>What the site answers for one of its paths (an .aspx of the example).</summary>
    Friend Function Fetch(ByVal path As String, Optional ByVal query As String = "") As String
        Return Encoding.UTF8.GetString(Site.Fetch(path, query))
    End Function

    Private Function StartSite() As Runner
        Dim example As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "014_AlbezoControls", "example"))
        Dim root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "albezo-controls-" & Guid.NewGuid().ToString("N"))).FullName
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub()
                                                             Try
                                                                 Directory.Delete(root, True)
                                                             Catch ex As IOException
                                                             End Try
                                                         End Sub
        For Each file As String In Directory.GetFiles(example, "*.as?x", SearchOption.AllDirectories)
            Dim target As String = Path.Combine(root, file.Substring(example.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        Dim bin As String = Directory.CreateDirectory(Path.Combine(root, "bin")).FullName
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            IO.File.Copy(file, Path.Combine(bin, Path.GetFileName(file)))
        Next

        ' The example's web.config, with placeholder strings and a Redis database of the tests' own.
        Dim config As New XmlDocument
        config.Load(Path.Combine(example, "web.config"))
        SetAppSetting(config, "GlobalDebug", "true")
        SetAppSetting(config, "cache.Index", "7")
        SetAppSetting(config, "cache.ChannelPrefix", "AlbezoControlsTests")
        config.Save(Path.Combine(root, "web.config"))

        Return CType(ApplicationHost.CreateApplicationHost(GetType(Runner), "/", root), Runner)
    End Function

    Private Sub SetAppSetting(ByVal config As XmlDocument, ByVal key As String, ByVal value As String)
        Dim node As XmlElement = CType(config.SelectSingleNode("/configuration/appSettings/add[@key='" & key & "']"), XmlElement)
        If node Is Nothing Then
            node = config.CreateElement("add")
            node.SetAttribute("key", key)
            config.SelectSingleNode("/configuration/appSettings").AppendChild(node)
        End If
        node.SetAttribute("value", value)
    End Sub

End Module

''' <summary>Lives in the site's application domain and runs its requests.</summary>
Public Class Runner
    Inherits MarshalByRefObject

    ''' <summary>The page's answer; an exception comes back as its text (System.Web's exceptions do not cross domains).</summary>
    Public Function Render(ByVal scenario As String, ByVal userAgent As String) As Byte()
        Dim request As New TestRequest("test.aspx", "", userAgent)
        Dim context As New HttpContext(request)
        HttpContext.Current = context
        Try
            AsAfterDatabaseRead()
            Dim page As New ScenarioPage(scenario)
            CType(page, IHttpHandler).ProcessRequest(context)
            context.Response.Flush()
            Return request.Body
        Catch ex As Exception
            Return Encoding.UTF8.GetBytes("Exception: " & ex.ToString())
        End Try
    End Function

    Public Function Fetch(ByVal path As String, ByVal query As String) As Byte()
        Dim request As New TestRequest(path.TrimStart("/"c), query, WebHost.Desktop)
        AsAfterDatabaseRead()
        HttpRuntime.ProcessRequest(request)
        request.Finished.WaitOne(TimeSpan.FromMinutes(5))
        Return request.Body
    End Function

    ''' <summary>
    ''' What a read of SQL Server leaves: Globalization's unilingual setting ("All": every language) in the cache,
    ''' Utility's white list of HTML that passes ConvToHTML (ServerSettings.HTMLWhiteList) loaded.
    ''' </summary>
    Private Shared Sub AsAfterDatabaseRead()
        CommonServices.CPCache.MemCacheExtension.CachePut("All", CommonServices.CPCache.CacheKeys.Unilingual, CommonServices.CPCache.CacheRegion.Strings, Nothing, False, False, CommonServices.CPCache.CacheSerializer.None)
        GetType(CommonServices.Utility).GetField("_htmlPublicWhiteList", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, New Dictionary(Of String, String) From {{"&lt;br&gt;", "<br>"}})
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

End Class

''' <summary>A page with a form, filled by the Scenarios method of the given name when it initializes.</summary>
Public Class ScenarioPage
    Inherits Page

    Private ReadOnly _scenario As String

    Public Sub New(ByVal scenario As String)
        _scenario = scenario
    End Sub

    Public ReadOnly Property Body As HtmlForm = New HtmlForm With {.ID = "form1"}

    ''' <summary>Set by a scenario that answers with something else than the page (a file).</summary>
    Public Property RenderNothing As Boolean

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        Controls.Add(Body)
        GetType(Scenarios).GetMethod(_scenario).Invoke(Nothing, New Object() {Me})
    End Sub

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        If Not RenderNothing Then MyBase.Render(writer)
    End Sub

End Class

''' <summary>A request of the test's user agent and browser language, whose answer is kept as bytes.</summary>
Friend Class TestRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly _page As String
    Private ReadOnly _userAgent As String
    Private ReadOnly _body As New MemoryStream

    Public ReadOnly Finished As New ManualResetEvent(False)

    Public Sub New(ByVal page As String, ByVal query As String, ByVal userAgent As String)
        MyBase.New(page, query, New StringWriter)
        _page = page
        _userAgent = userAgent
    End Sub

    Public Overrides Function GetUriPath() As String
        Return "/" & _page
    End Function

    Public Overrides Function GetFilePath() As String
        Return "/" & _page
    End Function

    Public Overrides Function GetPathInfo() As String
        Return String.Empty
    End Function

    Public ReadOnly Property Body As Byte()
        Get
            Return _body.ToArray()
        End Get
    End Property

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Select Case index
            Case HeaderUserAgent
                Return _userAgent
            Case HeaderAcceptLanguage
                Return "en-US,en;q=0.8"
            Case Else
                Return MyBase.GetKnownRequestHeader(index)
        End Select
    End Function

    Public Overrides Function MapPath(ByVal virtualPath As String) As String
        Return Path.Combine(HttpRuntime.AppDomainAppPath, virtualPath.TrimStart("/"c))
    End Function

    Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        _body.Write(data, 0, length)
    End Sub

    Public Overrides Sub EndOfRequest()
        Finished.Set()
    End Sub

End Class

''' <summary>Writes, when the page renders, what the function gives then (a control's output that another control keeps).</summary>
Public Class Echo
    Inherits Control

    Private ReadOnly _text As Func(Of String)

    Public Sub New(ByVal text As Func(Of String))
        _text = text
    End Sub

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        writer.Write("<echo>" & _text() & "</echo>")
    End Sub

End Class
