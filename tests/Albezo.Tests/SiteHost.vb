Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Test helper: runs requests through ASP.NET in a site's application domain, as its web host
''' does (the site's bin/ holds this assembly). Status and body come back.
''' </summary>
Public NotInheritable Class SiteHost
    Inherits MarshalByRefObject

    Public Shared Function Start(ByVal root As String) As SiteHost
        Return CType(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/", root), SiteHost)
    End Function

    Public Function Process(ByVal verb As String, ByVal path As String, ByVal query As String, ByVal headers As String()(), ByVal body As Byte()) As Object()
        Dim request As New SiteRequest(verb, path, query, headers, body)
        HttpRuntime.ProcessRequest(request)
        request.Done.WaitOne()
        Return {request.Status, request.Output.ToArray()}
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

End Class
