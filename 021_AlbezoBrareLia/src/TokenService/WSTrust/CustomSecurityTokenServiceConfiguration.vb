Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Web
Imports System.Web.Configuration
Imports System.Xml
Imports Albezo.CommonServices.SSO

Namespace TokenService.WSTrust
    ''' <summary>
    ''' The security token service's settings under SSO: its name (SSO.STSName) and signing certificate
    ''' (SSO.SigningCertificateName, LocalMachine/My), published by FederationMetadataHandler as a
    ''' WS-Federation metadata document signed with that certificate.
    ''' </summary>
    Public Class CustomSecurityTokenServiceConfiguration
        ''' <summary>
        ''' Namespace of the SAML 2.0 metadata elements EntityDescriptor, RoleDescriptor and
        ''' KeyDescriptor; the fed elements below use Common.WSFederationNamespace instead.
        ''' </summary>
        Private Const MetadataNamespace As String = "urn:oasis:names:tc:SAML:2.0:metadata"
        Private Shared _current As CustomSecurityTokenServiceConfiguration

        Public Shared ReadOnly Property Current As CustomSecurityTokenServiceConfiguration
            Get
                ' The instance is created on first access and kept in the shared field, so later
                ' calls return it without reading the settings or the certificate again.
                If _current Is Nothing Then
                    _current = New CustomSecurityTokenServiceConfiguration()
                End If
                Return _current
            End Get
        End Property

        Public ReadOnly Property TokenIssuerName As String
        Public ReadOnly Property SigningCertificate As X509Certificate2

        Public Sub New()
            ' AppSettings returns Nothing for a missing key, which would leave the issuer name,
            ' and so entityID, empty.
            TokenIssuerName = WebConfigurationManager.AppSettings(Common.STSName)
            SigningCertificate = SSOUtility.GetCertificate(StoreName.My, StoreLocation.LocalMachine, WebConfigurationManager.AppSettings(Common.SigningCertificateName))
        End Sub

        ''' <summary>Writes the metadata: issuer, signing key, token types and the service's endpoint.</summary>
        Public Sub SerializeMetadata(ByVal stream As Stream)
            Dim doc As New XmlDocument()
            Dim entity As XmlElement = doc.CreateElement("EntityDescriptor", MetadataNamespace)
            ' The underscore keeps the ID starting with a letter, as an XML ID must, since a GUID
            ' may start with a digit; the signature reference below points at this ID.
            entity.SetAttribute("ID", "_" & Guid.NewGuid().ToString())
            entity.SetAttribute("entityID", TokenIssuerName)
            doc.AppendChild(entity)

            Dim role As XmlElement = doc.CreateElement("RoleDescriptor", MetadataNamespace)
            ' xsi:type is created as a namespaced attribute to type the role as
            ' fed:SecurityTokenServiceType; the next line declares the fed prefix it uses.
            role.Attributes.Append(doc.CreateAttribute("xsi:type", "http://www.w3.org/2001/XMLSchema-instance")).Value = "fed:SecurityTokenServiceType"
            role.SetAttribute("xmlns:fed", Common.WSFederationNamespace)
            role.SetAttribute("protocolSupportEnumeration", Common.WSFederationNamespace)
            entity.AppendChild(role)

            Dim key As XmlElement = doc.CreateElement("KeyDescriptor", MetadataNamespace)
            key.SetAttribute("use", "signing")
            ' The same KeyInfo, holding the certificate's X509 data, goes into the KeyDescriptor
            ' here and into the signature below, so a reader can check the signature against the
            ' published key.
            Dim keyInfo As New KeyInfo()
            keyInfo.AddClause(New KeyInfoX509Data(SigningCertificate))
            key.AppendChild(doc.ImportNode(keyInfo.GetXml(), True))
            role.AppendChild(key)

            Dim types As XmlElement = doc.CreateElement("fed", "TokenTypesOffered", Common.WSFederationNamespace)
            ' Advertises SAML 2.0 tokens first, then SAML 1.0.
            For Each tokenType As String In {"urn:oasis:names:tc:SAML:2.0:assertion", "urn:oasis:names:tc:SAML:1.0:assertion"}
                Dim typeElement As XmlElement = doc.CreateElement("fed", "TokenType", Common.WSFederationNamespace)
                typeElement.SetAttribute("Uri", tokenType)
                types.AppendChild(typeElement)
            Next
            role.AppendChild(types)

            Dim endpoint As XmlElement = doc.CreateElement("fed", "SecurityTokenServiceEndpoint", Common.WSFederationNamespace)
            Dim reference As XmlElement = doc.CreateElement("EndpointReference", "http://www.w3.org/2005/08/addressing")
            Dim address As XmlElement = doc.CreateElement("Address", "http://www.w3.org/2005/08/addressing")
            ' The endpoint is taken from the current HTTP request, so this method only works
            ' inside a request context.
            Dim request As HttpRequest = HttpContext.Current.Request
            address.InnerText = request.Url.GetLeftPart(UriPartial.Authority) & request.ApplicationPath.TrimEnd("/"c) & "/"
            reference.AppendChild(address)
            endpoint.AppendChild(reference)
            role.AppendChild(endpoint)

            Dim signed As New SignedXml(doc) With {.SigningKey = SigningCertificate.PrivateKey, .KeyInfo = keyInfo}
            Dim whole As New Reference("#" & entity.GetAttribute("ID"))
            ' The enveloped transform leaves the Signature element out of the digest, which lets
            ' it be placed inside the element it signs after signing.
            whole.AddTransform(New XmlDsigEnvelopedSignatureTransform())
            whole.AddTransform(New XmlDsigExcC14NTransform())
            signed.AddReference(whole)
            signed.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl
            signed.ComputeSignature()
            ' The signature goes first inside EntityDescriptor, before RoleDescriptor, as SAML
            ' metadata orders the children.
            entity.InsertBefore(doc.ImportNode(signed.GetXml(), True), role)

            ' UTF8Encoding(False) writes no byte order mark ahead of the XML declaration.
            Using writer As XmlWriter = XmlWriter.Create(stream, New XmlWriterSettings With {.Encoding = New Text.UTF8Encoding(False)})
                doc.Save(writer)
            End Using
        End Sub
    End Class
End Namespace
