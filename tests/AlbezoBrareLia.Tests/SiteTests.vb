Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>The site as its host starts it: Application_Start, the services' WSDL, WSLogin.</summary>
Public Class SiteTests

    Private Const LoginNs As String = "http://albezo.com/albezo/BrareLia/WSLogin"

    <Fact>
    Public Sub ApplicationStartSetsUpEnterpriseLibraryFromWebConfig()
        Call_("WSLogin.asmx", LoginNs, "GetVersion", "")
        ' The SSO policy (NotifyRethrow) logs through the flat-file listener of web.config.
        Assert.True(SiteHost.Site.HandleWithPolicy("policy probe 7f3a", "SSO Policy"))
        Assert.Contains("policy probe 7f3a", File.ReadAllText(Path.Combine(SiteHost.Root, "trace.log")))
    End Sub

    <Fact>
    Public Sub EveryAsmxServesItsWsdl()
        Dim services As String() = Directory.GetFiles(SiteHost.Root, "*.asmx").Select(Function(f) Path.GetFileName(f)).ToArray()
        Assert.Equal(45, services.Length)
        For Each asmx As String In services
            Dim response = Send("GET", "/" & asmx, "WSDL", New Byte() {})
            Assert.True(response.Item1 = 200, asmx)
            Dim wsdl As XmlDocument = Load(response.Item3)
            Dim ns As New XmlNamespaceManager(wsdl.NameTable)
            ns.AddNamespace("wsdl", "http://schemas.xmlsoap.org/wsdl/")
            Assert.True(wsdl.SelectNodes("/wsdl:definitions/wsdl:portType/wsdl:operation", ns).Count > 0, asmx)
        Next
    End Sub

    <Fact>
    Public Sub GetVersionNamesTheServiceAndApiVersions()
        Dim text As String = Value(Call_("WSLogin.asmx", LoginNs, "GetVersion", ""), "GetVersionResult")
        Assert.Equal("Welcome to Albezo Web Service. Web Service version " & GetType(Albezo.BrareLia.WSBase).Assembly.GetName().Version.ToString() &
                     ", Albezo API version " & GetType(Albezo.CysaLia.ApiConnection).Assembly.GetName().Version.ToString(), text)
    End Sub

    <Fact>
    Public Sub LoginNeedsAUsernameTokenAndThenAsksTheDatabase()
        Dim refused = Call_("WSLogin.asmx", LoginNs, "Login", "", "userLoginId", "someone@example.com")
        Assert.Equal("-9", Value(refused, "Number"))
        Assert.EndsWith("Can't login from Non-SOAP request", Value(refused, "Message"))

        ' With a token the login goes on to the user's web password in the database, which does not
        ' answer here: no user comes back.
        Dim asked = Call_("WSLogin.asmx", LoginNs, "Login", UsernameToken("someone@example.com", "secret"), "userLoginId", "someone@example.com")
        Assert.Equal("0", Value(asked, "Number"))
        Assert.Null(Value(asked, "value"))
    End Sub

End Class
