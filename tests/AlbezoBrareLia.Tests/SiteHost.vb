Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Xml

''' <summary>
''' Test helper: the BrareLia site as shipped (Global.asax, the .asmx and WCF .svc files, web.config,
''' the built assemblies in bin/), copied to a folder of its own and run in an ASP.NET application
''' domain, as its web host runs it. Requests go through HttpRuntime in-process; status, content type
''' and body come back. The few checks that need the site's own domain (its cache, its settings)
''' run there too.
''' </summary>
Public NotInheritable Class SiteHost
    Inherits MarshalByRefObject

    Private Shared ReadOnly _lock As New Object
    Private Shared _site As SiteHost
    Private Shared _root As String

    ''' <summary>The site's folder.</summary>
    Public Shared ReadOnly Property Root As String
        Get
            Return If(Site IsNot Nothing, _root, Nothing)
        End Get
    End Property

    Public Shared ReadOnly Property Site As SiteHost
        Get
            SyncLock _lock
                If _site Is Nothing Then _site = Start(_root)
                Return _site
            End SyncLock
        End Get
    End Property

    ''' <summary>A copy of the site (in root), with these appSettings of its web.config (key, value, ...) set or added.</summary>
    Public Shared Function Start(ByRef root As String, ByVal ParamArray settings As String()) As SiteHost
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "albezo-brarelia-" & Guid.NewGuid().ToString("N"))).FullName
        Dim bin As String = Directory.CreateDirectory(Path.Combine(root, "bin")).FullName
        For Each file As String In Directory.GetFiles(here, "*.dll")
            IO.File.Copy(file, Path.Combine(bin, Path.GetFileName(file)))
        Next
        Directory.CreateDirectory(Path.Combine(root, "WCF"))
        For Each file As String In Directory.GetFiles(Path.Combine(here, "Site"), "*", SearchOption.AllDirectories)
            IO.File.Copy(file, Path.Combine(root, file.Substring(Path.Combine(here, "Site").Length + 1)))
        Next
        ' The site's logs go with it.
        Dim config As New XmlDocument
        config.Load(Path.Combine(root, "web.config"))
        Dim trace As XmlElement = CType(config.SelectSingleNode("//listeners/add[@name='Flat File']"), XmlElement)
        trace.SetAttribute("fileName", Path.Combine(root, "trace.log"))
        ' SQLSettings as ApiConnection's own GenerateConnectionStr builds it (SQL Server on this machine):
        ' ApiConnection.ConnectFromWS decrypts the setting under 018's key-seed placeholder, the data
        ' access under 011's; with the placeholders as they are no one value opens both, and this one lets
        ' WSConnection hand out connections, so each call goes on to its API object's data access.
        Dim sql As XmlElement = CType(config.SelectSingleNode("//appSettings/add[@key='SQLSettings']"), XmlElement)
        sql.SetAttribute("value", Albezo.CysaLia.ApiConnection.GenerateConnectionStr("127.0.0.1", "Albezo", "albezo", "albezo"))
        For i As Integer = 0 To settings.Length - 1 Step 2
            Dim setting As XmlElement = CType(config.SelectSingleNode("//appSettings/add[@key='" & settings(i) & "']"), XmlElement)
            If setting Is Nothing Then
                setting = CType(config.SelectSingleNode("//appSettings").AppendChild(config.CreateElement("add")), XmlElement)
                setting.SetAttribute("key", settings(i))
            End If
            setting.SetAttribute("value", settings(i + 1))
        Next
        config.Save(Path.Combine(root, "web.config"))
        Return CType(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/", root), SiteHost)
    End Function

    ''' <summary>Status, content type and body of one request.</summary>
    Public Function Process(ByVal verb As String, ByVal path As String, ByVal query As String, ByVal headers As String()(), ByVal body As Byte()) As Object()
        Dim request As New SiteRequest(verb, path, query, headers, body)
        HttpRuntime.ProcessRequest(request)
        request.Done.WaitOne()
        Return {request.Status, request.ContentType, request.Output.ToArray()}
    End Function

    ''' <summary>
    ''' Puts a logged-in user in the site's cache, as WSLogin.Login leaves it there (key: the user id in lower
    ''' case): its access token is the PublicKey setting and the login time, encrypted under the user id.
    ''' Returns that token, which the user's calls carry as their password.
    ''' </summary>
    Public Function LogIn(ByVal userId As String, ByVal password As String, ByVal loginTime As Date) As String
        Dim crypto As New Albezo.CommonServices.Crypto
        crypto.GenerateKey(userId)
        Dim user As New Albezo.CysaLia.ApiUser With {.UserId = userId, .LoginId = "tester@example.com",
            .AccessToken = crypto.Encrypt(System.Configuration.ConfigurationManager.AppSettings("PublicKey") & loginTime.ToString())}
        user.LoginPassword = password
        HttpRuntime.Cache.Insert(userId.ToLower(), user)
        Return user.AccessToken
    End Function

    ''' <summary>Handles an exception with one of the site's Enterprise Library exception policies.</summary>
    Public Function HandleWithPolicy(ByVal message As String, ByVal policy As String) As Boolean
        Return Microsoft.Practices.EnterpriseLibrary.ExceptionHandling.ExceptionPolicy.HandleException(New ApplicationException(message), policy)
    End Function

    ''' <summary>A setting of the site's web.config.</summary>
    Public Function Setting(ByVal key As String) As String
        Return System.Configuration.ConfigurationManager.AppSettings(key)
    End Function

    ''' <summary>The signature Utility.GenerateSignature makes of the parts with the site's shared secret.</summary>
    Public Function Signature(ByVal parts As String()) As String
        Return Albezo.BrareLia.Utility.GenerateSignature(parts)
    End Function

    ''' <summary>
    ''' Checks a user name and password with the WCF services' validator, as WCF calls it for a binding
    ''' that carries them; returns the fault's message, or Nothing when they pass.
    ''' </summary>
    Public Function Validate(ByVal userName As String, ByVal password As String) As String
        Try
            Call New Albezo.BrareLia.CustomUserNameValidator().Validate(userName, password)
            Return Nothing
        Catch ex As System.ServiceModel.FaultException
            Return ex.Message
        End Try
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

End Class
