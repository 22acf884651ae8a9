Imports System.IO
Imports System.Text
Imports System.Web.Hosting
Imports System.Xml
Imports Xunit

''' <summary>
''' The UDFService site as shipped (Service/UDFService.asmx and its web.config, the built assemblies
''' in bin/), run in an ASP.NET application domain of its own as its web host runs it. The site's
''' cache setting is pointed at the tests' Redis database.
''' </summary>
Public Class UDFServiceSiteTests

    Private Const Expired As String = "<error><page>/Session/SessionExpired.aspx</page></error>"

    Private Shared _host As SiteHost

    Private Shared Function Site() As SiteHost
        If _host Is Nothing Then
            Dim here As String = AppDomain.CurrentDomain.BaseDirectory
            Dim root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "albezo-udfservice-" & Guid.NewGuid().ToString("N"))).FullName
            Dim bin As String = Directory.CreateDirectory(Path.Combine(root, "bin")).FullName
            For Each file As String In Directory.GetFiles(here, "*.dll").Concat(Directory.GetFiles(here, "*.exe"))
                IO.File.Copy(file, Path.Combine(bin, Path.GetFileName(file)))
            Next
            IO.File.Copy(Path.Combine(here, "Site", "UDFService.asmx"), Path.Combine(root, "UDFService.asmx"))
            Dim config As New XmlDocument
            config.Load(Path.Combine(here, "Site", "web.config"))
            Dim index As XmlElement = config.CreateElement("add")
            index.SetAttribute("key", "cache.Index")
            index.SetAttribute("value", Configuration.ConfigurationManager.AppSettings("cache.Index"))
            config.SelectSingleNode("/configuration/appSettings").AppendChild(index)
            config.Save(Path.Combine(root, "web.config"))
            _host = SiteHost.Start(root)
        End If
        Return _host
    End Function

    ''' <summary>Status and body text of a request to the site.</summary>
    Private Shared Function Send(ByVal verb As String, ByVal path As String, ByVal query As String, Optional ByVal body As String = "", Optional ByVal headers As String()() = Nothing) As Tuple(Of Integer, String)
        Dim answer As Object() = Site().Process(verb, path, query, If(headers, New String()() {}), Encoding.UTF8.GetBytes(body))
        Return Tuple.Create(CInt(answer(0)), Encoding.UTF8.GetString(CType(answer(1), Byte())))
    End Function

    ''' <summary>A SOAP 1.1 call of a web method; returns the result text, or the fault string.</summary>
    Private Shared Function Soap(ByVal method As String, ParamArray args As String()) As String
        Dim body As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>")
        body.AppendFormat("<{0} xmlns=""http://tempuri.org/"">", method)
        For i As Integer = 0 To args.Length - 1 Step 2
            body.AppendFormat("<{0}>{1}</{0}>", args(i), Security.SecurityElement.Escape(args(i + 1)))
        Next
        body.AppendFormat("</{0}></soap:Body></soap:Envelope>", method)
        Dim response As Tuple(Of Integer, String) = Send("POST", "/UDFService.asmx", "", body.ToString(),
            {New String() {"Content-Type", "text/xml; charset=utf-8"}, New String() {"SOAPAction", """http://tempuri.org/" & method & """"}})
        Dim doc As New XmlDocument
        doc.LoadXml(response.Item2)
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("t", "http://tempuri.org/")
        Dim result As XmlNode = doc.SelectSingleNode("//t:" & method & "Result", ns)
        Return If(result IsNot Nothing, result.InnerText, "FAULT " & doc.SelectSingleNode("//faultstring").InnerText)
    End Function

    Private Shared Function Caller(ByVal session As String, ByVal resourceId As String, ByVal ui As String) As String()
        Return {"session", session, "actionResourceId", resourceId, "ui", ui}
    End Function

    <Fact>
    Public Sub WsdlListsTheSixWebMethods()
        Dim response As Tuple(Of Integer, String) = Send("GET", "/UDFService.asmx", "WSDL")
        Assert.Equal(200, response.Item1)
        Dim wsdl As New XmlDocument
        wsdl.LoadXml(response.Item2)
        Dim ns As New XmlNamespaceManager(wsdl.NameTable)
        ns.AddNamespace("wsdl", "http://schemas.xmlsoap.org/wsdl/")
        Dim operations = wsdl.SelectNodes("/wsdl:definitions/wsdl:portType[1]/wsdl:operation", ns).Cast(Of XmlElement)().Select(Function(o) o.GetAttribute("name")).OrderBy(Function(n) n)
        Assert.Equal({"GenerateCriteriaXML", "GetSearchInfo", "GetUDFConfig", "GetUDFPurgeSelectedOptions", "GetUDFValue", "SaveUDF"}, operations)
    End Sub

    <Fact>
    Public Sub EachWebMethodAnswersACallerWithoutSessionWithTheSessionExpiredPage()
        ' A portal caller ("P") with neither resource nor Windows sign-on has no session.
        MultilingualSite()
        Dim none As String() = Caller("", "", "P")
        Assert.Equal(Expired, Soap("GetUDFConfig", none.Concat({"entity", "6", "entityId", "", "additionalId", ""}).ToArray()))
        Assert.Equal(Expired, Soap("GetUDFValue", none.Concat({"entity", "6", "entityId", "", "additionalId", "", "clientPortal", "0", "requestTemplate", "0"}).ToArray()))
        Assert.Equal(Expired, Soap("SaveUDF", none.Concat({"sxmlUDF", "<root/>", "clientPortal", "0", "requestTemplate", "0"}).ToArray()))
        Assert.Equal(Expired, Soap("GetSearchInfo", none.Concat({"sEntity", "Task", "sEntityId", "", "sSrchStr", "a", "sUDFCondStr", "", "sUDFUDFCondStr", "", "sGwgp", "", "sWgrp", "", "sBillingOfficeId", "", "sItem", ""}).ToArray()))
        Assert.Equal(Expired, Soap("GenerateCriteriaXML", none.Concat({"sEntity", "Task", "sBillingOfficeId", ""}).ToArray()))
        Assert.Equal(Expired, Soap("GetUDFPurgeSelectedOptions", none.Concat({"sEntity", "Task", "sBillingOfficeId", "", "sUdfCriteria", "<udfcriteriastring/>"}).ToArray()))

        ' The script (JSON) form of the same call.
        Dim json As Tuple(Of Integer, String) = Send("POST", "/UDFService.asmx/GenerateCriteriaXML", "",
            "{""session"":"""",""actionResourceId"":"""",""ui"":""P"",""sEntity"":""Task"",""sBillingOfficeId"":""""}",
            {New String() {"Content-Type", "application/json; charset=utf-8"}})
        Assert.Equal("{""d"":""\u003cerror\u003e\u003cpage\u003e/Session/SessionExpired.aspx\u003c/page\u003e\u003c/error\u003e""}", json.Item2)
    End Sub

    <Fact>
    Public Sub AGuestCallerWithoutSessionIsRefused()
        ' Guests ("G") are checked like other callers (login type "C"); with no session the save
        ' is refused before the field data is looked at.
        MultilingualSite()
        Assert.Contains("Invalid Session", Soap("SaveUDF", Caller("", "", "G").Concat({"sxmlUDF", "", "clientPortal", "1", "requestTemplate", "0"}).ToArray()))
    End Sub

    <Fact>
    Public Sub AResourceSessionIsLookedUpInTheDatabase()
        ' The session table is read from the site's SQL Server; unreachable here, the call is refused
        ' as an invalid session. A missing session id is refused the same way, before any lookup.
        MultilingualSite()
        Dim args As String() = {"entity", "6", "entityId", "", "additionalId", ""}
        Assert.Equal("FAULT", Soap("GetUDFConfig", Caller(SessionId, ResourceId, "R").Concat(args).ToArray()).Split(" "c)(0))
        Assert.Contains("Invalid Session", Soap("GetUDFConfig", Caller("", ResourceId, "R").Concat(args).ToArray()))
    End Sub

End Class
