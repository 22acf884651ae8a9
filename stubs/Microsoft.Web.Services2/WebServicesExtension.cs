// Stand-in for WSE 2.0's SOAP extension (Microsoft.Web.Services2), registered in web.config:
//   <system.web><webServices><soapExtensionTypes>
//     <add type="Microsoft.Web.Services2.WebServicesExtension, Microsoft.Web.Services2" priority="1" group="High" />
//   </soapExtensionTypes></webServices>
//   <httpModules><add name="DimeRequest" type="Microsoft.Web.Services2.DimeRequestModule, Microsoft.Web.Services2" /></httpModules>
// For each SOAP request it serves, it fills RequestSoapContext.Current: the UsernameToken(s) of the
// request's wsse:Security header (any WS-Security "secext" namespace; a PasswordText password is kept, a
// PasswordDigest one gives Nothing) and, for a DIME request (application/dime: the envelope first, then the
// attachments), the attachments. The security header is taken out of the envelope handed on to ASP.NET.
// ResponseSoapContext.Current starts empty; when the web method adds attachments to it, the response goes
// back as a DIME message (application/dime) with the envelope first.
// Mono's SOAP handler refuses any content type but text/xml before extensions run, so DimeRequestModule
// relabels a DIME request as text/xml and notes it for this extension, which then reads the DIME records.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Web;
using System.Web.Services.Protocols;
using System.Xml;
using Microsoft.Web.Services2.Dime;
using Microsoft.Web.Services2.Security.Tokens;

namespace Microsoft.Web.Services2
{
    public class WebServicesExtension : SoapExtension
    {
        internal const string DimeRequestKey = "Microsoft.Web.Services2.DimeRequest";
        private const string EnvelopeType = "http://schemas.xmlsoap.org/soap/envelope/";

        private Stream _wire;
        private MemoryStream _message;

        public override object GetInitializer(Type serviceType) => null;

        public override object GetInitializer(LogicalMethodInfo methodInfo, SoapExtensionAttribute attribute) => null;

        public override void Initialize(object initializer)
        {
        }

        public override Stream ChainStream(Stream stream)
        {
            _wire = stream;
            _message = new MemoryStream();
            return _message;
        }

        public override void ProcessMessage(SoapMessage message)
        {
            if (!(message is SoapServerMessage))
            {
                // Client side: the message passes unchanged.
                if (message.Stage == SoapMessageStage.AfterSerialize)
                {
                    _message.Position = 0;
                    _message.CopyTo(_wire);
                }
                else if (message.Stage == SoapMessageStage.BeforeDeserialize)
                {
                    _wire.CopyTo(_message);
                    _message.Position = 0;
                }

                return;
            }

            switch (message.Stage)
            {
                case SoapMessageStage.BeforeDeserialize:
                    ReadRequest();
                    break;
                case SoapMessageStage.AfterSerialize:
                    WriteResponse();
                    break;
            }
        }

        private void ReadRequest()
        {
            var request = new SoapContext();
            var raw = new MemoryStream();
            _wire.CopyTo(raw);
            raw.Position = 0;
            byte[] envelope;
            if (HttpContext.Current != null && HttpContext.Current.Items[DimeRequestKey] != null)
            {
                var records = DimeMessage.Read(raw);
                if (records.Count == 0)
                {
                    throw new SoapException("Empty DIME message.", SoapException.ClientFaultCode);
                }

                envelope = records[0].Data;
                for (var i = 1; i < records.Count; i++)
                {
                    var record = records[i];
                    request.Attachments.Add(new DimeAttachment(record.Type, record.TypeFormat, new MemoryStream(record.Data, false)) { Id = record.Id });
                }
            }
            else
            {
                envelope = raw.ToArray();
            }

            envelope = ReadSecurity(envelope, request.Security.Tokens);
            _message.Write(envelope, 0, envelope.Length);
            _message.Position = 0;
            SoapContext.Set(RequestSoapContext.Key, request);
            SoapContext.Set(ResponseSoapContext.Key, new SoapContext());
        }

