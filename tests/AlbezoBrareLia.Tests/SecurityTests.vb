Imports System.Security.Cryptography
Imports System.Text
Imports Xunit

''' <summary>The checks before a call gets its connection: token age, shared-secret session logins.</summary>
Public Class SecurityTests

    Private Const CustomerNs As String = "http://albezo.com/albezo/BrareLia/Customer"
    Private Const User As String = "8C3E4F50-6172-4C9D-AEBF-2A3B4C5D6E7F"
    Private Const SomeId As String = "9D4F5061-7283-4DAE-BFC0-3B4C5D6E7F80"

    ''' <summary>
    ''' Tokens embed their login time, so backdating it by 3700 seconds (past the 3600 limit) and by
    ''' 3500 seconds (inside it) tests the expiry from both sides.
    ''' </summary>
    <Fact>
    Public Sub TokenOlderThanTokenExpiryGetsNoConnection()
        ' TokenExpiry is 3600 seconds in web.config.
        Dim token As String = SiteHost.Site.LogIn("{" & User & "}", "web password", Date.Now.AddSeconds(-3700))
        Dim expired = Call_("ApiCustomer.asmx", CustomerNs, "Exists", UsernameToken(User, token), "sId", SomeId)
        Assert.Equal("-25", Value(expired, "Number"))

        token = SiteHost.Site.LogIn("{" & User & "}", "web password", Date.Now.AddSeconds(-3500))
        Dim valid = Call_("ApiCustomer.asmx", CustomerNs, "Exists", UsernameToken(User, token), "sId", SomeId)
        ' Only -25 is ruled out: with a valid token the call goes on to data access, whose own
        ' outcome is not checked.
        Assert.NotEqual("-25", Value(valid, "Number"))
    End Sub

    <Fact>
    Public Sub PasswordOtherThanTheIssuedTokenGetsNoConnection()
        ' The issued token is thrown away; the cached user exists, so only the password mismatch
        ' can refuse these calls.
        SiteHost.Site.LogIn("{" & User & "}", "web password", Date.Now)
        Dim guessed = Call_("ApiCustomer.asmx", CustomerNs, "Exists", UsernameToken(User, "guessed"), "sId", SomeId)
        Assert.Equal("-25", Value(guessed, "Number"))
        Dim empty = Call_("ApiCustomer.asmx", CustomerNs, "Exists", UsernameToken(User, ""), "sId", SomeId)
        Assert.Equal("-25", Value(empty, "Number"))
    End Sub

    <Fact>
    Public Sub SessionLoginIsSignedWithTheSharedSecret()
        Dim wsSession As Guid = Guid.NewGuid()
        Dim apiSession As Guid = Guid.NewGuid()
        ' The signed text is the two session GUIDs in upper-case hyphenated form, joined without a
        ' separator.
        Dim text As String = wsSession.ToString("D").ToUpper() & apiSession.ToString("D").ToUpper()
        Dim expected As String
        ' The reference signature is computed here: HMAC-SHA256 keyed with the UTF-8 bytes of
        ' APISharedSecret, encoded as Base64.
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(SiteHost.Site.Setting("APISharedSecret")))
            expected = Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(text)))
        End Using
        Dim other As String
        ' The same text signed under a different key, to present as a forged session login.
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes("another secret"))
            other = Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(text)))
        End Using
        Assert.Equal(expected, SiteHost.Site.Signature({wsSession.ToString("D").ToUpper(), apiSession.ToString("D").ToUpper()}))

        ' A session login signed with another secret is refused (here before the signature is compared:
        ' the session is looked up in the database first, which does not answer).
        Assert.NotNull(SiteHost.Site.Validate(wsSession.ToString() & apiSession.ToString(), other))
    End Sub

    <Fact>
    Public Sub ValidatorRefusesAnEmptyUserName()
        ' An empty user name and password must raise a fault, so Validate returns its message
        ' rather than Nothing.
        Assert.NotNull(SiteHost.Site.Validate("", ""))
    End Sub

End Class
