Imports System.Text
Imports Xunit

''' <summary>WCF/Discovery.svc: the authorization type a client is told to use.</summary>
Public Class DiscoveryTests

    <Fact>
    Public Sub WithoutAppAuthAndWithoutAnStsNameTheTypeIsUnknown()
        Dim root As String = Nothing
        ' A fresh site whose AuthenticationType setting is Windows.
        Dim site As SiteHost = SiteHost.Start(root, "AuthenticationType", "Windows")
        Dim ns As String = "http://albezo.com/albezo/CPDiscovery/Discovery"
        ' A GetInfo call of the IDiscovery contract with an empty header and no arguments.
        Dim answer As Object() = site.Process("POST", "/WCF/Discovery.svc", "", New String()() {
            New String() {"Content-Type", "text/xml; charset=utf-8"}, New String() {"SOAPAction", """" & ns & "/IDiscovery/GetInfo"""}},
            Encoding.UTF8.GetBytes(Envelope(ns, "GetInfo", "", New String() {})))
        ' The reply's body bytes sit at index 2 of the answer.
        Dim reply = Load(CType(answer(2), Byte()))
        Assert.Null(Value(reply, "faultstring"))
        Assert.Equal("UnKnown", Value(reply, "AuthorizationType"))
    End Sub

End Class