        /// <summary>Takes the WS-Security headers out of the envelope, their username tokens into tokens.</summary>
        private static byte[] ReadSecurity(byte[] envelope, SecurityTokenCollection tokens)
        {
            var doc = new XmlDocument { PreserveWhitespace = true };
            using (var input = new MemoryStream(envelope))
            {
                doc.Load(input);
            }

            var found = false;
            foreach (var envelopeChild in ChildElements(doc.DocumentElement))
            {
                if (envelopeChild.LocalName != "Header")
                {
                    continue;
                }

                foreach (var header in ChildElements(envelopeChild))
                {
                    if (header.LocalName != "Security" || !IsSecurityNamespace(header.NamespaceURI))
                    {
                        continue;
                    }

                    foreach (var token in ChildElements(header))
                    {
                        if (token.LocalName == "UsernameToken")
                        {
                            tokens.Add(ReadUsernameToken(token));
                        }
                    }

                    envelopeChild.RemoveChild(header);
                    found = true;
                }
            }

            if (!found)
            {
                return envelope;
            }

            using (var output = new MemoryStream())
            {
                using (var writer = XmlWriter.Create(output, new XmlWriterSettings { Encoding = new UTF8Encoding(false) }))
                {
                    doc.Save(writer);
                }

                return output.ToArray();
            }
        }

        private static UsernameToken ReadUsernameToken(XmlElement element)
        {
            string username = null;
            string password = null;
            foreach (var part in ChildElements(element))
            {
                if (part.LocalName == "Username")
                {
                    username = part.InnerText.Trim();
                }
                else if (part.LocalName == "Password")
                {
                    var type = part.GetAttribute("Type");
                    password = type.EndsWith("PasswordDigest", StringComparison.Ordinal) ? null : part.InnerText;
                }
            }

            var id = element.Attributes["Id", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"]
                ?? element.Attributes["Id", "http://schemas.xmlsoap.org/ws/2002/07/utility"];
            return new UsernameToken(username, password) { Id = id?.Value };
        }

        private static bool IsSecurityNamespace(string ns) =>
            ns.StartsWith("http://schemas.xmlsoap.org/ws/", StringComparison.Ordinal) && ns.EndsWith("/secext", StringComparison.Ordinal)
            || ns == "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd";

        private static List<XmlElement> ChildElements(XmlNode node)
        {
            var elements = new List<XmlElement>();
            foreach (XmlNode child in node.ChildNodes)
            {
                if (child is XmlElement element)
                {
                    elements.Add(element);
                }
            }

            return elements;
        }

        private void WriteResponse()
        {
            _message.Position = 0;
            var response = ResponseSoapContext.Current;
            if (response == null || response.Attachments.Count == 0)
            {
                _message.CopyTo(_wire);
                return;
            }

            var records = new List<DimeMessage.Record>
            {
                new DimeMessage.Record { Id = "uuid:" + Guid.NewGuid().ToString("D"), Type = EnvelopeType, TypeFormat = TypeFormat.AbsoluteUri, Data = _message.ToArray() },
            };
            foreach (var attachment in response.Attachments)
            {
                var data = new MemoryStream();
                if (attachment.Stream.CanSeek)
                {
                    attachment.Stream.Position = 0;
                }

                attachment.Stream.CopyTo(data);
                records.Add(new DimeMessage.Record { Id = attachment.Id, Type = attachment.Type, TypeFormat = attachment.TypeFormat, Data = data.ToArray() });
            }

            DimeMessage.Write(_wire, records);
            HttpContext.Current.Response.ContentType = "application/dime";
        }
    }

    /// <summary>
    /// Lets a DIME request (application/dime) reach the SOAP handler, which on Mono accepts text/xml only:
    /// relabels it text/xml and notes it for WebServicesExtension, which reads the records.
    /// </summary>
    public class DimeRequestModule : IHttpModule
    {
        public void Init(HttpApplication context) => context.BeginRequest += OnBeginRequest;

        public void Dispose()
        {
        }

        private static void OnBeginRequest(object sender, EventArgs e)
        {
            var context = ((HttpApplication)sender).Context;
            var type = context.Request.ContentType ?? string.Empty;
            if (type.StartsWith("application/dime", StringComparison.OrdinalIgnoreCase))
            {
                context.Items[WebServicesExtension.DimeRequestKey] = true;
                context.Request.ContentType = "text/xml; charset=utf-8";
            }
        }
    }
}
