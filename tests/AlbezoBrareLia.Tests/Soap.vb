Imports System.Text
Imports System.Xml

''' <summary>SOAP 1.1 calls of the site's .asmx and WCF services, as their clients send them.</summary>
Public Module Soap

    Public Const SecurityNamespace As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"

    ''' <summary>A WS-Security header holding one UsernameToken (password as text).</summary>
    Public Function UsernameToken(ByVal userName As String, ByVal password As String) As String
        Return String.Format("<wsse:Security xmlns:wsse=""{0}"" soap:mustUnderstand=""1""><wsse:UsernameToken><wsse:Username>{1}</wsse:Username><wsse:Password Type=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0#PasswordText"">{2}</wsse:Password></wsse:UsernameToken></wsse:Security>",
                             SecurityNamespace, Security.SecurityElement.Escape(userName), Security.SecurityElement.Escape(password))
    End Function

    Public Function Envelope(ByVal ns As String, ByVal method As String, ByVal header As String, ByVal args As String()) As String
        Dim body As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"">")
        body.AppendFormat("<soap:Header>{0}</soap:Header><soap:Body><{1} xmlns=""{2}"">", header, method, ns)
        For i As Integer = 0 To args.Length - 1 Step 2
            body.AppendFormat("<{0}>{1}</{0}>", args(i), Security.SecurityElement.Escape(args(i + 1)))
        Next
        body.AppendFormat("</{0}></soap:Body></soap:Envelope>", method)
        Return body.ToString()
    End Function

    ''' <summary>Status, content type and body of a request to the site.</summary>
    Public Function Send(ByVal verb As String, ByVal path As String, ByVal query As String, ByVal body As Byte(), ByVal ParamArray headers As String()()) As Tuple(Of Integer, String, Byte())
        Dim answer As Object() = SiteHost.Site.Process(verb, path, query, headers, body)
        Return Tuple.Create(CInt(answer(0)), CStr(answer(1)), CType(answer(2), Byte()))
    End Function

    ''' <summary>Calls a web method of an .asmx service; returns the reply's body.</summary>
    Public Function Call_(ByVal asmx As String, ByVal ns As String, ByVal method As String, ByVal header As String, ByVal ParamArray args As String()) As XmlDocument
        Dim response = Send("POST", "/" & asmx, "", Encoding.UTF8.GetBytes(Envelope(ns, method, header, args)),
                            New String() {"Content-Type", "text/xml; charset=utf-8"}, New String() {"SOAPAction", """" & ns & "/" & method & """"})
        Return Load(response.Item3)
    End Function

    ''' <summary>Calls an operation of a WCF service (basicHttpBinding); returns the reply's body.</summary>
    Public Function CallWcf(ByVal svc As String, ByVal ns As String, ByVal contract As String, ByVal method As String, ByVal ParamArray args As String()) As XmlDocument
        Dim response = Send("POST", "/WCF/" & svc, "", Encoding.UTF8.GetBytes(Envelope(ns, method, "", args)),
                            New String() {"Content-Type", "text/xml; charset=utf-8"}, New String() {"SOAPAction", """" & ns & "/" & contract & "/" & method & """"})
        Return Load(response.Item3)
    End Function

    Public Function Load(ByVal body As Byte()) As XmlDocument
        Dim doc As New XmlDocument
        doc.LoadXml(Encoding.UTF8.GetString(body))
        Return doc
    End Function

    ''' <summary>Text of the first element of that local name in the reply (Nothing when there is none).</summary>
    Public Function Value(ByVal doc As XmlDocument, ByVal localName As String) As String
        Dim node As XmlNode = doc.SelectSingleNode("//*[local-name()='" & localName & "']")
        Return If(node Is Nothing, Nothing, node.InnerText)
    End Function

End Module
