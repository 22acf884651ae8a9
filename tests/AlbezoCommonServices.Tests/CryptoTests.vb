Imports System.Security.Cryptography
Imports Xunit

Public Class CryptoTests

    ''' <summary>
    ''' A value is encrypted by one Crypto instance and decrypted by others, so the round trip rests
    ''' on the seed given to GenerateKey and not on state held in one object.
    ''' </summary>
    <Fact>
    Public Sub ValueDecryptsWithItsSeedAndNotWithAnother()
        Dim plain As String = "Data Source=db;Initial Catalog=Albezo"
        ' Encrypt is the TestSettings helper: it builds its own Crypto, keys it with the seed and
        ' disposes it, so the instances below share nothing with it but the seed.
        Dim encrypted As String = Encrypt("{SEED-A}", plain)
        Assert.NotEqual(plain, encrypted)

        Using oCrypto As New Crypto
            oCrypto.GenerateKey("{SEED-A}")
            Assert.Equal(plain, oCrypto.Decrypt(encrypted))
        End Using

        ' Decrypted once with its own seed above, the value must still not open under another one.
        Using oCrypto As New Crypto
            oCrypto.GenerateKey("{SEED-B}")
            ' Starts as Nothing so that a CryptographicException from the wrong key leaves it
            ' unset; either a throw or different text counts as refusal, and the NotEqual check
            ' passes in both cases.
            Dim result As String = Nothing
            Try
                result = oCrypto.Decrypt(encrypted)
            Catch ex As CryptographicException
            End Try
            Assert.NotEqual(plain, result)
        End Using
    End Sub

    <Fact>
    Public Sub SignatureIsStableForTheSameInput()
        Dim first, second As String
        Using oCrypto As New Crypto
            first = oCrypto.GenerateSignature("{ROLE}|B073")
        End Using
        ' 016's callers hold it through the interface.
        Dim oSecurity As ICPSecurity = New Crypto
        second = oSecurity.GenerateSignature("{ROLE}|B073")
        Assert.NotEqual(first, oSecurity.GenerateSignature("{ROLE}|B074"))
        ' Two separate instances give the same signature, one of them reached through ICPSecurity,
        ' so the signature depends only on the input string. The B074 check shows that a
        ' one-character change gives a different value.
        Assert.Equal(first, second)
        ' The signature is exactly 32 uppercase hexadecimal characters, with no braces or
        ' separators.
        Assert.Matches("^[0-9A-F]{32}$", first)
    End Sub

    <Fact>
    Public Sub MissingKeyOrValueAndDamagedTextAreRefused()
        Using oCrypto As New Crypto
            Assert.Throws(Of ArgumentNullException)(Sub() oCrypto.GenerateKey(Nothing))
            ' The instance is keyed before the null-argument checks on Encrypt and Decrypt.
            oCrypto.GenerateKey("{SEED-A}")
            Assert.Throws(Of ArgumentNullException)(Sub() oCrypto.Encrypt(Nothing))
            Assert.Throws(Of ArgumentNullException)(Sub() oCrypto.Decrypt(Nothing))
            ' Ciphertext travels as Base64 text: anything else fails with FormatException, not
            ' with CryptographicException.
            Assert.Throws(Of FormatException)(Sub() oCrypto.Decrypt("not base64!"))
            ' An empty string is accepted and comes back empty; it is not refused the way Nothing
            ' is.
            Assert.Equal(String.Empty, oCrypto.Decrypt(oCrypto.Encrypt(String.Empty)))
        End Using
    End Sub

End Class
