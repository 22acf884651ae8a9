Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml
Imports Xunit

''' <summary>Under SSO: the federation metadata, signed with the certificate that SSO.SigningCertificateName names.</summary>
Public Class FederationMetadataTests

    <Fact>
    Public Sub FederationMetadataVerifiesWithItsSigningCertificate()
        Dim subject As String = "CN=BrareLia STS " & Guid.NewGuid().ToString("N")
        Dim stsName As String = "https://sts-" & Guid.NewGuid().ToString("N") & ".test/"
        Using rsa As New RSACryptoServiceProvider(2048)
            ' A self-signed certificate, made with Mono's own builder (Mono's CertificateRequest is not supported).
            Dim builder As Object = Activator.CreateInstance(Reflection.Assembly.Load("Mono.Security, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756").GetType("Mono.Security.X509.X509CertificateBuilder"), CByte(3))
            builder.SerialNumber = Guid.NewGuid().ToByteArray()
            builder.IssuerName = subject
            builder.SubjectName = subject
            builder.NotBefore = Date.UtcNow.AddDays(-1)
            builder.NotAfter = Date.UtcNow.AddDays(1)
            builder.SubjectPublicKey = rsa
            builder.Hash = "SHA256"
            Dim certificate As New X509Certificate2(CType(builder.Sign(rsa), Byte()))
            Dim store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadWrite)
            Dim key As CspParameters = KeyPair(certificate, rsa)
            Try
                store.Add(certificate)
                Dim root As String = Nothing
                Dim site As SiteHost = SiteHost.Start(root, "AuthenticationType", "SSO", "SSO.STSName", stsName, "SSO.SigningCertificateName", subject)
                Dim body As Byte() = CType(site.Process("GET", "/FederationMetadata/2007-06/FederationMetadata.xml", "", New String()() {}, New Byte() {})(2), Byte())

                Assert.True(Verifies(body, certificate))
                ' A changed byte of the signed content (the issuer's name) fails the signature.
                body(Encoding.UTF8.GetString(body).IndexOf(stsName) + "https://".Length) = CByte(AscW("X"c))
                Assert.False(Verifies(body, certificate))
            Finally
                store.Remove(certificate)
                store.Close()
                Using persisted As New RSACryptoServiceProvider(key)
                    persisted.PersistKeyInCsp = False
                    persisted.Clear()
                End Using
            End Try
        End Using
    End Sub

    Private Shared Function Verifies(ByVal body As Byte(), ByVal certificate As X509Certificate2) As Boolean
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml(Encoding.UTF8.GetString(body))
        Dim signed As New SignedXml(doc)
        signed.LoadXml(CType(doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        Return signed.CheckSignature(certificate, True)
    End Function

    ''' <summary>
    ''' Mono's store keeps no private key with a certificate it adds: it looks for a key pair container
    ''' (here the machine's) named by the hex SHA-256 hash of the certificate's to-be-signed part. The key
    ''' is put there, as on a machine where the certificate was installed with its key.
    ''' </summary>
    Private Shared Function KeyPair(ByVal certificate As X509Certificate2, ByVal rsa As RSA) As CspParameters
        Dim raw As Byte() = certificate.RawData
        Dim i As Integer = 1
        Length(raw, i)
        Dim start As Integer = i
        i += 1
        Dim toBeSigned As Byte() = New Byte(Length(raw, i) + i - start - 1) {}
        Buffer.BlockCopy(raw, start, toBeSigned, 0, toBeSigned.Length)
        Dim key As New CspParameters With {.KeyContainerName = BitConverter.ToString(SHA256.Create().ComputeHash(toBeSigned)).Replace("-", ""),
                                           .Flags = CspProviderFlags.UseMachineKeyStore}
        Using persisted As New RSACryptoServiceProvider(key)
            persisted.ImportParameters(rsa.ExportParameters(True))
            persisted.PersistKeyInCsp = True
        End Using
        Return key
    End Function

    Private Shared Function Length(ByVal der As Byte(), ByRef i As Integer) As Integer
        Dim value As Integer = der(i)
        i += 1
        If value < &H80 Then Return value
        Dim count As Integer = value And &H7F
        value = 0
        For n As Integer = 1 To count
            value = (value << 8) Or der(i)
            i += 1
        Next
        Return value
    End Function

End Class
